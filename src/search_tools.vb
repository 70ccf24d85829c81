' Geocodes text and postcodes by building address queries for the Google Geocoding XML endpoint
' named in app settings, loading each response as an XmlDocument and reading status, country and
' location nodes. Free-text search tries the UK first and falls back to Ireland. Results come back
' as string lists holding either coordinates or an error code and detail. A separate method builds
' a sorted list of country display names from .NET region data.
Imports System.Globalization
Imports System.Web
Imports System.Xml

Public Class search_tools

	Public Property country_names_list As List(Of String)


	''' <summary>
	''' Tries the term with ",UK" and accepts the first result only when status is OK, its type is
	''' not "route" and its country short_name is "GB". Otherwise it retries with ",IRE" and accepts
	''' only "IE". It always returns two items: latitude and longitude, or an error code followed by
	''' a country code or empty text.
	''' </summary>
	Public Shared Function get_google_lat_lng_by_search_term(ByVal search_term As String) As List(Of String)

		Dim lat_long As List(Of String) = New List(Of String)
		Dim cannot_find_with_suffix_uk As Boolean = False

		Try
			Dim target_country_code As String = String.Empty
			Dim google_response_xml As XmlDocument = New XmlDocument()
			Dim url_encoded_search_term As String = HttpContext.Current.Server.UrlEncode(search_term.Trim + ",UK")
			google_response_xml = get_google_api_response(ConfigurationManager.AppSettings("google:GeocodeXmlUrl") + "?address=" + url_encoded_search_term + "&key=YOUR_GOOGLE_API_KEY")

			Dim google_outcome As XmlNodeList = google_response_xml.DocumentElement.SelectNodes("/GeocodeResponse")

			Dim my_status As String = String.Empty
			' Keeps the status of the last GeocodeResponse node. It is empty when none exist,
			' which matches neither branch and ends in the zero-results pair below.
			For Each node As XmlNode In google_outcome
				my_status = node.SelectSingleNode("status").InnerText
			Next

			If my_status = "ZERO_RESULTS" Then
				cannot_find_with_suffix_uk = True
			ElseIf my_status = "OK" Then
				If google_response_xml.SelectSingleNode("/GeocodeResponse/result/type") IsNot Nothing = True AndAlso google_response_xml.SelectSingleNode("/GeocodeResponse/result/type").InnerText = "route" Then
					lat_long.Clear()
					lat_long.Add("ERROR_ZeroResults")
					lat_long.Add(String.Empty)
					cannot_find_with_suffix_uk = True
				Else
					Try
						target_country_code = google_response_xml.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'country']/short_name").InnerText
						If target_country_code = "GB" Then
							Dim google_location_nodes As XmlNodeList = google_response_xml.DocumentElement.SelectNodes("/GeocodeResponse/result/geometry/location")
							Dim target_lat As Nullable(Of Decimal) = Nothing
							Dim target_lng As Nullable(Of Decimal) = Nothing
							' The last location node wins, so with several results the coordinates
							' come from the last one, while the country check read the first.
							For Each node As XmlNode In google_location_nodes
								target_lat = XmlConvert.ToDecimal(node.SelectSingleNode("lat").InnerText.Trim)
								target_lng = XmlConvert.ToDecimal(node.SelectSingleNode("lng").InnerText.Trim)
							Next

							If Not IsNothing(target_lat) And Not IsNothing(target_lng) Then
								lat_long.Clear()
								lat_long.Add(target_lat.Value)
								lat_long.Add(target_lng.Value)
							End If
						Else
							lat_long.Clear()
							lat_long.Add("ERROR_CountryNotCovered")
							lat_long.Add(target_country_code)
							cannot_find_with_suffix_uk = True
						End If
					Catch ex As Exception
						lat_long.Clear()
						lat_long.Add("ERROR_ZeroResults")
						lat_long.Add(String.Empty)
						cannot_find_with_suffix_uk = True
					End Try
				End If
			End If

			' The Ireland retry runs after ZERO_RESULTS, a route result, a non-GB country or a
			' parse failure. If its status is neither OK nor ZERO_RESULTS, the UK error pair
			' stands: for example ERROR_CountryNotCovered with "FR".
			If cannot_find_with_suffix_uk Then
				url_encoded_search_term = HttpContext.Current.Server.UrlEncode(search_term.Trim + ",IRE")
				google_response_xml = get_google_api_response(ConfigurationManager.AppSettings("google:GeocodeXmlUrl") + "?address=" + url_encoded_search_term + "&key=YOUR_GOOGLE_API_KEY")
				google_outcome = google_response_xml.DocumentElement.SelectNodes("/GeocodeResponse")

				my_status = String.Empty
				For Each node As XmlNode In google_outcome
					my_status = node.SelectSingleNode("status").InnerText
				Next

				If my_status = "ZERO_RESULTS" Then
					lat_long.Clear()
					lat_long.Add("ERROR_ZeroResults")
					lat_long.Add(String.Empty)
				ElseIf my_status = "OK" Then
					If google_response_xml.SelectSingleNode("/GeocodeResponse/result/type") IsNot Nothing = True AndAlso google_response_xml.SelectSingleNode("/GeocodeResponse/result/type").InnerText = "route" Then
						lat_long.Clear()
						lat_long.Add("ERROR_ZeroResults")
						lat_long.Add(String.Empty)
						cannot_find_with_suffix_uk = True
					Else
						Try
							target_country_code = String.Empty
							target_country_code = google_response_xml.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'country']/short_name").InnerText
							If target_country_code = "IE" Then
								Dim google_location_nodes As XmlNodeList = google_response_xml.DocumentElement.SelectNodes("/GeocodeResponse/result/geometry/location")
								Dim target_lat As Nullable(Of Decimal) = Nothing
								Dim target_lng As Nullable(Of Decimal) = Nothing
								For Each node As XmlNode In google_location_nodes
									target_lat = XmlConvert.ToDecimal(node.SelectSingleNode("lat").InnerText.Trim)
									target_lng = XmlConvert.ToDecimal(node.SelectSingleNode("lng").InnerText.Trim)
								Next

								If Not IsNothing(target_lat) And Not IsNothing(target_lng) Then
									lat_long.Clear()
									lat_long.Add(target_lat.Value)
									lat_long.Add(target_lng.Value)
								End If
							Else
								lat_long.Clear()
								lat_long.Add("ERROR_CountryNotCovered")
								lat_long.Add(target_country_code)
							End If
						Catch ex As Exception
							lat_long.Clear()
							lat_long.Add("ERROR_ZeroResults")
							lat_long.Add(String.Empty)
						End Try
					End If
				End If
			End If

			' if all else fails we will mark the search term as Zero Results
			If lat_long.Count = 0 Then
				' Reached when the UK status was neither OK nor ZERO_RESULTS, or when a GB result
				' had no location node.
				lat_long.Add("ERROR_ZeroResults")
				lat_long.Add(String.Empty)
			End If

		Catch ex As Exception
			' Any exception, such as a failed load or a missing status node, yields the
			' zero-results pair.
			lat_long.Clear()
			lat_long.Add("ERROR_ZeroResults")
			lat_long.Add(String.Empty)
		End Try

		Return lat_long

	End Function

	''' <summary>
	''' XmlDocument.Load fetches the URL itself. Load and parse errors are not caught here, so they
	''' reach the callers' Try blocks.
	''' </summary>
	Public Shared Function get_google_api_response(ByVal api_target As String) As XmlDocument

		Dim xdoc As New XmlDocument

		xdoc.Load(api_target)

		Return xdoc

	End Function

	''' <summary>
	''' Collects the region display name of each specific culture once, adds five local names
	''' without a duplicate check, and sorts the list with the default string comparer.
	''' </summary>
	Public Sub populate_country_names_list()

		Dim my_region_info As New RegionInfo(New CultureInfo("en-GB", False).LCID)
		Dim country_names As New List(Of String)
		For Each my_culture_info In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
			my_region_info = New RegionInfo(my_culture_info.Name)
			If country_names.Contains(my_region_info.DisplayName.ToString) = False Then
				country_names.Add(my_region_info.DisplayName.ToString)
			End If
		Next

		country_names.Add("England")
		country_names.Add("Scotland")
		country_names.Add("Wales")
		country_names.Add("UK")
		country_names.Add("Eire")
		country_names.Sort()

		country_names_list = New List(Of String)
		country_names_list = country_names

	End Sub

	''' <summary>
	''' Returns latitude, longitude, town and county, or an empty list on ZERO_RESULTS, another
	''' status or any failure. Town and county come from postal_town and
	''' administrative_area_level_2, falling back to locality and administrative_area_level_1. If
	''' the fallback also fails, the outer catch clears everything. With no location node, only the
	''' two name items are returned.
	''' </summary>
	Public Shared Function get_google_lat_lng_city_county_by_postcode_and_country(ByVal postcode As String, ByVal country_code As String) As List(Of String)

		Dim lat_long_city_county As List(Of String) = New List(Of String)


		Try
			Dim google_response_xml As XmlDocument = New XmlDocument()
			' Postcode and country are joined with a comma before encoding: "AB1 2CD" and "GB"
			' become "AB1 2CD,GB".
			Dim url_encoded_search_term As String = HttpContext.Current.Server.UrlEncode(String.Format("{0},{1}", postcode, country_code))
			google_response_xml = get_google_api_response(ConfigurationManager.AppSettings("google:GeocodeXmlUrl") + "?address=" + url_encoded_search_term + "&key=YOUR_GOOGLE_API_KEY")

			Dim google_outcome As XmlNodeList = google_response_xml.DocumentElement.SelectNodes("/GeocodeResponse")

			Dim my_status As String = String.Empty
			For Each node As XmlNode In google_outcome
				my_status = node.SelectSingleNode("status").InnerText
			Next

			If my_status = "ZERO_RESULTS" Then
				' do nothing this is a catch all for hybrid postcodes
			ElseIf my_status = "OK" Then

				Try

					Dim google_location_nodes As XmlNodeList = google_response_xml.DocumentElement.SelectNodes("/GeocodeResponse/result/geometry/location")
					Dim target_lat As Nullable(Of Decimal) = Nothing
					Dim target_lng As Nullable(Of Decimal) = Nothing
					For Each node As XmlNode In google_location_nodes
						target_lat = XmlConvert.ToDecimal(node.SelectSingleNode("lat").InnerText.Trim)
						target_lng = XmlConvert.ToDecimal(node.SelectSingleNode("lng").InnerText.Trim)
					Next

					If Not IsNothing(target_lat) And Not IsNothing(target_lng) Then
						lat_long_city_county.Clear()
						lat_long_city_county.Add(target_lat.Value)
						lat_long_city_county.Add(target_lng.Value)
					End If

					Try
						Dim town_name As String = google_response_xml.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'postal_town']/long_name").InnerText
						Dim county_name As String = google_response_xml.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'administrative_area_level_2']/long_name").InnerText
						lat_long_city_county.Add(town_name)
						lat_long_city_county.Add(county_name)
					Catch ex As Exception
						lat_long_city_county.Add(google_response_xml.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'locality']/long_name").InnerText)
						lat_long_city_county.Add(google_response_xml.SelectSingleNode("/GeocodeResponse/result/address_component[type = 'administrative_area_level_1']/long_name").InnerText)
					End Try

				Catch ex As Exception
					' do not return any lat long 
					lat_long_city_county.Clear()
				End Try

			End If

		Catch ex As Exception
			' do not return any lat long 
			lat_long_city_county.Clear()
		End Try

		Return lat_long_city_county

	End Function

End Class
