Imports System.Web
Imports System.Web.Services
''' <summary>
''' Handler that removes prospective retailers judged expired, together with their contacts, and
''' rewrites their library permissions first.
''' </summary>
Public Class delete_expired_prospective_retailers
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        context.Response.ContentType = "text/plain"

        ' The cutoff is the first day of the previous month as a yyyy-MM-01 string, so a run in
        ' January of year Y gives (Y-1)-12-01; the "00" format keeps the month two digits.
        Dim current_date = DateAdd(DateInterval.Month, -1, Date.Now)
        Dim search_date = String.Format("{0}-{1}-01", Year(current_date), Month(current_date).ToString("00"))

        Dim retailers As New retailer_collection
        retailers.get_expired_prospective_retailers(search_date)

        For Each target_retailer As retailer In retailers

            'remove values from library permissions
            '----------------------------------------------------------------------------------------------------
            Me.update_library_permissions(target_retailer)

            'delete any contacts that need to be deleted
            Dim contacts As New user_base_collection
            contacts.get_all_users_by_retailer_id(target_retailer.ID)

            ' The order per retailer is library permissions, then every contact, then the retailer
            ' record itself.
            For Each contact As user_base In contacts
                contact.delete()
            Next

            target_retailer.Delete()

        Next

        context.Response.Write("Delete expired prospective retailers process complete " & Date.Now.ToString)

    End Sub

    ''' <summary>
    ''' Unlike the page method of the same name, this always passes 0 for all three line values,
    ''' whatever the retailer's current flags are.
    ''' </summary>
    Sub update_library_permissions(ByVal target_retailer As retailer)

        Dim new_library_permissions As New library_permission_collection
        new_library_permissions.create_default_library_permissions(target_retailer.ID, 0, 0, 0)

    End Sub


    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a fresh handler instance for each request.
            Return False
        End Get
    End Property

End Class
