''' <summary>
''' Holds one vote record: its ID, pos_id, your_project_id, ip_address and vote_timestamp, with the
''' timestamp kept as a string. The id constructor and get_pos_vote_by_ip_pos_id both fetch a
''' DataTable from databutler and hand it to populate_object. That method copies values only when
''' the table has exactly one row; zero or several rows leave every property unchanged, so ID stays
''' 0 on a new object. A DBNull vote_timestamp becomes an empty string, while the other columns are
''' read without a DBNull check. Save passes the whole object to databutler.save_pos_vote and
''' returns the integer it gives back.
''' </summary>
Public Class pos_vote

#Region "Properties"
    Protected _ID As Integer
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property


    Protected _pos_id As Integer
    Public Property pos_id() As Integer
        Get
            Return Me._pos_id
        End Get
        Set(ByVal Value As Integer)
            Me._pos_id = Value
        End Set
    End Property


    Protected _your_project_id As Integer
    Public Property your_project_id() As Integer
        Get
            Return Me._your_project_id
        End Get
        Set(ByVal Value As Integer)
            Me._your_project_id = Value
        End Set
    End Property


    Protected _ip_address As String
    Public Property ip_address() As String
        Get
            Return Me._ip_address
        End Get
        Set(ByVal Value As String)
            Me._ip_address = Value
        End Set
    End Property


    Protected _vote_timestamp As String
    Public Property vote_timestamp() As String
        Get
            Return Me._vote_timestamp
        End Get
        Set(ByVal Value As String)
            Me._vote_timestamp = Value
        End Set
    End Property
#End Region

#Region "Constructors"

    Public Sub New()
        ' do nothing
    End Sub

    Public Sub New(ByVal pos_vote_id As Integer)
        ' get the datatable from the db
        Dim dt_single_record As DataTable = databutler.get_pos_vote_by_id(pos_vote_id)

        ' populate this object with the values from the db
        populate_object(dt_single_record)
    End Sub
#End Region

#Region "Populate Object"
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then

            With dt_single_record.Rows(0)
                ID = .Item("ID")
                pos_id = .Item("pos_id")
                your_project_id = .Item("your_project_id")
                ip_address = .Item("ip_address")

                If IsDBNull(.Item("vote_timestamp")) Then
                    vote_timestamp = String.Empty
                Else
                    vote_timestamp = .Item("vote_timestamp")
                End If

            End With
        End If
    End Sub

#End Region

#Region "Save (Insert or Update)"
    Public Function Save() As Integer
        Return databutler.save_pos_vote(Me)
    End Function

#End Region

    Public Sub get_pos_vote_by_ip_pos_id(ByVal current_ip_address As String, ByVal current_pos_id As Integer)
        ' get the datatable from the db
        Dim dt_single_record As DataTable = databutler.get_pos_vote_by_ip_pos_id(current_ip_address, current_pos_id)

        ' populate this object with the values from the db
        populate_object(dt_single_record)
    End Sub


End Class
