' Shows a row of tabs, one per type name in tab_item_list, and below them the edit form of the
' selected tab, loaded as a user control whose path comes from an instance of that tab's type. All
' settings live in ViewState, so they survive postbacks. Each Load and each tab click runs the
' same chain: default the position, rebuild the tab list, then replace the form in the placeholder
' and pass it the record id, lock timestamp and save mode by reflection. A lock timestamp raised
' through events_controller reaches this control only while it is subscribed, from Init to Unload.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.Security.Permissions
Public Class form_tabs_v1
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Holds type names that Type.GetType must resolve; it must be set before Load, since
    ''' construct_tabs loops over it and a Nothing list throws there.
    ''' </summary>
    Public Property tab_item_list As List(Of String)
        Get
            If ViewState("tab_item_list") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("tab_item_list"), List(Of String))
            End If
        End Get
        Set(value As List(Of String))
            ViewState("tab_item_list") = value
        End Set
    End Property
    ''' <summary>
    ''' Zero-based index of the selected tab, kept as a String and compared with Integer counters by
    ''' implicit conversion, so "2" marks the third tab.
    ''' </summary>
    Public Property active_tab_position As String
        Get
            Return ViewState("active_tab_position")
        End Get
        Set(value As String)
            ViewState("active_tab_position") = value
        End Set
    End Property

    ''' <summary>
    ''' While this is 0, its default, create_controls loads no form.
    ''' </summary>
    Public Property current_parent_id() As Integer
        Get
            If ViewState("current_parent_id") Is Nothing Then
                Return 0
            Else
                Return DirectCast(ViewState("current_parent_id"), Integer)
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("current_parent_id") = value
        End Set
    End Property
    Public Property current_locked_timestamp() As String
        Get
            If ViewState("current_locked_timestamp") Is Nothing Then
                Return ""
            Else
                Return DirectCast(ViewState("current_locked_timestamp"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("current_locked_timestamp") = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when never set, so forms load unless the host turns this off.
    ''' </summary>
    Public Property control_active() As Boolean
        Get
            If ViewState("control_active") Is Nothing Then
                Return True
            Else
                Return DirectCast(ViewState("control_active"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("control_active") = value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to the loaded form's save_mode; 0 when never set.
    ''' </summary>
    Public Property current_save_mode() As Integer
        Get
            If ViewState("current_save_mode") Is Nothing Then
                Return 0
            Else
                Return DirectCast(ViewState("current_save_mode"), Integer)
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("current_save_mode") = value
        End Set
    End Property

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Subscribing in Init, before Load, lets timestamps raised during Load and later reach
        ' this control.
        AddHandler events_controller.lock_timestamp_update_event, AddressOf external_lock_timestamp_update_event

    End Sub
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ViewState.Add("active_tab_position", active_tab_position)
        ' The page is written from here on, so the edit form it shows must not renew its lock in
        ' Page_Unload: the new time would miss the page. Only a form left before now does that.
        Context.Items("edit_form_shown") = True
    End Sub
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' Unsubscribing at the end of the request stops the event from reaching this instance once
        ' its page is done.
        RemoveHandler events_controller.lock_timestamp_update_event, AddressOf external_lock_timestamp_update_event
    End Sub
    ''' <summary>
    ''' The form is rebuilt on every load, first visit or postback, because dynamically loaded
    ''' controls are not recreated by the page itself.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Create_ViewState()
        Load_ViewState()
        construct_tabs()
        create_controls()
    End Sub
    ''' <summary>
    ''' Only fills the gap on the first visit; a position restored from ViewState or set by a click
    ''' is kept.
    ''' </summary>
    Protected Sub Create_ViewState()
        If IsNothing(active_tab_position) Then
            active_tab_position = 0
        End If
    End Sub
    Protected Sub Load_ViewState()


        If ViewState("tab_item_list") IsNot Nothing Then
            tab_item_list = DirectCast(ViewState("tab_item_list"), List(Of String))
        End If
        If ViewState("active_tab_position") IsNot Nothing Then
            active_tab_position = DirectCast(ViewState("active_tab_position"), String)
        End If

    End Sub
    Public Sub construct_tabs()

        ' Cleared first, so calls from both Load and a click in one request don't add the tabs
        ' twice.
        bl_tabs.Items.Clear()

        For Each item_name As String In tab_item_list
            ' The instance only supplies list_title, read late bound; target_id stays 0, so the
            ' type needs a public parameterless constructor.
            Dim this_area_instance As Object = GetInstance(item_name)
            Dim new_link As New System.Web.UI.WebControls.ListItem
            new_link.Value = item_name.ToString
            new_link.Text = this_area_instance.list_title
            new_link.Attributes.Add("onclick", "show_element('div_processing_popup');")
            bl_tabs.Items.Add(new_link)
        Next

    End Sub
    Public Sub create_controls()

        If current_parent_id > 0 And control_active Then

            Dim edit_control_path As String
            Dim new_control As UserControl

            Dim lower_counter As Integer = 0
            For Each tli As System.Web.UI.WebControls.ListItem In bl_tabs.Items

                ' With active_tab_position "1", only the second item gets the class "active", and
                ' all others get an empty class.
                If lower_counter = active_tab_position Then
                    tli.Attributes("Class") = "active"
                Else
                    tli.Attributes("Class") = ""
                End If
                lower_counter += 1
            Next

            ' An index past the last tab throws here.
            Dim active_tab_info As String = bl_tabs.Items(CInt(active_tab_position)).Value.ToString

            ' Clearing drops the previously selected tab's form, so the placeholder holds one form
            ' at a time.
            ph_admin_form_control.Controls.Clear()
            edit_control_path = GetInstance(active_tab_info).edit_control
            new_control = Me.LoadControl(edit_control_path)
            ' The ID depends only on the tab's type name, so a form reloaded for the same tab
            ' keeps the same ID across postbacks; the dot of the type name can't stand in the
            ' validators' script names.
            new_control.ID = "edit_" & active_tab_info.Replace(".", "_")
            Dim control_type As Type = new_control.GetType()
            ' item_id, locked_timestamp and save_mode must exist as public settable properties on
            ' every edit control, because GetProperty returns Nothing for a missing one and
            ' SetValue then throws; only delete_permission is optional.
            control_type.GetProperty("item_id").SetValue(new_control, current_parent_id, Nothing)
            control_type.GetProperty("locked_timestamp").SetValue(new_control, current_locked_timestamp, Nothing)

            Dim delete_permission_info As PropertyInfo = control_type.GetProperty("delete_permission")
            If Not IsNothing(delete_permission_info) Then
                delete_permission_info.SetValue(new_control, 1, Nothing)
            End If
            control_type.GetProperty("save_mode").SetValue(new_control, current_save_mode, Nothing)

            ph_admin_form_control.Controls.Add(new_control)
        End If
    End Sub

    Function GetInstance(strFullyQualifiedName As String, Optional target_id As Integer = 0) As Object
        ' Type.GetType finds types outside this assembly and mscorlib only by an
        ' assembly-qualified name.
        Dim t As Type = Type.GetType(strFullyQualifiedName)
        Dim value As Object
        If target_id <> 0 Then
            ' A non-zero target_id needs a constructor taking an Integer and a Boolean; calls in
            ' this class never pass one.
            value = Activator.CreateInstance(t, New Object() {target_id, True})
        Else
            value = Activator.CreateInstance(t)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Click fires after Load, which already built the form for the old tab, so the chain runs
    ''' again and the new tab's form replaces it.
    ''' </summary>
    Private Sub bl_tabs_Click(sender As Object, e As BulletedListEventArgs) Handles bl_tabs.Click
        Dim current_item As Integer = e.Index
        ' e.Index is zero-based and is stored in its String form.
        active_tab_position = current_item
        Create_ViewState()
        Load_ViewState()
        construct_tabs()
        create_controls()

    End Sub

    Private Sub external_lock_timestamp_update_event(sender As String, e As EventArgs)
        ' Raises from other requests are ignored; the timestamp is taken only when the raising
        ' code runs under this control's own request context.
        If Context IsNot HttpContext.Current Then Exit Sub
        ' The sender carries the new timestamp itself as a String.
        Dim current_pid As String = sender
        current_locked_timestamp = current_pid
    End Sub

    Private Function getPostBackControlID() As String
        Try
            Dim PostBackControl As Control
            PostBackControl = Nothing

            ' handle the Button control postbacks
            Dim postBackID As String = Page.Request.Params("__EVENTTARGET")
            ' Script postbacks fill __EVENTTARGET, but buttons submit only their name as a form
            ' key, so the other branch searches the keys.
            If postBackID IsNot Nothing AndAlso postBackID <> String.Empty Then
                PostBackControl = Page.FindControl(postBackID)
            Else
                ' handle the Image Button postbacks
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton controls ...
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' For example, the key "img.x" becomes "img" before the lookup.
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        PostBackControl = c
                        Exit For
                    End If
                Next
            End If
            ' When no button is found, PostBackControl stays Nothing and reading its ID throws, so
            ' this and any other failure return "auto".
            Return PostBackControl.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function

End Class
