' Serves as the admin master page, showing the full admin links only to super users and
' highlighting the nav link for the current page. Page_Init subscribes to the shared
' set_nav_selection_event and Page_Unload unsubscribes, so the handler lives for one request.
' Content pages raise the event with a string key as sender, and the handler clears every link's
' CssClass before marking the matching one.
Imports System.Web.UI

Public Class admin
    Inherits System.Web.UI.MasterPage

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        AddHandler events_controller.set_nav_selection_event, AddressOf external_set_nav_selection_event
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            ' Hidden by default, so any non-super user never sees the full admin links.
            ph_full_admin_links.Visible = False

            ' The session key itself is read from application state, and that key's session value
            ' identifies the user.
            Dim user As New user_base(Session(Context.Application("user_session_id")), False)

            If user.user_type = user_base.user_types.super_user Then
                ph_full_admin_links.Visible = True
            End If

        End If
    End Sub

    Private Sub external_set_nav_selection_event(sender As Object, e As EventArgs)
        ' The event is Shared, so handlers from other requests' master pages may be subscribed at
        ' once; this ignores raises from any other request.
        If Context IsNot HttpContext.Current Then Exit Sub
        ' this listens for the set_nav_selection being issued from the wire (it can be sent by any page)....  it then determines which link in the navigation should be selected as active....
        Dim pram_1 As String = DirectCast(sender, String)

        ' Clearing all links first means an unknown key leaves no link selected.
        hyp_retailers.CssClass = String.Empty
        hyp_users.CssClass = String.Empty
        hyp_collections.CssClass = String.Empty
        hyp_ranges.CssClass = String.Empty
        hyp_finish_types.CssClass = String.Empty
        hyp_finishes.CssClass = String.Empty
        hyp_associated_ranges.CssClass = String.Empty
        hyp_your_projects.CssClass = String.Empty
        hyp_project_of_the_season.CssClass = String.Empty
        hyp_news.CssClass = String.Empty
        hyp_literature.CssClass = String.Empty
        hyp_home_manager_sydavia.CssClass = String.Empty
        hyp_home_manager_oblavik.CssClass = String.Empty
        hyp_image_manager.CssClass = String.Empty
        hyp_km_guarantee_registrations.CssClass = String.Empty
        hyp_audit_browser.CssClass = String.Empty

        Select Case pram_1
            Case "retailers"
                hyp_retailers.CssClass = "selected"
            Case "users"
                hyp_users.CssClass = "selected"
            Case "collections"
                hyp_collections.CssClass = "selected"
            Case "ranges"
                hyp_ranges.CssClass = "selected"
            Case "finish_types"
                hyp_finish_types.CssClass = "selected"
            Case "finishes"
                hyp_finishes.CssClass = "selected"
            Case "associated_ranges"
                hyp_associated_ranges.CssClass = "selected"
            Case "your_projects"
                hyp_your_projects.CssClass = "selected"
            Case "project_of_the_season"
                hyp_project_of_the_season.CssClass = "selected"
            Case "news"
                hyp_news.CssClass = "selected"
            ' The "documents" key selects the literature link.
            Case "documents"
                hyp_literature.CssClass = "selected"
            Case "home_manager_sydavia"
                hyp_home_manager_sydavia.CssClass = "selected"
            Case "home_manager_oblavik"
                hyp_home_manager_oblavik.CssClass = "selected"
            Case "image_manager"
                hyp_image_manager.CssClass = "selected"
            Case "km_guarantee_registrations"
                hyp_km_guarantee_registrations.CssClass = "selected"
            Case "audit_browser"
                hyp_audit_browser.CssClass = "selected"
        End Select
    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' Without removal, each request's handler would stay on the Shared event and keep this
        ' page alive.
        RemoveHandler events_controller.set_nav_selection_event, AddressOf external_set_nav_selection_event
    End Sub
End Class
