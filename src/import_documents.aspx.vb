Imports System.Configuration
Imports MySql.Data.MySqlClient
Imports System.Text

Public Class import_documents
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Copies every literature row returned by get_lit_dt into documents, with one import_document
    ''' call per row. There is no Try here, so an exception on any row stops the loop and the count
    ''' message is not written.
    ''' </summary>
    Private Sub btn_populate_documents_with_literature_Click(sender As Object, e As EventArgs) Handles btn_populate_documents_with_literature.Click
        lbl_feedback.Text = String.Empty
        'Get data from the live database
        Dim imported_lit As Int32 = 0
        Dim dt_old_Literature As DataTable = get_lit_dt()

        For Each dr As DataRow In dt_old_Literature.Rows
            Dim di As New document
            di.ID = dr("id")
            di.active = 1
            di.title = dr("title")
            di.product_family_id = dr("product_family_id")
            ' Fields with no counterpart in literature get fixed values: -2 for collection and
            ' range, 0 for type, category and lock user, and an empty lock timestamp.
            di.collection_id = -2
            di.range_id = -2
            di.pdf_original_filename = dr("pdf_original_filename")
            di.pdf_file_size = dr("pdf_file_size")
            ' The date is reduced to a yyyy-MM-dd string, dropping any time part.
            di.pdf_file_date = CDate(dr("pdf_file_date")).ToString("yyyy-MM-dd")
            di.display_order = dr("display_order")
            di.image_library = dr("image_library")
            di.sydavia = dr("sydavia")
            di.kitchen_makers = dr("kitchen_makers")
            di.oblavik = dr("oblavik")
            ' Any positive value becomes 1 and zero or negative becomes 0, so an order_online of 3
            ' is imported as 1.
            If dr("order_online") > 0 Then
                di.order_online = 1
            Else
                di.order_online = 0
            End If
            di.document_type = 0
            di.document_category = 0
            di.sydavia_premium = dr("sydavia_premium")
            di.lock_timestamp = String.Empty
            di.lock_user_id = 0
            di.import_document()
            imported_lit += 1
            di = Nothing
        Next

        lbl_feedback.Text = String.Format("{0} literature itmes added to documents area. {1}", imported_lit, Now.ToString)
    End Sub
    ''' <summary>
    ''' Reads all literature rows with active of 0 or more, ordered by id, through the sydavia_db
    ''' connection string.
    ''' </summary>
    Function get_lit_dt() As DataTable
        Dim dt As New DataTable

        Dim connectStr As String = _
            ConfigurationManager.ConnectionStrings("sydavia_db").ConnectionString
        Dim mySqlConn As New MySqlConnection(connectStr)
        mySqlConn.Open()

        Dim mySqlCmd As New MySqlCommand
        mySqlCmd.Connection = mySqlConn
        Dim mySqlDataAdapter As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim sql As New StringBuilder
        Dim whereSql As New StringBuilder

        sql.Append("SELECT * FROM literature WHERE active>=0 ORDER BY id ASC")

        mySqlCmd.CommandText = sql.ToString
        ds = New DataSet
        mySqlDataAdapter.SelectCommand = mySqlCmd
        ' Finally closes and disposes the connection whether or not Fill succeeds. Tables(0) then
        ' holds the result of the single SELECT.
        Try
            mySqlDataAdapter.Fill(ds)
        Finally
            mySqlConn.Close()
            mySqlConn.Dispose()
        End Try

        dt = ds.Tables(0)

        Return dt
    End Function
End Class
