' Looks up UK and Irish postcodes over HTTP, both to check them and to turn them into latitude and
' longitude strings. get_lat_lng_by_postcode is the entry point for coordinates. It asks the
' postcodes.io service at the postcodesio:Url setting first, and falls back to the Google
' geocoding XML endpoint whenever that call gives back anything other than two values. The
' validator and the postcodes.io lookup both read JSON through make_get_request into the nested
' result classes. The Google path loads XML directly. Most failures are swallowed, so callers see
' them only as an empty or short list or as False.
Imports System.Net
Imports System.IO
Imports System.Web
Imports System.Xml

Public Class location_tools

    ''' <summary>
    ''' Property names match the JSON keys, which Newtonsoft.Json binds by name. Of all these, only
    ''' status, latitude and longitude are read in this file.
    ''' </summary>
    Public Class postcodes_io_result
        Public Property status As Integer
        Public Property result As Result
    End Class
    Public Class Result
        Public Property postcode As String
        Public Property quality As Integer
        Public Property eastings As Integer
        Public Property northings As Integer
        Public Property country As String
        Public Property nhs_ha As String
        Public Property longitude As Single
        Public Property latitude As Single
        Public Property european_electoral_region As String
        Public Property primary_care_trust As String
        Public Property region As String
        Public Property lsoa As String
        Public Property msoa As String
        Public Property incode As String
        Public Property outcode As String
        Public Property parliamentary_constituency As String
        Public Property admin_district As String
        Public Property parish As String
        Public Property admin_county As String
        Public Property admin_ward As String
        Public Property ced As String
        Public Property ccg As String
        Public Property nuts As String
        Public Property codes As Codes
    End Class

    Public Class Codes
        Public Property admin_district As String
        Public Property admin_county As String
        Public Property admin_ward As String
        Public Property parish As String
        Public Property parliamentary_constituency As String
        Public Property ccg As String
        Public Property ccg_id As String
        Public Property ced As String
        Public Property nuts As String
        Public Property lsoa As String
        Public Property msoa As String
        Public Property lau2 As String
    End Class

    Public Class postcodes_io_validator
        Public Property status As Integer
        Public Property result As Boolean
    End Class

    ''' <summary>
    ''' Returns True only when the service answers with status 200 and result True. A blank or
    ''' whitespace postcode skips the call and returns False. postcode must not be Nothing, because
    ''' Trim runs outside the Try. An error text from make_get_request is not JSON, so using it
    ''' fails inside the Try and yields False.
    ''' </summary>
    Public Shared Function postcodes_io_validate_postcode(postcode As String) As Boolean
        Dim bln_valid_postcode As Boolean = False

        ' Length is tested as a Boolean, so any non-zero trimmed length counts as present.
        If postcode.Trim.Length Then
            Dim country As String = String.Empty
            Dim URL As String = String.Format("{1}/postcodes/{0}/validate", postcode, ConfigurationManager.AppSettings("postcodesio:Url"))

            Try
                Dim validator As location_tools.postcodes_io_validator = Newtonsoft.Json.JsonConvert.DeserializeObject(Of location_tools.postcodes_io_validator)(make_get_request(URL))
                If validator.status = 200 And validator.result = True Then
                    bln_valid_postcode = True
                Else
                    bln_valid_postcode = False
                End If
            Catch ex As Exception
                bln_valid_postcode = False
            End Try
        End If

        Return bln_valid_postcode
    End Function
    ''' <summary>
    ''' Returns latitude then longitude as strings. country only sets Google's region hint:
    ''' "Northern Ireland" and "Isle Of Man" become "UK", "Eire" becomes "IRE", and any unlisted
    ''' value such as "Wales" leaves the hint empty. An exception reaching this Catch appends its
    ''' message to the list held, so only a count of two means coordinates.
    ''' </summary>
    Public Shared Function get_lat_lng_by_postcode(postcode As String, country As String) As List(Of String)
        Dim bounding_country As String = String.Empty

        Select Case country
            Case "UK", "Northern Ireland", "Isle Of Man"
                bounding_country = "UK"
            Case "Scotland"
                bounding_country = "Scotland"
            Case "Eire", "Southern Ireland"
                bounding_country = "IRE"
        End Select

        Dim lat_lng As New List(Of String)
        Try
            lat_lng = postcodes_io_get_lat_lng_by_postcode(postcode)

            ' Two entries means postcodes.io found the postcode. Any other count, usually zero,
            ' sends the lookup to Google.
            If lat_lng.Count = 2 Then
            Else
                lat_lng = google_get_lat_lng_by_postcode(postcode, bounding_country)
            End If
        Catch ex As Exception
            lat_lng.Add(ex.Message.ToString)
        End Try

        Return lat_lng
    End Function
    ''' <summary>
    ''' Gives an empty list on a non-200 status, a missing result or any error, and the caller
    ''' treats that as the cue to try Google. The Single values become strings through VB's implicit
    ''' conversion, which formats with the current culture.
    ''' </summary>
    Public Shared Function postcodes_io_get_lat_lng_by_postcode(postcode As String) As List(Of String)
        Dim lat_lng As New List(Of String)

        Dim country As String = String.Empty
        Dim URL As String = String.Format("{1}/postcodes/{0}", postcode, ConfigurationManager.AppSettings("postcodesio:Url"))

        Try
            Dim res As location_tools.postcodes_io_result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of location_tools.postcodes_io_result)(make_get_request(URL))
            If res.status = 200 Then
                With res
                    If Not IsNothing(.result.latitude) And Not IsNothing(.result.longitude) Then
                        lat_lng.Add(.result.latitude)
                        lat_lng.Add(.result.longitude)
                    End If
                End With
            End If
        Catch ex As Exception
        End Try

        Return lat_lng
    End Function
    ''' <summary>
    ''' Geocodes the text "postcode,country" and returns latitude then longitude, or an empty list
    ''' unless the status is OK. UrlEncode goes through the current request's HttpContext, so
    ''' without a request the outer Catch returns the empty list.
    ''' </summary>
    Public Shared Function google_get_lat_lng_by_postcode(postcode As String, country As String) As List(Of String)
        Dim lat_lng As New List(Of String)

        Try
            Dim response As New XmlDocument
            Dim URLPostCode As String = System.Web.HttpContext.Current.Server.UrlEncode(postcode & "," & country)
            response = get_google_api_response(ConfigurationManager.AppSettings("google:GeocodeXmlUrl") & "?address=" & URLPostCode & "&key=YOUR_GOOGLE_API_KEY")

            Dim statusNode As XmlNodeList = response.DocumentElement.SelectNodes("/GeocodeResponse")

            Dim bln_valid_response As String = String.Empty
            ' GeocodeResponse can only match the root, so this reads at most one status. A
            ' different root leaves the status empty, and the result is an empty list.
            For Each node As XmlNode In statusNode
                ' see if the status of the API call is OK:
                bln_valid_response = node.SelectSingleNode("status").InnerText
            Next

            If bln_valid_response <> "ZERO_RESULTS" Then

                If bln_valid_response = "OK" Then
                    ' get latitude and longitude from response:
                    Try
                        Dim locationNodes As XmlNodeList = response.DocumentElement.SelectNodes("/GeocodeResponse/result/geometry/location")

                        Dim latitude As Decimal? = Nothing
                        Dim longitude As Decimal? = Nothing
                        ' When several results come back, each pass overwrites the previous one,
                        ' so the last result's location wins.
                        For Each node As XmlNode In locationNodes
                            ' The text is read as an XML decimal, whatever the server culture. A
                            ' non-numeric value throws and lands in the inner Catch.
                            latitude = XmlConvert.ToDecimal(node.SelectSingleNode("lat").InnerText.Trim)
                            longitude = XmlConvert.ToDecimal(node.SelectSingleNode("lng").InnerText.Trim)
                        Next
                        If Not IsNothing(latitude) And Not IsNothing(longitude) Then
                            lat_lng.Add(latitude.Value)
                            lat_lng.Add(longitude.Value)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try
        Return lat_lng
    End Function
    ''' <summary>
    ''' Fetches URL with a 10-second timeout and returns the body. Errors come back as text
    ''' beginning "An error occurred: " instead of as an exception, and a non-200 success status
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function make_get_request(URL As String) As String
        Dim responseString As String = ""

        Try
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
            req.Timeout = 10000
            req.Method = "GET"

            Using response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)

            If response.StatusCode = HttpStatusCode.OK Then
                Dim responseStream As New StreamReader(response.GetResponseStream())
                responseString = responseStream.ReadToEnd()
            End If
            End Using
        Catch ex As Exception
            responseString = "An error occurred: " & ex.Message.ToString
        End Try

        Return responseString

    End Function
    ''' <summary>
    ''' XmlDocument.Load fetches and parses the URL itself, so network and parse errors reach the
    ''' caller.
    ''' </summary>
    Public Shared Function get_google_api_response(api_target As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(api_target)
        Return doc
    End Function
End Class
