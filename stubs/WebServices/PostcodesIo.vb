' Stands in for postcodes.io (api.postcodes.io): GET /postcodes/{postcode}/validate and
' GET /postcodes/{postcode}, which location_tools calls and reads status, result (validate) and
' result latitude / longitude (lookup) from. Its postcodes are the GB postal_code rows of
' places.txt; an unknown postcode validates false and looks up as 404, as the real service does.
Module PostcodesIo
    Public Function Answer(segments As String()) As Reply
        Dim place = Places.Find(If(segments.Length > 1, segments(1), ""), "GB")
        Dim known = place IsNot Nothing AndAlso place.Type = "postal_code" AndAlso place.Country = "GB"
        If segments.Length > 2 AndAlso segments(2) = "validate" Then
            Return New Reply With {.Body = "{""status"":200,""result"":" & If(known, "true", "false") & "}"}
        End If
        If Not known Then Return New Reply With {.Status = 404, .Body = "{""status"":404,""error"":""Postcode not found""}"}
        Return New Reply With {.Body = "{""status"":200,""result"":{""postcode"":" & JsonString(place.Name) &
            ",""longitude"":" & place.Longitude & ",""latitude"":" & place.Latitude & "}}"}
    End Function
End Module
