Partial Public Class admin_master
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Handlers are attached in Init so that events raised by content pages during their Load
    ''' already reach this master.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        AddHandler events_controller.set_active_admin_nav_item_event, AddressOf external_set_active_admin_nav_item_event
        AddHandler events_controller.set_active_master_page_class_event, AddressOf external_set_active_master_page_class_event
    End Sub

    ''' <summary>
    ''' A missing admin_name simply gives an empty name. Any exception from the session access is
    ''' swallowed so the admin page still renders.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'POSSIBLE THAT SESSION WILL NOT BE AVAILABLE FOR SOME REASON, WRAP UP IN A TRY...CATCH
        Try
            'UNDER SERVER FARM CONDITIONS (WEB FARM) THERE CAN BE AN ISSUE WITH THE SAME SESSION
            'HAVING DIFFERENT SESSION IDs ACROSS THE WEB FARM. THE WAY THE USER TRACKING WORKS
            'IS BASED UPON A CONNECTION SESSION ID WHICH IS USED TO TRACK THE USER. NORMALLY
            'A USERS SESSION ID FOR A GIVEN CONNECTION IS UNIQUE AND IS TRACKED BY ASP
            'HOWEVER IT IS POSSIBLE TO MAKE IT FIXED UP ACROSS THE WEB FARM USING VARIOUS
            'TECHNIQUES. IN A WEB FARM LIKE THIS, THE SESSIONID WE ARE GIVING OUT OF
            'CONTEXT.SESSION.SESSIONID MAY BE DIFFERENT FROM THAT WHICH THE POST BACK
            'QUERY IS GIVING IN REQUEST.SERVERVARIABLES. THIS CAN CAUSE THE
            'USER SESSIONS TO BE LOST AT RANDOM INTERVALS AND NEVER BE MAINTAINED. THE
            'WORKAROUND WE HAVE CHOSEN IS TO CHECK IF THE APPLICATION IS IN A STATE
            'OF HIGH AVAILABILITY AND IF REQUEST.SERVERVARIABLES("LOCAL_ADDR") <> REQUEST.SERVERVARIABLES("SERVER_ADDR")
            'WHERE LOCAL_ADDR RETURNS THE SERVER THAT IS SERVICING THE REQUEST AND SERVER_ADDR SHOULD
            'BE THE IP ADDRESS IN WHICH ALL TRAFFIC IS COMING OUT OF. IF LOCAL_ADDR isnt same as SERVER_ADDR
            'AND THIS SESSION ISNT STARTED, THEN FOR EACH REQUEST A NEW SESSIONID IS
            'GENERATED. HOWEVER AS WE DONT HAVE ACCESS TO LOCAL_ADDR FROM CURRENT
            'CONTEXT WE INSTEAD USE A UNIQUE VARIABLE CALLED SOLUTION_FAMILY_ID WHICH
            'IS USED FOR SOME WEB.CONFIG FUNCTIONALITY. IF THIS VARIABLE IS GREATER
            'THAN ZERO WE ASSUME AN HA SCENARIO



            'THIS HAS NOW BEEN SORTED BY ENSURING SERVER VARIABLES MATCH UP ACROSS THE HA IMPLEMENTATION AND MUST BE SAME FOR THE FIX TO WORK.
            Me.ucHeader.ucMainMenu.admin_user_name = CType(Me.Session("admin_name"), String)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The sender carries the nav item name as a string, not the raising object. Any other type
    ''' throws InvalidCastException.
    ''' </summary>
    Private Sub external_set_active_admin_nav_item_event(sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim active_nav_item As String = CType(sender, String)
        Me.ucHeader.ucMainMenu.set_active_menu_item(active_nav_item)
    End Sub

    ''' <summary>
    ''' This uses the same string-in-sender rule, here carrying the CSS class for the menu
    ''' container.
    ''' </summary>
    Private Sub external_set_active_master_page_class_event(sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim active_master_page_class As String = CType(sender, String)
        Me.ucHeader.ucMainMenu.set_active_menu_container(active_master_page_class)
    End Sub

    ''' <summary>
    ''' This must mirror Page_Init. A handler left attached keeps this finished page referenced and
    ''' still invoked by later events.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        RemoveHandler events_controller.set_active_admin_nav_item_event, AddressOf external_set_active_admin_nav_item_event
        RemoveHandler events_controller.set_active_master_page_class_event, AddressOf external_set_active_master_page_class_event
    End Sub
End Class
