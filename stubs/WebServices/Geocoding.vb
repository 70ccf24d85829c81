' Stands in for the Google Geocoding API, XML form (maps.googleapis.com/maps/api/geocode/xml).
' Callers (search_tools, location_tools, display_search, set_retailer_location) send
' address=<place>[,<country>] and read status, the first result type, the country short name,
' geometry/location lat and lng, and postal_town / locality with administrative_area_level_2 / _1.
' The key is not checked. A place not in places.txt gets ZERO_RESULTS.
Imports System.Xml.Linq

Module Geocoding
    Public Function Answer(address As String) As Reply
        Dim parts = If(address, "").Split(","c)
        Dim hint = If(parts.Length > 1, parts.Last.Trim.ToUpperInvariant, "")
        Select Case hint
            Case "UK", "SCOTLAND", "ENGLAND", "WALES" : hint = "GB"
            Case "IRE", "EIRE", "IRELAND" : hint = "IE"
        End Select
        Dim name = If(parts.Length > 1, String.Join(",", parts.Take(parts.Length - 1)), parts(0)).Trim
        Dim place = Places.Find(name, hint)
        Dim response As New XElement("GeocodeResponse")
        If place Is Nothing Then
            response.Add(New XElement("status", "ZERO_RESULTS"))
        Else
            ' Google names the town and county of a British place postal_town and
            ' administrative_area_level_2, elsewhere locality and administrative_area_level_1.
            Dim british = place.Country = "GB"
            response.Add(New XElement("status", "OK"),
                New XElement("result",
                    New XElement("type", place.Type),
                    Component(place.Town, If(british, "postal_town", "locality")),
                    Component(place.County, If(british, "administrative_area_level_2", "administrative_area_level_1")),
                    Component(place.Country, "country"),
                    New XElement("geometry", New XElement("location", New XElement("lat", place.Latitude), New XElement("lng", place.Longitude)))))
        End If
        Return New Reply With {.ContentType = "application/xml", .Body = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & response.ToString}
    End Function

    Private Function Component(name As String, type As String) As XElement
        Return New XElement("address_component", New XElement("long_name", name), New XElement("short_name", name), New XElement("type", type))
    End Function
End Module
