''' <summary>
''' Records a survey vote taken from the route on the first request of the page. A route value is
''' accepted only if, once trimmed, it is non-empty and an exact member of option_list. An accepted
''' value is kept in chosen_option and saved as a teaser_response with the visitor's IP address and
''' the current time. Anything else leaves chosen_option empty and saves nothing.
''' </summary>
Public Class default_survey
    Inherits System.Web.UI.Page

    Property current_view_mode() As Integer
        Get
            ' initialise if not yet stored
            If (ViewState("current_view_mode") Is Nothing) Then
                Return 0
            End If
            Return ViewState("current_view_mode")
        End Get
        Set(ByVal value As Integer)
            ViewState("current_view_mode") = value
        End Set
    End Property

    Property chosen_option As String

        Get
            ' initialise if not yet stored
            If (ViewState("chosen_option") Is Nothing) Then
                Return String.Empty
            End If
            Return ViewState("chosen_option")
        End Get
        Set(ByVal value As String)
            ViewState("chosen_option") = value
        End Set
    End Property

    Property option_list As List(Of String)

        Get
            ' initialise if not yet stored
            If (ViewState("option_list") Is Nothing) Then
                ' A fresh list is built on each read while nothing is stored. Both Malmo and Malmö
                ' are listed. Matching is case-sensitive, so "kew" is rejected while " Kew " trims
                ' to an accepted "Kew".
                Return New List(Of String) From {"Langton", "Pembrey", "Tetbury", "Barnes", "Brompton", "Chartwell", "Fenton", "Finsbury", "Gresham", "Kew", "Malmo", "Malmö", "Otto"}
            End If
            Return ViewState("option_list")
        End Get
        Set(ByVal value As List(Of String))
            ViewState("option_list") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' check the route to see if we have a chosen option set
            If Not IsNothing(Page.RouteData.Values("chosen_option")) AndAlso Page.RouteData.Values("chosen_option").ToString.Trim.Length <> 0 AndAlso option_list.Contains(Page.RouteData.Values("chosen_option").ToString.Trim) Then
                ' valid option
                chosen_option = Page.RouteData.Values("chosen_option").ToString.Trim

                ' log this
                Dim ip_address As String = tracking_tools.get_ip_address()

                Dim response As teaser_response = New teaser_response With {
                    .chosen_option = chosen_option,
                    .ip_address = ip_address,
                    .response_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
                }
                ' Each non-postback request with a valid option saves a new row, so reloading the
                ' page records the vote again.
                response.Save()

                current_view_mode = 0
            Else
                chosen_option = String.Empty
            End If
        End If
    End Sub

End Class
