' Sets up shared application-wide values and the site's URL routes once, when the web application
' starts. Application_Start writes mail, cookie-name, session-key and timeout entries into
' application state, which every request and session then shares, and then calls RegisterRoutes to
' fill the global route table. Each route maps a URL pattern to a physical .aspx page: braced
' segments become route values, while the fixed range routes supply range_id as a default instead.
' Routes are tried in the order they are registered, and the first match wins.
Imports System.Web.Routing

Public Class Global_asax
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Runs once per application start, before the first request is handled, so these entries exist
    ''' for every page and are rebuilt whenever the application restarts.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        Application("smtp_server") = "server2.mailhost.example"
        Application("smtp_password") = ""
        Application("send_from_email_address") = "no_reply@sydavia.co.uk"
        ' This entry and the six after it store fixed text names as plain strings, not the cookies
        ' or session values themselves.
        Application("user_login_cookie_name") = "cn_sydavia_main_user_login"
        Application("user_temp_session_cookie_name") = "cn_sydavia_main_user_temp_session"
        Application("user_session_cookie_name") = "cn_sydavia_main_user_session"
        Application("user_session_id") = "sydavia_main_user_id"
        Application("user_type") = "sydavia_main_user_type"
        Application("user_asm_number") = "sydavia_main_user_asm_number"
        Application("user_logged_in") = "sydavia_main_user_logged_in"
        Application("facebook_logged_in") = "sydavia_facebook_logged_in"
        Application("target_facebook_uid") = "YOUR_FACEBOOK_UID"

        ' Stored as an Integer, not a string, so code reading it gets a boxed Integer back; no
        ' unit is stated here.
        Application("auto_logout_interval") = 30

        ' AppSettings returns Nothing when this key is absent from configuration, so the entry
        ' becomes Nothing rather than failing at startup.
        Application("generate_web_image_uri") = ConfigurationManager.AppSettings("images:GenerateWebImageUri")

        ' Routes go into the static RouteTable.Routes collection; because this runs only at
        ' start-up, each route is added once, and a second call would throw on the repeated route
        ' names.
        RegisterRoutes(RouteTable.Routes)
    End Sub

    ''' <summary>
    ''' Each MapPageRoute call gives a route name, a URL pattern and the page that serves it. Names
    ''' must be unique in the collection or adding throws ArgumentException. Matching ignores case,
    ''' and a pattern without defaults only matches URLs with exactly its number of segments.
    ''' </summary>
    Private Shared Sub RegisterRoutes(ByVal routes As RouteCollection)

        '1. Retailers
        routes.MapPageRoute("Retailer_update_details",
                            "Retailer/UpdateDetails/{update_token}",
                            "~/update_retailers/retailer_update_details.aspx")

        ' Accept, decline and correct each take one update_token segment behind a different fixed
        ' prefix, so the prefix alone picks the page for a token; a URL without the token matches
        ' none of them.
        routes.MapPageRoute("Retailer_accept_update",
                            "Retailer/AcceptUpdate/{update_token}",
                            "~/update_retailers/admin_accept_details_update.aspx")

        '2.
        routes.MapPageRoute("Retailer_decline_update",
                            "Retailer/DeclineUpdate/{update_token}",
                            "~/update_retailers/admin_decline_details_update.aspx")

        '3.
        routes.MapPageRoute("Retailer_correct_details",
                            "Retailer/CorrectDetails/{update_token}",
                            "~/update_retailers/retailer_correct_details.aspx")


        'For SEO purposes on Facebook
        routes.MapPageRoute("Gresham_Route",
                            "gresham",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "184"}))

        ' Each one-word route sends that word to range.aspx with a fixed range_id given as a route
        ' default, because the URL has no id segment: a request for lansdowne reaches range.aspx
        ' with range_id "11" in its route values. The True argument makes routing check the user's
        ' access to the physical page.
        routes.MapPageRoute("Lansdowne_Route",
                            "lansdowne",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "11"}))

        routes.MapPageRoute("Malmo_Route",
                            "malmo",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "118"}))

        routes.MapPageRoute("Otto_Route",
                            "otto",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "2"}))

        routes.MapPageRoute("Langton_Route",
                            "langton",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "158"}))

        routes.MapPageRoute("Salcombe_Route",
                            "salcombe",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "19"}))

        routes.MapPageRoute("Tetbury_Route",
                            "tetbury",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "13"}))

        routes.MapPageRoute("Barnes_Route",
                            "barnes",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "173"}))

        routes.MapPageRoute("Finsbury_Route",
                            "finsbury",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "174"}))

        routes.MapPageRoute("Kew_Route",
                            "kew",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "20"}))

        routes.MapPageRoute("Bromptom_Route",
                            "brompton",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "259"}))

        routes.MapPageRoute("Chartwell_Route",
                            "chartwell",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "230"}))

        routes.MapPageRoute("Fenton_Route",
                            "fenton",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "252"}))

        ' A new fixed range needs a unique route name, a new URL word and its range_id; a one-word
        ' URL placed here would shadow any later one-segment literal route with the same word,
        ' since earlier routes win.
        routes.MapPageRoute("Pembrey_Route",
                            "pembrey",
                            "~/range.aspx",
                            True,
                            New RouteValueDictionary(New With {.range_id = "274"}))


        'For SEO purposes on Facebook
        routes.MapPageRoute("WhySydaviaRoute",
                            "WhySydavia",
                            "~/whysydavia.aspx")

        ' The URL word and the page file need not share a name: OurKitchens serves
        ' collections.aspx, and the four-segment RangeRoute below also starts with OurKitchens
        ' without clashing, because segment counts differ.
        routes.MapPageRoute("OurCollectionsRoute",
                            "OurKitchens",
                            "~/collections.aspx")

        routes.MapPageRoute("OurAccessoriesRoute",
                            "OurAccessories",
                            "~/accessories.aspx")

        ' There is no parameterised OurAccessories route, so any second segment other than these
        ' two literals matches nothing here.
        routes.MapPageRoute("HandlesAndKnobsRoute",
                            "OurAccessories/HandlesAndKnobs",
                            "~/handles_and_knobs.aspx")

        routes.MapPageRoute("StorageSolutionsRoute",
                            "OurAccessories/StorageSolutions",
                            "~/storage_solutions.aspx")

        routes.MapPageRoute("YourKitchensRoute",
                            "YourKitchens",
                            "~/yourkitchens.aspx")

        routes.MapPageRoute("YourKitchensCompetitionRoute",
                            "YourKitchens/Competition",
                            "~/your_kitchens/competition.aspx")

        routes.MapPageRoute("YourKitchensSearchRoute",
                            "YourKitchens/Search",
                            "~/kitchen_search.aspx")

        ' All three values are required, none has a default, so YourKitchens/a/b matches no route;
        ' each value fills exactly one segment, and Search or Competition, being two-segment URLs,
        ' never reach this page.
        routes.MapPageRoute("YourKitchensProjectRoute",
                            "YourKitchens/{retailer_name}/{your_kitchen_name}/{your_kitchen_id}",
                            "~/yourkitchen.aspx")

        routes.MapPageRoute("NewsRoute",
                            "News",
                            "~/news.aspx")

        ' Both headline and news_id are required; News alone goes to NewsRoute above, while News
        ' with a single extra segment matches neither route.
        routes.MapPageRoute("NewsStoryRoute",
                            "News/{headline}/{news_id}",
                            "~/news_story.aspx")

        routes.MapPageRoute("RangeSearchRoute",
                            "RangeSearch",
                            "~/range_search.aspx")

        ' Here range_id comes from the URL, unlike the one-word range routes above where it is a
        ' default, so range.aspx is reached both ways with range_id in its route values.
        routes.MapPageRoute("RangeRoute",
                            "OurKitchens/{collection_name}/{range_name}/{range_id}",
                            "~/range.aspx")

        routes.MapPageRoute("RetailerRoute",
                            "Retailers/{retailer_name}/{retailer_id}",
                            "~/retailer.aspx")

        ' These WhySydavia pages are literal two-segment routes, separate from the one-segment
        ' WhySydavia route above.
        routes.MapPageRoute("Our150thAnniversaryRoute",
                            "WhySydavia/Our150thAnniversary",
                            "~/why_sydavia/our_150th_anniversary.aspx")

        routes.MapPageRoute("OurHeritageRoute",
                            "WhySydavia/OurHeritage",
                            "~/why_sydavia/our_heritage.aspx")

        routes.MapPageRoute("OurExpertiseRoute",
                            "WhySydavia/OurExpertise",
                            "~/why_sydavia/our_expertise.aspx")

        routes.MapPageRoute("OurProductsRoute",
                            "WhySydavia/OurProducts",
                            "~/why_sydavia/our_products.aspx")

        routes.MapPageRoute("OurAchievementsRoute",
                            "WhySydavia/OurAchievements",
                            "~/why_sydavia/our_achievements.aspx")

        routes.MapPageRoute("OurQualityRoute",
                            "WhySydavia/OurQuality",
                            "~/why_sydavia/our_quality.aspx")

        routes.MapPageRoute("OurRetailersRoute",
                            "WhySydavia/OurRetailers",
                            "~/why_sydavia/our_retailers.aspx")

        routes.MapPageRoute("OurEnvironmentalPolicyRoute",
                            "WhySydavia/OurEnvironmentalPolicy",
                            "~/why_sydavia/our_environmental_policy.aspx")

        routes.MapPageRoute("DisplaySearchRoute",
                            "DisplaySearch",
                            "~/display_search.aspx")

        routes.MapPageRoute("ProductCareRoute",
                            "ProductCare",
                            "~/product_care.aspx")

        ' event_id is required, so Registration alone matches no route, and with no constraint the
        ' value is passed as any text, not only digits.
        routes.MapPageRoute("RegistrationRoute",
                            "Registration/{event_id}",
                            "~/registration_v2/default.aspx")

        routes.MapPageRoute("SurveyRoute",
                            "Survey/{chosen_option}",
                            "~/survey/default.aspx")

        routes.MapPageRoute("SampleDoorRequestRoute",
                            "SampleDoor",
                            "~/request_sample_door.aspx")

        routes.MapPageRoute("ReportingProductTotalsRoute",
                            "Reporting/ProductTotals",
                            "~/reporting/product_totals.aspx")

        ' Each detail page has its own literal route rather than one numeric parameter, so only 1
        ' to 6 are served and the-detail/7 matches nothing here.
        routes.MapPageRoute("TheDetailRoute1",
                            "the-detail/1",
                            "~/the_details/the-details-1.aspx")

        routes.MapPageRoute("TheDetailRoute2",
                            "the-detail/2",
                            "~/the_details/the-details-2.aspx")

        routes.MapPageRoute("TheDetailRoute3",
                            "the-detail/3",
                            "~/the_details/the-details-3.aspx")

        routes.MapPageRoute("TheDetailRoute4",
                            "the-detail/4",
                            "~/the_details/the-details-4.aspx")

        routes.MapPageRoute("TheDetailRoute5",
                            "the-detail/5",
                            "~/the_details/the-details-5.aspx")

        routes.MapPageRoute("TheDetailRoute6",
                            "the-detail/6",
                            "~/the_details/the-details-6.aspx")

        routes.MapPageRoute("OnlineAccountRequestRoute",
                            "OnlineAccountRequest",
                            "~/online_account_request.aspx")

        ' The auto_login_key segment arrives as a route value; ReviewProspectiveRetailers below is
        ' a separate, parameterless route to a different page in the same folder.
        routes.MapPageRoute("ASMprospectiveRetailersLoginRoute",
                            "ProspectiveRetailers/{auto_login_key}",
                            "~/asm/request_review_prospective_retailers.aspx")

        routes.MapPageRoute("ASMreviewProspectiveRetailersRoute",
                            "ReviewProspectiveRetailers",
                            "~/asm/prospective_retailers.aspx")

        routes.MapPageRoute("FindARetailerhRoute",
                            "find-a-retailer",
                            "~/find-a-retailer.aspx")

        routes.MapPageRoute("LiteratureRoute",
                            "Literature",
                            "~/documents.aspx")

        ' Both document_item_id and pdf_original_filename must be present, and the filename fills
        ' a single segment, so a filename containing a slash would not match.
        routes.MapPageRoute("LiteratureDownloadRoute",
                            "Literature/Download/{document_item_id}/{pdf_original_filename}",
                            "~/download_document.aspx")

    End Sub

    ''' <summary>
    ''' This handler and the ones after it hold no code, so sessions, requests, errors and shutdown
    ''' get no application-specific work.
    ''' </summary>
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends

    End Sub

End Class
