' Shared helpers for request handling: deciding whether a visitor IP should be tracked, reading
' the client IP and a download-session cookie from the current HttpContext, and looking up UK
' county and town names through the Maps geocoding XML service. Both geocoding lookups build a
' request URL and fetch it as XML through get_google_api_response. They then read the top-level
' status and pick address components by type with XPath. Nothing is kept between calls, and
' methods that use HttpContext.Current must run inside a web request.
Imports System.Web
Imports System.Xml
Imports MySql.Data.MySqlClient

Public Class tracking_tools

    ''' <summary>
    ''' Returns False only when excluded_ip_addresses holds at least one row whose ip_address equals
    ''' the given string. A connection, query or conversion failure falls into the empty Catch and
    ''' yields True.
    ''' </summary>
    Public Shared Function tack_this_ip(ByVal ip_address As String) As Boolean

        Dim track As Boolean = True
        Try
            Using db_con As MySqlConnection = databutler.OpenDbConnection()
            Dim sql_comm As New MySqlCommand
            sql_comm.Connection = db_con
            With sql_comm
                .Parameters.Add("@ip_address", MySqlDbType.VarChar, 500).Value = ip_address
                .CommandText = "SELECT count(*) AS ip_match_count FROM excluded_ip_addresses WHERE ip_address=@ip_address"
            End With
            Dim ds As New DataSet
            Dim db_adapt As New MySqlDataAdapter
            db_adapt.SelectCommand = sql_comm
            db_adapt.Fill(ds)
            db_con.Close()
            db_con.Dispose()

            ' COUNT(*) always yields one row, so row 0 of the first table exists. The Object value
            ' is compared with 0 through late-bound conversion.
            If ds.Tables(0).Rows(0)("ip_match_count") > 0 Then
                track = False
            End If
            End Using

        Catch ex As Exception
            'Do nothing - we'll just track it instead
        End Try
        Return track

    End Function

    Public Shared Function get_ip_address() As String

        ' A forwarded-for header wins when present. REMOTE_ADDR is read only when that header is
        ' missing or empty, and the chosen value is returned as received, with no splitting.
        Dim ipAddress As String = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")

        If String.IsNullOrEmpty(ipAddress) Then
            ipAddress = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
        End If

        Return ipAddress

    End Function

    ''' <summary>
    ''' Returns an empty string when no county is found. Fetch or XML errors from the first
    ''' get_google_api_response call are not caught here and reach the caller.
    ''' </summary>
    Public Shared Function get_google_county(ByVal search_term As String) As String

        Dim google_county = String.Empty
        Dim error_message As String = String.Empty
        Dim x_doc As New XmlDocument

        'Get the google county
        Dim term_array = search_term.Split(",")
        Dim target_url As String
        ' Example: "51.50,-0.12" splits into two numeric parts and is sent unchanged as latlng.
        ' "Leeds, West Yorkshire" also splits in two but fails IsNumeric, so it is trimmed, given
        ' ",UK", URL-encoded and sent as an address.
        If term_array.Count = 2 AndAlso IsNumeric(term_array(0)) AndAlso IsNumeric(term_array(1)) Then
            'We have latlng
            target_url = "https://maps.googleapis.com/maps/api/geocode/xml?latlng=" _
                     & search_term & "&key=YOUR_GOOGLE_MAPS_API_KEY"
        Else
            Dim encoded_search_term = HttpContext.Current.Server.UrlEncode(search_term.Trim & ",UK")
            target_url = "https://maps.googleapis.com/maps/api/geocode/xml?address=" _
                         & encoded_search_term & "&key=YOUR_GOOGLE_MAPS_API_KEY"
        End If

        ' Reads as (Length = 0) = False, meaning the URL is not blank. Both branches above always
        ' set a URL, so this block always runs.
        If target_url.Trim.Length = 0 = False Then
            x_doc = get_google_api_response(target_url)
            'Get the status
            Dim x_status_node_list As XmlNodeList = x_doc.DocumentElement.SelectNodes("/GeocodeResponse")
            Dim status As String = String.Empty
            For Each x_status_node As XmlNode In x_status_node_list
                status = x_status_node.SelectSingleNode("status").InnerText
            Next
            ' Any status other than OK skips all lookups and returns the empty county.
            If status = "OK" Then
                Try
                    ' SelectSingleNode returns the first matching component in document order
                    ' across all results. When there is none it returns Nothing, and reading
                    ' InnerText then throws, which the Catch absorbs.
                    google_county = x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'administrative_area_level_2']/long_name").InnerText
                Catch ex As Exception
                    'It's most likely a london postcode
                End Try

                'Sometimes the Google county try returns no result.  We will test for this and, if it fails, 
                'try again with the Google postal_town
                If google_county.Trim.Length = 0 Then
                    ' Fallback: take the first postal_town name, geocode it again as an address
                    ' with ",UK", and use the first administrative_area_level_2 from that second
                    ' response. Any failure in this chain, including the second fetch, is
                    ' swallowed, and the county stays empty.
                    Try
                        Dim google_postal_town As String = String.Empty
                        google_postal_town = x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'postal_town']/long_name").InnerText
                        If google_postal_town.Trim.Length = 0 = False Then
                            Dim encoded_postal_town = HttpContext.Current.Server.UrlEncode(google_postal_town & ",UK")
                            target_url = "https://maps.googleapis.com/maps/api/geocode/xml?address=" _
                                         & encoded_postal_town & "&key=YOUR_GOOGLE_MAPS_API_KEY"
                            x_doc = New XmlDocument
                            x_doc = get_google_api_response(target_url)
                            'Get the status
                            x_status_node_list = x_doc.DocumentElement.SelectNodes("/GeocodeResponse")
                            status = String.Empty
                            For Each x_status_node As XmlNode In x_status_node_list
                                status = x_status_node.SelectSingleNode("status").InnerText
                            Next
                            If status = "OK" Then
                                Try
                                    google_county = x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'administrative_area_level_2']/long_name").InnerText
                                Catch ex_2nd_attempt As Exception
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If

        Return google_county

    End Function

    ''' <summary>
    ''' Returns county then postal town, or, when either is missing, the first
    ''' administrative_area_level_1 and locality names, or otherwise an empty list. Every exception,
    ''' fetch errors included, ends in an empty list. The coordinate string goes into the URL
    ''' unencoded, so it must already be in "lat,lng" form.
    ''' </summary>
    Public Shared Function get_google_county_city_by_lat_lng(ByVal latlng_search_term As String) As List(Of String)

        Dim google_county_city_list As New List(Of String)
        Try
            Dim x_doc As New XmlDocument
            Dim target_url As String = "https://maps.googleapis.com/maps/api/geocode/xml?latlng=" _
                                   & latlng_search_term & "&key=YOUR_GOOGLE_MAPS_API_KEY"
            x_doc = get_google_api_response(target_url)
            'Get the status
            Dim x_status_node_list As XmlNodeList = x_doc.DocumentElement.SelectNodes("/GeocodeResponse")
            Dim status As String = String.Empty
            For Each x_status_node As XmlNode In x_status_node_list
                status = x_status_node.SelectSingleNode("status").InnerText
            Next
            If status <> "ZERO_RESULTS" Then
                If status = "OK" Then
                    Try
                        ' If the county is found but the postal town is not, the first Add has
                        ' already run. The Clear in the Catch drops it, so the two pairs are never
                        ' mixed.
                        Try
                            google_county_city_list.Add(x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'administrative_area_level_2']/long_name").InnerText)
                            google_county_city_list.Add(x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'postal_town']/long_name").InnerText)
                        Catch ex As Exception
                            'That failed so try again with an alternative (sometimes, doesn't always, give us a "result" tag)
                            google_county_city_list.Clear()
                            google_county_city_list.Add(x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'administrative_area_level_1']/long_name").InnerText)
                            google_county_city_list.Add(x_doc.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'locality']/long_name").InnerText)
                        End Try
                    Catch ex As Exception
                        ' Reached when the alternative pair is also incomplete, so a one-item list
                        ' is never returned.
                        google_county_city_list.Clear()
                    End Try
                End If
            End If
        Catch ex As Exception
            google_county_city_list.Clear()
        End Try

        Return google_county_city_list

    End Function

    ''' <summary>
    ''' XmlReader.Create with a URL string performs the HTTP fetch itself. Transport and parse
    ''' errors are thrown to the caller.
    ''' </summary>
    Public Shared Function get_google_api_response(ByVal api_target As String) As XmlDocument

        Dim google_x_doc As New XmlDocument
        ' With no resolver and DTD processing prohibited, a response containing a DOCTYPE makes
        ' Load throw an XmlException instead of fetching anything it references.
        google_x_doc.XmlResolver = Nothing
        Dim reader_settings As New XmlReaderSettings
        reader_settings.DtdProcessing = DtdProcessing.Prohibit
        Using x_reader As XmlReader = XmlReader.Create(api_target, reader_settings)
            google_x_doc.Load(x_reader)
        End Using
        Return google_x_doc

    End Function

    ''' <summary>
    ''' Returns the trimmed value of the named request cookie when the browser sent one. Otherwise
    ''' it creates a new GUID string and adds it as a response cookie with no expiry set, so it
    ''' lasts for the browser session. It returns that same value so the current request can use it
    ''' at once.
    ''' </summary>
    Public Shared Function set_get_download_session_cookie(ByVal cookie_name As String) As String

        Dim download_session As String = String.Empty
        If HttpContext.Current.Request.Cookies(cookie_name) Is Nothing Then
            Dim session_guid As String = Guid.NewGuid.ToString.Trim
            Dim listCookie As New HttpCookie(cookie_name)
            listCookie.Value = session_guid
            HttpContext.Current.Response.Cookies.Add(listCookie)
            download_session = session_guid
        Else
            download_session = HttpContext.Current.Request.Cookies(cookie_name).Value().ToString.Trim
        End If
        Return download_session
    End Function
End Class
