' Holds one retailer record from the temp_retailers data as settable properties and moves it
' between database rows and the object. Loading goes through databutler by id or by update token.
' The returned DataTable is handed to populate_object, and refresh_audit_dataset can then
' optionally capture a one-row DataSet copy of the values just loaded. NULL columns other than
' retailer_id and name become empty strings on load. add_temp_retailer, update_temp_retailer and
' delete pass the instance, or only its id, to databutler for writing.
Imports System.Web
Imports MySql.Data.MySqlClient

Public Class temp_retailer

    ''' <summary>
    ''' Key sent by delete and written into the snapshot. It stays 0 on a new instance, and also
    ''' when a load finds no single matching row.
    ''' </summary>
    Protected _retailer_id As Integer
    ''' <summary>
    ''' Holds String.Empty, not Nothing, when the loaded column is NULL. It is the value passed to
    ''' databutler by get_temp_retailer_by_update_token.
    ''' </summary>
    Protected _update_token As String
    Protected _name As String
    Protected _trading_name As String
    Protected _address_1 As String
    Protected _address_2 As String
    Protected _address_3 As String
    Protected _address_4 As String
    Protected _postcode As String
    Protected _country As String
    Protected _email As String
    Protected _telephone As String
    ''' <summary>
    ''' One free-text string per weekday. No format is imposed here, and a NULL column loads as an
    ''' empty string.
    ''' </summary>
    Protected _opening_hours_Mon As String
    Protected _opening_hours_Tue As String
    Protected _opening_hours_Wed As String
    Protected _opening_hours_Thur As String
    Protected _opening_hours_Fri As String
    Protected _opening_hours_Sat As String
    Protected _opening_hours_Sun As String
    Protected _description As String
    ''' <summary>
    ''' Nothing until refresh_audit_dataset runs or a caller assigns it. Each refresh assigns a new
    ''' DataSet instead of editing the old one, so a caller still holding the earlier DataSet keeps
    ''' the earlier values.
    ''' </summary>
    Protected _audit_dataset As DataSet

    Public Property retailer_id() As Integer
        Get
            Return _retailer_id
        End Get
        Set(ByVal Value As Integer)
            _retailer_id = Value
        End Set
    End Property

    Public Property update_token() As String
        Get
            Return _update_token
        End Get
        Set(ByVal Value As String)
            _update_token = Value
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property trading_name() As String
        Get
            Return _trading_name
        End Get
        Set(ByVal Value As String)
            _trading_name = Value
        End Set
    End Property

    Public Property address_1() As String
        Get
            Return _address_1
        End Get
        Set(ByVal Value As String)
            _address_1 = Value
        End Set
    End Property

    Public Property address_2() As String
        Get
            Return _address_2
        End Get
        Set(ByVal Value As String)
            _address_2 = Value
        End Set
    End Property

    Public Property address_3() As String
        Get
            Return _address_3
        End Get
        Set(ByVal Value As String)
            _address_3 = Value
        End Set
    End Property

    Public Property address_4() As String
        Get
            Return _address_4
        End Get
        Set(ByVal Value As String)
            _address_4 = Value
        End Set
    End Property

    Public Property postcode() As String
        Get
            Return _postcode
        End Get
        Set(ByVal Value As String)
            _postcode = Value
        End Set
    End Property

    Public Property country() As String
        Get
            Return _country
        End Get
        Set(ByVal Value As String)
            _country = Value
        End Set
    End Property

    Public Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property

    Public Property telephone() As String
        Get
            Return _telephone
        End Get
        Set(ByVal Value As String)
            _telephone = Value
        End Set
    End Property

    Public Property opening_hours_Mon() As String
        Get
            Return _opening_hours_Mon
        End Get
        Set(ByVal Value As String)
            _opening_hours_Mon = Value
        End Set
    End Property

    Public Property opening_hours_Tue() As String
        Get
            Return _opening_hours_Tue
        End Get
        Set(ByVal Value As String)
            _opening_hours_Tue = Value
        End Set
    End Property

    Public Property opening_hours_Wed() As String
        Get
            Return _opening_hours_Wed
        End Get
        Set(ByVal Value As String)
            _opening_hours_Wed = Value
        End Set
    End Property

    Public Property opening_hours_Thur() As String
        Get
            Return _opening_hours_Thur
        End Get
        Set(ByVal Value As String)
            _opening_hours_Thur = Value
        End Set
    End Property

    Public Property opening_hours_Fri() As String
        Get
            Return _opening_hours_Fri
        End Get
        Set(ByVal Value As String)
            _opening_hours_Fri = Value
        End Set
    End Property

    Public Property opening_hours_Sat() As String
        Get
            Return _opening_hours_Sat
        End Get
        Set(ByVal Value As String)
            _opening_hours_Sat = Value
        End Set
    End Property

    Public Property opening_hours_Sun() As String
        Get
            Return _opening_hours_Sun
        End Get
        Set(ByVal Value As String)
            _opening_hours_Sun = Value
        End Set
    End Property

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    ''' <summary>
    ''' Writable so a caller can attach or clear a snapshot directly. Nothing in this class reads it
    ''' back.
    ''' </summary>
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default (0 or Nothing) and makes no database call.
    ''' temp_retailer_collection.populate_object builds its items this way and then sets the
    ''' properties itself.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads by id through databutler. If the returned table does not hold exactly one row,
    ''' populate_object changes nothing, so the instance keeps retailer_id 0 and Nothing strings
    ''' rather than raising an error. With audit_mode the snapshot is taken straight after loading,
    ''' so it holds the stored values before any caller edits them.
    ''' </summary>
    Public Sub New(ByVal retailer_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record = databutler.get_temp_retailer_by_id(retailer_id)
        populate_object(dt_single_record)
        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Fills this existing instance rather than returning a new one. When the token matches no
    ''' single row, every property keeps the value it had before the call, which on a reused
    ''' instance means another record's data. audit_mode works as it does in the constructor.
    ''' </summary>
    Public Sub get_temp_retailer_by_update_token(ByVal update_token As String, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record = databutler.get_temp_retailer_by_update_token(update_token)
        populate_object(dt_single_record)
        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the snapshot from the current property values into a new DataSet named
    ''' "TempRetailer" with one table, "temp_retailers", and replaces any earlier snapshot. Later
    ''' property changes are not reflected until this runs again. An update_token that is Nothing
    ''' is stored as DBNull, as is an empty string.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("TempRetailer")

        Dim dt_temp_retailer As New DataTable("temp_retailers")
        dt_temp_retailer.Columns.Add("retailer_id", GetType(System.Int32))
        dt_temp_retailer.Columns.Add("update_token", GetType(System.String))
        dt_temp_retailer.Columns.Add("name", GetType(System.String))
        dt_temp_retailer.Columns.Add("trading_name", GetType(System.String))
        dt_temp_retailer.Columns.Add("address_1", GetType(System.String))
        dt_temp_retailer.Columns.Add("address_2", GetType(System.String))
        dt_temp_retailer.Columns.Add("address_3", GetType(System.String))
        dt_temp_retailer.Columns.Add("address_4", GetType(System.String))
        dt_temp_retailer.Columns.Add("postcode", GetType(System.String))
        dt_temp_retailer.Columns.Add("country", GetType(System.String))
        dt_temp_retailer.Columns.Add("email", GetType(System.String))
        dt_temp_retailer.Columns.Add("telephone", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Mon", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Tue", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Wed", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Thur", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Fri", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Sat", GetType(System.String))
        dt_temp_retailer.Columns.Add("opening_hours_Sun", GetType(System.String))
        dt_temp_retailer.Columns.Add("description", GetType(System.String))

        ' Builds exactly one row from the current property values. Its column names match the ones
        ' populate_object reads, with retailer_id in an Int32 column and everything else in string
        ' columns.
        Dim dr_temp_retailer As DataRow = dt_temp_retailer.NewRow
        dr_temp_retailer.Item("retailer_id") = retailer_id
        ' A token that is Nothing, blank or whitespace-only is stored as DBNull. This reverses
        ' populate_object mapping DBNull to String.Empty, so a token that was NULL on load is NULL
        ' again in the snapshot.
        If Not String.IsNullOrWhiteSpace(update_token) Then
            dr_temp_retailer.Item("update_token") = update_token
        Else
            dr_temp_retailer.Item("update_token") = DBNull.Value
        End If
        dr_temp_retailer.Item("name") = name
        dr_temp_retailer.Item("trading_name") = trading_name
        dr_temp_retailer.Item("address_1") = address_1
        dr_temp_retailer.Item("address_2") = address_2
        dr_temp_retailer.Item("address_3") = address_3
        dr_temp_retailer.Item("address_4") = address_4
        dr_temp_retailer.Item("postcode") = postcode
        dr_temp_retailer.Item("country") = country
        dr_temp_retailer.Item("email") = email
        dr_temp_retailer.Item("telephone") = telephone
        dr_temp_retailer.Item("opening_hours_Mon") = opening_hours_Mon
        dr_temp_retailer.Item("opening_hours_Tue") = opening_hours_Tue
        dr_temp_retailer.Item("opening_hours_Wed") = opening_hours_Wed
        dr_temp_retailer.Item("opening_hours_Thur") = opening_hours_Thur
        dr_temp_retailer.Item("opening_hours_Fri") = opening_hours_Fri
        dr_temp_retailer.Item("opening_hours_Sat") = opening_hours_Sat
        dr_temp_retailer.Item("opening_hours_Sun") = opening_hours_Sun
        dr_temp_retailer.Item("description") = description
        dt_temp_retailer.Rows.Add(dr_temp_retailer)
        ' The table is attached only after its row is added, so the DataSet ends with a single
        ' table holding a single row.
        audit_dataset.Tables.Add(dt_temp_retailer)
    End Sub

    ''' <summary>
    ''' Takes a table from either loader and acts only when it has exactly one row. Zero rows, or
    ''' two or more, leave every property untouched and raise no error. Every column named below
    ''' must exist in the table, or Item throws an ArgumentException.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then
            Dim dr_one = dt_single_record.Rows(0)

            ' retailer_id and name are assigned without an IsDBNull check. A NULL in either column
            ' therefore fails the implicit conversion with an InvalidCastException, and the fields
            ' already set stay set.
            retailer_id = dr_one.Item("retailer_id")
            ' update_token gets String.Empty and the other columns get "". Both are the same empty
            ' string, so later checks treat them alike.
            If IsDBNull(dr_one.Item("update_token")) = True Then
                update_token = String.Empty
            Else
                update_token = dr_one.Item("update_token")
            End If
            name = dr_one.Item("name")
            If IsDBNull(dr_one.Item("trading_name")) Then
                trading_name = ""
            Else
                trading_name = dr_one.Item("trading_name")
            End If
            If IsDBNull(dr_one.Item("address_1")) Then
                address_1 = ""
            Else
                address_1 = dr_one.Item("address_1")
            End If
            If IsDBNull(dr_one.Item("address_2")) Then
                address_2 = ""
            Else
                address_2 = dr_one.Item("address_2")
            End If
            If IsDBNull(dr_one.Item("address_3")) Then
                address_3 = ""
            Else
                address_3 = dr_one.Item("address_3")
            End If
            If IsDBNull(dr_one.Item("address_4")) Then
                address_4 = ""
            Else
                address_4 = dr_one.Item("address_4")
            End If
            If IsDBNull(dr_one.Item("postcode")) Then
                postcode = ""
            Else
                postcode = dr_one.Item("postcode")
            End If
            If IsDBNull(dr_one.Item("country")) Then
                country = ""
            Else
                country = dr_one.Item("country")
            End If
            If IsDBNull(dr_one.Item("email")) Then
                email = ""
            Else
                email = dr_one.Item("email")
            End If
            If IsDBNull(dr_one.Item("telephone")) Then
                telephone = ""
            Else
                telephone = dr_one.Item("telephone")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Mon")) Then
                opening_hours_Mon = ""
            Else
                opening_hours_Mon = dr_one.Item("opening_hours_Mon")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Tue")) Then
                opening_hours_Tue = ""
            Else
                opening_hours_Tue = dr_one.Item("opening_hours_Tue")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Wed")) Then
                opening_hours_Wed = ""
            Else
                opening_hours_Wed = dr_one.Item("opening_hours_Wed")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Thur")) Then
                opening_hours_Thur = ""
            Else
                opening_hours_Thur = dr_one.Item("opening_hours_Thur")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Fri")) Then
                opening_hours_Fri = ""
            Else
                opening_hours_Fri = dr_one.Item("opening_hours_Fri")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Sat")) Then
                opening_hours_Sat = ""
            Else
                opening_hours_Sat = dr_one.Item("opening_hours_Sat")
            End If
            If IsDBNull(dr_one.Item("opening_hours_Sun")) Then
                opening_hours_Sun = ""
            Else
                opening_hours_Sun = dr_one.Item("opening_hours_Sun")
            End If
            If IsDBNull(dr_one.Item("description")) Then
                description = ""
            Else
                description = dr_one.Item("description")
            End If
        End If

    End Sub

    Public Sub add_temp_retailer()
        ' Writing is handed entirely to databutler. The instance goes as it stands, including any
        ' property edits made since it was loaded.
        databutler.add_temp_retailer(Me)
    End Sub

    Public Sub update_temp_retailer()
        ' Passes the whole instance, so retailer_id must still identify the loaded record when
        ' this is called.
        databutler.update_temp_retailer(Me)
    End Sub

    Public Sub delete()
        ' Only retailer_id is sent; if the load found no row, that value is 0. The object's
        ' properties are not cleared after the call.
        databutler.delete_temp_retailer(retailer_id)
    End Sub

End Class
