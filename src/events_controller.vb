''' <summary>
''' Acts as a process-wide relay: each Shared event has an Overridable method that raises it, so
''' code holding any instance can broadcast to every handler attached through the class name, and no
''' state besides the handler lists is kept. Arguments are forwarded unchanged, whether strings,
''' string lists, DataSets or an integer mode, with no validation or copying. Raising runs handlers
''' synchronously on the caller's thread in attachment order, and an exception in one handler
''' reaches the caller and stops the handlers after it. Because the events are Shared, handlers stay
''' attached, and their targets stay reachable, until removed with RemoveHandler.
''' </summary>
Public Class events_controller
        ''' <summary>
        ''' Each delegate fixes the signature a handler must match; most pass a String or Object as
        ''' sender plus EventArgs, while the audit, save and export delegates replace sender with a
        ''' DataSet, a string list or an array, or add a leading Integer.
        ''' </summary>
        Public Delegate Sub on_action_audit_event(sender As DataSet, e As EventArgs)
        Public Delegate Sub on_action_save_controller_event(save_silent_mode As Integer, ds As DataSet, e As EventArgs)
        Public Delegate Sub on_add_cancel_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_add_save_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_audit_item_event(ds_original As DataSet, ds_new As DataSet, e As EventArgs)
        Public Delegate Sub on_auto_save_event(sender As String, e As EventArgs)
        Public Delegate Sub on_clear_audit_event(sender As Object, e As EventArgs)
        Public Delegate Sub on_clear_save_controller_event(sender As Object, e As EventArgs)
        Public Delegate Sub on_edit_cancel_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_edit_delete_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_edit_delete_denied_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_edit_discontinue_complete_event(sender As String, e As EventArgs)
        Public Delegate Sub on_edit_save_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_edit_save_denied_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_export_data_ready_event(sender As String(), e As EventArgs)
        Public Delegate Sub on_filter_changed_event(sender As Object, e As EventArgs)
        Public Delegate Sub on_lock_timestamp_update_event(sender As String, e As EventArgs)
        Public Delegate Sub on_no_changes_saved_click_event(sender As String, e As EventArgs)
        Public Delegate Sub on_prepare_audit_event(sender As DataSet, e As EventArgs)
        Public Delegate Sub on_prepare_save_controller_event(sender As DataSet, e As EventArgs)
        Public Delegate Sub on_save_controller_response_event(save_silent_mode As Integer, sender As Object, e As EventArgs)
        Public Delegate Sub on_session_terminated_event(sender As String, e As EventArgs)
        Public Delegate Sub on_set_nav_selection_event(sender As String, e As EventArgs)
        Public Delegate Sub on_set_active_admin_nav_item_event(sender As String, e As EventArgs)
        Public Delegate Sub on_set_active_master_page_class_event(sender As String, e As EventArgs)
        Public Delegate Sub on_start_export_data_event(sender As List(Of String), e As EventArgs)

        ''' <summary>
        ''' Shared, so one handler list serves every instance and every caller; subscribe with
        ''' AddHandler events_controller.filter_changed_event rather than through a particular
        ''' instance.
        ''' </summary>
        Public Shared Event filter_changed_event As on_filter_changed_event
        ''' <summary>
        ''' Overridable, so a subclass can change or suppress the broadcast; the shown body only
        ''' raises, and with no handlers attached RaiseEvent does nothing and throws nothing.
        ''' </summary>
        Public Overridable Sub filter_changed(sender As Object, e As EventArgs)
            RaiseEvent filter_changed_event(sender, e)
        End Sub

        Public Shared Event add_save_click_event As on_add_save_click_event
        Public Overridable Sub add_save_click(sender As String, e As EventArgs)
            RaiseEvent add_save_click_event(sender, e)
        End Sub

        Public Shared Event edit_save_click_event As on_edit_save_click_event
        Public Overridable Sub edit_save_click(sender As String, e As EventArgs)
            RaiseEvent edit_save_click_event(sender, e)
        End Sub

        Public Shared Event edit_save_denied_click_event As on_edit_save_denied_click_event
        Public Overridable Sub edit_save_denied_click(sender As String, e As EventArgs)
            RaiseEvent edit_save_denied_click_event(sender, e)
        End Sub

        Public Shared Event edit_cancel_click_event As on_edit_cancel_click_event
        Public Overridable Sub edit_cancel_click(sender As String, e As EventArgs)
            RaiseEvent edit_cancel_click_event(sender, e)
        End Sub

        Public Shared Event add_cancel_click_event As on_add_cancel_click_event
        Public Overridable Sub add_cancel_click(sender As String, e As EventArgs)
            RaiseEvent add_cancel_click_event(sender, e)
        End Sub

        Public Shared Event edit_delete_click_event As on_edit_cancel_click_event
        Public Overridable Sub edit_delete_click(sender As String, e As EventArgs)
            RaiseEvent edit_delete_click_event(sender, e)
        End Sub

        Public Shared Event edit_delete_denied_click_event As on_edit_delete_denied_click_event
        Public Overridable Sub edit_delete_denied_click(sender As String, e As EventArgs)
            RaiseEvent edit_delete_denied_click_event(sender, e)
        End Sub

        Public Shared Event no_changes_saved_click_event As on_no_changes_saved_click_event
        Public Overridable Sub no_changes_saved_click(sender As String, e As EventArgs)
            RaiseEvent no_changes_saved_click_event(sender, e)
        End Sub

        Public Shared Event edit_discontinue_complete_event As on_edit_discontinue_complete_event
        Public Overridable Sub edit_discontinue_complete(sender As String, e As EventArgs)
            RaiseEvent edit_discontinue_complete_event(sender, e)
        End Sub

        Public Shared Event session_terminated_event As on_session_terminated_event
        Public Overridable Sub session_terminated(sender As String, e As EventArgs)
            RaiseEvent session_terminated_event(sender, e)
        End Sub

        Public Shared Event start_export_data_event As on_start_export_data_event
        ''' <summary>
        ''' The list reference itself is passed to handlers, so a handler that adds or removes
        ''' entries changes the caller's list and what later handlers see.
        ''' </summary>
        Public Overridable Sub start_export_data(sender As List(Of String), e As EventArgs)
            RaiseEvent start_export_data_event(sender, e)
        End Sub

        Public Shared Event export_data_ready_event As on_export_data_ready_event
        ''' <summary>
        ''' Unlike start_export_data, this passes a fixed-length String array; handlers may
        ''' overwrite elements in place but cannot resize the caller's array.
        ''' </summary>
        Public Overridable Sub export_data_ready(sender As String(), e As EventArgs)
            RaiseEvent export_data_ready_event(sender, e)
        End Sub

        Public Shared Event prepare_audit_event As on_prepare_audit_event
        ''' <summary>
        ''' The DataSet is shared by reference with every handler of prepare_audit_event, so one
        ''' handler's edits are visible to the handlers after it and to the caller once this
        ''' returns.
        ''' </summary>
        Public Overridable Sub prepare_audit(sender As DataSet, e As EventArgs)
            RaiseEvent prepare_audit_event(sender, e)
        End Sub

        Public Shared Event action_audit_event As on_action_audit_event
        Public Overridable Sub action_audit(sender As DataSet, e As EventArgs)
            RaiseEvent action_audit_event(sender, e)
        End Sub

        Public Shared Event clear_audit_event As on_clear_audit_event
        ''' <summary>
        ''' sender may be Nothing; it is passed on without inspection, leaving each handler to check
        ''' or cast it.
        ''' </summary>
        Public Overridable Sub clear_audit(sender As Object, e As EventArgs)
            RaiseEvent clear_audit_event(sender, e)
        End Sub

        Public Shared Event audit_item_event As on_audit_item_event
        ''' <summary>
        ''' Both DataSets go out as given, original first and new second; nothing here compares
        ''' them, so a handler that diffs them relies on callers passing them in that order.
        ''' </summary>
        Public Overridable Sub audit_item(ds_original As DataSet, ds_new As DataSet, e As EventArgs)
            RaiseEvent audit_item_event(ds_original, ds_new, e)
        End Sub

        Public Shared Event prepare_save_controller_event As on_prepare_save_controller_event
        Public Overridable Sub prepare_save_controller(sender As DataSet, e As EventArgs)
            RaiseEvent prepare_save_controller_event(sender, e)
        End Sub

        Public Shared Event action_save_controller_event As on_action_save_controller_event
        ''' <summary>
        ''' save_silent_mode is forwarded as a raw Integer with no range check, so what each value
        ''' means is decided only by the handlers; save_controller_response carries the same Integer
        ''' parameter, letting a caller pass a mode through to the response handlers.
        ''' </summary>
        Public Overridable Sub action_save_controller(save_silent_mode As Integer, ds As DataSet, e As EventArgs)
            RaiseEvent action_save_controller_event(save_silent_mode, ds, e)
        End Sub

        Public Shared Event clear_save_controller_event As on_clear_audit_event
        Public Overridable Sub clear_save_controller(sender As Object, e As EventArgs)
            RaiseEvent clear_save_controller_event(sender, e)
        End Sub

        Public Shared Event save_controller_response_event As on_save_controller_response_event
        ''' <summary>
        ''' sender is typed Object here, so handlers must cast it to whatever type the raising code
        ''' supplied and should expect Nothing if a caller passes it.
        ''' </summary>
        Public Overridable Sub save_controller_response(save_silent_mode As Integer, sender As Object, e As EventArgs)
            RaiseEvent save_controller_response_event(save_silent_mode, sender, e)
        End Sub

        Public Shared Event set_nav_selection_event As on_set_nav_selection_event
        Public Overridable Sub set_nav_selection(sender As String, e As EventArgs)
            RaiseEvent set_nav_selection_event(sender, e)
        End Sub

        Public Shared Event set_active_admin_nav_item_event As on_set_active_admin_nav_item_event
        Public Overridable Sub set_active_admin_nav_item(sender As String, e As EventArgs)
            RaiseEvent set_active_admin_nav_item_event(sender, e)
        End Sub

        Public Shared Event set_active_master_page_class_event As on_set_active_master_page_class_event
        Public Overridable Sub set_active_master_page_class(sender As String, e As EventArgs)
            RaiseEvent set_active_master_page_class_event(sender, e)
        End Sub

        Public Shared Event lock_timestamp_update_event As on_lock_timestamp_update_event
        ''' <summary>
        ''' The timestamp travels as a String; any parsing or format rule belongs to the caller and
        ''' the handlers, since this relay neither reads nor checks it.
        ''' </summary>
        Public Overridable Sub lock_timestamp_update(sender As String, e As EventArgs)
            RaiseEvent lock_timestamp_update_event(sender, e)
        End Sub

        Public Shared Event auto_save_event As on_auto_save_event
        ''' <summary>
        ''' Like every raiser in this class, this returns only after all auto_save_event handlers
        ''' finish, so a slow handler delays the caller and a throwing one surfaces here.
        ''' </summary>
        Public Overridable Sub auto_save(sender As String, e As EventArgs)
            RaiseEvent auto_save_event(sender, e)
        End Sub
    End Class
