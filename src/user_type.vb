''' <summary>
''' A user type id and its display name, loaded by id or by name.
''' </summary>
Public Class user_type
#Region "properties and methods"

    Dim _ID As Integer
    Dim _type_name As String

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property type_name() As String
        Get
            Return _type_name
        End Get
        Set(value As String)
            _type_name = value
        End Set
    End Property

    Sub New()
        'constructor
    End Sub

    ''' <summary>
    ''' If the id does not match exactly one row, ID stays 0 and type_name stays Nothing.
    ''' </summary>
    Sub New(user_type_id As Integer)
        'constructor - by reference to ID

        'get object from database by id
        Dim my_dt_single_record As DataTable = databutler.get_user_type(user_type_id)

        If my_dt_single_record.Rows.Count = 1 Then
            'get datarow from table
            Dim dr As DataRow
            dr = my_dt_single_record.Rows(0)

            'populate object properties with database values
            With Me
                .ID = dr("ID")
                .type_name = dr("type_name")

            End With
        End If

    End Sub

    ''' <summary>
    ''' When there is not exactly one match, any earlier values are kept, so check ID after calling
    ''' on a fresh object.
    ''' </summary>
    Sub get_user_type_by_name(user_type_name As String)
        'populate user type from name reference

        'get object from database by name
        Dim my_dt_single_record As DataTable = databutler.get_user_type_by_name(user_type_name)

        If my_dt_single_record.Rows.Count = 1 Then
            'get datarow from table
            Dim dr As DataRow
            dr = my_dt_single_record.Rows(0)

            'populate object properties with database values
            With Me
                .ID = dr("ID")
                .type_name = dr("type_name")

            End With
        End If

    End Sub

    Sub Save()
        'save user type (add or update automatically determined)

        'save  object in database
        databutler.save_user_type(Me)
    End Sub

    ''' <summary>
    ''' Uses the current ID; with ID 0 the data layer receives 0.
    ''' </summary>
    Sub Delete()

        'mark object inactive in database
        databutler.delete_user_type(Me.ID)

    End Sub

#End Region


End Class
