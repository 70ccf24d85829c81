' Fills a list box from a collection object built by reflection, keeps the built rows as a
' DataTable in view state, and reports the chosen item through events_controller.filter_changed.
' On every load, Create_ViewState builds the table only when view state holds none, and
' Load_ViewState copies the stored values back through the properties. On the first request,
' construct_listbox_content turns the table into list items under a title entry. A selection
' change marks the chosen row with 1 and clears the others before raising the filter change, and
' PreRender writes every property back to view state for the next postback.
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class filter_v1
    Inherits System.Web.UI.UserControl

#Region "properties"

    ''' <summary>
    ''' Each string property below reads and writes view state directly and returns an empty string
    ''' when nothing is stored, so callers never get Nothing.
    ''' </summary>
    Public Property listbox_title() As String
        Set(ByVal Value As String)
            ViewState("listbox_title") = Value
        End Set
        Get
            If ViewState("listbox_title") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("listbox_title"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Used as a type name: GetInstance creates both this type and the type named by this value
    ''' plus "_collection", so it must resolve through Type.GetType.
    ''' </summary>
    Public Property listbox_content_type() As String
        Set(ByVal Value As String)
            ViewState("listbox_content_type") = Value
        End Set
        Get
            If ViewState("listbox_content_type") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("listbox_content_type"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Comma-separated column names; the name at position n is referred to as "item_n" in the text
    ''' format and the sort order.
    ''' </summary>
    Public Property listbox_item_text_values() As String
        Set(ByVal Value As String)
            ViewState("listbox_item_text_values") = Value
        End Set
        Get
            If ViewState("listbox_item_text_values") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("listbox_item_text_values"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Template in which each "item_n" is replaced by the matching column value of a row.
    ''' </summary>
    Public Property listbox_item_text_format() As String
        Set(ByVal Value As String)
            ViewState("listbox_item_text_format") = Value
        End Set
        Get
            If ViewState("listbox_item_text_format") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("listbox_item_text_format"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sort expression written with "item_n" placeholders; an empty or blank value means no ORDER
    ''' BY is added.
    ''' </summary>
    Public Property listbox_item_sort_order() As String
        Set(ByVal Value As String)
            ViewState("listbox_item_sort_order") = Value
        End Set
        Get
            If ViewState("listbox_item_sort_order") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("listbox_item_sort_order"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sent as the second element of the filter criteria when the selection changes.
    ''' </summary>
    Public Property child_filter_column() As String
        Set(ByVal Value As String)
            ViewState("child_filter_column") = Value
        End Set
        Get
            If ViewState("child_filter_column") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("child_filter_column"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Has no default, so it returns Nothing until a table is stored; Create_ViewState uses that as
    ''' its signal to build one.
    ''' </summary>
    Public Property dt_current_listbox_content() As DataTable
        Set(ByVal Value As DataTable)
            ViewState("dt_current_listbox_content") = Value
        End Set
        Get
            Return CType(ViewState("dt_current_listbox_content"), DataTable)
        End Get
    End Property

#End Region

    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        ''persist view state  posted values with each postback
        ViewState.Add("listbox_title", listbox_title)
        ViewState.Add("listbox_content_type", listbox_content_type)
        ViewState.Add("listbox_item_text_values", listbox_item_text_values)
        ViewState.Add("listbox_item_text_format", listbox_item_text_format)
        ViewState.Add("listbox_item_sort_order", listbox_item_sort_order)
        ViewState.Add("child_filter_column", child_filter_column)
        ViewState.Add("dt_current_listbox_content", dt_current_listbox_content)


    End Sub


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Runs before the IsPostBack check, so the table is built on the first request and reused
        ' from view state afterwards.
        Create_ViewState()

        '' load viewstate variables...
        Load_ViewState()


        ' On postbacks the list box keeps its own items, so it is only filled here on the first
        ' request or when construct_listbox_content is called from outside.
        If Not IsPostBack Then

            construct_listbox_content()

        End If

    End Sub

#Region "viewstate procedures"


    Protected Sub Create_ViewState()

        ' Builds the table only once; a table already in view state is never rebuilt.
        If IsNothing(dt_current_listbox_content) Then

            '' ###########################
            '' setup listbox content        
            '' ###########################
            '' create datatable
            '' ###########################

            '' instantiate collection type
            Dim collection_type As Object = GetInstance(listbox_content_type & "_collection", 0)
            ' Names are used exactly as split, so a space after a comma stays part of the column
            ' name.
            Dim collection_type_item_text_values() As String = listbox_item_text_values.Split(",")
            '' sort order
            Dim sort_order As String = listbox_item_sort_order
            ' A nonzero trimmed length converts to True, so a blank sort order leaves sort_order
            ' as it was.
            If listbox_item_sort_order.Trim.Length Then
                Dim sort_order_counter As Integer = 0
                For Each sort_item As String In collection_type_item_text_values
                    ' With text values "surname,forename" and sort order "item_0 DESC, item_1",
                    ' this gives "surname DESC, forename" and then " ORDER BY surname DESC,
                    ' forename".
                    sort_order = sort_order.Replace("item_" & sort_order_counter, sort_item)
                    sort_order_counter += 1
                Next
                sort_order = " ORDER BY " & sort_order
            End If

            '' get items
            Dim _content_type = GetInstance(listbox_content_type, 0)
            ' The result is read below by the column names from the text values and by an "id"
            ' column, so the collection must return both.
            Dim dt_items As DataTable = collection_type.get_all_index_items_dt(sort_order, Nothing, _content_type)

            ' Every list entry is stored as a string id, the formatted text and a 0/1 selected
            ' flag.
            Dim dt_final_output As New DataTable
            dt_final_output.Columns.Add("listbox_item_id", Type.GetType("System.String"))
            dt_final_output.Columns.Add("listbox_item_text", Type.GetType("System.String"))
            dt_final_output.Columns.Add("listbox_item_selected", Type.GetType("System.Int32"))

            '' iterate through result set
            Dim value_cell_content_listbox As New List(Of String)
            Dim unselected_listbox_items As String = String.Empty

            For Each dr As DataRow In dt_items.Rows

                '' process item text format
                Dim listbox_item_text = listbox_item_text_format
                Dim cell_text_counter As Integer = 0

                For Each text_item As String In collection_type_item_text_values
                    ' With format "item_1 item_0" and a row whose surname is "Smith" and forename
                    ' is "Ann", the text becomes "Ann Smith"; values are trimmed first.
                    listbox_item_text = listbox_item_text.Replace("item_" & cell_text_counter, dr(text_item).ToString.Trim)
                    cell_text_counter += 1
                Next


                '' add listbox item
                Dim drRow As DataRow = dt_final_output.NewRow()
                drRow("listbox_item_id") = dr("id").ToString
                drRow("listbox_item_text") = listbox_item_text
                ' Every row starts unselected; only lst_filter_SelectedIndexChanged sets the flag
                ' to 1.
                drRow("listbox_item_selected") = 0

                dt_final_output.Rows.Add(drRow)

            Next

            ' Assigning through the property stores the table in view state, which also stops
            ' later loads from rebuilding it.
            dt_current_listbox_content = dt_final_output


        End If

    End Sub

    ''' <summary>
    ''' loads control viewstate
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Load_ViewState()

        ' Each value is copied back only when present, so missing keys keep the property defaults.
        If Not ViewState("listbox_title") Is Nothing Then
            listbox_title = CType(ViewState("listbox_title"), String)
        End If

        If Not ViewState("listbox_content_type") Is Nothing Then
            listbox_content_type = CType(ViewState("listbox_content_type"), String)
        End If

        If Not ViewState("listbox_item_text_values") Is Nothing Then
            listbox_item_text_values = CType(ViewState("listbox_item_text_values"), String)
        End If

        If Not ViewState("listbox_item_text_format") Is Nothing Then
            listbox_item_text_format = CType(ViewState("listbox_item_text_format"), String)
        End If

        If Not ViewState("child_filter_column") Is Nothing Then
            child_filter_column = CType(ViewState("child_filter_column"), String)
        End If

        If Not ViewState("listbox_item_sort_order") Is Nothing Then
            listbox_item_sort_order = CType(ViewState("listbox_item_sort_order"), String)
        End If

        If Not ViewState("dt_current_listbox_content") Is Nothing Then
            dt_current_listbox_content = CType(ViewState("dt_current_listbox_content"), DataTable)
        End If

    End Sub

#End Region

    Public Sub construct_listbox_content()

        ' Does nothing until a table exists, leaving the list box untouched.
        If Not IsNothing(dt_current_listbox_content) Then


            lst_filter.ClearSelection()
            lst_filter.Items.Clear()

            ' The title entry carries the value "-1", which matches no row id, and starts out
            ' selected.
            Dim li_header As New ListItem
            li_header.Value = "-1"
            li_header.Text = listbox_title
            li_header.Selected = True
            lst_filter.Items.Add(li_header)


            For Each dr As DataRow In dt_current_listbox_content.Rows

                '' add listbox item
                Dim listboxItem As New ListItem()

                listboxItem.Value = CType(dr("listbox_item_id"), String)
                listboxItem.Text = CType(dr("listbox_item_text"), String)

                ' Restores the selection recorded in the table, so a rebuilt list shows the last
                ' chosen item.
                If dr("listbox_item_selected") = 1 Then
                    '' set selected editform
                    listboxItem.Selected = True
                Else
                    listboxItem.Selected = False
                End If

                '' add item
                lst_filter.Items.Add(listboxItem)

            Next

        End If

    End Sub

    ''' <summary>
    ''' handles changed selected index in listbox content
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lst_filter_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lst_filter.SelectedIndexChanged

        '' altar listbox item selection in datatable
        For Each dr As DataRow In dt_current_listbox_content.Rows
            ' Ids are compared with the selected value; choosing the title entry ("-1") matches no
            ' row, so every row is cleared.
            If dr("listbox_item_id") = lst_filter.SelectedValue Then
                dr("listbox_item_selected") = 1
            Else
                If dr("listbox_item_selected") = 1 Then
                    dr("listbox_item_selected") = 0
                End If
            End If
        Next

        '' raise event to refresh results
        Dim filter_criteria() As String = {Me.ID, child_filter_column, lst_filter.SelectedValue.ToString}

        ''refresh result set
        Dim _controller As New events_controller

        ' The criteria array holds this control's ID, the child filter column and the selected
        ' value, in that order.
        _controller.filter_changed(filter_criteria, e)

    End Sub


#Region "functions"
    ''' <summary>
    ''' Returns the first ASCII letter or digit after trimming, such as "b" for "  -#b2", or an
    ''' empty string when there is none; Mid$ positions start at 1.
    ''' </summary>
    Public Function get_first_alphanumeric_char(ByVal OrigString As String) As String

        Dim Ctr As Long
        ' get rid of pesky blanks
        OrigString = Trim$(OrigString)
        For Ctr = 1 To Len(OrigString)
            ' test one character
            ' at a time.
            Dim TestString As String = Mid$(OrigString, Ctr, 1)
            If IsAlphaNumeric(Mid$(OrigString, Ctr, 1)) Then
                ' test returns True so
                ' return result
                get_first_alphanumeric_char = TestString
                Exit Function
            End If
        Next Ctr
        ' no alphanumeric characters found
        get_first_alphanumeric_char = ""

    End Function
    Private Function IsAlphaNumeric(ByVal sChr As String) As Boolean
        ' The Like pattern matches one character in the ranges 0-9, A-Z or a-z, so accented
        ' letters and longer strings give False.
        IsAlphaNumeric = sChr Like "[0-9A-Za-z]"
    End Function


    ''' <summary>
    ''' gets instance of a class in the model from it's type
    ''' </summary>
    ''' <param name="strFullyQualifiedName"></param>
    ''' <param name="target_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInstance(ByVal strFullyQualifiedName As String, ByVal target_id As Integer) As Object
        ' Type.GetType needs a namespace-qualified name, and an assembly-qualified one unless the
        ' type is in the executing assembly or mscorlib.
        Dim t As Type = Type.GetType(strFullyQualifiedName)
        ' A target_id of 0 uses the parameterless constructor; any other value is passed to a
        ' constructor that takes one Integer.
        If Not target_id = 0 Then
            Dim args As Object() = New Object() {target_id}
            Dim instance As Object = Activator.CreateInstance(t, args)
            Return instance
        Else
            Dim instance As Object = Activator.CreateInstance(t)
            Return instance
        End If
    End Function


#End Region


End Class
