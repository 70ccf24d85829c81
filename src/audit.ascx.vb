' Records audit entries by listening to four events from events_controller while the control's
' request runs. In one path, prepare_audit_event stores the "before" DataSet and a later
' action_audit_event supplies the "after" DataSet and saves. In the other, audit_item_event
' supplies both at once and saves. clear_audit_event discards both. Keeping ds_original in
' ViewState lets the prepare and action steps fall on different postbacks.
Imports System.Data
Imports System.Web
Imports System.Web.UI

Public Class audit_v1
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Held in ViewState, so the DataSet is serialized into the page and comes back on postback;
    ''' Nothing when never set or after a clear.
    ''' </summary>
    Public Property ds_original As DataSet
        Get
            If ViewState("ds_original") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("ds_original"), DataSet)
            End If
        End Get
        Set(ByVal value As DataSet)
            ViewState("ds_original") = value
        End Set
    End Property
    Public Property ds_new As DataSet
        Get
            If ViewState("ds_new") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("ds_new"), DataSet)
            End If
        End Get
        Set(ByVal value As DataSet)
            ViewState("ds_new") = value
        End Set
    End Property

    ''' <summary>
    ''' Handlers are attached at Init and removed again at Unload, so this instance gets events only
    ''' while its own request is running.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        AddHandler events_controller.prepare_audit_event, AddressOf external_prepare_audit_event
        AddHandler events_controller.action_audit_event, AddressOf external_action_audit_event
        AddHandler events_controller.clear_audit_event, AddressOf external_clear_audit_event
        AddHandler events_controller.audit_item_event, AddressOf external_audit_item_event
    End Sub
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        RemoveHandler events_controller.prepare_audit_event, AddressOf external_prepare_audit_event
        RemoveHandler events_controller.action_audit_event, AddressOf external_action_audit_event
        RemoveHandler events_controller.clear_audit_event, AddressOf external_clear_audit_event
        RemoveHandler events_controller.audit_item_event, AddressOf external_audit_item_event
    End Sub

    Private Sub external_prepare_audit_event(ByVal ds_original_source As DataSet, e As EventArgs)
        ' Returns unless the current HttpContext is this control's own, so a control that belongs
        ' to another request ignores the event.
        If Not Object.ReferenceEquals(Context, HttpContext.Current) Then Return
        ds_original = ds_original_source
    End Sub
    Private Sub external_action_audit_event(ByVal ds_new_source As DataSet, e As EventArgs)
        If Not Object.ReferenceEquals(Context, HttpContext.Current) Then Return
        ds_new = ds_new_source
        ' The stored name is ds_new's DataSetName, falling back to ds_original's, and stays empty
        ' when both are Nothing.
        Dim item_name As String = String.Empty
        If Not IsNothing(ds_new) Then
            item_name = ds_new.DataSetName.ToString
        ElseIf Not IsNothing(ds_original) Then
            item_name = ds_original.DataSetName.ToString
        End If
        ' The user id comes from Session under the key held in Application("user_session_id"); a
        ' missing session value converts to 0.
        Dim audit As New audit(CInt(HttpContext.Current.Session(Application("user_session_id"))), Now.ToString, item_name, ds_original, ds_new)
        audit.Save()
    End Sub
    Private Sub external_clear_audit_event(sender As Object, e As EventArgs)
        If Not Object.ReferenceEquals(Context, HttpContext.Current) Then Return
        ds_original = Nothing
        ds_new = Nothing
    End Sub
    ''' <summary>
    ''' Saves in the same way as the action event, but both DataSets arrive together, so it needs no
    ''' earlier prepare call.
    ''' </summary>
    Private Sub external_audit_item_event(ByVal ds_original_source As DataSet, ByVal ds_new_source As DataSet, e As EventArgs)
        If Not Object.ReferenceEquals(Context, HttpContext.Current) Then Return
        ds_original = ds_original_source
        ds_new = ds_new_source
        Dim item_name As String = String.Empty
        'Get the item_name from the first available DataSet
        If Not IsNothing(ds_new) Then
            item_name = ds_new.DataSetName.ToString
        ElseIf Not IsNothing(ds_original) Then
            item_name = ds_original.DataSetName.ToString
        End If
        Dim audit As New audit(CInt(HttpContext.Current.Session(Application("user_session_id"))), Now.ToString, item_name, ds_original, ds_new)
        audit.Save()
    End Sub

End Class
