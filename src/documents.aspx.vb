Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Back-office page that lists, adds, edits, reorders and deletes documents. Only one of its three
''' views is shown at a time, chosen by page_mode.
''' </summary>
Public Class documents
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The page mode is kept in view state: 0 for the list, 1 for add, 2 for edit. A missing entry
    ''' returns Nothing, which is 0 for Integer, so a fresh page shows the list.
    ''' </summary>
    Public Property page_mode As Integer
        Get
            If ViewState("page_mode") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("page_mode"), Integer)
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("page_mode") = value
        End Set
    End Property


    ''' <summary>
    ''' This is the ID of the document open in the edit form, kept across postbacks for the save
    ''' handler. It is 0 when none is open.
    ''' </summary>
    Public Property edit_item_id As Integer
        Get
            If ViewState("edit_item_id") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("edit_item_id"), Integer)
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("edit_item_id") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The lists are filled only on the first request. On later requests the controls keep
        ' their items from view state, and filling them again would duplicate every entry.
        If Not IsPostBack Then
            'set the navigation box selection
            Dim cont As New events_controller
            cont.set_nav_selection("documents", e)

            'set the page mode
            page_mode = 0

            'clear the feedback area label text
            lbl_feedback.Text = String.Empty

            'Repopulate the product family list
            populate_product_family_list()

            'Repopulate the document type list
            populate_document_type_list()

            'Repopulate the document category list
            populate_document_category_list()

            'populate the existing documents list
            populate_existing_documents()
        End If

        ' These run on every request before any control event handler, so the placeholders match
        ' the stored mode. Handlers that change the mode call setup_page again.
        Load_ViewState()
        setup_page()

    End Sub

    ''' <summary>
    ''' Makes exactly one placeholder visible for the mode: 0 for the list, 1 for add, 2 for edit.
    ''' Any other value shows none of them.
    ''' </summary>
    Public Sub setup_page()
        'make all the placeholders invisible
        ph_existing_documents.Visible = False
        ph_add_form.Visible = False
        ph_edit_form.Visible = False

        'work out which ones need to be made visible
        Select Case page_mode
            Case 0
                ph_existing_documents.Visible = True
            Case 1
                ph_add_form.Visible = True
            Case 2
                ph_edit_form.Visible = True

        End Select
    End Sub

    ''' <summary>
    ''' This runs after every event handler, so the mode and ID stored are the final ones for the
    ''' request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'save the ViewState
        ViewState.Add("page_mode", page_mode)
        ViewState.Add("edit_item_id", edit_item_id)
    End Sub

    Protected Sub Load_ViewState()
        'read the viewstate

        If ViewState("page_mode") IsNot Nothing Then
            page_mode = DirectCast(ViewState("page_mode"), Integer)
        End If

        If ViewState("edit_item_id") IsNot Nothing Then
            edit_item_id = DirectCast(ViewState("edit_item_id"), Integer)
        End If
    End Sub

#Region "Populate Data"
    Public Sub populate_existing_documents()
        'create an instance of the collection class
        Dim docs As New document_collection

        'call the method that populates the collection
        docs.get_all_active_documents_by_display_order()

        'populate the reapeater control on the form
        rpt_existing_documents.DataSource = docs
        rpt_existing_documents.DataBind()
    End Sub

    ''' <summary>
    ''' Builds a list item for one of the fixed values: 0 Choose, -1 N/A, -2 All, -3 None. Any other
    ''' value gets empty text. Validation treats 0 or an empty value as no selection, while negative
    ''' values pass.
    ''' </summary>
    Public Function create_list_item(ByVal list_item_value As Integer) As ListItem
        'this function creates a new list item based on a passed value
        Dim li As New ListItem

        'assign the passed value
        li.Value = list_item_value

        'if choose
        Select Case list_item_value
            Case 0 : li.Text = "Please choose …"
            Case -1 : li.Text = "Not Applicable"
            Case -2 : li.Text = "All"
            Case -3 : li.Text = "None"
        End Select
        Return li
    End Function

    Public Sub populate_product_family_list()
        Dim product_families As New product_family_collection
        Dim li As ListItem
        product_families.get_active_product_families()

        'populate the collection
        For Each item As product_family In product_families
            li = New ListItem
            li.Value = item.ID
            li.Text = item.name

            lst_product_family.Items.Add(li)
        Next
        'Add a Choose... item at the top of the list
        li = create_list_item(0)
        ' Choose is inserted at index 0 after the loop so it always comes first. The add form's
        ' family list offers no N/A, All or None items.
        lst_product_family.Items.Insert(0, li)

    End Sub

    Public Sub populate_document_type_list()
        'populates the document type list
        Dim document_types As New document_type_collection
        Dim li As ListItem
        document_types.get_all_index_items()

        'popluate the collection
        For Each item As document_type In document_types
            li = New ListItem
            li.Value = item.ID
            li.Text = item.name

            lst_document_type.Items.Add(li)
        Next
        'add a choose item to the top of the list
        li = create_list_item(0)
        lst_document_type.Items.Insert(0, li)

        'hide the document category picker
        ph_document_category.Visible = False
    End Sub

    Public Sub populate_document_category_list()
        'populates the document category list
        Dim doc_cats As New document_category_collection
        Dim li As ListItem
        doc_cats.get_all_index_items()

        'popluate the collection
        For Each item As document_category In doc_cats
            li = New ListItem
            li.Value = item.ID
            li.Text = item.name

            lst_document_category.Items.Add(li)
        Next
        'add a choose item to the top of the list
        li = create_list_item(0)
        lst_document_category.Items.Insert(0, li)
    End Sub
#End Region

#Region "Populate Lists on SelectedIndexChanged"
    Private Sub lst_product_family_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_product_family.SelectedIndexChanged
        '==============================================================================================================
        'this sub populates the collections list for the selected product family
        '==============================================================================================================

        'remove all existing entries from the collection listbox and range listboxes
        lst_collections.ClearSelection()
        lst_collections.Items.Clear()

        lst_ranges.ClearSelection()
        lst_ranges.Items.Clear()

        ' A positive ID loads real child entries. A negative sentinel is copied into both child
        ' lists, preselected. Choose (0) leaves both lists empty, so their SelectedValue is empty
        ' and the save validation rejects them.
        If CType(lst_product_family.SelectedValue, Double) > 0 Then
            'this will be the standard flow by which we derive our list
            'get a collection of collections
            Dim cc As New coll_collection
            cc.get_collections_by_product_family_id(CType(lst_product_family.SelectedValue, Integer))

            'add the collections to the list
            Dim li As ListItem
            For Each item As coll In cc
                li = New ListItem
                li.Value = item.ID
                li.Text = item.collection_name
                lst_collections.Items.Add(li)
            Next

            'add a choose item to the top of the list
            li = create_list_item(0)
            ' The fixed items always take indexes 0 to 3 (Choose, N/A, All, None), and real
            ' entries follow from index 4.
            lst_collections.Items.Insert(0, li)

            Dim li_na As ListItem = create_list_item(-1)
            lst_collections.Items.Insert(1, li_na)

            Dim li_all As ListItem = create_list_item(-2)
            lst_collections.Items.Insert(2, li_all)

            Dim li_none As ListItem = create_list_item(-3)
            lst_collections.Items.Insert(3, li_none)


        ElseIf CType(lst_product_family.SelectedValue, Double) < 0 Then
            'We've selected an Ignore value (All, None or N/A)
            Dim li_ignore As ListItem = create_list_item(lst_product_family.SelectedValue)
            ' The sentinel is copied unchanged. Example: All (-2) on the family puts All in both
            ' the collection and range lists, and these pass validation without further choices.
            li_ignore.Selected = True
            lst_collections.Items.Insert(0, li_ignore)

            'add a corresponding ignore item to the range list
            Dim li_ignore_rang As ListItem = create_list_item(lst_product_family.SelectedValue)
            li_ignore_rang.Selected = True
            lst_ranges.Items.Insert(0, li_ignore_rang)
        End If

    End Sub

    Private Sub lst_collections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_collections.SelectedIndexChanged
        '==============================================================================================================
        'this subpopulates the ranges list
        '==============================================================================================================

        'remove all existing entries from the listbox
        lst_ranges.ClearSelection()
        lst_ranges.Items.Clear()

        ' The same rule applies one level down: positive loads ranges, negative copies the
        ' sentinel, and Choose leaves the range list empty.
        If CType(lst_collections.SelectedValue, Double) > 0 Then
            'this will be the standard flow by which we derive our list

            'get a collection of collections
            Dim range_coll As New range_collection
            range_coll.get_active_current_ranges_by_collection_id(CType(lst_collections.SelectedValue,
                                                            Integer), False, 0)

            'add the collections to the list
            Dim li As ListItem
            For Each item As range In range_coll
                li = New ListItem
                li.Value = item.ID
                ' Ranges show as name followed by code in brackets. Example: "Shaker" and "SH01"
                ' give "Shaker (SH01)".
                li.Text = String.Format("{0} ({1})", item.range_name, item.range_code)
                lst_ranges.Items.Add(li)
            Next

            'add a choose item to the top of the list
            li = create_list_item(0)
            lst_ranges.Items.Insert(0, li)

            Dim li_na As ListItem = create_list_item(-1)
            lst_ranges.Items.Insert(1, li_na)

            Dim li_all As ListItem = create_list_item(-2)
            lst_ranges.Items.Insert(2, li_all)

            Dim li_none As ListItem = create_list_item(-3)
            lst_ranges.Items.Insert(3, li_none)


        ElseIf CType(lst_collections.SelectedValue, Double) < 0 Then
            'We've selected an Ignore value (All, None or N/A)
            Dim li_ignore As ListItem = create_list_item(lst_collections.SelectedValue)
            li_ignore.Selected = True
            lst_ranges.Items.Insert(0, li_ignore)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds all five edit lists from scratch and selects the record's stored values. Child
    ''' lists are filled only along the branch the stored parent value leads to: a positive ID loads
    ''' real entries, and a negative sentinel is copied down.
    ''' </summary>
    Public Sub setup_lists_edit_mode(ByVal target_document As document)
        '==============================================================================================================
        'this sub sets up the listboxes in edit mode - and so performs a full sweep of all three boxes and places
        'the 'Choose' and ignore values in each if necessary.
        '==============================================================================================================

        'clear all lists
        lst_product_family_edit.Items.Clear()
        lst_collections_edit.Items.Clear()
        lst_ranges_edit.Items.Clear()
        lst_document_type_edit.Items.Clear()
        lst_document_category_edit.Items.Clear()

        'get a collection of product families
        Dim pc As New product_family_collection
        pc.get_active_product_families()

        'add the collections to the list
        Dim li As ListItem
        For Each item As product_family In pc
            li = New ListItem
            li.Value = item.ID
            li.Text = item.name
            lst_product_family_edit.Items.Add(li)
        Next

        'add a choose item to the top of the list
        Dim li_choose As ListItem = create_list_item(0)
        lst_product_family_edit.Items.Insert(0, li_choose)

        'add the N/A item
        Dim li_na As ListItem = create_list_item(-1)
        ' Unlike the add form's family list, the edit family list also offers N/A, All and None.
        lst_product_family_edit.Items.Insert(1, li_na)

        'add the All item
        Dim li_all As ListItem = create_list_item(-2)
        lst_product_family_edit.Items.Insert(2, li_all)

        'add the None item
        Dim li_none As ListItem = create_list_item(-3)
        lst_product_family_edit.Items.Insert(3, li_none)

        'find the product family and select it
        For Each item As ListItem In lst_product_family_edit.Items
            If item.Value = target_document.product_family_id Then
                item.Selected = True
                Exit For
            End If
        Next

        'if product family > 0 then get the collections
        If CType(lst_product_family_edit.SelectedValue, Double) > 0 Then
            Dim cc As New coll_collection
            cc.get_collections_by_product_family_id(CType(lst_product_family_edit.SelectedValue, Integer))

            'add the collections to the list
            Dim li_coll As ListItem
            For Each item As coll In cc
                li_coll = New ListItem
                li_coll.Value = item.ID
                li_coll.Text = item.collection_name
                lst_collections_edit.Items.Add(li_coll)
            Next

            'add a choose item to the top of the list
            Dim lic As ListItem = create_list_item(0)
            lst_collections_edit.Items.Insert(0, lic)

            Dim li_na_coll As ListItem = create_list_item(-1)
            lst_collections_edit.Items.Insert(1, li_na_coll)

            Dim li_all_coll As ListItem = create_list_item(-2)
            lst_collections_edit.Items.Insert(2, li_all_coll)

            Dim li_none_coll As ListItem = create_list_item(-3)
            lst_collections_edit.Items.Insert(3, li_none_coll)

            'find the collection and select it
            For Each item As ListItem In lst_collections_edit.Items
                If item.Value = target_document.collection_id Then
                    item.Selected = True
                    Exit For
                End If
            Next

            'if collection > 0 then get the ranges
            If CType(lst_collections_edit.SelectedValue, Double) > 0 Then
                Dim rc_ranges As New range_collection
                rc_ranges.get_active_current_ranges_by_collection_id(CType(lst_collections_edit.SelectedValue,
                                                            Integer), False, 0)

                'add the ranges to the list
                Dim li_rng As ListItem
                For Each item As range In rc_ranges
                    li_rng = New ListItem
                    li_rng.Value = item.ID
                    li_rng.Text = String.Format("{0} ({1})", item.range_name, item.range_code)
                    lst_ranges_edit.Items.Add(li_rng)
                Next

                'add a choose item to the top of the list
                Dim lir As ListItem = create_list_item(0)
                lst_ranges_edit.Items.Insert(0, lir)

                Dim li_na_rang As ListItem = create_list_item(-1)
                lst_ranges_edit.Items.Insert(1, li_na_rang)

                Dim li_all_rang As ListItem = create_list_item(-2)
                lst_ranges_edit.Items.Insert(2, li_all_rang)

                Dim li_none_rang As ListItem = create_list_item(-3)
                lst_ranges_edit.Items.Insert(3, li_none_rang)

                'find the range and select it
                For Each item As ListItem In lst_ranges_edit.Items
                    If item.Value = target_document.range_id Then
                        item.Selected = True
                        Exit For
                    End If
                Next

            ElseIf CType(lst_collections_edit.SelectedValue, Double) < 0 Then
                'We've selected an Ignore value (All, None or N/A)
                Dim li_ignore As ListItem = create_list_item(lst_collections_edit.SelectedValue)
                li_ignore.Selected = True
                lst_ranges_edit.Items.Insert(0, li_ignore)
            End If

        ElseIf CType(lst_product_family_edit.SelectedValue, Double) < 0 Then
            'We've selected an Ignore value (All, None or N/A)
            Dim li_ignore As ListItem = create_list_item(lst_product_family_edit.SelectedValue)
            li_ignore.Selected = True
            lst_collections_edit.Items.Insert(0, li_ignore)

            'add a corresponding ignore item to the range list
            Dim li_ignore_rang As ListItem = create_list_item(lst_collections_edit.SelectedValue)
            li_ignore_rang.Selected = True
            lst_ranges_edit.Items.Insert(0, li_ignore_rang)
        End If

        'populates the document type list for edit mode
        Dim document_types As New document_type_collection
        document_types.get_all_index_items()

        'popluate the collection
        Dim li_doc As ListItem
        For Each item As document_type In document_types
            li_doc = New ListItem
            li_doc.Value = item.ID
            li_doc.Text = item.name

            lst_document_type_edit.Items.Add(li_doc)
        Next
        'add a choose item to the top of the list
        li_doc = create_list_item(0)
        lst_document_type_edit.Items.Insert(0, li_doc)

        'pick the document type selected in the document
        For Each doc_type As ListItem In lst_document_type_edit.Items
            If doc_type.Value = target_document.document_type Then
                doc_type.Selected = True
                Exit For
            End If
        Next

        'populates the document category list for edit mode
        Dim doc_cats As New document_category_collection
        doc_cats.get_all_index_items()

        'popluate the collection
        Dim li_cat As ListItem
        For Each item As document_category In doc_cats
            li_cat = New ListItem
            li_cat.Value = item.ID
            li_cat.Text = item.name

            lst_document_category_edit.Items.Add(li_cat)
        Next
        'add a choose item to the top of the list
        li_cat = create_list_item(0)
        lst_document_category_edit.Items.Insert(0, li_cat)

        'pick the document category selected in the document
        For Each doc_cat As ListItem In lst_document_category_edit.Items
            If doc_cat.Value = target_document.document_category Then
                doc_cat.Selected = True
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Both child lists are reset because the ranges depend on a collection that is being
    ''' discarded.
    ''' </summary>
    Private Sub lst_product_family_edit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles _
                                                            lst_product_family_edit.SelectedIndexChanged
        '==============================================================================================================
        'this sub populates the collections list for the selected product family in edit mode
        '==============================================================================================================

        'remove all existing entries from the collection listbox and range listboxes
        lst_collections_edit.ClearSelection()
        lst_collections_edit.Items.Clear()

        lst_ranges_edit.ClearSelection()
        lst_ranges_edit.Items.Clear()

        If CType(lst_product_family_edit.SelectedValue, Double) > 0 Then
            'this will be the standard flow by which we derive our list
            'get a collection of collections
            Dim cc As New coll_collection
            cc.get_collections_by_product_family_id(CType(lst_product_family_edit.SelectedValue, Integer))

            'add the collections to the list
            Dim li As ListItem
            For Each item As coll In cc
                li = New ListItem
                li.Value = item.ID
                li.Text = item.collection_name
                lst_collections_edit.Items.Add(li)
            Next

            'add a choose item to the top of the list
            li = create_list_item(0)
            lst_collections_edit.Items.Insert(0, li)

            Dim li_na As ListItem = create_list_item(-1)
            lst_collections_edit.Items.Insert(1, li_na)

            Dim li_all As ListItem = create_list_item(-2)
            lst_collections_edit.Items.Insert(2, li_all)

            Dim li_none As ListItem = create_list_item(-3)
            lst_collections_edit.Items.Insert(3, li_none)


        ElseIf CType(lst_product_family_edit.SelectedValue, Double) < 0 Then
            'We've selected an Ignore value (All, None or N/A)
            Dim li_ignore As ListItem = create_list_item(lst_product_family_edit.SelectedValue)
            li_ignore.Selected = True
            lst_collections_edit.Items.Insert(0, li_ignore)

            'add a corresponding ignore item to the range list
            Dim li_ignore_rang As ListItem = create_list_item(lst_product_family_edit.SelectedValue)
            li_ignore_rang.Selected = True
            lst_ranges_edit.Items.Insert(0, li_ignore_rang)
        End If

    End Sub

    ''' <summary>
    ''' Only the range list depends on the collection, so only it is rebuilt.
    ''' </summary>
    Private Sub lst_collections_edit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles _
                                                        lst_collections_edit.SelectedIndexChanged
        '==============================================================================================================
        'this subpopulates the ranges list
        '==============================================================================================================

        'remove all existing entries from the listbox
        lst_ranges_edit.ClearSelection()
        lst_ranges_edit.Items.Clear()

        If CType(lst_collections_edit.SelectedValue, Double) > 0 Then
            'this will be the standard flow by which we derive our list

            'get a collection of collections
            Dim range_coll As New range_collection
            range_coll.get_active_current_ranges_by_collection_id(CType(lst_collections_edit.SelectedValue,
                                                            Integer), False, 0)

            'add the collections to the list
            Dim li As ListItem
            For Each item As range In range_coll
                li = New ListItem
                li.Value = item.ID
                li.Text = String.Format("{0} ({1})", item.range_name, item.range_code)
                lst_ranges_edit.Items.Add(li)
            Next

            'add a choose item to the top of the list
            li = create_list_item(0)
            lst_ranges_edit.Items.Insert(0, li)

            Dim li_na As ListItem = create_list_item(-1)
            lst_ranges_edit.Items.Insert(1, li_na)

            Dim li_all As ListItem = create_list_item(-2)
            lst_ranges_edit.Items.Insert(2, li_all)

            Dim li_none As ListItem = create_list_item(-3)
            lst_ranges_edit.Items.Insert(3, li_none)


        ElseIf CType(lst_collections_edit.SelectedValue, Double) < 0 Then
            'We've selected an Ignore value (All, None or N/A)
            Dim li_ignore As ListItem = create_list_item(lst_collections_edit.SelectedValue)
            li_ignore.Selected = True
            lst_ranges_edit.Items.Insert(0, li_ignore)
        End If

    End Sub

    Private Sub lst_document_type_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_document_type.SelectedIndexChanged
        ' Type 4 is the only type that needs a category. Both save handlers require one only for
        ' that type.
        If CType(lst_document_type.SelectedValue, Double) = 4 Then
            'show the document category list
            ph_document_category.Visible = True
        Else
            'hide the document category list
            lst_document_category.ClearSelection()
            ' When the category is hidden it is reset to Choose, so documents of other types are
            ' saved with category "0" rather than a stale choice.
            lst_document_category.SelectedIndex = 0
            ph_document_category.Visible = False
        End If
    End Sub

    Private Sub lst_document_type_edit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_document_type_edit.SelectedIndexChanged
        ' This is the edit-form copy of the same rule for type 4.
        If CType(lst_document_type_edit.SelectedValue, Double) = 4 Then
            'show the document category list
            ph_edit_document_category.Visible = True
        Else
            'hide the document category list
            lst_document_category_edit.ClearSelection()
            lst_document_category_edit.SelectedIndex = 0
            ph_edit_document_category.Visible = False
        End If
    End Sub
#End Region

#Region "Non data buttons"
    ''' <summary>
    ''' Switches to the add form with empty fields. Each list is cleared before being repopulated,
    ''' because the populate methods append to whatever items are already there.
    ''' </summary>
    Private Sub btn_mode_add_Click(sender As Object, e As EventArgs) Handles btn_mode_add.Click
        'this sub switches the form into add mode, clears the feedback areas and empties and repopulates the lists

        'Set the page mode
        page_mode = 1

        'Clear the fields
        tb_title.Text = String.Empty
        tb_file_date.Text = String.Empty

        'clear all lists
        lst_product_family.Items.Clear()
        lst_collections.Items.Clear()
        lst_ranges.Items.Clear()

        'repopulate the product families list
        populate_product_family_list()

        'empty and reset the check boxes
        cb_image_library.Checked = False
        cb_sydavia.Checked = False
        cb_kitchen_makers.Checked = False
        cb_oblavik.Checked = False
        cb_sydavia_premium.Checked = False
        cb_order_online.Checked = False

        'clear and repopulate the document types list
        lst_document_type.Items.Clear()
        populate_document_type_list()

        'clear and repopulate the document category list
        lst_document_category.Items.Clear()
        populate_document_category_list()

        setup_page()
    End Sub

    ''' <summary>
    ''' This handles cancel on both the add and edit forms. The delete panel has its own cancel.
    ''' </summary>
    Private Sub btn_general_cancel_Click(sender As Object, e As EventArgs) Handles btn_add_cancel.Click, btn_edit_cancel.Click
        'this sub cancels any add, edit or delete functionality with the exception of image replacement
        'reset the id value
        edit_item_id = 0

        'set the mode to standard view
        page_mode = 0

        setup_page()

    End Sub

    ''' <summary>
    ''' Opens the clicked document in the edit form. Stored flags are converted to numbers, and any
    ''' nonzero value ticks its checkbox. An order_online value of 2 or 3 therefore shows as checked
    ''' and is kept by the edit save while the box stays checked.
    ''' </summary>
    Protected Sub btn_edit_document_Click(sender As Object, e As EventArgs)
        '==============================================================================================================
        'this sub puts the required record into edit mode ready for changes to be entered
        '==============================================================================================================
        'reset the edit_item_id property
        edit_item_id = 0

        Dim btn As Button = sender
        Dim myrecord As New document(CType(btn.CommandArgument, Integer), False)

        'check that we actually found the record
        If myrecord.ID <> 0 Then
            'set the edit_item_id property as this hold the clicked record's ID
            edit_item_id = btn.CommandArgument

            'set the page mode
            page_mode = 2


            'set up the image
            'set the default image
            Dim png_default_location As String = "~/uploads/documents/preview_image/acrobat-icon.png"
            ' The preview is looked up as {id}.jpg, the same name used by upload and delete.
            ' Without it the default icon is shown.
            Dim jpg_location As String = String.Format("{0}{1}.jpg", "~/uploads/documents/preview_image/", myrecord.ID)

            'check if the file exists
            If File.Exists(Server.MapPath(jpg_location)) Then
                img_preview_edit.ImageUrl = jpg_location
            Else 'no jpg file found
                'set the default png as the image url
                img_preview_edit.ImageUrl = png_default_location
            End If

            'images have been set
            'checks for string values and populate the textboxes and labels
            'set the title textbox
            tb_title_edit.Text = myrecord.title

            'set up the date box
            tb_file_date_edit.Text = CType(myrecord.pdf_file_date, Date).ToString("yyyy-MM-dd")

            'checks for boolean values and check the corresponding checkboxes
            'Image library checkbox
            cb_image_library_edit.Checked = Convert.ToInt16(myrecord.image_library)

            'Sydavia checkbox
            cb_sydavia_edit.Checked = Convert.ToInt16(myrecord.sydavia)

            'kitchen_makers checkbox
            cb_kitchen_makers_edit.Checked = Convert.ToInt16(myrecord.kitchen_makers)

            'oblavik checkbox
            cb_oblavik_edit.Checked = Convert.ToInt16(myrecord.oblavik)

            'order online checkbox
            cb_order_online_edit.Checked = Convert.ToInt16(myrecord.order_online)

            'Sydavia Premium checkbox
            cb_sydavia_premium_edit.Checked = Convert.ToInt16(myrecord.sydavia_premium)

            'Setup the lists up for edit mode
            setup_lists_edit_mode(myrecord)

            'choose Document Type from ID property
            'clear the document type setting
            lst_document_type_edit.ClearSelection()
            ' The type is selected again after clearing, so only the record's type is selected.
            ' The category placeholder below follows that choice.
            For Each li As ListItem In lst_document_type_edit.Items
                If li.Value = myrecord.document_type Then
                    li.Selected = True
                    Exit For
                End If
            Next

            'check if the list is set to technical information
            If CType(lst_document_type_edit.SelectedValue, Double) = 4 Then
                'we've selected technical information so show the document category option
                ph_edit_document_category.Visible = True
            Else
                'we've selected something else, so don't show the document category option
                ph_edit_document_category.Visible = False
            End If

            'choose Document Category from ID property
            'clear the document category setting
            lst_document_category_edit.ClearSelection()
            For Each li As ListItem In lst_document_category_edit.Items
                If li.Value = myrecord.document_category Then
                    li.Selected = True
                    Exit For
                End If
            Next

            setup_page()
        End If
    End Sub

    ''' <summary>
    ''' When there are no documents, only the footer's empty label is shown.
    ''' </summary>
    Private Sub rpt_existing_documents_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_existing_documents.ItemDataBound
        '==============================================================================================================
        'populates the repeater list with records
        '==============================================================================================================

        If CType(rpt_existing_documents.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then
            'no records found
            If e.Item.ItemType = ListItemType.Footer Then
                'show the  no records label
                DirectCast(e.Item.FindControl("lbl_existing_documents_empty"), Label).Visible = True
            End If
        Else

            ' Only item rows are filled. The stored date string, saved as yyyy-MM-dd, is parsed
            ' with the server culture and shown as dd/MM/yyyy.
            If e.Item.ItemType = ListItemType.Item Or _
               e.Item.ItemType = ListItemType.AlternatingItem Then
                'a record has been found so process the DataItem
                Dim myrecord As document = e.Item.DataItem

                'Populate images labels etc
                'set up the title
                DirectCast(e.Item.FindControl("lbl_title"), Label).Text = myrecord.title.Trim

                'set up the original filename
                DirectCast(e.Item.FindControl("lbl_pdf_original_filename"), Label).Text = myrecord.pdf_original_filename.Trim

                'set up the file date
                DirectCast(e.Item.FindControl("lbl_pdf_file_date"), Label).Text = CType(myrecord.pdf_file_date.Trim, Date).ToString("dd/MM/yyyy")

                'set up the product family
                DirectCast(e.Item.FindControl("lbl_product_family"), Label).Text = myrecord.product_family_name

                'set up the publication locations. This can hold a string of locations
                Dim lbl_show_on_site As Label = e.Item.FindControl("lbl_show_on_site")
                ' Site names are joined with "<br/>", added only when text is already present. The
                ' label renders this text as markup.
                Dim lbl_txt As String = String.Empty

                'Image library date
                'the .net database booleans look odd when looking at the db tables because they are not
                'standard 0 and 1 values but are ASCII characters which translate when converted to a
                'numerical value.
                If Convert.ToBoolean(myrecord.image_library) Then lbl_txt = "Image Library"
                'Sydavia
                If Convert.ToBoolean(myrecord.sydavia) Then
                    If lbl_txt.Trim.Length <> 0 Then lbl_txt = lbl_txt & "<br/>"
                    lbl_txt = lbl_txt & "Sydavia"
                End If
                'kitchen_makers
                If Convert.ToBoolean(myrecord.kitchen_makers) Then
                    If lbl_txt.Trim.Length <> 0 Then lbl_txt = lbl_txt & "<br/>"
                    lbl_txt = lbl_txt & "Hearthline"
                End If
                'oblavik
                If Convert.ToBoolean(myrecord.oblavik) Then
                    If lbl_txt.Trim.Length <> 0 Then lbl_txt = lbl_txt & "<br/>"
                    lbl_txt = lbl_txt & "Washstand Interiors"
                End If

                'This is a simple integer field hence the need for a case
                'order online
                If myrecord.order_online > 0 Then
                    ' Only order_online values 1 to 3 add a line. Other positive values add
                    ' nothing.
                    Select Case myrecord.order_online
                        Case 1
                            If lbl_txt.Trim.Length <> 0 Then lbl_txt = lbl_txt & "<br/>"
                            lbl_txt = lbl_txt & "Order Online Technical Drawing"
                        Case 2
                            If lbl_txt.Trim.Length <> 0 Then lbl_txt = lbl_txt & "<br/>"
                            lbl_txt = lbl_txt & "Order Online Door Matrix"
                        Case 3
                            If lbl_txt.Trim.Length <> 0 Then lbl_txt = lbl_txt & "<br/>"
                            lbl_txt = lbl_txt & "Order Online Order Form"
                    End Select
                End If

                'assign the text
                lbl_show_on_site.Text = lbl_txt

                'set up the sydavia_premium label
                Dim lbl_sydavia_premium As Label = e.Item.FindControl("lbl_sydavia_premium")
                Dim sydavia_premium_title As String = String.Empty
                If Convert.ToBoolean(myrecord.sydavia_premium) Then sydavia_premium_title = "Sydavia Premium"
                lbl_sydavia_premium.Text = sydavia_premium_title

                'set up the image
                Dim preview_image As Image = e.Item.FindControl("img_preview")

                'set the default image
                Dim png_default_location As String = "~/uploads/documents/preview_image/acrobat-icon.png"
                Dim jpg_location As String = String.Format("{0}{1}.jpg", "~/uploads/documents/preview_image/", myrecord.ID)

                'check if the file exists
                If File.Exists(Server.MapPath(jpg_location)) Then
                    preview_image.ImageUrl = jpg_location
                Else 'no jpg file found

                    'set the default png as the image url
                    preview_image.ImageUrl = png_default_location
                End If

                'set up the buttons
                DirectCast(e.Item.FindControl("btn_image_up"), Button).CommandArgument = myrecord.ID
                ' Each button carries the document ID, which its click handler reads back on the
                ' next postback.
                DirectCast(e.Item.FindControl("btn_image_down"), Button).CommandArgument = myrecord.ID
                DirectCast(e.Item.FindControl("btn_edit_document"), Button).CommandArgument = myrecord.ID
                DirectCast(e.Item.FindControl("btn_delete_document"), Button).CommandArgument = myrecord.ID
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves a document one place up by swapping display orders with the document directly above
    ''' it. Order 1 is the top, so nothing happens there. The swap relies on display orders being
    ''' contiguous from 1, which the upload and delete handlers maintain.
    ''' </summary>
    Protected Sub btn_image_up_Click(sender As Object, e As EventArgs)
        '==============================================================================================================
        'this button moves the document up one if not the first item
        '==============================================================================================================
        Dim btn As Button = sender
        Dim target_id As Integer = btn.CommandArgument

        'get the document by the target ID
        Dim mydoc As New document(target_id, False)

        'check the target document is not top
        If mydoc.display_order <> 1 Then
            'get the collection
            Dim docs As New document_collection
            docs.get_all_active_documents_by_display_order()

            'cycle through till we reach the item above
            For Each doc As document In docs
                ' The test compares against mydoc, which was loaded separately, so changing the
                ' target inside this loop cannot affect which neighbour matches. Example: target
                ' at 5 and neighbour at 4 become 4 and 5.
                If doc.display_order = mydoc.display_order - 1 Then
                    doc.display_order = doc.display_order + 1
                    doc.Save()
                End If
                If doc.ID = target_id Then
                    'this is the target document
                    doc.display_order = doc.display_order - 1
                    doc.Save()
                End If
            Next

            'repopulate the repeater
            populate_existing_documents()
        End If
    End Sub

    ''' <summary>
    ''' Moves a document one place down by swapping display orders with the document directly below
    ''' it. Nothing happens when it already has the highest order.
    ''' </summary>
    Protected Sub btn_image_down_Click(sender As Object, e As EventArgs)
        '==============================================================================================================
        'this button moves the document down one if not the last item
        '==============================================================================================================
        Dim btn As Button = sender
        Dim target_id As Integer = btn.CommandArgument

        'get the document by the target ID
        Dim mydoc As New document(target_id, False)

        'get the bottom document
        Dim docs As New document_collection
        docs.get_all_active_documents_by_display_order()
        ' The collection is sorted by display order, so its last entry holds the highest display
        ' order.
        Dim bottom_doc As document = docs(docs.Count - 1)

        If mydoc.display_order < bottom_doc.display_order Then

            'cycle through till we reach the item below
            For Each doc As document In docs
                If doc.ID = target_id Then
                    'this is the target document
                    doc.display_order = doc.display_order + 1
                    doc.Save()
                End If
                ' The ID check is required. Earlier in this same pass the target was already moved
                ' to the old order plus one, so without the check it would match and be moved
                ' straight back.
                If doc.ID <> target_id And doc.display_order = mydoc.display_order + 1 Then
                    doc.display_order = doc.display_order - 1
                    doc.Save()
                End If
            Next

            'repopulate the repeater
            populate_existing_documents()
        End If
    End Sub

    Protected Sub btn_delete_document_Click(sender As Object, e As EventArgs)
        '==============================================================================================================
        'this button sets up the delete confirmation panel
        '==============================================================================================================
        Dim _btn As Button = sender
        ' The ID is stored on the confirm button so the next postback knows which document to
        ' delete. The panel opens only if the document is found.
        Dim _id As Integer = _btn.CommandArgument

        'assign the received id to the command argument
        btn_confirm_delete.CommandArgument = _id

        'get the record to be deleted
        Dim _obj_id As New document(_id, False)

        If _obj_id.ID <> 0 Then
            'we have found a valid record
            lbl_confirm_delete_title.Text = _obj_id.title
            lbl_confirm_delete_pdf_original_filename.Text = _obj_id.pdf_original_filename

            'make the confirm delete panel visible
            pnl_confirm_delete.Visible = True
        End If


    End Sub

    ''' <summary>
    ''' The steps run in this order: linked range_literature rows are removed, later documents are
    ''' renumbered, the record is deleted, then its PDF and preview files are removed by ID. Finally
    ''' the list is rebound.
    ''' </summary>
    Private Sub btn_confirm_delete_Click(sender As Object, e As EventArgs) Handles btn_confirm_delete.Click
        '==============================================================================================================
        'this button confirms the delete functionality and deletes as appropriate
        '==============================================================================================================
        'get the document id from the command argument
        Dim _btn As Button = sender
        Dim _id As Integer = _btn.CommandArgument

        'delete any range_literature items that reference this document
        Dim mrl As New range_literature
        mrl.delete_range_literature_items_by_literature_id(_id)

        'delete the designated record
        'get the document by the target ID
        Dim mydoc As New document(_id, False)

        'get the bottom document
        Dim docs As New document_collection
        docs.get_all_active_documents_by_display_order()
        Dim bottom_doc As document = docs(docs.Count - 1)

        ' This closes the gap left by the deleted document. Example: deleting order 3 of 5 turns 4
        ' and 5 into 3 and 4. When the bottom document is deleted, no other order changes.
        If mydoc.display_order < bottom_doc.display_order Then
            'cycle through and move the documents below up by one
            For Each doc As document In docs
                If doc.display_order > mydoc.display_order Then
                    doc.display_order = doc.display_order - 1
                    doc.Save()
                End If
            Next
        End If

        ' The file paths below are built from mydoc.ID after this call.
        mydoc.Delete()

        'remove the saved files from the server
        'Set the pathames
        Dim pdf_filepath As String = String.Format("{0}{1}.pdf", _
                                                    Server.MapPath("/uploads/documents/pdf/"), mydoc.ID)

        ' These paths are resolved from the site root ('/'), while the preview URLs use the
        ' application root ('~/'). Both must map to the same folders for the files to be found.
        Dim image_filepath As String = String.Format("{0}{1}.jpg", _
                                                    Server.MapPath("/uploads/documents/preview_image/"), mydoc.ID)

        'Delete the saved file jpg and pdf file from the server
        Try : File.Delete(pdf_filepath) : Catch ex As Exception : End Try
        ' A missing file or a failed delete is ignored, so the list still refreshes and the
        ' feedback still shows.
        Try : File.Delete(image_filepath) : Catch ex As Exception : End Try

        'recreate the documents list
        populate_existing_documents()

        'show the feedback
        lbl_feedback.Text = "Document deleted."

        'hide the confirm_delete
        pnl_confirm_delete.Visible = False

    End Sub

    Private Sub btn_confirm_delete_cancel_Click(sender As Object, e As EventArgs) Handles btn_confirm_delete_cancel.Click
        '==============================================================================================================
        'this button cancels the delete functionality and hides the panel
        '==============================================================================================================
        populate_existing_documents()

        'hide the confirm_delete panel
        pnl_confirm_delete.Visible = False
    End Sub

    Protected Sub btn_upload_Click(sender As Object, e As EventArgs) Handles btn_upload.Click
        '==============================================================================================================
        'this button validates and saves the document upload
        '==============================================================================================================
        'declare vars
        Dim mydocument As document
        Dim doc_id As Integer

        Dim error_found As Boolean = False


        'validate the input

        'Check that a file has been sent
        If fu_1.HasFile = False Then
            error_found = True
            'Display common error message box
            Dim custom_val As New CustomValidator
            ' Each failed check adds an already-invalid CustomValidator in group "form_group", so
            ' its message appears in the validation summary. It also flags the inline validator
            ' beside the field. The group name must match the summary's group.
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must select a document file, an accompanying image file is optional."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_files.IsValid = False
        End If

        'Title field validation
        If tb_title.Text.Trim.Length = 0 Then
            'No value defined in the title textbox
            error_found = True
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must enter a title."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_title.IsValid = False
        End If

        'check that a valid date has been entered
        If Not IsDate(tb_file_date.Text.Trim) Then
            'No valid date in the file date textbox
            error_found = True
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must enter a file date."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_file_date.IsValid = False
        End If


        'product family validation
        If lst_product_family.SelectedValue = "0" Or lst_product_family.SelectedValue = String.Empty Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must make a selection from the product family menu."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_product_family.IsValid = False
        End If

        'collection validation
        If lst_collections.SelectedValue = "0" Or lst_collections.SelectedValue = String.Empty Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must make a selection from the collection menu."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_collection.IsValid = False
        End If

        'range validation
        If lst_ranges.SelectedValue = "0" Or lst_ranges.SelectedValue = String.Empty Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must make a selection from the range menu."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_range.IsValid = False
        End If

        'Document Type validation
        If lst_document_type.SelectedValue = "0" Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must choose a document type setting."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_document_type.IsValid = False
        End If

        'Document Category validation
        If lst_document_type.SelectedValue = "4" And lst_document_category.SelectedValue = "0" Then
            'check that the dcoument category has been selected
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must choose a document category for this technical information document."
            custom_val.ValidationGroup = "form_group"
            Page.Validators.Add(custom_val)
            custom_val_document_category.IsValid = False
        End If


        'Now do the setup for file upload validation

        'If file is present then check
        If error_found = False Then

            ' The file checks run only when every field check passed. Errors from here on are
            ' written to lbl_feedback, not to the popup summary.
            Dim file_count As Integer = 0
            Dim pdf_update_required As Boolean = False

            'Now validate the file types
            'only 'PDF' and 'JPG' formats are accepted in this upload
            Dim hpf As HttpPostedFile
            ' Request.Files holds every file input posted with the form, not only fu_1. Inputs
            ' left empty arrive with a blank file name and are skipped, so file_count counts only
            ' real files.
            Dim con As HttpFileCollection = Request.Files

            For i As Integer = 0 To con.Count - 1

                hpf = CType(con(i), HttpPostedFile)

                If hpf.FileName.Trim.Length <> 0 Then
                    file_count += 1

                    'Get extension
                    Dim myFileExt As String = Path.GetExtension(hpf.FileName)

                    ' The extension check ignores case, so ".PDF" and ".JPG" pass. Any other
                    ' extension stops the whole upload before a record is created.
                    If LCase(myFileExt) <> ".pdf" And LCase(myFileExt) <> ".jpg" Then
                        'set the label text
                        lbl_feedback.Text = "Unsupported file type detected. Only PDF and JPG file types are accepted for document uploads."
                        error_found = True
                        Exit For
                    Else
                        If LCase(myFileExt) = ".pdf" Then
                            pdf_update_required = True
                        ElseIf LCase(myFileExt) = ".jpg" Then
                            'image update required
                        End If
                    End If
                End If
            Next

            'if no errors
            If error_found = False Then

                'Onto the second stage which is to ensure that at least one file has been selected
                'Check that at least one file has been selected
                If file_count = 0 Then
                    'no files to upload
                    lbl_feedback.Text = "You must select a document PDF file. A preview JPG image file is optional."
                    Exit Sub
                Else
                    'if a PDF has been selected then create the document record
                    If pdf_update_required = True Then
                        'get the next display order value
                        Dim next_display_order_value As Integer = 1
                        ' The next display order is the highest current order plus one, or 1 when
                        ' there are no active documents. Example: orders 1 to 7 give 8.
                        Dim docs As New document_collection
                        docs.get_all_active_documents_by_display_order()
                        If docs.Count <> 0 Then
                            'there are records in the database so get the next display order value
                            next_display_order_value = DirectCast(docs(docs.Count - 1), document).display_order + 1
                        End If

                        'create a new instance of the document object
                        mydocument = New document

                        'Set any flags or non modifiable fields
                        doc_id = 0
                        ' The record is saved before any file is written, because both files are
                        ' named by the ID that Save returns. The original filename and file size
                        ' start empty and zero, and are filled in once a PDF is placed.
                        mydocument.active = 1

                        'start populating the document object
                        'Title
                        mydocument.title = tb_title.Text.Trim

                        'Product Family
                        mydocument.product_family_id = lst_product_family.SelectedValue.ToString.Trim

                        'Collection
                        mydocument.collection_id = lst_collections.SelectedValue.ToString.Trim

                        'Range
                        mydocument.range_id = lst_ranges.SelectedValue.ToString.Trim

                        'Document File Date
                        mydocument.pdf_file_date = CType(tb_file_date.Text.Trim, Date).ToString("yyyy-MM-dd")

                        'Display order
                        mydocument.display_order = next_display_order_value

                        'Publication Locations - The .net database booleans look odd when looking at the db
                        'tables because they are not standard 0 and 1 values but are ASCII characters
                        'which translate when converted to a numerical value. This approach leaves the
                        'database with a standard value of 0 or 1 which other ASP sites can still recognise.

                        'Image Library
                        mydocument.image_library = Convert.ToInt16(cb_image_library.Checked)

                        'Sydavia
                        mydocument.sydavia = Convert.ToInt16(cb_sydavia.Checked)

                        'kitchen_makers
                        mydocument.kitchen_makers = Convert.ToInt16(cb_kitchen_makers.Checked)

                        'oblavik
                        mydocument.oblavik = Convert.ToInt16(cb_oblavik.Checked)

                        'Order online checkbox
                        mydocument.order_online = Convert.ToInt16(cb_order_online.Checked)

                        'Document Type
                        mydocument.document_type = lst_document_type.SelectedValue.ToString.Trim

                        'Document Category
                        mydocument.document_category = lst_document_category.SelectedValue.ToString.Trim

                        'Sydavia Premium
                        mydocument.sydavia_premium = Convert.ToInt16(cb_sydavia_premium.Checked)

                        'Lock timestamp
                        mydocument.lock_timestamp = String.Empty

                        'Lock user ID
                        mydocument.lock_user_id = 0

                        'Original pdf filname
                        mydocument.pdf_original_filename = ""

                        'pdf filesize
                        mydocument.pdf_file_size = 0

                        'Save and return the new ID
                        doc_id = mydocument.Save()


                        'Now distribute the files to their correct folders
                        For i As Integer = 0 To con.Count - 1
                            hpf = CType(con(i), HttpPostedFile)

                            If hpf.FileName.Trim.Length <> 0 Then
                                'Get extension
                                Dim myFileExt As String = LCase(Path.GetExtension(hpf.FileName))

                                ' If more than one PDF is posted, each one overwrites {id}.pdf and
                                ' saves the size again, so the last PDF in the form decides the
                                ' stored size.
                                Select Case myFileExt
                                    Case ".pdf"

                                        'Store to the uploads folder
                                        Dim ppdf_filepath As String = Server.MapPath("/uploads/documents/pdf/")
                                        'Check whether directory exists or not
                                        If Not System.IO.Directory.Exists(ppdf_filepath) Then
                                            System.IO.Directory.CreateDirectory(ppdf_filepath)
                                        End If

                                        'get the requsite document object
                                        Dim ddoc As New document(doc_id, False)

                                        'set the pdf_original_filename and filesize
                                        Dim pdf_original_filename As String = String.Format("{0}.pdf", _
                                                                                            format_filename(ddoc.title.Trim()))
                                        ' The stored original filename comes from the title, not
                                        ' the uploaded name. Example: the title "Spring Range:
                                        ' Guide" becomes "spring-range-guide.pdf".
                                        ddoc.pdf_original_filename = pdf_original_filename
                                        ' The size is stored in megabytes to one decimal place.
                                        ' Example: 2,621,440 bytes gives 2.5. Math.Round rounds
                                        ' halves to even, so 262,144 bytes (0.25) gives 0.2.
                                        ddoc.pdf_file_size = ConvertBytesToMegabytes(hpf.ContentLength, 1)
                                        ddoc.Save()

                                        'save the file
                                        Try
                                            hpf.SaveAs(String.Format("{0}{1}.pdf", ppdf_filepath, doc_id))
                                        Catch ex As Exception
                                            ddoc.Delete()
                                            Try : File.Delete(String.Format("{0}{1}.jpg", Server.MapPath("/uploads/documents/preview_image/"), doc_id)) : Catch ex2 As Exception : End Try
                                            lbl_feedback.Text = "The document file could not be saved. The document has not been published."
                                            Exit Sub
                                        End Try

                                    Case ".jpg"

                                        'Store to the uploads folder
                                        Dim pimages_filepath As String = Server.MapPath("/uploads/documents/preview_image/")
                                        'Check whether directory exists or not
                                        If Not System.IO.Directory.Exists(pimages_filepath) Then
                                            System.IO.Directory.CreateDirectory(pimages_filepath)
                                        End If

                                        'Save all the files
                                        Dim temp_image_name As String = String.Format("{0}.tmp.jpg", Guid.NewGuid().ToString("N"))

                                        ' The JPG is first written under a temporary name, then a
                                        ' resized copy is written as {id}.jpg and the temporary
                                        ' file is removed. Failures while saving or deleting are
                                        ' ignored, so the record stays even without a preview.
                                        Try : hpf.SaveAs(String.Format("{0}{1}", pimages_filepath, temp_image_name)) : Catch ex As Exception : End Try

                                        'Resize image and save to the preview image folder
                                        Dim myTools As class_tools = New class_tools
                                        myTools.resize_and_place_image(2, String.Format("{0}{1}", pimages_filepath, temp_image_name), String.Format("{0}{1}.jpg", pimages_filepath, doc_id), 350)
                                        'Delete temp image if it exists
                                        Try : File.Delete(String.Format("{0}{1}", pimages_filepath, temp_image_name)) : Catch ex As Exception : End Try

                                End Select
                            End If
                        Next

                        'set the feedback label text
                        lbl_feedback.Text = "Your document has been published."

                        'reset the add form (this is done because going to the edit form hides the add form so the state of the
                        'select menus can change once we go back to the add form so wee have to reset them

                        'Clear the fields
                        tb_title.Text = String.Empty
                        tb_file_date.Text = String.Empty

                        'clear all lists
                        lst_product_family.Items.Clear()
                        ' The add-form lists are left empty here. btn_mode_add clears and
                        ' repopulates them before the add form is shown again.
                        lst_collections.Items.Clear()
                        lst_ranges.Items.Clear()

                        'empty and reset the check boxes
                        cb_image_library.Checked = False
                        cb_sydavia.Checked = False
                        cb_kitchen_makers.Checked = False
                        cb_oblavik.Checked = False
                        cb_order_online.Checked = False
                        cb_sydavia_premium.Checked = False

                        'clear the document types list
                        lst_document_type.Items.Clear()

                        'clear the document category list
                        lst_document_category.Items.Clear()

                        'create the documents list
                        populate_existing_documents()

                        'swop back to view mode
                        page_mode = 0

                        'setup the page
                        setup_page()

                        Exit Sub
                    Else
                        'no PDF was selected, so no record can be created
                        lbl_feedback.Text = "You must select a document PDF file. A preview JPG image file is optional."
                    End If
                End If
            End If
        Else
            'show any errors
            Dim myScript As StringBuilder = New StringBuilder
            ' The script is registered through ScriptManager so that it also runs after partial
            ' postbacks from the update panels. This branch is reached only for field validation
            ' errors.
            myScript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

            'Run the script
            ScriptManager.RegisterStartupScript(pnl_form_feedback, pnl_form_feedback.GetType(), "show_error", _
                                                myScript.ToString, True)
        End If

    End Sub

    ''' <summary>
    ''' Loads the stored record and overwrites only the fields on the form. Display order, the PDF
    ''' filename and the file size keep their stored values. No files are read or written here. Lock
    ''' fields are cleared on every save.
    ''' </summary>
    Protected Sub btn_edit_save_Click(sender As Object, e As EventArgs) Handles btn_edit_save.Click
        '==============================================================================================================
        'this button validates and saves the edited document
        '==============================================================================================================

        Dim error_found As Boolean = False

        'validate the input

        'Title field validation
        If tb_title_edit.Text.Trim.Length = 0 Then
            'No value defined in the title textbox
            error_found = True
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must enter a title."
            ' The edit form uses its own group, "form_group_edit", so its messages stay apart from
            ' the add form's.
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_title_edit.IsValid = False
        End If

        'check that a valid date has been entered
        If Not IsDate(tb_file_date_edit.Text.Trim) Then
            'No valid date in the file date textbox
            error_found = True
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must enter a file date."
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_file_date_edit.IsValid = False
        End If

        'product family validation
        If lst_product_family_edit.SelectedValue = "0" Or lst_product_family_edit.SelectedValue = String.Empty Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must make a selection from the product family menu."
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_product_family_edit.IsValid = False
        End If

        'collection validation
        If lst_collections_edit.SelectedValue = "0" Or lst_collections_edit.SelectedValue = String.Empty Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must make a selection from the collection menu."
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_collection_edit.IsValid = False
        End If

        'range validation
        If lst_ranges_edit.SelectedValue = "0" Or lst_ranges_edit.SelectedValue = String.Empty Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must make a selection from the range menu."
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_range_edit.IsValid = False
        End If

        'Document Type validation
        If lst_document_type_edit.SelectedValue = "0" Then
            'the value of the product selected is equal to "0" which relates to the Choose value
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must choose a document type setting."
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_document_type_edit.IsValid = False
        End If


        'Document Category validation
        If lst_document_type_edit.SelectedValue = "4" And lst_document_category_edit.SelectedValue = "0" Then
            'check that the dcoument category has been selected
            error_found = True

            'Display common error message box
            Dim custom_val As New CustomValidator
            custom_val.IsValid = False
            custom_val.ErrorMessage = "You must choose a document category for this technical information document."
            custom_val.ValidationGroup = "form_group_edit"
            Page.Validators.Add(custom_val)
            custom_val_document_category_edit.IsValid = False
        End If

        'if an error has been found then show it
        If error_found = True Then

            Dim myScript As StringBuilder = New StringBuilder
            myScript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

            'Run the script
            ScriptManager.RegisterStartupScript(pnl_form_feedback, pnl_form_feedback.GetType(), "show_error", _
                                                myScript.ToString, True)
        Else 'we have no errors

            'Set up an instance of the document object based on the edit_item_id
            Dim mydocument As New document(edit_item_id, False)

            'Set up the basic flags and attributes
            mydocument.active = 1

            'start populating the document object
            'Title
            mydocument.title = tb_title_edit.Text.Trim

            'Product Family
            mydocument.product_family_id = lst_product_family_edit.SelectedValue.ToString.Trim

            'Collection
            mydocument.collection_id = lst_collections_edit.SelectedValue.ToString.Trim

            'Range
            mydocument.range_id = lst_ranges_edit.SelectedValue.ToString.Trim

            'Document pdf file date
            mydocument.pdf_file_date = CType(tb_file_date_edit.Text.Trim, Date).ToString("yyyy-MM-dd")

            'Display Order remains unchanged so assign the current display order
            mydocument.display_order = mydocument.display_order

            'The .net database booleans look odd when looking at the db
            'tables because they are not standard 0 and 1 values but are ASCII characters
            'which translate when converted to a numerical value. This approach leaves the
            'database with a standard value of 0 or 1 which other ASP sites can still recognise.

            'Image libraryr
            mydocument.image_library = Convert.ToInt16(cb_image_library_edit.Checked)

            'Sydavia
            mydocument.sydavia = Convert.ToInt16(cb_sydavia_edit.Checked)

            'kitchen_makers
            mydocument.kitchen_makers = Convert.ToInt16(cb_kitchen_makers_edit.Checked)

            'oblavik
            mydocument.oblavik = Convert.ToInt16(cb_oblavik_edit.Checked)

            'Order online checkbox
            If Not (cb_order_online_edit.Checked AndAlso mydocument.order_online > 0) Then
                mydocument.order_online = Convert.ToInt16(cb_order_online_edit.Checked)
            End If

            'Document Type
            mydocument.document_type = lst_document_type_edit.SelectedValue.ToString.Trim

            'Document Category
            mydocument.document_category = lst_document_category_edit.SelectedValue.ToString.Trim

            'Sydavia Premium
            mydocument.sydavia_premium = Convert.ToInt16(cb_sydavia_premium_edit.Checked)

            'Lock timestamp
            mydocument.lock_timestamp = String.Empty

            'Lock user ID
            mydocument.lock_user_id = 0

            'now save the edited document
            mydocument.Save()

            'set the feedback label text and make it visible
            lbl_feedback.Text = "Your document information has been updated."

            'clear fields
            tb_title_edit.Text = String.Empty
            tb_file_date_edit.Text = String.Empty

            'clear all lists
            lst_product_family_edit.Items.Clear()
            lst_collections_edit.Items.Clear()
            lst_ranges_edit.Items.Clear()

            'empty and reset the check boxes
            cb_image_library_edit.Checked = False
            cb_sydavia_edit.Checked = False
            cb_kitchen_makers_edit.Checked = False
            cb_oblavik_edit.Checked = False
            cb_sydavia_premium_edit.Checked = False

            'clear the lists
            lst_document_type_edit.Items.Clear()
            lst_document_category_edit.Items.Clear()

            'create the documents list
            populate_existing_documents()

            'sswop back to view mode
            page_mode = 0

            'setup the page
            setup_page()
        End If

    End Sub

    ''' <summary>
    ''' Divides by 1024 twice and rounds. Example: 1,500,000 bytes gives 1.43, which rounds to 1.4
    ''' at one decimal place.
    ''' </summary>
    Function ConvertBytesToMegabytes(bytes As Long, ByVal target_decimal_places As Integer) As Decimal
        '==============================================================================================================
        'this function takes a file size in bytes and converts it to MB
        '==============================================================================================================

        Return Math.Round(((bytes / 1024F) / 1024F), target_decimal_places)
    End Function

    ''' <summary>
    ''' Removes every character that is invalid in a file name, turns spaces into hyphens and
    ''' lowercases the result. Example: "A/B Guide" becomes "ab-guide".
    ''' </summary>
    Private Function format_filename(ByVal UserInput As String) As String
        '==============================================================================================================
        'this function strips illegal characters out of the original filename and then returns it
        '==============================================================================================================
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            UserInput = UserInput.Replace(c, "")
        Next
        Return LCase(UserInput.Replace(" ", "-"))
    End Function


#End Region


End Class
