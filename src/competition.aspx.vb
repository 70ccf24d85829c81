' Shows the current season's contest of up to three projects and lets each client address vote
' once per season. On the first request Page_Load finds the season nearest today and fills each
' project's thumbnail, title, link and vote button. It then chooses a page mode from whether the
' address already has a vote. The season id, client address and mode are kept in view state so
' postbacks see them. set_page_mode turns the mode into what is shown: 0 neither panel, 1 the vote
' buttons, 2 the percentage results. The vote handler stores a vote only when none exists for that
' address and season, then switches to mode 2.
Imports System.Web
Imports System.Web.Routing
Imports System.Web.UI
Imports Newtonsoft.Json.Linq
Imports System.Web.UI.WebControls

Public Class competition
    Inherits System.Web.UI.Page

    ' # general tools
    Public my_general_tools As New general_tools

    ' # current ko
    Public Property current_kos_id As Integer
        Get
            ' Reads straight from view state: before a value is stored the entry is Nothing, which
            ' converts to 0 here, so a fresh page reads as season 0.
            Return Me.ViewState("current_kos_id")
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("current_kos_id") = Value
        End Set
    End Property

    ' # current ip address
    Public Property current_ip_address As String
        Get
            ' Nothing until Page_Load stores the client address on a first request that finds a
            ' season.
            Return Me.ViewState("current_ip_address")
        End Get
        Set(ByVal Value As String)
            Me.ViewState("current_ip_address") = Value
        End Set
    End Property

    ' # current page load state load state
    Public Property current_page_mode As Integer
        Get
            ' Unset reads as 0, the mode in which set_page_mode hides both the vote buttons and
            ' the results.
            Return Me.ViewState("current_page_mode")
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("current_page_mode") = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the three values back under the same keys just before rendering, so they travel in
    ''' the page's view state and are there when the next postback, such as a vote click, is
    ''' processed.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Me.ViewState.Add("current_kos_id", Me.current_kos_id)
        Me.ViewState.Add("current_page_mode", Me.current_page_mode)
        Me.ViewState.Add("current_ip_address", Me.current_ip_address)
    End Sub
    
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Season, projects and mode are worked out only on the first request; on postbacks the
        ' values come back from view state instead.
        If Not IsPostBack Then

            ' # default load state
            Me.current_page_mode = 0
            Me.current_kos_id = 0

            ' # get kos object
            Dim my_kos As New project_of_the_season
            ' Fills my_kos with the season nearest the current time; an ID still 0 afterwards
            ' means none was found, so current_kos_id stays 0 and the page remains in mode 0.
            my_kos.get_nearest_pos_by_date(Now(), 0, 1)

            ' # is there a possible kos?
            If my_kos.ID <> 0 Then

                Me.current_kos_id = my_kos.ID

                ' # set label
                Me.lbl_season_name.Text = my_kos.get_season_name(Month(my_kos.season_start_date)) & " " & Year(my_kos.season_start_date)

                ' # get yk object
                Dim my_yk_1 As New your_project(my_kos.your_project_id_1, False)

                ' # OTHER PAGE LOAD ELEMENTS ###########################################################

                ' # set up project 1
                If my_yk_1.ID <> 0 Then

                    ' # get images
                    Dim my_images_1 As New your_project_fader_image_collection
                    ' Only the first active image, index 0, is used: its id names the thumbnail
                    ' file in the project's folder, so project 12 with first image 40 gives
                    ' url(/images/your_projects/12/thumbnail/40.jpg).
                    my_images_1.get_active_your_project_fader_images_by_your_project_id(my_yk_1.ID)

                    ' # get image url
                    Dim my_image_url As String = "url(/images/your_projects/" & my_yk_1.ID & "/thumbnail/" & my_images_1(0).id & ".jpg)"

                    ' # set the background image
                    Me.div_project_image_container_1.Style.Add("background-image", my_image_url)

                    ' # initialise dynamic title
                    my_yk_1.build_dynamic_title()

                    ' # set up label
                    Me.lbl_project_title_1.Text = Server.HtmlEncode(my_yk_1.dynamic_title)

                    ' # set up vote button
                    Me.btn_vote_for_kitchen_1.CommandArgument = my_yk_1.ID

                    ' # add click event
                    Dim my_route_values As New RouteValueDictionary(New With {.retailer_name = Me.my_general_tools.route_safe(my_yk_1.retailer_name), .your_kitchen_name = Me.my_general_tools.route_safe("YourKitchen"), .your_kitchen_id = my_yk_1.ID})
                    ' Builds the project's page URL from the named route, with the retailer name
                    ' and the fixed word passed through route_safe and the project id as the last
                    ' value.
                    Dim my_route As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", my_route_values)
                    ' Makes the whole image tile a link by sending the browser to that virtual
                    ' path when clicked.
                    div_project_image_container_1.Attributes.Add("OnClick", "location.href='" & my_route.VirtualPath & "'")

                End If

                ' # get yk object
                Dim my_yk_2 As New your_project(my_kos.your_project_id_2, False)

                ' # set up project 2
                If my_yk_2.ID <> 0 Then

                    ' # get images
                    Dim my_images_2 As New your_project_fader_image_collection
                    ' The second and third slots repeat the steps of the first, each with its own
                    ' project id and the controls ending in its number.
                    my_images_2.get_active_your_project_fader_images_by_your_project_id(my_yk_2.ID)

                    ' # get image url
                    Dim my_image_url As String = "url(/images/your_projects/" & my_yk_2.ID & "/thumbnail/" & my_images_2(0).id & ".jpg)"

                    ' # set the background image
                    Me.div_project_image_container_2.Style.Add("background-image", my_image_url)

                    ' # initialise dynamic title
                    my_yk_2.build_dynamic_title()

                    ' # set up label
                    Me.lbl_project_title_2.Text = Server.HtmlEncode(my_yk_2.dynamic_title)

                    ' # set up vote button
                    Me.btn_vote_for_kitchen_2.CommandArgument = my_yk_2.ID

                    ' # add click event
                    Dim my_route_values As New RouteValueDictionary(New With {.retailer_name = Me.my_general_tools.route_safe(my_yk_2.retailer_name), .your_kitchen_name = Me.my_general_tools.route_safe("YourKitchen"), .your_kitchen_id = my_yk_2.ID})
                    Dim my_route As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", my_route_values)
                    div_project_image_container_2.Attributes.Add("OnClick", "location.href='" & my_route.VirtualPath & "'")

                End If

                ' # get yk object
                Dim my_yk_3 As New your_project(my_kos.your_project_id_3, False)

                ' # set up project 3
                If my_yk_3.ID <> 0 Then

                    ' # get images
                    Dim my_images_3 As New your_project_fader_image_collection
                    my_images_3.get_active_your_project_fader_images_by_your_project_id(my_yk_3.ID)

                    ' # get image url
                    Dim my_image_url As String = "url(/images/your_projects/" & my_yk_3.ID & "/thumbnail/" & my_images_3(0).id & ".jpg)"

                    ' # set the background image
                    Me.div_project_image_container_3.Style.Add("background-image", my_image_url)

                    ' # initialise dynamic title
                    my_yk_3.build_dynamic_title()

                    ' # set up label
                    Me.lbl_project_title_3.Text = Server.HtmlEncode(my_yk_3.dynamic_title)

                    ' # set up vote button
                    Me.btn_vote_for_kitchen_3.CommandArgument = my_yk_3.ID

                    ' # add click event
                    Dim my_route_values As New RouteValueDictionary(New With {.retailer_name = Me.my_general_tools.route_safe(my_yk_3.retailer_name), .your_kitchen_name = Me.my_general_tools.route_safe("YourKitchen"), .your_kitchen_id = my_yk_3.ID})
                    Dim my_route As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", my_route_values)
                    div_project_image_container_3.Attributes.Add("OnClick", "location.href='" & my_route.VirtualPath & "'")

                End If


                ' # BELOW THIS LINE IS THE VOTING PROCESS ___________________________________________________

                ' # client location
                Me.current_ip_address = get_ip_address()

                ' # user ip address
                If Me.current_ip_address.ToString.Trim.Length <> 0 Then

                    ' # get yk votes object
                    Dim my_pos_vote As New pos_vote
                    ' Looks up a stored vote for this address in this season: none (ID 0) sets
                    ' mode 1 so the buttons show, an existing one sets mode 2 so the results show;
                    ' an empty address leaves mode 0.
                    my_pos_vote.get_pos_vote_by_ip_pos_id(Me.current_ip_address, Me.current_kos_id)

                    ' # is this a new vote attempt
                    If my_pos_vote.ID = 0 Then

                        ' # register as vote attempt
                        Me.current_page_mode = 1

                    Else

                        ' # if ip address has already voted for this pos
                        Me.current_page_mode = 2

                    End If

                End If

            End If

        End If

        ' # load state load state
        Load_ViewState()
        
        ' # set page mode
        set_page_mode()

    End Sub

    ''' <summary>
    ''' Copies each stored value back through its property; a key that is absent leaves the property
    ''' unchanged. Page_Load calls it on every request before set_page_mode, so the mode used there
    ''' is the one saved for this page.
    ''' </summary>
    Protected Sub Load_ViewState()
        ' # current pos id
        If Not ViewState("current_kos_id") Is Nothing Then
            Me.current_kos_id = Me.ViewState("current_kos_id")
        End If
        ' # current ip address
        If Not ViewState("current_ip_address") Is Nothing Then
            Me.current_ip_address = Me.ViewState("current_ip_address")
        End If
        ' # current page load state
        If Not ViewState("current_page_mode") Is Nothing Then
            Me.current_page_mode = Me.ViewState("current_page_mode")
        End If

    End Sub

    Public Sub set_page_mode()

        ' Only modes 0, 1 and 2 are handled; any other value changes neither panel.
        Select Case Me.current_page_mode

            ' No season or no client address: neither panel is shown.
            Case 0
                ' # vote buttons visible
                Me.div_vote_buttons.Visible = False

                ' # vote totals visible
                Me.div_vote_totals.Visible = False

            Case 1
                ' # vote buttons visible
                Me.div_vote_buttons.Visible = True

                ' # vote totals visible
                Me.div_vote_totals.Visible = False

            ' Already voted, or just voted: results shown as whole-number percentages with the
            ' highest marked as leader.
            Case 2

                ' # get project of season object
                Dim my_pos As New project_of_the_season(Me.current_kos_id, False)

                ' # get votes
                Dim my_pos_votes_1 As Integer = my_pos.get_pos_votes_by_yk(my_pos.your_project_id_1)
                Dim my_pos_votes_2 As Integer = my_pos.get_pos_votes_by_yk(my_pos.your_project_id_2)
                Dim my_pos_votes_3 As Integer = my_pos.get_pos_votes_by_yk(my_pos.your_project_id_3)

                ' Stays 0 when no votes exist, which the branch below uses to avoid dividing by
                ' zero.
                Dim my_total_votes As Integer = 0
                Dim my_pos_percent_1 As Decimal = New Decimal
                Dim my_pos_percent_2 As Decimal = New Decimal
                Dim my_pos_percent_3 As Decimal = New Decimal

                Dim my_percent_1_lbl As String = String.Empty
                Dim my_percent_2_lbl As String = String.Empty
                Dim my_percent_3_lbl As String = String.Empty

                ' # get total votes
                my_total_votes = (my_pos_votes_1 + my_pos_votes_2 + my_pos_votes_3)

                ' # check there are some votes cast
                If my_total_votes <> 0 Then

                    ' # get percentages
                    my_pos_percent_1 = Math.Round((Convert.ToDecimal(my_pos_votes_1) / Convert.ToDecimal(my_total_votes)) * 100, 0)
                    ' Math.Round on a Decimal rounds halves to the nearest even number, so 1 vote
                    ' in 8 gives 12.5, shown as 12.
                    my_pos_percent_2 = Math.Round((Convert.ToDecimal(my_pos_votes_2) / Convert.ToDecimal(my_total_votes)) * 100, 0)
                    ' The third share is the remainder rather than its own rounding, so the three
                    ' add to 100: with 1 vote each, 33.33 rounds to 33 twice and the third gets
                    ' 34.
                    my_pos_percent_3 = (100D - (my_pos_percent_1)) - (my_pos_percent_2)

                Else

                    ' # initialise default percentages
                    my_pos_percent_1 = New Decimal
                    my_pos_percent_2 = New Decimal
                    my_pos_percent_3 = New Decimal

                End If

                ' A sorted copy of the three shares whose last element is the highest, used to
                ' pick the leader.
                Dim my_percentages As New List(Of Integer)
                my_percentages.Add(Convert.ToInt32(my_pos_percent_1))
                my_percentages.Add(Convert.ToInt32(my_pos_percent_2))
                my_percentages.Add(Convert.ToInt32(my_pos_percent_3))

                ' # sort the percentages
                my_percentages.Sort()

                ' # format the percentages
                my_percent_1_lbl = my_pos_percent_1.ToString("G29") & "%"
                ' G29 prints the Decimal without trailing decimal zeros, so 34 shows as 34%.
                my_percent_2_lbl = my_pos_percent_2.ToString("G29") & "%"
                my_percent_3_lbl = my_pos_percent_3.ToString("G29") & "%"

                ' # set controls
                Me.lbl_votes_to_date_1.Text = my_percent_1_lbl
                Me.lbl_votes_to_date_2.Text = my_percent_2_lbl
                Me.lbl_votes_to_date_3.Text = my_percent_3_lbl

                Dim my_result_1_css As String = "result"
                Dim my_result_2_css As String = "result"
                Dim my_result_3_css As String = "result"

                ' Every share equal to the highest gets the leader class, so ties mark more than
                ' one result: votes 1, 0 and 1 give 50%, 0% and 50% and two leaders, and with no
                ' votes all three are marked.
                If my_pos_percent_1 = my_percentages(my_percentages.Count - 1) Then

                    my_result_1_css &= " leader"

                End If

                If my_pos_percent_2 = my_percentages(my_percentages.Count - 1) Then

                    my_result_2_css &= " leader"

                End If

                If my_pos_percent_3 = my_percentages(my_percentages.Count - 1) Then

                    my_result_3_css &= " leader"

                End If

                ' # set css
                Me.div_result_1.Attributes.Add("class", my_result_1_css)
                Me.div_result_2.Attributes.Add("class", my_result_2_css)
                Me.div_result_3.Attributes.Add("class", my_result_3_css)

                ' # vote buttons visible
                Me.div_vote_buttons.Visible = False

                ' # vote totals visible
                Me.div_vote_totals.Visible = True

        End Select

    End Sub

    ''' <summary>
    ''' Returns the address of the client connected to the server, read from the REMOTE_ADDR server
    ''' variable; votes are keyed on this string.
    ''' </summary>
    Public Function get_ip_address() As String

        Dim get_ip As String = System.Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")

        Return get_ip

    End Function

    ''' <summary>
    ''' One handler for all three vote buttons; it runs after Page_Load on the postback, so it must
    ''' set the mode and call set_page_mode again to replace the buttons shown by mode 1 with the
    ''' results.
    ''' </summary>
    Private Sub btn_vote_for_kitchen_Click(sender As Object, e As EventArgs) Handles btn_vote_for_kitchen_3.Click, btn_vote_for_kitchen_2.Click, btn_vote_for_kitchen_1.Click

        ' # get button
        Dim my_button As Button = sender

        ' # is new id valid
        If IsNumeric(my_button.CommandArgument) Then

            ' CommandArgument carries the project id set on the first request; a non-numeric value
            ' skips voting and leaves the page as Page_Load set it.
            Dim my_kitchen_id As Integer = CInt(my_button.CommandArgument)

            ' # check for an existing vote from this ip address
            Dim my_existing_vote As New pos_vote
            ' The address and season come from view state, not from the request, and the lookup is
            ' repeated here so a second click or resubmission does not store another vote.
            my_existing_vote.get_pos_vote_by_ip_pos_id(Me.current_ip_address, Me.current_kos_id)

            ' Only when no vote exists is a new one saved; either way the page then switches to
            ' mode 2 and shows the results.
            If my_existing_vote.ID = 0 Then

                ' # create new vote object
                Dim my_vote As New pos_vote

                ' # set up values
                my_vote.pos_id = Me.current_kos_id
                my_vote.your_project_id = my_kitchen_id
                my_vote.ip_address = Me.current_ip_address
                ' The timestamp is stored as text in year-month-day 24-hour form, from the server
                ' clock.
                my_vote.vote_timestamp = DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

                ' # save
                my_vote.Save()

            End If

            ' # view mode
            Me.current_page_mode = 2

            ' # set page mode
            Me.set_page_mode()

        End If

    End Sub

End Class
