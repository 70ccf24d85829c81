''' <summary>
''' Holds one postcode lookup record (ID, postcode_districts, town, county) and can take a snapshot
''' of it for auditing. The id constructor and get_postcode_lookup_by_outcode fetch a DataTable from
''' databutler and pass it to populate_object. That method copies the four columns only when exactly
''' one row comes back and leaves the properties unchanged otherwise. When the constructor's
''' audit_mode is True, refresh_audit_dataset runs after population, so the snapshot reflects the
''' loaded values. Each call to refresh_audit_dataset replaces audit_dataset with a new DataSet
''' holding one postcode_lookup table and one row of the current values; dr("ID") reaches the "id"
''' column because DataTable column lookup ignores case.
''' </summary>
Public Class postcode_lookup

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


    Protected _postcode_districts As String
    Public Property postcode_districts() As String
        Get
            Return Me._postcode_districts
        End Get
        Set(ByVal Value As String)
            Me._postcode_districts = Value
        End Set
    End Property


    Protected _town As String
    Public Property town() As String
        Get
            Return Me._town
        End Get
        Set(ByVal Value As String)
            Me._town = Value
        End Set
    End Property


    Protected _county As String
    Public Property county() As String
        Get
            Return Me._county
        End Get
        Set(ByVal Value As String)
            Me._county = Value
        End Set
    End Property
#End Region


    'audit dataset
    Protected _audit_dataset As DataSet
    Public Property audit_dataset() As DataSet
        Get
            Return Me._audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            Me._audit_dataset = Value
        End Set
    End Property

#Region "Constructors"
    Public Sub New()
        ' do nothing
    End Sub

    Public Sub New(ByVal postcode_lookup_id As Integer, Optional ByVal audit_mode As Boolean = False)
        ' get the datatable from the db
        Dim dt_single_record As DataTable = databutler.get_postcode_lookup_by_id(postcode_lookup_id)


        ' populate this object with the values from the db
        populate_object(dt_single_record)

        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub

#End Region


    Public Sub get_postcode_lookup_by_outcode(ByVal target_outcode As String)
        Dim dt_single_record As DataTable = databutler.get_postcode_lookup_by_outcode(target_outcode)
        populate_object(dt_single_record)
    End Sub


#Region "Audit Dataset"
    Public Sub refresh_audit_dataset()
        ' note: only add properties you want to track in the audit log

        'populate audit_dataset object with latest property values
        audit_dataset = New DataSet("postcodeLookup")
        Dim dt_postcode_lookup As New DataTable("postcode_lookup")
        dt_postcode_lookup.Columns.Add("id", GetType(Integer))
        dt_postcode_lookup.Columns.Add("postcode_districts", GetType(String))
        dt_postcode_lookup.Columns.Add("town", GetType(String))
        dt_postcode_lookup.Columns.Add("county", GetType(String))

        Dim dr As DataRow = dt_postcode_lookup.NewRow()
        dr("ID") = ID
        dr("postcode_districts") = postcode_districts
        dr("town") = town
        dr("county") = county

        dt_postcode_lookup.Rows.Add(dr)
        audit_dataset.Tables.Add(dt_postcode_lookup)
    End Sub
#End Region

#Region "Populate Object"
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then

            With dt_single_record.Rows(0)
                ID = .Item("ID")
                postcode_districts = .Item("postcode_districts")
                town = .Item("town")
                county = .Item("county")

            End With
        End If
    End Sub

#End Region

End Class
