Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' User control that asks the events controller to build an export and, once told the file is
''' ready, offers that CSV file for download in the browser.
''' </summary>
Public Class export_v1
    Inherits System.Web.UI.UserControl

#Region "properties"

    ''' <summary>
    ''' Names the control whose data is exported. An export-ready notification is acted on only when
    ''' its first entry equals this value. It is empty when never set.
    ''' </summary>
    Public Property target_control_id() As String
        Set(ByVal Value As String)
            ViewState("target_control_id") = Value
        End Set
        Get
            If ViewState("target_control_id") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("target_control_id"), String)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True when never stored, so the control works until a session-terminated
    ''' notification switches it off. Every button handler checks it first.
    ''' </summary>
    Public Property control_active() As Boolean
        Set(ByVal Value As Boolean)
            ViewState("control_active") = Value
        End Set
        Get
            If ViewState("control_active") Is Nothing Then
                Return True
            Else
                '' get view state value...
                Return CType(ViewState("control_active"), Boolean)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passed on unchanged as the second entry of the export request.
    ''' </summary>
    Public Property excluded_properties() As String
        Set(ByVal Value As String)
            ViewState("excluded_properties") = Value
        End Set
        Get
            If ViewState("excluded_properties") Is Nothing Then
                Return String.Empty
            Else
                '' get view state value...
                Return CType(ViewState("excluded_properties"), String)
            End If
        End Get
    End Property

#End Region


#Region "events"
    Public Shared Event result_save_data_request()
#End Region


    ''' <summary>
    ''' These handlers are added here and removed again in Page_Unload, so each request's instance
    ''' listens only while it is alive.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init

        ''add event handlers
        AddHandler events_controller.export_data_ready_event, AddressOf Me.external_export_data_ready

        AddHandler events_controller.session_terminated_event, AddressOf Me.external_session_terminated

    End Sub

    ''' <summary>
    ''' Stores the value explicitly so that even the default of True is kept in view state.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        ''persist view state  posted values with each postback
        ViewState.Add("control_active", control_active)

    End Sub

    ''' <summary>
    ''' The button sits inside an UpdatePanel. Registering it for a full postback lets the response
    ''' carry a file instead of a partial page update.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        '' register postback as this control is in an update panel - this is so the file can be downloaded
        ScriptManager.GetCurrent(Page).RegisterPostBackControl(btn_auto_download)

        '' load viewstate variables...
        Load_ViewState()

    End Sub


#Region "viewstate procedures"

    ''' <summary>
    ''' loads control vars from viewstate
    ''' </summary>
    Protected Sub Load_ViewState()


        If Not ViewState("control_active") Is Nothing Then
            control_active = CType(ViewState("control_active"), Boolean)
        End If


    End Sub

#End Region

#Region "control events & methods"

    ''' <summary>
    ''' starts the export process
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_export_Click(sender As Object, e As System.EventArgs) Handles btn_export.Click

        If control_active Then

            '' setup control collection
            Dim control_collection As New List(Of String)
            ' Order matters: the target id goes first and the excluded properties second.
            control_collection.Add(target_control_id)
            control_collection.Add(excluded_properties)

            '' get instance of the events controller
            Dim e_controller As New events_controller

            '' start export
            e_controller.start_export_data(control_collection, e)

        End If

    End Sub

    ''' <summary>
    ''' automatically downloads the csv file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_auto_download_Click(sender As Object, e As System.EventArgs) Handles btn_auto_download.Click

        If control_active Then

            Try

                '' get path of file to be saved   
                Dim file_path As String = DirectCast(sender, Button).CommandArgument

                '' split file path to get file name
                Dim file_path_parts() As String = Split(file_path, IO.Path.DirectorySeparatorChar)
                ' The part after the last path separator becomes the download name, so
                ' "/exports/data/report.csv" gives "report.csv".
                Dim file_name As String = file_path_parts(file_path_parts.Length - 1).ToString

                '' set current file path
                Dim current_file As String = file_path

                '' get file info
                Dim fileinfo = New System.IO.FileInfo(current_file)

                '' save file
                Response.Clear()
                Response.ContentType = "text/csv"
                Response.AppendHeader("Content-Disposition", "attachment; filename=" & file_name)
                ' The length is taken from the file on disk, so the browser knows when the
                ' download is complete.
                Response.AppendHeader("Content-Length", fileinfo.Length.ToString())
                Response.WriteFile(fileinfo.FullName)
                ' Ends the response here so no page markup follows the file bytes.
                Response.End()

            Catch ex As Exception
                Throw
            End Try



        End If

    End Sub

    ''' <summary>
    ''' closes the download dialog
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_close_download_Click(sender As Object, e As System.EventArgs) Handles btn_close_download.Click

        If control_active Then

            '' hide placeholder
            ph_download_ready.Visible = False

        End If

    End Sub

#End Region


#Region "external events"


    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        ''remove event handlers
        RemoveHandler events_controller.export_data_ready_event, AddressOf Me.external_export_data_ready

        RemoveHandler events_controller.session_terminated_event, AddressOf Me.external_session_terminated


    End Sub


    ''' <summary>
    ''' handles the ready to download event raised by the events_controller
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub external_export_data_ready(sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub

        ' The sender is a string array: index 0 holds the target control id and index 1 the full
        ' path of the finished file.
        Dim export_parameters() As String = DirectCast(sender, String())

        '' make sure this export is targetted at this controll...
        If target_control_id = export_parameters(0).ToString Then

            ' The path is held in CommandArgument so the later download click knows which file to
            ' send.
            btn_auto_download.CommandArgument = export_parameters(1).ToString

            '' show placeholder
            ph_download_ready.Visible = True

        End If


    End Sub

    ''' <summary>
    ''' Any session-terminated notification disables this control, whatever session id it carries.
    ''' </summary>
    Private Sub external_session_terminated(sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub

        Dim session_id As String = sender.ToString

        '' disable control
        control_active = False

    End Sub


#End Region



End Class
