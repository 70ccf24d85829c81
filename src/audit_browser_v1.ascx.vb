' Lists stored audit entries that match filters received through events_controller, and shows each
' entry as a before/after comparison. external_filter_changed_event keeps one filter row per
' instructor id in dt_list_filters. Create_ViewState turns the user_id and item_name filters into
' a query and copies the result into a ViewState table. construct_list_content then binds that
' table to gv_audit_contents on every load and page change. Each bound row decompresses its two
' stored DataSets into a two-row nested grid, and gv_data_comparison_RowDataBound colours the
' cells that differ.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data


Public Class audit_browser_v1
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Not kept in ViewState, so it is False at the start of every request. Only the filter event
    ''' sets it, which forces the next Create_ViewState to query again.
    ''' </summary>
    Private apply_new_filter As Boolean

    ''' <summary>
    ''' -1 means no user_id filter is set; Create_ViewState needs a real id before it queries.
    ''' </summary>
    Public Property browse_user_id As Integer
        Get
            If IsNothing(ViewState("browse_user_id")) Then
                Return -1
            Else
                Return CInt(ViewState("browse_user_id"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("browse_user_id") = value
        End Set
    End Property
    Public Property browse_item_name As String
        Get
            If IsNothing(ViewState("browse_item_name")) Then
                Return String.Empty
            Else
                Return ViewState("browse_item_name").ToString
            End If
        End Get
        Set(ByVal value As String)
            ViewState("browse_item_name") = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until a query has run with both filters present. Once set, later loads skip
    ''' the query and just rebind this stored table.
    ''' </summary>
    Public Property dt_current_list_content As DataTable
        Get
            Return ViewState("dt_current_list_content")
        End Get
        Set(ByVal value As DataTable)
            ViewState("dt_current_list_content") = value
        End Set
    End Property
    ''' <summary>
    ''' The getter lazily creates and stores an empty three-column table, so callers can read or add
    ''' rows without a null check. Each row holds one instructor's current filter column and value.
    ''' </summary>
    Public Property dt_list_filters As DataTable
        Get
            If IsNothing(ViewState("dt_list_filters")) Then
                Dim dtFilters As New DataTable
                With dtFilters
                    .Columns.Add("instructor_id", Type.GetType("System.String"))
                    .Columns.Add("filter_column", Type.GetType("System.String"))
                    .Columns.Add("filter_value", Type.GetType("System.String"))
                End With
                Me.dt_list_filters = dtFilters
            End If
            Return ViewState("dt_list_filters")
        End Get
        Set(ByVal value As DataTable)
            ViewState("dt_list_filters") = value
        End Set
    End Property
    ''' <summary>
    ''' Comma-separated ids whose filter changes this control accepts. Any id absent from the list
    ''' is ignored by the filter handler.
    ''' </summary>
    Public Property instructor_ids As String
        Get
            If ViewState("instructor_ids") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("instructor_ids").ToString
            End If
        End Get
        Set(ByVal value As String)
            ViewState("instructor_ids") = value
        End Set
    End Property

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        AddHandler events_controller.filter_changed_event, AddressOf external_filter_changed_event
    End Sub

    ''' <summary>
    ''' Create_ViewState queries only when nothing is stored yet or a new filter is flagged. The
    ''' stored table is then rebound on every request, so the outer and nested grids are rebuilt
    ''' each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Create_ViewState()
        Load_ViewState()
        construct_list_content()
    End Sub
    ''' <summary>
    ''' Writes the current values back so they persist to the next postback. This is also the point
    ''' where the filter table gets created if nothing touched it earlier in the request.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        ViewState.Add("dt_list_filters", dt_list_filters)
        ViewState.Add("instructor_ids", instructor_ids)
        ViewState.Add("browse_user_id", browse_user_id)
        ViewState.Add("browse_item_name", browse_item_name)
    End Sub
    Protected Sub Create_ViewState()
        ' Runs on the first load, or when a filter change set apply_new_filter; otherwise the list
        ' from ViewState is reused.
        If IsNothing(dt_current_list_content) Or apply_new_filter = True Then
            browse_user_id = -1
            browse_item_name = String.Empty
            ' Later rows win for each column. For example, rows (user_id, "7") and (item_name,
            ' "course ") give browse_user_id 7 and browse_item_name "course". A non-numeric
            ' user_id value makes CInt throw.
            For Each r As DataRow In dt_list_filters.Rows
                If r("filter_column") = "user_id" Then
                    browse_user_id = CInt(r("filter_value"))
                End If
                If r("filter_column") = "item_name" Then
                    browse_item_name = r("filter_value").ToString.Trim
                End If
            Next
            ' Both filters must be present before anything is queried. Otherwise only the
            ' empty-content placeholder shows, and any stored list is left as it was.
            If browse_user_id <> -1 And browse_item_name.Trim.Length <> 0 Then
                ph_browser_content.Visible = True
                ph_no_browser_content.Visible = False
                'There is no audit entry for multiple user_id's, or multiple item_name's. So one is always selected, and will always return a limited number of rows.
                Dim order As String = " ORDER BY user_id ASC, item_name ASC, audit_timestamp DESC"
                Dim auditItem As New audit
                Dim auditC As New audit_collection
                ' The order clause and the filter rows go to audit_collection, which returns the
                ' matching index rows.
                Dim dt_select As DataTable = auditC.get_all_index_items_dt(order, dt_list_filters, auditItem)
                ' Copies just these six columns into a fresh typed table that is stored in
                ' ViewState. Each source value must convert to the column's type, e.g.
                ' audit_timestamp to DateTime.
                Dim dtFiltered As New DataTable
                dtFiltered.Columns.Add("id", Type.GetType("System.Int32"))
                dtFiltered.Columns.Add("user_id", Type.GetType("System.Int32"))
                dtFiltered.Columns.Add("audit_timestamp", Type.GetType("System.DateTime"))
                dtFiltered.Columns.Add("item_name", Type.GetType("System.String"))
                dtFiltered.Columns.Add("original_data_byte_array", Type.GetType("System.Byte[]"))
                dtFiltered.Columns.Add("new_data_byte_array", Type.GetType("System.Byte[]"))
                For Each rSelect As DataRow In dt_select.Rows
                    Dim rFiltered As DataRow = dtFiltered.NewRow
                    rFiltered("id") = rSelect("id")
                    rFiltered("user_id") = rSelect("user_id")
                    rFiltered("audit_timestamp") = rSelect("audit_timestamp")
                    rFiltered("item_name") = rSelect("item_name")
                    rFiltered("original_data_byte_array") = rSelect("original_data_byte_array")
                    rFiltered("new_data_byte_array") = rSelect("new_data_byte_array")
                    dtFiltered.Rows.Add(rFiltered)
                Next
                Me.dt_current_list_content = dtFiltered
                ' Clears the flag so a second call within the same request does not query again.
                apply_new_filter = False
            Else
                ph_browser_content.Visible = False
                ph_no_browser_content.Visible = True
            End If
        End If
    End Sub
    Protected Sub Load_ViewState()
        If ViewState("dt_current_list_content") IsNot Nothing Then dt_current_list_content = CType(ViewState("dt_current_list_content"), DataTable)
        If ViewState("instructor_ids") IsNot Nothing Then instructor_ids = CType(ViewState("instructor_ids"), String)
        If ViewState("browse_user_id") IsNot Nothing Then browse_user_id = CType(ViewState("browse_user_id"), Integer)
        If ViewState("browse_item_name") IsNot Nothing Then browse_item_name = CType(ViewState("browse_item_name"), String)
    End Sub

    ''' <summary>
    ''' Binds only when a list exists. It is called on every load, after a page change and after a
    ''' filter change.
    ''' </summary>
    Public Sub construct_list_content()
        If Not IsNothing(dt_current_list_content) Then
            gv_audit_contents.DataSource = dt_current_list_content
            gv_audit_contents.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' For each data row, formats the timestamp and decompresses the original and new blobs. It
    ''' then builds a table with the original as row 0 and the new data as row 1. An empty row takes
    ''' the place of a missing or empty side, so the nested grid always gets two data rows.
    ''' </summary>
    Private Sub gv_audit_contents_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gv_audit_contents.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim dataitem As DataRowView = e.Row.DataItem
            Dim lbl_audit_timestamp As Label = e.Row.FindControl("lbl_audit_timestamp")
            ' Day-first date with a 24-hour clock.
            lbl_audit_timestamp.Text = CType(dataitem.Item("audit_timestamp"), DateTime).ToString("dd/MM/yyyy HH:mm:ss")
            Dim audit As New audit
            Dim ds_original As DataSet = New DataSet
            ' A DBNull blob means that side has no data and becomes Nothing; otherwise
            ' audit.DecompressData rebuilds the DataSet.
            If Not IsDBNull(dataitem.Item("original_data_byte_array")) Then
                Dim data_bytes As Byte() = dataitem.Item("original_data_byte_array")
                ds_original = audit.DecompressData(data_bytes)
            Else
                ds_original = Nothing
            End If

            Dim ds_new As DataSet = New DataSet
            If Not IsDBNull(dataitem.Item("new_data_byte_array")) Then
                Dim data_bytes As Byte() = dataitem.Item("new_data_byte_array")
                ds_new = audit.DecompressData(data_bytes)
            Else
                ds_new = Nothing
            End If

            ' The schema is cloned from the original's first table, or from the new one's if there
            ' is no original. With neither, dtAudit is Nothing and no comparison grid is bound.
            Dim dtAudit As New DataTable
            If Not IsNothing(ds_original) Then
                dtAudit = ds_original.Tables(0).Clone
            ElseIf Not IsNothing(ds_new) Then
                dtAudit = ds_new.Tables(0).Clone
            Else
                dtAudit = Nothing
            End If

            If Not IsNothing(dtAudit) Then
                If Not IsNothing(ds_original) Then
                    ' Only the first row of each side's first table is shown.
                    If ds_original.Tables(0).Rows.Count <> 0 Then
                        Dim rOriginal As DataRow = ds_original.Tables(0).Rows(0)
                        dtAudit.ImportRow(rOriginal)
                    Else
                        Dim rNew As DataRow = dtAudit.NewRow
                        dtAudit.Rows.Add(rNew)
                    End If
                Else
                    Dim rNew As DataRow = dtAudit.NewRow
                    dtAudit.Rows.Add(rNew)
                End If

                If Not IsNothing(ds_new) Then
                    If ds_new.Tables(0).Rows.Count <> 0 Then
                        Dim rNew As DataRow = ds_new.Tables(0).Rows(0)
                        dtAudit.ImportRow(rNew)
                    Else
                        Dim rNew As DataRow = dtAudit.NewRow
                        dtAudit.Rows.Add(rNew)
                    End If
                Else
                    Dim rNew As DataRow = dtAudit.NewRow
                    dtAudit.Rows.Add(rNew)
                End If

                'Remove rowlock columns from data
                Try
                    ' Each Remove sits in its own Try because Remove throws when a column is
                    ' absent. The lock columns are dropped so they are neither shown nor compared.
                    dtAudit.Columns.Remove("lock_timestamp")
                Catch ex As Exception
                End Try
                Try
                    dtAudit.Columns.Remove("lock_user_id")
                Catch ex As Exception
                End Try

                'Find the grid view that will display the comparison
                Dim gv As GridView = DirectCast(e.Row.FindControl("gv_data_comparison"), GridView)
                gv.DataSource = dtAudit
                gv.DataBind()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs for each row of a nested comparison grid. Row 0 is the original and row 1 the new data,
    ''' so only RowIndex 1 is compared, cell by cell, against the row before it. Differing cells on
    ''' the new row turn orange.
    ''' </summary>
    Protected Sub gv_data_comparison_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim RowIndex As Integer = e.Row.DataItemIndex
        Dim gvParent As GridView = CType(sender, GridView)
        Dim gvParentRowCurrent As GridViewRow = e.Row
        If e.Row.RowIndex > 0 Then
            'There are at least two rows
            ' Mono fills GridView.Rows only after binding, so the rows are read from the grid's
            ' table, which holds the header first: the previous data row sits at this RowIndex.
            Dim iColumnCount As Integer = e.Row.Cells.Count
            ' A counts empty cells in the previous (original) row, B in the current (new) row.
            Dim iRowAwithNothing As Integer = 0
            Dim iRowBwithNothing As Integer = 0
            Dim gvParentRowPrevious As GridViewRow = CType(e.Row.Parent, Table).Rows(e.Row.RowIndex)
            'Loop through all the cells of the current and previous row
            For intColumn As Integer = 0 To iColumnCount - 1
                Dim strPrevText As String = gvParentRowPrevious.Cells(intColumn).Text
                Dim strCurText As String = gvParentRowCurrent.Cells(intColumn).Text
                'Change the background color as row different
                If strCurText <> strPrevText Then
                    gvParentRowCurrent.Cells(intColumn).BackColor = Drawing.Color.Orange
                End If
                ' An empty cell renders as "&nbsp;", so both that and blank text count as empty.
                If strPrevText.Trim.Length = 0 Or strPrevText = "&nbsp;" Then
                    iRowAwithNothing = iRowAwithNothing + 1
                End If
                If strCurText.Trim.Length = 0 Or strCurText = "&nbsp;" Then
                    iRowBwithNothing = iRowBwithNothing + 1
                End If
            Next
            ' A fully empty original means the item had no earlier data. For example, 3 empty
            ' cells out of 3 hide the original row and turn the new row green.
            If iRowAwithNothing = iColumnCount Then
                gvParentRowPrevious.Visible = False
                For intColumn As Integer = 0 To iColumnCount - 1
                    gvParentRowCurrent.Cells(intColumn).BackColor = Drawing.Color.LightGreen
                Next
            End If
            ' A fully empty new row means no data after the change, so the new row is hidden and
            ' the original turns pink.
            If iRowBwithNothing = iColumnCount Then
                gvParentRowCurrent.Visible = False
                For intColumn As Integer = 0 To iColumnCount - 1
                    gvParentRowPrevious.Cells(intColumn).BackColor = Drawing.Color.Pink
                Next
            End If
        End If
    End Sub
    Private Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload
        RemoveHandler events_controller.filter_changed_event, AddressOf external_filter_changed_event
    End Sub
    ''' <summary>
    ''' Changes page by rebinding the stored list, without querying again.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gv_audit_contents.PageIndex = e.NewPageIndex
        Me.construct_list_content()
    End Sub
    Private Sub external_filter_changed_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        ' sender carries a string array of instructor id, filter column and filter value. A value
        ' of "-1" removes that instructor's filter.
        Dim oParameterArray() As String = sender
        Dim oInstructorID As String = oParameterArray(0).ToString
        Dim oFilterColumn As String = oParameterArray(1).ToString
        Dim oFilterValue As String = oParameterArray(2).ToString

        'Verify that the filter change applies to this control
        If InStr("," & instructor_ids & ",", "," & oInstructorID & ",") <> 0 Then
            'This filter change is for this control, so proceed
            'Set the flag so that the control refreshes
            apply_new_filter = True

            Dim row_found As Boolean = False
            ' Scans from the end and stops at the first row for this instructor. That row is
            ' removed for "-1" and updated otherwise, which keeps at most one row per instructor.
            For i As Integer = dt_list_filters.Rows.Count - 1 To 0 Step -1
                If dt_list_filters.Rows(i).Item("instructor_id").ToString = oInstructorID Then
                    row_found = True
                    If oFilterValue = "-1" Then
                        dt_list_filters.Rows.Remove(dt_list_filters.Rows(i))
                        Exit For
                    Else
                        dt_list_filters.Rows(i).Item("filter_column") = oFilterColumn
                        dt_list_filters.Rows(i).Item("filter_value") = oFilterValue
                        Exit For
                    End If
                End If
            Next
            ' A "-1" for an instructor with no row needs no action.
            If Not row_found And oFilterValue <> "-1" Then
                'Add a new filter row, as no existing row in the dt_list_filters was found
                Dim newFilterRow As DataRow = dt_list_filters.NewRow
                newFilterRow("instructor_id") = oInstructorID
                newFilterRow("filter_column") = oFilterColumn
                newFilterRow("filter_value") = oFilterValue
                dt_list_filters.Rows.Add(newFilterRow)
            End If

            ' Passes the table through the setter, which stores it in ViewState.
            dt_list_filters = dt_list_filters

            'Make sure that the list content reflects the filters dt. This call populates ViewState("dt_current_list_content")
            Me.Create_ViewState()
            ' The new result may have fewer pages, so paging restarts at the first page.
            gv_audit_contents.PageIndex = 0
            Me.construct_list_content()
        End If
    End Sub

End Class
