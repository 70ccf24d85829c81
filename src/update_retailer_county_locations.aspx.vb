''' <summary>
''' Sets coordinates, town and county for retailers in the listed UK and Irish countries. Each
''' retailer must have a postcode and at least one of its three retailer flags set. Coordinates come
''' from location_tools, and town and county come from a postcode_lookup by outcode. Each retailer
''' is handled inside its own Try, so one failure is recorded and the loop goes on.
''' </summary>
Public Class update_retailer_county_locations
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            Me.lit_feedback.Text = String.Empty

        End If

    End Sub

    Private Sub btn_update_Click(sender As Object, e As EventArgs) Handles btn_update.Click

        Me.lit_feedback.Text = String.Empty

        Dim int_total As Integer = 0
        Dim sb_failures As New System.Text.StringBuilder
        Dim r_collection = New retailer_collection
        r_collection.get_all_index_items()

        For Each r As retailer In r_collection

            Try
                ' Or and And here are non-short-circuit operators, so every operand is evaluated.
                ' A retailer with a null postcode therefore throws and is reported as a failure.
                If (r.country = "UK" Or r.country = "Northern Ireland" Or r.country = "Scotland" Or r.country = "Isle Of Man" Or r.country = "Eire" Or r.country = "Southern Ireland") _
                    And r.postcode.Trim.Length <> 0 _
                    And (r.sydavia_retailer = 1 Or r.km_retailer = 1 Or r.oblavik_retailer = 1) Then

                    Dim lat_lng = location_tools.get_lat_lng_by_postcode(r.postcode, r.country)

                    Dim lookup As New postcode_lookup
                    ' The outcode is the text before the first space, e.g. "AB1 2CD" gives "AB1".
                    ' A postcode with no space is used whole.
                    lookup.get_postcode_lookup_by_outcode(r.postcode.Trim.Split(" "c)(0).ToString)

                    With r
                        ' Only a two-element result is taken as latitude then longitude. Any other
                        ' result clears both values.
                        If lat_lng.Count = 2 Then
                            .latitude = CType(lat_lng(0).ToString, Decimal)
                            .longitude = CType(lat_lng(1).ToString, Decimal)
                        Else
                            .latitude = Nothing
                            .longitude = Nothing
                        End If

                        ' An ID of 0 means no lookup row was loaded, so the stored town and county
                        ' are cleared.
                        If lookup.ID <> 0 Then
                            .location_city = lookup.town
                            .location = lookup.county
                        Else
                            .location_city = String.Empty
                            .location = String.Empty
                        End If

                        .Save()

                        int_total += 1
                    End With
                End If
            Catch ex As Exception
                sb_failures.AppendFormat("<br />Postcode '{0}' ({1}): {2}", Server.HtmlEncode(r.postcode), Server.HtmlEncode(r.country), Server.HtmlEncode(ex.Message))
            End Try
        Next


        ' The first number counts saved retailers only. The second is every retailer loaded,
        ' including those the filter skipped.
        Me.lit_feedback.Text = String.Format("{0} of {1} retailers locations updated at {2}", int_total, r_collection.Count, Now.ToString) & sb_failures.ToString

    End Sub

End Class
