' Holds one feature row with its per-site display flags and loads, saves and audits it through
' databutler. Construction with an id fetches the row and passes it to populate_object, which
' fills the properties only from a single-row table; audit_mode then snapshots those loaded values
' into audit_dataset. feature_name_duplicate_count returns a count from the data layer for a given
' name and existing id, for use before saving.
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
''' <summary>
''' Product feature record, shown per site through display_on_sydavia_site and display_on_oblavik_site.
''' It carries the same lock fields as facebook_post.
''' </summary>
Public Class feature
    '    <> private variables to hold property values
    Protected _ID As Integer
    Protected _active As Integer
    Protected _name As String
    Protected _description As String
    ''' <summary>
    ''' Integer flags copied straight from the database row; populate_object does not check them for
    ''' null.
    ''' </summary>
    Protected _display_on_sydavia_site As Integer
    Protected _display_on_oblavik_site As Integer
    '    </> audit support
    Protected _audit_dataset As DataSet
    Protected _readable_feature_active As String

    Public ReadOnly Property edit_control As String
        Get
            Return "admin_feature_form.ascx"
        End Get
    End Property

    ''' <summary>
    ''' The setter below discards its argument and this field has no other writer, so list_title
    ''' always reads Feature.
    ''' </summary>
    Private _list_title As String = "Feature"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Feature"
        End Set
    End Property
    ''' <summary>
    ''' Text form of the lock time; empty when the stored column is null.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property
    ''' <summary>
    ''' Copied as stored; populate_object does no null check on it, so the column must be non-null.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property

    '    <> Public Read-write properties
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal Value As Integer)
            _active = Value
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
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property
    Public Property readable_feature_active() As String
        Get
            Return _readable_feature_active
        End Get
        Set(ByVal Value As String)
            _readable_feature_active = Value
        End Set
    End Property
    Public Property display_on_sydavia_site() As Integer
        Get
            Return _display_on_sydavia_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_sydavia_site = Value
        End Set
    End Property
    Public Property display_on_oblavik_site() As Integer
        Get
            Return _display_on_oblavik_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_oblavik_site = Value
        End Set
    End Property

    ''' <summary>
    ''' Replaces audit_dataset with a fresh one-row table on each call; it is only built when
    ''' requested, so audit_dataset stays Nothing otherwise.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("Features")
        Dim i_dt As New DataTable("features")
        Dim i_col As DataColumn
        i_col = i_dt.Columns.Add("id", GetType(Integer))
        i_col = i_dt.Columns.Add("active", GetType(Integer))
        i_col = i_dt.Columns.Add("name", GetType(String))
        i_col = i_dt.Columns.Add("description", GetType(String))
        i_col = i_dt.Columns.Add("display_on_sydavia_site", GetType(Integer))
        i_col = i_dt.Columns.Add("display_on_oblavik_site", GetType(Integer))
        i_col = i_dt.Columns.Add("lock_timestamp", GetType(Date))
        i_col = i_dt.Columns.Add("lock_user_id", GetType(Integer))
        Dim i_dr As DataRow
        i_dr = i_dt.NewRow
        ' ID matches the id column through the case-insensitive column-name lookup.
        i_dr.Item("ID") = Me.ID
        i_dr.Item("active") = Me.active
        i_dr.Item("name") = Me.name
        i_dr.Item("description") = Me.description
        i_dr.Item("display_on_sydavia_site") = Me.display_on_sydavia_site
        i_dr.Item("display_on_oblavik_site") = Me.display_on_oblavik_site
        ' The column is typed Date, so text that IsDate rejects, such as the empty string stored
        ' for a null timestamp, is written as DBNull.
        If IsDate(Me.lock_timestamp) Then
            i_dr.Item("lock_timestamp") = Me.lock_timestamp
        Else
            i_dr.Item("lock_timestamp") = DBNull.Value
        End If
        i_dr.Item("lock_user_id") = Me.lock_user_id
        i_dt.Rows.Add(i_dr)
        audit_dataset.Tables.Add(i_dt)
    End Sub
    '    <> Public Sub New()
    Public Sub New()

        'no action required
    End Sub
    ''' <summary>
    ''' If the lookup does not return exactly one row, the fields keep their defaults and an audit
    ''' snapshot records those defaults.
    ''' </summary>
    Public Sub New(ByVal feature_id As Integer, Optional ByVal audit_mode As Boolean = False)
        'populates calling class from dt built using key
        Dim dt As DataTable = databutler.get_feature_by_id(feature_id)
        populate_object(dt)
        If audit_mode = True Then
            Call refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Only lock_timestamp is checked for DBNull; name, description and the display flags are
    ''' assigned directly and must be non-null.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        Dim i_dr As DataRow
        'populates calling class from datarows in submitted datatable
        If dt_single_record.Rows.Count = 1 Then
            i_dr = dt_single_record.Rows(0)
            Me.ID = i_dr.Item("ID")
            Me.active = i_dr.Item("active")
            Me.name = i_dr.Item("name")
            Me.description = i_dr.Item("description")
            Me.display_on_sydavia_site = i_dr.Item("display_on_sydavia_site")
            Me.display_on_oblavik_site = i_dr.Item("display_on_oblavik_site")
            If IsDBNull(i_dr.Item("lock_timestamp")) Then Me.lock_timestamp = "" Else Me.lock_timestamp = i_dr.Item("lock_timestamp")
            Me.lock_user_id = i_dr.Item("lock_user_id")
        End If
    End Sub
    ''' <summary>
    ''' Returns whatever integer save_feature returns; this method does not copy it back into ID.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_feature(Me)
    End Function
    ''' <summary>
    ''' Reads duplicate_count from the first row, so the data layer must return at least one row;
    ''' the value is converted to Integer on return.
    ''' </summary>
    Public Function feature_name_duplicate_count(ByVal feature_name As String, ByVal existing_id As Integer) As Integer
        Dim i_dt As DataTable = databutler.feature_name_duplicate_count(feature_name, existing_id)
        Return i_dt.Rows(0).Item("duplicate_count")
    End Function
End Class
