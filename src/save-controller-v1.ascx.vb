''' <summary>
''' Decides whether a data set changed between a prepare call and a save call, and reports the
''' outcome to events_controller. The events are raised through the events_controller type itself,
''' so handlers are attached at Init and detached at Unload. Each handler first checks that its
''' control belongs to the current request. The prepare event stores the starting data set, the
''' action event stores the new one, compares the two and replies, and the clear event discards
''' both. Both sets live in ViewState, so the starting snapshot survives until the postback that
''' saves.
''' </summary>
Public Class save_controller_v1
    Inherits System.Web.UI.UserControl

    Public Property ds_original As DataSet
        Get
            If (ViewState("ds_original") Is Nothing) Then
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
            If (ViewState("ds_new") Is Nothing) Then
                Return Nothing
            Else
                Return CType(ViewState("ds_new"), DataSet)
            End If
        End Get
        Set(ByVal value As DataSet)
            ViewState("ds_new") = value
        End Set
    End Property

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        AddHandler events_controller.prepare_save_controller_event, AddressOf external_prepare_save_controller_event
        AddHandler events_controller.action_save_controller_event, AddressOf external_action_save_controller_event
        AddHandler events_controller.clear_save_controller_event, AddressOf external_clear_save_controller_event

    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        ' Detaching at Unload stops the shared events from reaching this control after its request
        ' ends.
        RemoveHandler events_controller.prepare_save_controller_event, AddressOf external_prepare_save_controller_event
        RemoveHandler events_controller.action_save_controller_event, AddressOf external_action_save_controller_event
        RemoveHandler events_controller.clear_save_controller_event, AddressOf external_clear_save_controller_event

    End Sub

    Private Sub external_prepare_save_controller_event(ds_original_source As DataSet, e As EventArgs)
        ' Controls from other requests also receive these events; this check lets only the control
        ' whose Context is the current request react.
        If Context IsNot HttpContext.Current Then Exit Sub

        ds_original = ds_original_source

    End Sub

    Private Sub external_action_save_controller_event(save_silent_mode As Integer, ds_new_source As DataSet, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub

        ds_new = ds_new_source

        Dim change_detected As Boolean = False
        Dim events_controller As events_controller

        ' One side missing counts as a change; both missing counts as none.
        If IsNothing(ds_original) And Not IsNothing(ds_new) Then

            change_detected = True

        ElseIf Not IsNothing(ds_original) And IsNothing(ds_new) Then

            change_detected = True

        ElseIf IsNothing(ds_original) And IsNothing(ds_new) Then

            change_detected = False

        ElseIf ds_original.Tables.Count <> ds_new.Tables.Count Then

            change_detected = True

        Else

            ' Tables are paired by position, and only the first row of each is compared, column by
            ' column, as strings; every table needs at least one row, and each new table needs at
            ' least as many columns as the original.
            For p = 0 To ds_new.Tables.Count - 1

                Dim dt_original As DataTable = ds_original.Tables(p)
                Dim dt_new As DataTable = ds_new.Tables(p)

                For c = 0 To dt_original.Columns.Count - 1

                    ' ToString turns DBNull into an empty string, so a null and an empty text
                    ' compare equal.
                    Dim original_value As String = dt_original.Rows(0).Item(c).ToString
                    Dim new_value As String = dt_new.Rows(0).Item(c).ToString

                    ' Differences only in lock_timestamp or lock_user_id never count, so rows
                    ' differing just in lock_user_id 0 versus 5 report no change.
                    If dt_new.Columns(c).ColumnName <> "lock_timestamp" And dt_new.Columns(c).ColumnName <> "lock_user_id" Then

                        If new_value <> original_value Then

                            change_detected = True
                            Exit For

                        End If

                    End If

                Next

                ' Stops at the first table with a difference; later tables are not checked.
                If change_detected = True Then

                    Exit For

                End If


            Next

        End If

        ' A new events_controller sends the reply, which goes out whether or not anything changed.
        events_controller = New events_controller

        events_controller.save_controller_response(save_silent_mode, change_detected, e)

        If change_detected = True Then

            ' The audit runs only when a change was found.
            events_controller.audit_item(ds_original, ds_new, e)

        End If

    End Sub

    Private Sub external_clear_save_controller_event(sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        ' After clearing, the next comparison starts from nothing unless prepare runs again.
        ds_original = Nothing
        ds_new = Nothing

    End Sub

End Class
