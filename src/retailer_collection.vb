' Loads retailer records from the data layer and either turns each row into a retailer object held
' in this typed collection, or returns the rows as DataTables for display. Each loader sub fetches
' a DataTable from databutler and passes it to populate_object. populate_object maps columns onto
' properties, substitutes defaults for nullable columns and adds derived display text. The _dt
' functions skip object mapping; instead they add readable text columns to the returned table,
' using the same rule that 1 means yes. Because populate_object only appends, calling several
' loaders on one instance accumulates their rows.
Imports System.Data
Imports System.Data.SqlClient
<System.Serializable()> _
Public Class retailer_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As retailer)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Returns the retailer at a zero-based position. An index below 0, or at or past Count, throws
    ''' ArgumentOutOfRangeException from the underlying list instead of returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property retailer(ByVal Index As Integer) As retailer
        Get
            Return CType(List.Item(Index), retailer)
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates one retailer per row in the table's row order and appends it after any retailers
    ''' already held; nothing is cleared first. An empty table adds nothing. Every column named
    ''' below must exist in the table, or the DataRow indexer throws for the missing name.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        '---add all the retrieve records to the persistant object
        For Each thisrow As DataRow In dt_all_records.Rows
            Dim new_retailer As New retailer


            With new_retailer
                ' Columns read without an IsDBNull test must never be null. A DBNull in ID,
                ' sydavia_id, active, name, account_number, image_filename, the flag columns,
                ' location, location_city, update_details_status or last_update_type makes the
                ' cast throw and stops the whole load.
                .ID = CType(thisrow("ID"), Integer)
                ' sydavia_id is read as Int64, unlike ID, so values beyond Integer range load
                ' without overflow.
                .sydavia_id = CType(thisrow("sydavia_id"), Int64)
                .active = CType(thisrow("active"), Integer)
                .name = CType(thisrow("name"), String)
                ' Nullable text columns follow one pattern throughout: DBNull becomes an empty
                ' string, so later code can compare against String.Empty without a null test.
                If IsDBNull(thisrow("trading_name")) = True Then
                    .trading_name = ""
                Else
                    .trading_name = CType(thisrow("trading_name"), String)
                End If

                ' screen_name prefers trading_name and falls back to name when trading_name is
                ' empty, which covers both a DBNull column and a stored empty string. Example:
                ' name "X" with trading_name DBNull gives screen_name "X"; with trading_name "Y"
                ' it gives "Y".
                If .trading_name = String.Empty Then
                    .screen_name = CType(thisrow("name"), String)
                Else
                    ' This re-reads the row instead of using .trading_name. Both hold the same
                    ' text here, because a DBNull trading_name always takes the other branch.
                    .screen_name = CType(thisrow("trading_name"), String)
                End If
                .account_number = CType(thisrow("account_number"), Integer)
                .image_filename = CType(thisrow("image_filename"), String)
                If IsDBNull(thisrow("address_1")) = True Then
                    .address_1 = ""
                Else
                    .address_1 = CType(thisrow("address_1"), String)
                End If
                If IsDBNull(thisrow("address_2")) = True Then
                    .address_2 = ""
                Else
                    .address_2 = CType(thisrow("address_2"), String)
                End If
                If IsDBNull(thisrow("address_3")) = True Then
                    .address_3 = ""
                Else
                    .address_3 = CType(thisrow("address_3"), String)
                End If
                If IsDBNull(thisrow("address_4")) = True Then
                    .address_4 = ""
                Else
                    .address_4 = CType(thisrow("address_4"), String)
                End If
                If IsDBNull(thisrow("postcode")) = True Then
                    .postcode = ""
                Else
                    .postcode = CType(thisrow("postcode"), String)
                End If


                If IsDBNull(thisrow("country")) = True Then
                    .country = ""
                Else
                    .country = CType(thisrow("country"), String)
                End If
                If IsDBNull(thisrow("email")) = True Then
                    .email = ""
                Else
                    .email = CType(thisrow("email"), String)
                End If
                If IsDBNull(thisrow("web_address")) = True Then
                    .web_address = ""
                Else
                    .web_address = CType(thisrow("web_address"), String)
                End If
                If IsDBNull(thisrow("telephone")) = True Then
                    .telephone = ""
                Else
                    .telephone = CType(thisrow("telephone"), String)
                End If


                ' A null weekday column becomes an empty string, the same value a stored empty
                ' string gives, so the two cannot be told apart after loading.
                If IsDBNull(thisrow("opening_hours_Mon")) = True Then
                    .opening_hours_Mon = ""
                Else
                    .opening_hours_Mon = CType(thisrow("opening_hours_Mon"), String)
                End If
                If IsDBNull(thisrow("opening_hours_Tue")) = True Then
                    .opening_hours_Tue = ""
                Else
                    .opening_hours_Tue = CType(thisrow("opening_hours_Tue"), String)
                End If
                If IsDBNull(thisrow("opening_hours_Wed")) = True Then
                    .opening_hours_Wed = ""
                Else
                    .opening_hours_Wed = CType(thisrow("opening_hours_Wed"), String)
                End If
                If IsDBNull(thisrow("opening_hours_Thur")) = True Then
                    .opening_hours_Thur = ""
                Else
                    .opening_hours_Thur = CType(thisrow("opening_hours_Thur"), String)
                End If
                If IsDBNull(thisrow("opening_hours_Fri")) = True Then
                    .opening_hours_Fri = ""
                Else
                    .opening_hours_Fri = CType(thisrow("opening_hours_Fri"), String)
                End If
                If IsDBNull(thisrow("opening_hours_Sat")) = True Then
                    .opening_hours_Sat = ""
                Else
                    .opening_hours_Sat = CType(thisrow("opening_hours_Sat"), String)
                End If
                If IsDBNull(thisrow("opening_hours_Sun")) = True Then
                    .opening_hours_Sun = ""
                Else
                    .opening_hours_Sun = CType(thisrow("opening_hours_Sun"), String)
                End If
                'special notes for the table
                If IsDBNull(thisrow("description")) = True Then
                    .description = ""
                Else
                    .description = CType(thisrow("description"), String)
                End If
                ' These flags stay raw integers on the object; of them, only sydavia_premium gets
                ' a text form further down.
                .sydavia_premium = CType(thisrow("sydavia_premium"), Integer)
                .fifty_percent_displays = CType(thisrow("fifty_percent_displays"), Integer)
                .oblavik_retailer = CType(thisrow("oblavik_retailer"), Integer)
                .sydavia_retailer = CType(thisrow("sydavia_retailer"), Integer)
                .km_retailer = CType(thisrow("km_retailer"), Integer)
                ' Unlike the text columns, a null coordinate is assigned Nothing rather than an
                ' empty or zero default, and a present one is converted through Nullable(Of
                ' Decimal).
                If IsDBNull(thisrow("longitude")) = True Then
                    .longitude = Nothing
                Else
                    .longitude = CType(thisrow("longitude"), Nullable(Of Decimal))
                End If
                If IsDBNull(thisrow("latitude")) = True Then
                    .latitude = Nothing
                Else
                    .latitude = CType(thisrow("latitude"), Nullable(Of Decimal))
                End If
                .location = CType(thisrow("location"), String)
                .location_city = CType(thisrow("location_city"), String)
                If IsDBNull(thisrow("cross_system_key")) = True Then
                    .cross_system_key = ""
                Else
                    .cross_system_key = CType(thisrow("cross_system_key"), String)
                End If
                ' Date and timestamp columns are kept as strings on the object. A null becomes
                ' String.Empty, and any other value is converted to text by CType at load time.
                If IsDBNull(thisrow("creation_date")) = True Then
                    .creation_date = String.Empty
                Else
                    .creation_date = CType(thisrow("creation_date"), String)
                End If
                If IsDBNull(thisrow("update_details_timestamp")) = True Then
                    .update_details_timestamp = String.Empty
                Else
                    .update_details_timestamp = CType(thisrow("update_details_timestamp"), String)
                End If
                'update status
                .update_details_status = CType(thisrow("update_details_status"), Integer)
                If IsDBNull(thisrow("last_update_timestamp")) = True Then
                    .last_update_timestamp = String.Empty
                Else
                    .last_update_timestamp = CType(thisrow("last_update_timestamp"), String)
                End If
                'update type
                .last_update_type = CType(thisrow("last_update_type"), Integer)

                If IsDBNull(thisrow("prospective_date")) = True Then
                    .prospective_date = String.Empty
                Else
                    .prospective_date = CType(thisrow("prospective_date"), String)
                End If

                'last and current lock
                If IsDBNull(thisrow("lock_timestamp")) = True Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = CType(thisrow("lock_timestamp"), String)
                End If

                ' A null lock_user_id is stored as 0, so after loading, 0 is what both a null and
                ' a stored 0 look like.
                If IsDBNull(thisrow("lock_user_id")) = True Then
                    .lock_user_id = 0
                Else
                    .lock_user_id = CType(thisrow("lock_user_id"), Integer)
                End If

                ' The derived text tests the raw row value again. Exactly 1 gives "Active"; any
                ' other value, such as 0 or 2, gives "Inactive". The same rule gives "Yes" or "No"
                ' for sydavia_premium below.
                If thisrow("active") = 1 Then
                    .readable_retailer_active = "Active"
                Else
                    .readable_retailer_active = "Inactive"
                End If

                If thisrow("sydavia_premium") = 1 Then
                    .readable_retailer_sydavia_premium = "Yes"
                Else
                    .readable_retailer_sydavia_premium = "No"

                End If

            End With

            ' The retailer is added only after every field is set, so a row whose cast throws
            ' never enters the collection, though retailers from earlier rows stay added.
            Me.Add(new_retailer)
        Next
    End Sub

    ''' <summary>
    ''' Every loader sub has this shape: fetch a table from databutler, then pass it to
    ''' populate_object, which appends to whatever this instance already holds.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim thisdatatable As New DataTable
        thisdatatable = databutler.get_all_index_items_retailer_collection()
        Me.populate_object(thisdatatable)
    End Sub

    ''' <summary>
    ''' The collection's index order follows the returned table's row order, because populate_object
    ''' appends rows in sequence.
    ''' </summary>
    Public Sub get_all_retailers_order_by_id()
        Dim thisdatatable As New DataTable
        thisdatatable = databutler.get_all_retailers_order_by_id()
        Me.populate_object(thisdatatable)
    End Sub

    ''' <summary>
    ''' Returns rows as a DataTable rather than objects. It adds the two text columns, fills them
    ''' with the same rule populate_object uses, then adds an empty distance column. The table must
    ''' contain active and sydavia_premium, or the loop throws.
    ''' </summary>
    Public Function get_all_searchable_retailer_collection_by_website_dt(ByVal sydavia_retailer As Integer, ByVal km_retailer As Integer, ByVal oblavik_retailer As Integer, ByVal target_product_family_id As Integer) As DataTable
        Dim this_datatable As DataTable = databutler.get_all_searchable_retailer_collection_by_website_dt(sydavia_retailer, km_retailer, oblavik_retailer, target_product_family_id)

        ' The text columns must be added before the loop, because assigning to a column name the
        ' table lacks throws.
        this_datatable.Columns.Add(New DataColumn("readable_retailer_active", GetType(String)))
        this_datatable.Columns.Add(New DataColumn("readable_retailer_sydavia_premium", GetType(String)))
        For Each thisrow As DataRow In this_datatable.Rows
            If thisrow("active") = 1 Then
                thisrow("readable_retailer_active") = "Active"
            Else
                thisrow("readable_retailer_active") = "Inactive"
            End If

            If thisrow("sydavia_premium") = 1 Then
                thisrow("readable_retailer_sydavia_premium") = "Yes"
            Else
                thisrow("readable_retailer_sydavia_premium") = "No"

            End If
        Next

        ' distance is added after the loop and never set, so every row holds DBNull there until a
        ' caller stores a Double.
        this_datatable.Columns.Add(New DataColumn("distance", GetType(Double)))
        Return this_datatable
    End Function
    ''' <summary>
    ''' Same steps as the function above, except that no product family is passed to databutler.
    ''' </summary>
    Public Function get_all_searchable_retailer_collection_by_website_any_product_family_dt(ByVal sydavia_retailer As Integer, ByVal km_retailer As Integer, ByVal oblavik_retailer As Integer) As DataTable
        Dim this_datatable As DataTable = databutler.get_all_searchable_retailer_collection_by_website_any_product_family_dt(sydavia_retailer, km_retailer, oblavik_retailer)

        this_datatable.Columns.Add(New DataColumn("readable_retailer_active", GetType(String)))
        this_datatable.Columns.Add(New DataColumn("readable_retailer_sydavia_premium", GetType(String)))
        For Each thisrow As DataRow In this_datatable.Rows
            If thisrow("active") = 1 Then
                thisrow("readable_retailer_active") = "Active"
            Else
                thisrow("readable_retailer_active") = "Inactive"
            End If

            If thisrow("sydavia_premium") = 1 Then
                thisrow("readable_retailer_sydavia_premium") = "Yes"
            Else
                thisrow("readable_retailer_sydavia_premium") = "No"

            End If
        Next

        this_datatable.Columns.Add(New DataColumn("distance", GetType(Double)))
        Return this_datatable
    End Function

    ''' <summary>
    ''' Filters on the oblavik flag alone. The other website flags and product family are not passed
    ''' down.
    ''' </summary>
    Public Function get_all_searchable_retailer_collection_dt(ByVal oblavik_retailer As Integer) As DataTable
        Dim this_datatable As DataTable = databutler.get_all_searchable_retailer_collection_dt(oblavik_retailer)

        this_datatable.Columns.Add(New DataColumn("readable_retailer_active", GetType(String)))
        this_datatable.Columns.Add(New DataColumn("readable_retailer_sydavia_premium", GetType(String)))
        For Each thisrow As DataRow In this_datatable.Rows
            If thisrow("active") = 1 Then
                thisrow("readable_retailer_active") = "Active"
            Else
                thisrow("readable_retailer_active") = "Inactive"
            End If

            If thisrow("sydavia_premium") = 1 Then
                thisrow("readable_retailer_sydavia_premium") = "Yes"
            Else
                thisrow("readable_retailer_sydavia_premium") = "No"

            End If
        Next

        this_datatable.Columns.Add(New DataColumn("distance", GetType(Double)))
        Return this_datatable
    End Function

    ''' <summary>
    ''' The date strings are passed to databutler exactly as given; no parsing or format check
    ''' happens here.
    ''' </summary>
    Public Sub get_prospective_retailers_by_user_asm_within_last_month(ByVal target_asm_number As Integer, ByVal last_month_start_date As String, ByVal last_month_end_date As String)
        Dim thisdatatable As New DataTable
        thisdatatable = databutler.get_prospective_retailers_by_user_asm_within_last_month(target_asm_number, last_month_start_date, last_month_end_date)
        Me.populate_object(thisdatatable)
    End Sub
    ''' <summary>
    ''' Like the other loaders, this appends, so calling it on an instance already filled by another
    ''' loader mixes both result sets.
    ''' </summary>
    Public Sub get_expired_prospective_retailers(ByVal expiry_date As String)
        Dim thisdatatable As New DataTable
        thisdatatable = databutler.get_expired_prospective_retailers(expiry_date)
        Me.populate_object(thisdatatable)
    End Sub

    ''' <summary>
    ''' Builds a list-view table. order_string and dt_list_filters go to databutler unchanged, and
    ''' the two text columns are added and filled. The table is then handed to
    ''' class_tools.set_columns_order with ten column names, and the table it returns replaces
    ''' this_dt.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim this_dt As DataTable = databutler.get_all_index_items_retailer_collection_dt(order_string, dt_list_filters)

        this_dt.Columns.Add(New DataColumn("readable_retailer_active", GetType(String)))
        this_dt.Columns.Add(New DataColumn("readable_retailer_sydavia_premium", GetType(String)))
        For Each thisrow As DataRow In this_dt.Rows
            If thisrow("active") = 1 Then
                thisrow("readable_retailer_active") = "Active"
            Else
                thisrow("readable_retailer_active") = "Inactive"
            End If

            If thisrow("sydavia_premium") = 1 Then
                thisrow("readable_retailer_sydavia_premium") = "Yes"
            Else
                thisrow("readable_retailer_sydavia_premium") = "No"

            End If
        Next

        Dim thetools As class_tools = New class_tools()
        ' Each readable column is listed just before the raw flag it comes from, so the text and
        ' its source value sit next to each other in the given order.
        Dim new_order_array() As String = {"ID", "readable_retailer_active", "active", "name", "account_number", "readable_retailer_sydavia_premium", "sydavia_premium", "cross_system_key", "creation_date", "last_update_timestamp"}
        this_dt = thetools.set_columns_order(this_dt, new_order_array)

        Return this_dt

    End Function
    ''' <summary>
    ''' Passes the databutler table back untouched; unlike the other _dt functions, it adds no text
    ''' columns and no distance column.
    ''' </summary>
    Public Function get_temp_live_retailers_dt() As DataTable
        Return databutler.get_temp_live_retailers_dt()
    End Function

    ''' <summary>
    ''' Every returned row becomes a separate retailer, and an empty result leaves the collection
    ''' unchanged.
    ''' </summary>
    Public Sub get_retailers_by_account_number(ByVal current_account_number As Integer)
        Dim thisdatatable As New DataTable
        thisdatatable = databutler.get_retailers_by_account_number(current_account_number)
        Me.populate_object(thisdatatable)
    End Sub
    ''' <summary>
    ''' The postcode is passed to databutler as given; no trimming or case change is applied here.
    ''' </summary>
    Public Sub get_retailers_by_account_number_and_postcode(ByVal current_account_number As Integer, ByVal current_postcode As String)
        Dim thisdatatable As New DataTable
        thisdatatable = databutler.get_retailers_by_account_number_and_postcode(current_account_number, current_postcode)
        Me.populate_object(thisdatatable)
    End Sub

End Class
