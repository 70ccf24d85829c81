''' <summary>
''' Supplies the fixed list of item types offered as choices for audit listings, as an id and
''' option_name DataTable.
''' </summary>
Public Class audit_item_collection

    ''' <summary>
    ''' Builds a new 22-row table on every call; the rows come from the code alone, not from any
    ''' stored data.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_audit_item_list As New DataTable()
        ' Both columns are typed String, so each id is a text key and never a number.
        Dim id_column As New DataColumn("id")
        id_column.DataType = System.Type.GetType("System.String")
        dt_audit_item_list.Columns.Add(id_column)

        Dim name_column As New DataColumn("option_name")
        name_column.DataType = System.Type.GetType("System.String")
        dt_audit_item_list.Columns.Add(name_column)


        '----- Associated Ranges
        Dim associated_range_row As DataRow = dt_audit_item_list.NewRow()
        ' Rows are added in the order they will be listed, so a new entry's position depends on
        ' where its block sits in this method.
        associated_range_row("id") = "AssociatedRange"
        associated_range_row("option_name") = "Associated Ranges"
        dt_audit_item_list.Rows.Add(associated_range_row)

        Dim collection_row As DataRow = dt_audit_item_list.NewRow()
        collection_row("id") = "Collection"
        collection_row("option_name") = "Collections"
        dt_audit_item_list.Rows.Add(collection_row)

        Dim facebook_post_row As DataRow = dt_audit_item_list.NewRow()
        facebook_post_row("id") = "FacebookPost"
        facebook_post_row("option_name") = "Facebook Posts"
        dt_audit_item_list.Rows.Add(facebook_post_row)

        Dim features_row As DataRow = dt_audit_item_list.NewRow()
        features_row("id") = "Features"
        features_row("option_name") = "Features"
        dt_audit_item_list.Rows.Add(features_row)

        Dim finish_row As DataRow = dt_audit_item_list.NewRow()
        finish_row("id") = "Finish"
        finish_row("option_name") = "Finishes"
        dt_audit_item_list.Rows.Add(finish_row)


        Dim finish_type_row As DataRow = dt_audit_item_list.NewRow()
        ' An id may contain spaces and differ from its option_name, so match on the id string
        ' exactly as written here, spaces and case included.
        finish_type_row("id") = "Finish Type"
        finish_type_row("option_name") = "Finish Types"
        dt_audit_item_list.Rows.Add(finish_type_row)


        Dim kitchen_of_the_season_row As DataRow = dt_audit_item_list.NewRow()
        kitchen_of_the_season_row("id") = "KitchenOfTheSeason"
        kitchen_of_the_season_row("option_name") = "Kitchens Of The Season"
        dt_audit_item_list.Rows.Add(kitchen_of_the_season_row)


        Dim news_row As DataRow = dt_audit_item_list.NewRow()
        news_row("id") = "News"
        news_row("option_name") = "News"
        dt_audit_item_list.Rows.Add(news_row)


        Dim news_image_row As DataRow = dt_audit_item_list.NewRow()
        news_image_row("id") = "News Images"
        news_image_row("option_name") = "News Images"
        dt_audit_item_list.Rows.Add(news_image_row)


        Dim news_product_row As DataRow = dt_audit_item_list.NewRow()
        ' This id starts with a lowercase letter, unlike the other News entries, so any code
        ' comparing ids exactly must use this spelling.
        news_product_row("id") = "news Product"
        news_product_row("option_name") = "News Products"
        dt_audit_item_list.Rows.Add(news_product_row)


        Dim product_row As DataRow = dt_audit_item_list.NewRow()
        product_row("id") = "Product"
        product_row("option_name") = "Products"
        dt_audit_item_list.Rows.Add(product_row)


        Dim range_row As DataRow = dt_audit_item_list.NewRow()
        range_row("id") = "Range"
        range_row("option_name") = "Ranges"
        dt_audit_item_list.Rows.Add(range_row)


        Dim range_door_row As DataRow = dt_audit_item_list.NewRow()
        range_door_row("id") = "Range Door"
        range_door_row("option_name") = "Range Doors"
        dt_audit_item_list.Rows.Add(range_door_row)


        Dim range_feature_row As DataRow = dt_audit_item_list.NewRow()
        range_feature_row("id") = "Range Feature"
        range_feature_row("option_name") = "Range Features"
        dt_audit_item_list.Rows.Add(range_feature_row)


        Dim range_image_row As DataRow = dt_audit_item_list.NewRow()
        range_image_row("id") = "Range Image"
        range_image_row("option_name") = "Range Images"
        dt_audit_item_list.Rows.Add(range_image_row)


        Dim retailer_row As DataRow = dt_audit_item_list.NewRow()
        retailer_row("id") = "Retailer"
        retailer_row("option_name") = "Retailers"
        dt_audit_item_list.Rows.Add(retailer_row)


        Dim retailer_display_row As DataRow = dt_audit_item_list.NewRow()
        retailer_display_row("id") = "Retailer Display"
        retailer_display_row("option_name") = "Retailer Displays"
        dt_audit_item_list.Rows.Add(retailer_display_row)


        Dim library_permission_row As DataRow = dt_audit_item_list.NewRow()
        ' The id and the displayed name differ here: the id is Library Permission, while users see
        ' Retailer Library Permissions.
        library_permission_row("id") = "Library Permission"
        library_permission_row("option_name") = "Retailer Library Permissions"
        dt_audit_item_list.Rows.Add(library_permission_row)


        Dim user_row As DataRow = dt_audit_item_list.NewRow()
        user_row("id") = "User"
        user_row("option_name") = "Users"
        dt_audit_item_list.Rows.Add(user_row)


        Dim your_kitchen_row As DataRow = dt_audit_item_list.NewRow()
        your_kitchen_row("id") = "YourKitchen"
        your_kitchen_row("option_name") = "Your Kitchens"
        dt_audit_item_list.Rows.Add(your_kitchen_row)


        Dim your_kitchen_image_row As DataRow = dt_audit_item_list.NewRow()
        ' These two ids use the underscore form your_kitchen, while the row above uses
        ' YourKitchen, so each must be matched exactly as written.
        your_kitchen_image_row("id") = "your_kitchen Image"
        your_kitchen_image_row("option_name") = "Your Kitchen Images"
        dt_audit_item_list.Rows.Add(your_kitchen_image_row)


        Dim your_kitchen_product_row As DataRow = dt_audit_item_list.NewRow()
        your_kitchen_product_row("id") = "your_kitchen Product"
        your_kitchen_product_row("option_name") = "Your Kitchen Products"
        dt_audit_item_list.Rows.Add(your_kitchen_product_row)

        ' The caller receives the new table and may change it freely, since it is rebuilt on every
        ' call.
        Return dt_audit_item_list
    End Function
End Class
