Imports MySql.Data.MySqlClient
Imports System.Text



Partial Public Class databutler

  ''' <summary>
  ''' Looks up a single facebook_posts row by its id. The returned DataTable has no rows when no
  ''' post has that id, so callers must check Rows.Count before reading Rows(0).
  ''' </summary>
  Public Shared Function get_facebook_post_by_id(ByVal facebook_post_id As Integer) As DataTable
    Dim dt_facebook_post As DataTable
    Dim ds_facebook_post As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter

    Dim sql As String = ""

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      ' The id is passed as a parameter rather than concatenated into the SQL text. The same
      ' pattern is used for every value from a caller in this class.
      .Parameters.Add("@id", MySqlDbType.Int16).Value = facebook_post_id

      sql = "SELECT facebook_posts.* " _
           & "FROM facebook_posts " _
           & "WHERE facebook_posts.id = @id " _
           & "ORDER BY facebook_posts.post_date DESC"
      .CommandText = sql
    End With
    ds_facebook_post = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    ' Fill opens no connection of its own here, because cn came back from OpenDbConnection. Fill
    ' runs the SELECT on cn and puts the result into the first table of the DataSet.
    da.Fill(ds_facebook_post)

    cn.Close()
    cn.Dispose()
    dt_facebook_post = ds_facebook_post.Tables(0)
    Return dt_facebook_post
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns the newest post for one item, where item_type and item_id together identify the item.
  ''' Sorting by post_date descending with LIMIT 1 keeps only the latest row, and the table is empty
  ''' when the item has no posts. Unlike get_facebook_posts_by_item_id, this query has no active
  ''' filter, so rows with any active value, including -1, can be returned.
  ''' </summary>
  Public Shared Function get_latest_fb_post_by_type_item_item(ByVal item_type As Integer, ByVal item_id As Integer) As DataTable
    Dim dt_facebook_post As DataTable
    Dim ds_facebook_post As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter

    Dim sql As String = ""

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@item_type", MySqlDbType.Int16).Value = item_type
      .Parameters.Add("@item_id", MySqlDbType.Int16).Value = item_id

      sql = "SELECT facebook_posts.* " _
           & "FROM facebook_posts " _
           & "WHERE facebook_posts.item_type=@item_type " _
           & "AND item_id=@item_id " _
           & "ORDER BY facebook_posts.post_date DESC LIMIT 1"
      .CommandText = sql
    End With
    ds_facebook_post = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_facebook_post)

    cn.Close()
    cn.Dispose()
    dt_facebook_post = ds_facebook_post.Tables(0)
    Return dt_facebook_post
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Chooses between insert and update. An ID of 0 marks a post that has not been stored yet. The
  ''' return value is the post's id either way: the new id from add_facebook_post, or the existing
  ''' ID after update_facebook_post.
  ''' </summary>
  Public Shared Function save_facebook_post(ByRef this_facebook_post As facebook_post) As Integer
    Dim fb_post_id As Integer

    If this_facebook_post.ID = 0 Then
      ' The new id is only returned by this call; the shown code does not write it back into
      ' this_facebook_post.ID. A caller that saves the same object again must set ID itself, or a
      ' second row will be inserted.
      fb_post_id = add_facebook_post(this_facebook_post)
    Else
      Call update_facebook_post(this_facebook_post)
      fb_post_id = this_facebook_post.ID
    End If

    Return fb_post_id
  End Function
  ''' <summary>
  ''' Inserts a new facebook_posts row, then reads the generated id back. Both commands must run on
  ''' the same open connection, because MySQL's LAST_INSERT_ID() reports the last auto-increment
  ''' value generated on that connection only.
  ''' </summary>
  Private Shared Function add_facebook_post(ByRef this_facebook_post As facebook_post) As Integer
    Dim fb_post_id As Integer

    Dim sql As String

    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@active", MySqlDbType.Int16).Value = this_facebook_post.active
      .Parameters.Add("@item_type", MySqlDbType.Int16).Value = this_facebook_post.item_type
      .Parameters.Add("@item_id", MySqlDbType.Int16).Value = this_facebook_post.item_id
      .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_facebook_post.name
      .Parameters.Add("@description", MySqlDbType.VarChar).Value = this_facebook_post.description
      .Parameters.Add("@caption", MySqlDbType.VarChar).Value = this_facebook_post.caption
      .Parameters.Add("@link", MySqlDbType.VarChar).Value = this_facebook_post.link
      .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_facebook_post.image_filename
      ' post_date is sent as a DateTime only when IsDate accepts it. Anything else, such as an
      ' empty or unset value, is stored as NULL instead of being converted.
      If IsDate(this_facebook_post.post_date) = True Then
        .Parameters.Add("@post_date", MySqlDbType.DateTime).Value = this_facebook_post.post_date
      Else
        .Parameters.Add("@post_date", MySqlDbType.DateTime).Value = DBNull.Value
      End If
      ' lock_timestamp follows the same rule as post_date. A post with no lock time gets NULL.
      ' That NULL matters to get_expired_unused_facebook_post_record, whose comparison
      ' lock_timestamp < @target_timestamp is never true for a NULL value.
      If IsDate(this_facebook_post.lock_timestamp) = True Then
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_facebook_post.lock_timestamp
      Else
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
      End If
      .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_facebook_post.lock_user_id
      sql = "INSERT INTO facebook_posts " _
            & "(active, item_type, item_id, name, description, caption, link, image_filename, post_date, lock_timestamp, lock_user_id) values " _
            & "(@active, @item_type, @item_id, @name, @description, @caption, @link, @image_filename, @post_date, @lock_timestamp, @lock_user_id)"
      .CommandText = sql
      .ExecuteNonQuery()
    End With

    ' The second command reuses cn, which is still open. Closing or replacing the connection
    ' before this query would make LAST_INSERT_ID() refer to another session and return 0 or an
    ' unrelated id.
    Dim cmd2 As New MySqlCommand
    cmd2.Connection = cn

    sql = "SELECT LAST_INSERT_ID()"
    cmd2.CommandText = sql

    Dim ds_inserted_leason_id As New DataSet
    Dim da_inserted_lesson_id As New MySqlDataAdapter
    da_inserted_lesson_id.SelectCommand = cmd2
    da_inserted_lesson_id.Fill(ds_inserted_leason_id)

    cn.Close()
    cn.Dispose()

    ' The function falls back to 0 when the id query does not return exactly one row. The value 0
    ' is also what save_facebook_post treats as "not yet saved".
    fb_post_id = 0
    If ds_inserted_leason_id.Tables(0).Rows.Count = 1 Then
      fb_post_id = ds_inserted_leason_id.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
    End If

    Return fb_post_id
    Finally
        cn.Dispose()
    End Try

  End Function
  ''' <summary>
  ''' Overwrites every stored column of the row whose id equals this_facebook_post.ID. Columns are
  ''' replaced as a whole, so a field left empty on the object becomes empty or NULL in the
  ''' database. If no row has that id, the UPDATE changes nothing and no error is raised.
  ''' </summary>
  Private Shared Sub update_facebook_post(ByRef this_facebook_post As facebook_post)
    Dim sql As String
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@id", MySqlDbType.Int16).Value = this_facebook_post.ID
      .Parameters.Add("@active", MySqlDbType.Int16).Value = this_facebook_post.active
      .Parameters.Add("@item_type", MySqlDbType.Int16).Value = this_facebook_post.item_type
      .Parameters.Add("@item_id", MySqlDbType.Int16).Value = this_facebook_post.item_id
      .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_facebook_post.name
      .Parameters.Add("@description", MySqlDbType.VarChar).Value = this_facebook_post.description
      .Parameters.Add("@caption", MySqlDbType.VarChar).Value = this_facebook_post.caption
      .Parameters.Add("@link", MySqlDbType.VarChar).Value = this_facebook_post.link
      .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_facebook_post.image_filename
      If IsDate(this_facebook_post.post_date) = True Then
        .Parameters.Add("@post_date", MySqlDbType.DateTime).Value = this_facebook_post.post_date
      Else
        .Parameters.Add("@post_date", MySqlDbType.DateTime).Value = DBNull.Value
      End If
      If IsDate(this_facebook_post.lock_timestamp) = True Then
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_facebook_post.lock_timestamp
      Else
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
      End If
      .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_facebook_post.lock_user_id
      sql = "UPDATE facebook_posts SET active=@active, item_type=@item_type, item_id=@item_id, " _
            & "name=@name, description=@description, caption=@caption, link=@link, image_filename=@image_filename, post_date=@post_date, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id " _
            & "WHERE id=@id"
      .CommandText = sql
      .ExecuteNonQuery()
    End With

    cn.Close()
    cn.Dispose()
    Finally
        cn.Dispose()
    End Try

  End Sub
  ''' <summary>
  ''' Lists all posts for one item, newest first. The active&gt;=0 condition keeps rows with active
  ''' 0 or 1 and drops rows with active -1, the value get_expired_unused_facebook_post_record looks
  ''' for.
  ''' </summary>
  Public Shared Function get_facebook_posts_by_item_id(ByVal item_type As Integer, ByVal item_id As Integer) As DataTable
    Dim dt_facebook_post As DataTable
    Dim ds_facebook_post As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter

    Dim sql As String = ""

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@item_type", MySqlDbType.Int16).Value = item_type
      .Parameters.Add("@item_id", MySqlDbType.Int16).Value = item_id

      sql = "SELECT facebook_posts.* " _
           & "FROM facebook_posts " _
           & "WHERE facebook_posts.active>= 0 " _
           & "AND facebook_posts.item_type=@item_type " _
           & "AND facebook_posts.item_id=@item_id " _
           & "ORDER BY facebook_posts.post_date DESC"
      .CommandText = sql
    End With
    ds_facebook_post = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_facebook_post)

    cn.Close()
    cn.Dispose()
    dt_facebook_post = ds_facebook_post.Tables(0)
    Return dt_facebook_post
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Deletes the post with the given id. The DELETE is executed through the adapter's Fill call,
  ''' and the DataSet it fills is never read. An id that matches no row deletes nothing.
  ''' </summary>
  Public Shared Sub delete_facebook_post_by_id(ByVal fb_post_id As Integer)
    Dim ds_fb_post As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter

    Dim sql As String = ""

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@id", MySqlDbType.Int16).Value = fb_post_id

      sql = "DELETE FROM facebook_posts " _
           & "WHERE id=@id"
      .CommandText = sql
    End With
    ds_fb_post = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_fb_post)

    cn.Close()
    cn.Dispose()
    Finally
        cn.Dispose()
    End Try

  End Sub
  ''' <summary>
  ''' Builds the list query for posts at run time. The query has three parts: a base condition
  ''' chosen by target_item_type, an equality condition for each row in dt_list_filters, and the
  ''' caller's order_string appended last.
  ''' </summary>
  Public Shared Function get_all_index_items_facebook_post_collection_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_item_type As Integer) As DataTable
    Dim this_datatable As DataTable
    Dim cn As MySqlConnection
    Dim cmd As New MySqlCommand
    Dim ds As DataSet
    Dim da As MySqlDataAdapter
    Dim sb As StringBuilder
    Dim filter_counter As Integer

    cn = OpenDbConnection()
    Try
    cmd.Connection = cn

    sb = New StringBuilder

    ' A target_item_type of 0 lists posts of every item type, and 1, 2 or 3 limits the list to
    ' that item_type. Any other value matches no case, so no SELECT text is appended.
    Select Case target_item_type
      Case Is = 0
        sb.Append("SELECT facebook_posts.* " _
                  & "FROM facebook_posts " _
                  & "WHERE facebook_posts.active >=0")
      Case Is = 1, 2, 3
        cmd.Parameters.Add("@item_type", MySqlDbType.Int16).Value = target_item_type
        sb.Append("SELECT facebook_posts.* " _
                  & "FROM facebook_posts " _
                  & "WHERE facebook_posts.active >=0 " _
                  & "AND facebook_posts.item_type=@item_type")
    End Select

    ' A filter table that is Nothing or has no rows adds no conditions at all. Otherwise the first
    ' condition is joined with " AND", and each later condition adds another " AND" before itself.
    If IsNothing(dt_list_filters) = False AndAlso dt_list_filters.Rows.Count <> 0 Then
      sb.Append(" AND")
      filter_counter = 0
      For Each this_row As DataRow In dt_list_filters.Rows
        filter_counter += 1
        ' A filter value that IsNumeric accepts is bound as an integer, and any other value is
        ' bound as text. The parameter name is built from the row's instructor_id column, so each
        ' row needs a distinct instructor_id to get its own parameter.
        If IsNumeric(this_row.Item("filter_value").ToString) = True Then
          cmd.Parameters.Add("@filter_value_" & this_row.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(this_row.Item("filter_value").ToString)
        Else
          cmd.Parameters.Add("@filter_value_" & this_row.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = this_row.Item("filter_value").ToString
        End If
        If filter_counter > 1 Then
          sb.Append(" AND")
        End If
        ' The column name comes from the row's filter_column exactly as stored and becomes part of
        ' the SQL text; only the value is parameterised. For example, target_item_type 2 with rows
        ' (filter_column item_id, value 7, instructor_id 5) and (filter_column name, value "x",
        ' instructor_id 9) gives "...AND facebook_posts.item_type=@item_type AND item_id =
        ' @filter_value_5 AND name = @filter_value_9".
        sb.Append(" " & this_row.Item("filter_column").ToString & " = @filter_value_" & this_row.Item("instructor_id").ToString)
      Next
    End If

    ' order_string is appended after a single space without any checks, so it must be a complete
    ' clause such as "ORDER BY post_date DESC", or an empty string.
    sb.Append(" " & order_string)

    cmd.CommandText = sb.ToString

    ds = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds)
    cn.Close()
    cn.Dispose()

    this_datatable = ds.Tables(0)

    Return this_datatable
    Finally
        cn.Dispose()
    End Try

  End Function
  ''' <summary>
  ''' Returns at most one row because of LIMIT 1. Without an ORDER BY, which matching row is
  ''' returned is not defined by the query.
  ''' </summary>
  Public Shared Function get_expired_unused_facebook_post_record() As DataTable
    'this function gets the first facebook_post with active=-1 and a lock_date_time more than 1 hour in the past
    Dim dt_facebook_post As DataTable

    Dim ds_facebook_post As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      ' The cutoff is one hour before the current local time. Formatting it and parsing it back
      ' with CDate removes the fractional seconds. For example, a current time of 14:30:12.750
      ' gives a cutoff of 13:30:12, so a lock taken at 13:30:11 qualifies and one taken at
      ' 13:30:12 does not.
      .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
      sql = "SELECT facebook_posts.* " _
           & "FROM facebook_posts " _
           & "WHERE facebook_posts.active =-1 " _
           & "AND facebook_posts.lock_timestamp < @target_timestamp " _
           & "LIMIT 1"
      .CommandText = sql
    End With

    ds_facebook_post = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_facebook_post)
    cn.Close()
    cn.Dispose()
    dt_facebook_post = ds_facebook_post.Tables(0)
    Return dt_facebook_post
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Looks up a single feature by id, returning an empty table when no feature has that id.
  ''' </summary>
  Public Shared Function get_feature_by_id(ByVal feature_id As Integer) As DataTable
    Dim dt_feature As DataTable
    Dim ds_feature As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter

    Dim sql As String = ""

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@id", MySqlDbType.Int16).Value = feature_id

      sql = "SELECT features.* " _
           & "FROM features " _
           & "WHERE features.id = @id " _
           & "ORDER BY features.name ASC"
      .CommandText = sql
    End With
    ds_feature = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_feature)

    cn.Close()
    cn.Dispose()
    dt_feature = ds_feature.Tables(0)
    Return dt_feature
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Applies the same insert-or-update rule as save_facebook_post. An ID of 0 inserts and returns
  ''' the new id, and any other ID updates the row and returns that same ID.
  ''' </summary>
  Public Shared Function save_feature(ByRef this_feature As feature) As Integer
    Dim feature_id As Integer

    If this_feature.ID = 0 Then
      feature_id = add_feature(this_feature)
    Else
      Call update_feature(this_feature)
      feature_id = this_feature.ID
    End If

    Return feature_id
  End Function
  ''' <summary>
  ''' Inserts a features row and reads LAST_INSERT_ID() on the same open connection, for the reason
  ''' given at add_facebook_post. The function returns 0 if that query does not yield exactly one
  ''' row.
  ''' </summary>
  Private Shared Function add_feature(ByRef this_feature As feature) As Integer
    Dim feature_id As Integer

    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@active", MySqlDbType.Int16).Value = this_feature.active
      .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_feature.name
      .Parameters.Add("@description", MySqlDbType.VarChar).Value = this_feature.description
      .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_feature.display_on_sydavia_site
      .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_feature.display_on_oblavik_site
      ' A lock_timestamp that IsDate rejects is stored as NULL rather than as a converted date.
      If IsDate(this_feature.lock_timestamp) = True Then
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_feature.lock_timestamp
      Else
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
      End If
      .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_feature.lock_user_id
      sql = "INSERT INTO features " _
            & "(active, name, description, display_on_sydavia_site, display_on_oblavik_site, lock_timestamp, lock_user_id) values " _
            & "(@active, @name, @description, @display_on_sydavia_site, @display_on_oblavik_site, @lock_timestamp, @lock_user_id)"
      .CommandText = sql
      .ExecuteNonQuery()
    End With

    Dim cmd2 As New MySqlCommand
    cmd2.Connection = cn

    sql = "SELECT LAST_INSERT_ID()"
    cmd2.CommandText = sql

    Dim ds_inserted_leason_id As New DataSet
    Dim da_inserted_lesson_id As New MySqlDataAdapter
    da_inserted_lesson_id.SelectCommand = cmd2
    da_inserted_lesson_id.Fill(ds_inserted_leason_id)

    cn.Close()
    cn.Dispose()

    feature_id = 0
    If ds_inserted_leason_id.Tables(0).Rows.Count = 1 Then
      feature_id = ds_inserted_leason_id.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
    End If

    Return feature_id
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Overwrites every stored column of the feature whose id equals this_feature.ID. An id that
  ''' matches no row updates nothing.
  ''' </summary>
  Private Shared Sub update_feature(ByRef this_feature As feature)
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@id", MySqlDbType.Int16).Value = this_feature.ID
      .Parameters.Add("@active", MySqlDbType.Int16).Value = this_feature.active
      .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_feature.name
      .Parameters.Add("@description", MySqlDbType.VarChar).Value = this_feature.description
      .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_feature.display_on_sydavia_site
      .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_feature.display_on_oblavik_site
      If IsDate(this_feature.lock_timestamp) = True Then
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_feature.lock_timestamp
      Else
        .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
      End If
      .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_feature.lock_user_id
      sql = "UPDATE features SET active=@active, name=@name, description=@description, display_on_sydavia_site=@display_on_sydavia_site, display_on_oblavik_site=@display_on_oblavik_site, " _
            & "lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id " _
            & "WHERE id=@id"
      .CommandText = sql
      .ExecuteNonQuery()
    End With

    cn.Close()
    cn.Dispose()
    Finally
        cn.Dispose()
    End Try

  End Sub
  ''' <summary>
  ''' Counts features that have the same name but a different id. The result is a one-row table with
  ''' a single column, duplicate_count. When renaming feature 12, rows named the same with id 12 are
  ''' ignored. When existing_id is 0, as for an unsaved feature, every row with that name is counted
  ''' unless one has id 0.
  ''' </summary>
  Public Shared Function feature_name_duplicate_count(ByVal feature_name As String, ByVal existing_id As Integer) As DataTable
    Dim dt_duplicate_count As DataTable
    Dim ds_duplicate_count As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@name", MySqlDbType.VarChar).Value = feature_name
      .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
      sql = "SELECT count(*) AS duplicate_count " _
           & "FROM features " _
           & "WHERE name=@name " _
           & "AND id<>@existing_id"
      .CommandText = sql
    End With

    ds_duplicate_count = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_duplicate_count)

    cn.Close()
    cn.Dispose()

    dt_duplicate_count = ds_duplicate_count.Tables(0)

    Return dt_duplicate_count
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns features with active 0 or 1, sorted by name. Rows with active -1 are left out.
  ''' </summary>
  Public Shared Function get_all_index_items_feature_collection() As DataTable

    Dim dt_features As DataTable
    Dim ds_features As DataSet
    Dim cn As MySqlConnection
    Dim cmd As New MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd.Connection = cn

    sql = "SELECT * FROM features WHERE active >=0 ORDER BY name ASC"
    cmd.CommandText = sql

    ds_features = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_features)
    cn.Close()
    cn.Dispose()

    dt_features = ds_features.Tables(0)

    Return dt_features
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns only features with active exactly 1, sorted by name, so inactive features (active 0)
  ''' are excluded as well as those with -1.
  ''' </summary>
  Public Shared Function get_active_features() As DataTable
    Dim dt_features As DataTable
    Dim ds_features As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    sql = "SELECT * FROM features WHERE active=1 ORDER BY name ASC"
    cmd.CommandText = sql
    ds_features = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_features)
    cn.Close()
    cn.Dispose()
    dt_features = ds_features.Tables(0)
    Return dt_features
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Adds display_on_sydavia_site=1 to the active=1 condition, so a feature must be both active and
  ''' flagged for that site to be returned.
  ''' </summary>
  Public Shared Function get_active_features_sydavia_website() As DataTable
    Dim dt_features As DataTable
    Dim ds_features As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    sql = "SELECT * FROM features WHERE active=1 " _
          & "AND display_on_sydavia_site=1 " _
          & "ORDER BY name ASC"
    cmd.CommandText = sql
    ds_features = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_features)
    cn.Close()
    cn.Dispose()
    dt_features = ds_features.Tables(0)
    Return dt_features
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Applies the same rule as get_active_features_sydavia_website, using the
  ''' display_on_oblavik_site flag instead.
  ''' </summary>
  Public Shared Function get_active_features_oblavik_website() As DataTable
    Dim dt_features As DataTable
    Dim ds_features As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    sql = "SELECT * FROM features WHERE active=1 " _
          & "AND display_on_oblavik_site=1 " _
          & "ORDER BY name ASC"
    cmd.CommandText = sql
    ds_features = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_features)
    cn.Close()
    cn.Dispose()
    dt_features = ds_features.Tables(0)
    Return dt_features
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns features not yet linked to range_id in range_features, plus the feature with
  ''' current_feature_id. This lets an edit form offer the currently chosen feature alongside the
  ''' unused ones.
  ''' </summary>
  Public Shared Function get_available_features_including_current_feature(ByVal range_id As Integer, ByVal current_feature_id As Integer) As DataTable
    'the only ranges that have more than one collection of features are SRS spas. Each spa total_length_designation has it's own collection
    'of features. No spa family can be reassigned to another total_length_designation, so any filtering of available features
    'can be done using just the range_id of all range_features with the same range_id. In other words, once a spa gets on a total_length_designation
    'the only features that can be selected for the spa must be on the same total_length_designation. All spa families have just one total_length_designation.
    Dim dt_feature As DataTable
    Dim ds_feature As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String
    Dim sb As StringBuilder
    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn
    With cmd
      .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
      ' The parameter is named @current_range_feature_id, but the query compares it with
      ' features.id, so the caller must pass a feature id.
      .Parameters.Add("@current_range_feature_id", MySqlDbType.Int16).Value = current_feature_id
      sb = New StringBuilder
      sb.Append("SELECT features.* " _
                & "FROM features " _
                & "WHERE ")
      sb.Append("features.active >=0 " _
                & "AND ")
      sb.Append("(features.id NOT IN (SELECT range_features.feature_id FROM range_features WHERE range_features.range_id = @range_id)) ")
      ' SQL gives AND priority over OR, so the condition reads (active>=0 AND id NOT IN ...) OR
      ' id=@current_range_feature_id. The current feature is therefore returned whatever its
      ' active value. No ORDER BY is appended, so row order is not fixed.
      sb.Append("OR (features.id = @current_range_feature_id) ")
      sql = sb.ToString
      .CommandText = sql
    End With
    ds_feature = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_feature)
    cn.Close()
    cn.Dispose()
    dt_feature = ds_feature.Tables(0)
    Return dt_feature
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns features with active 0 or 1 that are not already linked to range_id in range_features,
  ''' sorted by name. A range with no linked features gets every feature that has active 0 or 1.
  ''' </summary>
  Public Shared Function get_available_features_by_range(ByVal range_id As Integer) As DataTable
    'the only ranges that have more than one collection of features are SRS spas. Each spa total_length_designation has it's own collection
    'of features. No spa family can be reassigned to another total_length_designation, so any filtering of available features
    'can be done using just the range_id of all range_features with the same range_id. In other words, once a spa gets on a total_length_designation
    'the only features that can be selected for the spa must be on the same total_length_designation. All spa families have just one total_length_designation.
    Dim dt_feature As DataTable
    Dim ds_feature As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter
    Dim sql As String
    Dim sb As StringBuilder
    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn
    With cmd
      .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
      sb = New StringBuilder
      sb.Append("SELECT features.* " _
                & "FROM features " _
                & "WHERE ")
      sb.Append("features.active >=0 " _
                & "AND ")
      sb.Append("(features.id NOT IN (SELECT range_features.feature_id FROM range_features WHERE range_features.range_id = @range_id)) ORDER BY features.name ASC")
      sql = sb.ToString
      .CommandText = sql
    End With
    ds_feature = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_feature)
    cn.Close()
    cn.Dispose()
    dt_feature = ds_feature.Tables(0)
    Return dt_feature
    Finally
        cn.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Looks up one finish by id. The LEFT JOIN keeps the finish even when no finish_types row
  ''' matches its finish_type_id; in that case finish_type_name and include_in_name are NULL rather
  ''' than the row being dropped.
  ''' </summary>
  Public Shared Function get_finish_by_id(ByVal finish_id As Integer) As DataTable
    Dim dt_finish As DataTable
    Dim ds_finish As DataSet
    Dim cn As MySqlConnection
    Dim cmd As MySqlCommand
    Dim da As MySqlDataAdapter

    Dim sql As String = ""

    cn = OpenDbConnection()
    Try
    cmd = New MySqlCommand
    cmd.Connection = cn

    With cmd
      .Parameters.Add("@id", MySqlDbType.Int16).Value = finish_id

      sql = "SELECT finishes.*, finish_types.name AS finish_type_name, finish_types.include_in_name AS include_in_name " _
           & "FROM finishes " _
           & "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " _
           & "WHERE finishes.id = @id " _
           & "ORDER BY finishes.finish_name ASC"
      .CommandText = sql
    End With
    ds_finish = New DataSet
    da = New MySqlDataAdapter
    da.SelectCommand = cmd
    da.Fill(ds_finish)

    cn.Close()
    cn.Dispose()
    dt_finish = ds_finish.Tables(0)
    Return dt_finish
    Finally
        cn.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Applies the same insert-or-update rule as save_facebook_post: an ID of 0 calls add_finish, and
  ''' any other ID calls update_finish and returns that ID.
  ''' </summary>
  Public Shared Function save_finish(ByRef this_finish As finish) As Integer
    Dim finish_id As Integer

    If this_finish.ID = 0 Then
      finish_id = add_finish(this_finish)
    Else
      Call update_finish(this_finish)
      finish_id = this_finish.ID
    End If

    Return finish_id
  End Function
End Class
