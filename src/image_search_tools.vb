''' <summary>
''' Loaders append product ids to one shared csv. Only the product_id_csv setter clears it, so
''' several loaders on one instance add up, duplicates included.
''' </summary>
Public Class image_search_tools
    'Class to handle search things, etc (mainly for admin pages)

    Private _product_id_csv As String
    ''' <summary>
    ''' The setter stores its value exactly as given and only the getter trims, so setting "4,9,"
    ''' reads back as "4,9" while the field keeps the comma for the next loader to append after.
    ''' </summary>
    Public Property product_id_csv() As String
        Get
            ' Each loader leaves "id," for every row. Reading drops one trailing comma from the
            ' returned value only, so ids 4 and 9 give "4,9". Nothing or "" comes back
            ' unchanged.
            If Right(_product_id_csv, 1) = "," Then
                Return Left(_product_id_csv, Len(_product_id_csv) - 1)
            End If
            Return _product_id_csv
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing or "" here is the only way to start a fresh id list before running
            ' another loader; otherwise new ids are appended after whatever is already stored.
            _product_id_csv = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last table produced by either image search method or by the setter, and stays
    ''' Nothing until one of them runs.
    ''' </summary>
    Private _dt_image_search_results As DataTable
    ''' <summary>
    ''' Get hands back the stored DataTable itself, so changes a caller makes to its rows are seen
    ''' by every later reader of this property.
    ''' </summary>
    Public Property dt_image_search_results() As DataTable
        Get
            Return _dt_image_search_results
        End Get
        Set(ByVal value As DataTable)
            _dt_image_search_results = value
        End Set
    End Property


    ''' <summary>
    ''' Each row's "id" value is appended as "id," in the order the data layer returns rows; an
    ''' empty table leaves the stored csv unchanged.
    ''' </summary>
    Sub get_all_product_ids()
        Dim products_dt As DataTable

        ' The returned table must have an "id" column, or the loop below throws when it reads
        ' dr("id").
        products_dt = databutler.get_all_product_ids()

        For Each dr As DataRow In products_dt.Rows
            ' This writes the field, not the property, so the trailing comma stays in the stored
            ' value.
            _product_id_csv &= dr("id") & ","
        Next

    End Sub

    ''' <summary>
    ''' Works like get_all_product_ids with a different query. Calling both on one instance gives a
    ''' union in which an id returned by both queries appears twice, for example "4,9,4,".
    ''' </summary>
    Sub get_all_product_ids_excluding_supporting()
        Dim products_dt As DataTable

        products_dt = databutler.get_all_product_ids_excluding_supporting()

        For Each dr As DataRow In products_dt.Rows
            _product_id_csv &= dr("id") & ","
        Next

    End Sub

    ''' <summary>
    ''' finish_id_csv is passed to the data layer unchanged and is not checked here. Results are
    ''' appended, not intersected, so following this with get_product_ids_by_ranges widens the list.
    ''' </summary>
    Sub get_product_ids_by_finishes(ByVal finish_id_csv As String)
        Dim products_dt As DataTable

        products_dt = databutler.get_product_ids_by_finishes(finish_id_csv)

        For Each dr As DataRow In products_dt.Rows
            _product_id_csv &= dr("id") & ","
        Next

    End Sub

    ''' <summary>
    ''' range_id_csv goes to the data layer as given; the string returned by
    ''' get_range_id_csv_by_collection or its variants can be passed here, including "" when no
    ''' collection row was found.
    ''' </summary>
    Sub get_product_ids_by_ranges(ByVal range_id_csv As String)
        Dim products_dt As DataTable

        products_dt = databutler.get_product_ids_by_ranges(range_id_csv)

        For Each dr As DataRow In products_dt.Rows
            _product_id_csv &= dr("id") & ","
        Next

    End Sub

    ''' <summary>
    ''' range_finish_pairs is forwarded untouched, so its format is whatever the data layer expects;
    ''' this method adds only the same append step as the other loaders.
    ''' </summary>
    Sub get_product_ids_by_range_finish_pairs(ByVal range_finish_pairs As String)
        Dim products_dt As DataTable

        products_dt = databutler.get_product_ids_by_range_finish_pairs(range_finish_pairs)

        For Each dr As DataRow In products_dt.Rows
            _product_id_csv &= dr("id") & ","
        Next

    End Sub

    ''' <summary>
    ''' The search uses this parameter, not the product_id_csv property. The results replace any
    ''' earlier dt_image_search_results.
    ''' </summary>
    Sub get_admin_images_by_product_ids(ByVal product_id_csv As String, ByVal publish_filter As Integer)

        ' To search the ids gathered by the loaders, pass the product_id_csv property rather than
        ' the field, so the single trailing comma is already removed.
        Dim dt_image_search As DataTable

        ' publish_filter is forwarded as is, and the admin query is chosen here whatever the
        ' filter value.
        dt_image_search = databutler.get_admin_images_by_product_ids(product_id_csv, publish_filter)

        ' The table reference is replaced, not merged, so two searches in a row keep only the
        ' second result.
        _dt_image_search_results = dt_image_search

    End Sub

    ''' <summary>
    ''' The search uses this parameter, not the product_id_csv property. The results replace any
    ''' earlier dt_image_search_results.
    ''' </summary>
    Sub get_images_by_product_ids(ByVal product_id_csv As String, Optional sydavia_premium As Integer = 0)

        ' When the caller omits sydavia_premium it is 0, and that 0 is forwarded to the data
        ' layer.
        Dim dt_image_search As DataTable

        dt_image_search = databutler.get_images_by_product_ids(product_id_csv, sydavia_premium)

        ' Shares the results property with get_admin_images_by_product_ids, so whichever of the
        ' two ran last decides what dt_image_search_results returns.
        _dt_image_search_results = dt_image_search

    End Sub

    ''' <summary>
    ''' This and the lookups below it only forward to the data layer and return its table; they
    ''' neither read nor change product_id_csv or the search results, so they can run in any order
    ''' relative to the loaders.
    ''' </summary>
    Function get_image_ranges_and_finishes_csvs(ByVal image_id As Integer) As DataTable

        Dim dt_images As DataTable

        dt_images = databutler.get_image_ranges_and_finishes_csvs(image_id)

        Return dt_images

    End Function

    Function get_redundant_image_ranges_and_finishes_csvs(ByVal image_id As Integer) As DataTable

        Dim dt_images As DataTable

        dt_images = databutler.get_redundant_image_ranges_and_finishes_csvs(image_id)

        Return dt_images

    End Function

    ''' <summary>
    ''' Both state arguments default to 0 when omitted and are passed through unchanged with
    ''' image_id.
    ''' </summary>
    Function get_image_ranges_and_finishes(ByVal image_id As Integer,
                                           Optional target_active_state As Integer = 0,
                                           Optional target_public_state As Integer = 0) As DataTable

        Dim dt_images As DataTable

        dt_images = databutler.get_image_ranges_and_finishes(image_id, target_active_state, target_public_state)

        Return dt_images

    End Function

    Function get_products_by_image_id(ByVal image_id As Integer) As DataTable

        Dim dt_products As DataTable

        dt_products = databutler.get_products_by_image_id(image_id)

        Return dt_products

    End Function

    ''' <summary>
    ''' image_id comes first and range_id second, in the same order the data layer call takes them.
    ''' </summary>
    Function get_finishes_by_range_and_image_id(ByVal image_id As Integer, ByVal range_id As Integer) As DataTable

        Dim dt_finishes As DataTable

        dt_finishes = databutler.get_finishes_by_range_and_image_id(image_id, range_id)

        Return dt_finishes

    End Function

    ''' <summary>
    ''' Takes no arguments, so the instance's collected ids are not used; what the result covers is
    ''' decided entirely by the data layer query.
    ''' </summary>
    Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv() As DataTable
        Dim ranges_dt As DataTable

        ranges_dt = databutler.get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv

        Return ranges_dt

    End Function

    Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting() As DataTable
        Dim ranges_dt As DataTable

        ranges_dt = databutler.get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting

        Return ranges_dt

    End Function


    ''' <summary>
    ''' collection_id_csv is forwarded unchanged; the non_discontinued variant that follows takes
    ''' the same argument and differs only in the data layer query it calls.
    ''' </summary>
    Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting_by_collection_id_csv(ByVal collection_id_csv As String) As DataTable
        Dim ranges_dt As DataTable

        ranges_dt = databutler.get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting_by_collection_id_csv(collection_id_csv)

        Return ranges_dt

    End Function

    Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting_by_collection_id_csv_non_discontinued(ByVal collection_id_csv As String) As DataTable
        Dim ranges_dt As DataTable

        ranges_dt = databutler.get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting_by_collection_id_csv_non_discontinued(collection_id_csv)

        Return ranges_dt

    End Function

    Function get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv() As DataTable
        Dim finish_names_dt As DataTable

        finish_names_dt = databutler.get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv

        Return finish_names_dt

    End Function

    Function get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv_excluding_supporting() As DataTable
        Dim finish_names_dt As DataTable

        finish_names_dt = databutler.get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv_excluding_supporting

        Return finish_names_dt

    End Function

    ''' <summary>
    ''' Returns a plain string rather than a table, so callers get one csv value they can pass
    ''' straight on to a range-based lookup.
    ''' </summary>
    Function get_range_id_csv_by_collection(ByVal supporting_photography_collection_id As Integer) As String
        Dim range_id_csv_dt As DataTable

        Dim range_id_csv As String

        range_id_csv_dt = databutler.get_range_id_csv_by_collection(supporting_photography_collection_id)

        ' Starting from "" means a table with no rows returns "" rather than Nothing.
        range_id_csv = ""

        ' Only the first row's range_ids is used. No rows, or a DBNull value, gives "".
        For Each dr As DataRow In range_id_csv_dt.Rows
            range_id_csv = dr("range_ids").ToString()
            ' Leaving after the first row means any further rows never overwrite the value taken
            ' from the first.
            Exit For
        Next

        Return range_id_csv
    End Function

    Function get_range_id_csv_by_collection_non_discontinued(ByVal supporting_photography_collection_id As Integer) As String
        Dim range_id_csv_dt As DataTable

        Dim range_id_csv As String

        range_id_csv_dt = databutler.get_range_id_csv_by_collection_non_discontinued(supporting_photography_collection_id)

        range_id_csv = ""

        ' Same first-row rule as get_range_id_csv_by_collection.
        For Each dr As DataRow In range_id_csv_dt.Rows
            range_id_csv = dr("range_ids").ToString()
            Exit For
        Next

        Return range_id_csv
    End Function

    ''' <summary>
    ''' Takes a csv of collection ids rather than a single id, but the result is still read from the
    ''' first row only.
    ''' </summary>
    Function get_range_id_csv_by_collection_id_csv(ByVal supporting_photography_collection_id_csv As String) As String
        Dim range_id_csv_dt As DataTable

        Dim range_id_csv As String

        range_id_csv_dt = databutler.get_range_id_csv_by_collection_id_csv(supporting_photography_collection_id_csv)

        range_id_csv = ""

        ' Same first-row rule as get_range_id_csv_by_collection.
        For Each dr As DataRow In range_id_csv_dt.Rows
            range_id_csv = dr("range_ids").ToString()
            Exit For
        Next

        Return range_id_csv
    End Function

    Function get_range_id_csv_by_collection_id_csv_non_discontinued(ByVal supporting_photography_collection_id_csv As String) As String
        Dim range_id_csv_dt As DataTable

        Dim range_id_csv As String

        range_id_csv_dt = databutler.get_range_id_csv_by_collection_id_csv_non_discontinued(supporting_photography_collection_id_csv)

        range_id_csv = ""

        ' Same first-row rule as get_range_id_csv_by_collection.
        For Each dr As DataRow In range_id_csv_dt.Rows
            range_id_csv = dr("range_ids").ToString()
            Exit For
        Next

        Return range_id_csv
    End Function


    ''' <summary>
    ''' range_id_csv is forwarded unchanged; an empty string from the get_range_id_csv lookups
    ''' reaches the data layer as "".
    ''' </summary>
    Function get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv_excluding_supporting_range_id_csv(ByVal range_id_csv As String) As DataTable
        Dim finish_names_dt As DataTable

        finish_names_dt = databutler.get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv_excluding_supporting_range_id_csv(range_id_csv)

        Return finish_names_dt

    End Function

End Class
