''' <summary>
''' Holds a typed list of user_base objects built from multi-row query results, plus a DataTable
''' variant for index screens. Each loader sub gets a table from databutler and hands it to
''' populate_object. That method creates one user_base per row and appends it without clearing, so
''' repeated loads accumulate. get_all_index_items_dt instead returns the table itself with an added
''' readable active column, after narrowing the query by the user type of the class passed in.
''' </summary>
Public Class user_base_collection
    Inherits CollectionBase

#Region "method overrides"
    Public Sub Add(ByVal NewObj As user_base)

        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Returns the stored item cast to user_base. An index outside 0 to Count-1 throws from the
    ''' underlying list.
    ''' </summary>
    Default Public ReadOnly Property user(ByVal Index As Integer) As user_base
        Get

            Dim ret_val As user_base

            ret_val = CType(List.Item(Index), user_base)

            Return ret_val

        End Get

    End Property

    Sub New()
        'constructor
    End Sub

    ''' <summary>
    ''' Mirrors user_base.populate_object but runs for every row instead of exactly one. It also
    ''' sets readable_user_active, which the single-record loader does not.
    ''' </summary>
    Sub populate_object(dt_all_records As DataTable)

        'loop through datatable
        For Each dr As DataRow In dt_all_records.Rows

            'create cutom object for each datatable row
            Dim obj As New Sydavia.user_base
            With obj
                .ID = dr("ID")
                .user_type = dr("user_type")
                .retailer_id = dr("retailer_id")
                .active = dr("active")
                .first_name = dr("first_name")
                .surname = dr("surname")
                .email = dr("email")
                .password = dr("password")
                .salt = dr("salt")
                .reset_token = dr("reset_token")

                If IsDBNull(dr("reset_request_timestamp")) Then
                    .reset_request_timestamp = String.Empty
                Else
                    .reset_request_timestamp = dr("reset_request_timestamp")
                End If
                .screen_name = dr("first_name") & " " & dr("surname")

                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")

                If IsDBNull(dr("session_id")) Then
                    .session_id = String.Empty
                Else
                    .session_id = dr("session_id")
                End If

                If IsDBNull(dr("login_timestamp")) Then
                    .login_timestamp = String.Empty
                Else
                    .login_timestamp = dr("login_timestamp")
                End If

                .generic_user = dr("generic_user")
                .asm_number = dr("asm_number")
                .retailer_web_report = dr("retailer_web_report")

                If IsDBNull(dr("auto_login_key")) Then
                    .auto_login_key = String.Empty
                Else
                    .auto_login_key = dr("auto_login_key")
                End If

                ' Assigned without a null check, so the query must return a non-null
                ' user_type_name for every row.
                .user_type_name = dr("user_type_name")

                ' Only an active value of 1 reads as Active; 0 or any other value gives Inactive.
                If dr("active") = 1 Then
                    .readable_user_active = "Active"
                Else
                    .readable_user_active = "Inactive"
                End If

            End With
            Me.Add(obj)

        Next

    End Sub

    Sub get_generic_users_by_retailer_id(target_retailer_id As Integer)
        'get all records and populate control
        Dim dt_all_records As New DataTable
        ' Each loader fetches a fresh table and hands it on. The empty DataTable created
        ' beforehand is simply replaced.
        dt_all_records = databutler.get_generic_users_by_retailer_id(target_retailer_id)
        Me.populate_object(dt_all_records)
    End Sub

    Sub get_all_users_by_retailer_id(target_retailer_id As Integer)
        'get all records and populate control
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_users_by_retailer_id(target_retailer_id)
        Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Omitting the argument passes 0 to databutler.
    ''' </summary>
    Sub get_all_asm_users(Optional target_product_family_id As Integer = 0) 'product_family_id recycled as asm_number for asms
        'get all records and populate control
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_asm_users(target_product_family_id)
        Me.populate_object(dt_all_records)
    End Sub

    Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

        'get desired user list for class (asm or administrator etc)
        Dim target_user_type As Integer = 0
        ' target_class is late-bound, so any object with a user_type member supplies the filter.
        ' For an object without one, the call throws, the exception is swallowed, and the filter
        ' stays 0.
        Try
            target_user_type = target_class.user_type
        Catch ex As Exception
            'not required for all classes
        End Try

        'get all user records cested for desired user list for class (asm or administrator etc)
        Dim dt_all_records As DataTable
        dt_all_records = databutler.get_all_index_items_user_collection_dt(order_string, dt_list_filters, target_user_type)

        'add extra columns
        With dt_all_records.Columns
            ' The display column is added first so each row can be given a value in the loop
            ' below.
            .Add(New Data.DataColumn("readable_user_active", GetType(String)))
        End With

        'set extra column values
        For Each dr As DataRow In dt_all_records.Rows
            If dr("active") = 1 Then
                dr("readable_user_active") = "Active"
            Else
                dr("readable_user_active") = "Inactive"
            End If
        Next

        'set column display order and show/hide
        Dim cls As New class_tools
        ' readable_user_active is placed second, right after ID, in the requested column order.
        dt_all_records = cls.set_columns_order(dt_all_records, New String() {"ID", "readable_user_active", "user_type", "retailer_id", "user_type_name", "active", "first_name", "surname", "email", "password", "salt", "reset_token", "reset_request_timestamp", "screen_name", "session_id", "login_timestamp"})

        Return dt_all_records

    End Function

#End Region

End Class
