' Reads and changes rows of the ranges table in MySQL, usually joined to collections to add a
' collection_name column. Each public method opens its own connection through OpenDbConnection,
' builds one command, runs it through a MySqlDataAdapter into a new DataSet and, except
' delete_range, returns that set's first table. No state is shared between calls, so they can be
' made in any order. Comma-separated id lists become one numbered parameter per id, joined with
' OR. The index listing takes caller-supplied column filters and sort text, which go through two
' private helpers that quote the column names and check the sort text against a pattern before it
' is added to the SQL.
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class databutler

    ''' <summary>
    ''' Returns each active public range that has at least one listed product which is public and
    ''' has a finish that is active and public. That finish's type must also be active and public,
    ''' and the range's collection must be active and public. All the flag checks sit in nested IN
    ''' subqueries rather than joins, so a range appears once however many products match it.
    ''' </summary>
    Public Shared Function get_active_public_current_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn

            Dim filter_clauses As New StringBuilder
            Dim id_index As Integer = 0
            ' Each piece of the split is bound as its own parameter, untrimmed and as a string, so
            ' "12, 7" binds "12" and " 7". An empty input still yields one piece, the empty
            ' string, and so one parameter.
            For Each id In product_id_csv.Split(",")
                ' The builder is empty only on the first pass, so OR goes between clauses and
                ' never in front. For example "12,7" builds "(products.id=@product_id_1 AND
                ' products.public_item=1) OR (products.id=@product_id_2 AND
                ' products.public_item=1)".
                If filter_clauses.ToString.Trim.Length <> 0 Then filter_clauses.Append(" OR ")
                id_index = id_index + 1
                ' The counter, not the id text, names the parameter, so duplicate ids in the list
                ' still get distinct names (@product_id_1, @product_id_2, …).
                .Parameters.AddWithValue("@product_id_" & id_index, id)
                filter_clauses.Append("(products.id=@product_id_" & id_index & " AND products.public_item=1)")
            Next

            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.* FROM ranges WHERE ranges.active=1 AND ranges.public_item=1 AND ")
            sb.Append("	( ")
            sb.Append("	ranges.id IN ")
            sb.Append("	( ")
            sb.Append("		SELECT products.range_id FROM products WHERE ")
            ' The OR chain is wrapped in its own parentheses so the following AND on finish_id
            ' applies to every product clause, not only the last one.
            sb.Append("		(" & filter_clauses.ToString & ") ")
            sb.Append("		AND products.finish_id IN ")
            sb.Append("			( ")
            sb.Append("				SELECT finishes.id FROM finishes WHERE finishes.active=1 AND finishes.public_item=1 AND finishes.finish_type_id IN  ")
            sb.Append("					(	 ")
            sb.Append("					SELECT finish_types.id FROM finish_types WHERE finish_types.active=1 AND finish_types.public_item=1 ")
            sb.Append("					) ")
            sb.Append("				) ")
            sb.Append("	) ")
            sb.Append("	) ")
            sb.Append("	AND ranges.collection_id IN (SELECT collections.id FROM collections WHERE collections.active=1 AND collections.public_item=1)	 ")
            ' Collapses the result to one row per range id.
            sb.Append("GROUP BY ranges.id ")

            .CommandText = sb.ToString
        End With

        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        ' The explicit Close and Dispose run before the return; the Using block disposes the
        ' connection again when it exits, including when Fill throws.
        dbconn.Close()
        dbconn.Dispose()

        ' The DataTable lives on after the connection is gone because the adapter has already
        ' copied every row into memory.
        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Looks up ranges that hold any of the listed products, checking only ranges.active. No public
    ''' flags and no collection or finish checks are applied.
    ''' </summary>
    Public Shared Function get_distinct_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn

            Dim filter_clauses As New StringBuilder
            Dim id_index As Integer = 0
            For Each id In product_id_csv.Split(",")
                If filter_clauses.ToString.Trim.Length <> 0 Then filter_clauses.Append(" OR ")
                id_index = id_index + 1
                .Parameters.AddWithValue("@product_id_" & id_index, id)
                filter_clauses.Append("products.id=@product_id_" & id_index)
            Next

            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.* FROM ranges WHERE ranges.active=1 AND ranges.id IN ")
            sb.Append("(SELECT products.range_id from products where " & filter_clauses.ToString & ") ")
            ' Grouping by SEO_phrase keeps one row per distinct phrase. For ranges that share a
            ' phrase, the other columns come from whichever row the server picks.
            sb.Append("GROUP BY ranges.SEO_phrase")

            .CommandText = sb.ToString
        End With

        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Like the finish-checked lookup above, but it only requires the product itself to be public.
    ''' It also joins the collection to return its name.
    ''' </summary>
    Public Shared Function get_active_public_current_ranges_by_product_id_csv(ByVal product_id_csv As String) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn

            Dim filter_clauses As New StringBuilder
            Dim id_index As Integer = 0
            For Each id In product_id_csv.Split(",")
                If filter_clauses.ToString.Trim.Length <> 0 Then filter_clauses.Append(" OR ")
                id_index = id_index + 1
                .Parameters.AddWithValue("@product_id_" & id_index, id)
                filter_clauses.Append("products.id=@product_id_" & id_index)
            Next

            Dim sb As New StringBuilder
            ' Because WHERE tests collections.active and collections.public_item, a range with no
            ' matching collection row is dropped, so this LEFT JOIN keeps only ranges that have a
            ' collection.
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 AND ranges.public_item=1 AND collections.active=1 AND collections.public_item=1 AND ranges.id IN ")
            sb.Append("(SELECT products.range_id from products where products.public_item=1 AND (" & filter_clauses.ToString & ")) ")
            sb.Append("GROUP BY ranges.id")

            .CommandText = sb.ToString
        End With

        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' range_code is untyped and is sent as a VarChar. Several active ranges may share a code, so
    ''' the table can hold many rows, sorted by collection name and then range name.
    ''' </summary>
    Public Shared Function get_current_active_ranges_by_range_code(ByVal range_code) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@range_code", MySqlDbType.VarChar).Value = range_code
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 AND range_code=@range_code ORDER BY collection_name ASC, ranges.range_name ASC"
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()
        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns active ranges with at least one product marked sample_door = 1, regardless of any
    ''' public flag, sorted by range name only.
    ''' </summary>
    Public Shared Function get_current_active_ranges_with_sample_door_products() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id where ranges.active=1 and ranges.id in (select products.range_id from products where products.sample_door = 1) ORDER BY ranges.range_name ASC"
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()
        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Only collections flagged display_on_sydavia_site are included. Rows are ordered by
    ''' collection display_order, then collection full name, then range name.
    ''' </summary>
    Public Shared Function get_active_public_website_ranges_in_collection_order() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            Dim sb As New StringBuilder
            sb.Append("SELECT collections.collection_name AS collection_name, ranges.* FROM ranges LEFT JOIN collections On ranges.collection_id=collections.id ")
            sb.Append("WHERE ")
            ' These collection conditions in WHERE discard ranges without a collection, even
            ' though the join is a LEFT JOIN.
            sb.Append("collections.active=1 AND collections.public_item=1 AND collections.display_on_sydavia_site=1 ")
            sb.Append("AND ")
            sb.Append("ranges.active=1 AND ranges.public_item=1 ORDER BY collections.display_order ASC, collections.collection_full_name ASC, ranges.range_name")
            .CommandText = sb.ToString
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()
        Return dbds.Tables(0)
        End Using
    End Function
    'delete_range
    Public Shared Sub delete_range(ByVal range_id As Integer)
        'open connection
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            ' Deletes only the ranges row. Nothing here touches its products or associated_ranges
            ' entries.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_id
            .CommandText = "DELETE FROM ranges WHERE ranges.id=@id"
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        ' The DELETE is executed through the adapter's Fill. It returns no result set, so the
        ' DataSet stays empty and is thrown away.
        dbda.Fill(dbds)

        'close connection
        dbconn.Close()
        dbconn.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns the ids of every range in the collection, active or not, as a single comma-separated
    ''' string in the children_csv column. An aggregate with no GROUP BY always gives exactly one
    ''' row; children_csv is NULL when the collection has no ranges. For example, ranges 3, 5 and 9
    ''' give "3,5,9".
    ''' </summary>
    Public Shared Function get_collection_ranges_csv_by_collection_dt(ByVal collection_id As Integer) As DataTable
        'open connection
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id

            Dim sb As New StringBuilder
            sb.Append("select group_concat(DISTINCT ranges.id separator ',') as children_csv from ranges where ranges.collection_id=@collection_id")
            .CommandText = sb.ToString

        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)

        'close connection
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same single-row children_csv result, narrowed to the ids listed in range_id_csv. Only listed
    ''' ids that belong to the collection are returned; for collection 2 with ranges 3 and 5 and a
    ''' list of "5,8", the result is "5".
    ''' </summary>
    Public Shared Function get_collection_ranges_csv_by_collection_and_permitted_collections_dt(ByVal collection_id As Integer, ByVal range_id_csv As String) As DataTable
        'open connection
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn

        With dbcmd
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id

            Dim sb_filter As New StringBuilder
            Dim id_index As Integer = 0
            For Each id In range_id_csv.Split(",")
                ' Here the builder's raw length decides whether OR is needed, which has the same
                ' effect as the trimmed check used elsewhere, since appended clauses are never
                ' blank.
                If sb_filter.Length <> 0 Then sb_filter.Append(" OR ")
                id_index = id_index + 1
                .Parameters.AddWithValue("@range_id_" & id_index, id)
                sb_filter.Append("ranges.id=@range_id_" & id_index)
            Next

            Dim sb As New StringBuilder
            sb.Append("select group_concat(DISTINCT ranges.id separator ',') as children_csv from ranges where ranges.collection_id=@collection_id ")
            ' The OR chain is parenthesised so the collection test holds for every listed id.
            sb.Append("AND (" & sb_filter.ToString & ")")
            .CommandText = sb.ToString
        End With

        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)

        'close connection
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' The two optional flags pick one of three queries. The pairs (0,0) and (1,0) both give all
    ''' active ranges in the collection, and (1,1) adds ranges.public_item=1.
    ''' </summary>
    Public Shared Function get_active_current_ranges_by_collection_id(ByVal collection_id As Integer, Optional ByVal data_active_state As Integer = 0, Optional data_public_state As Integer = 0) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id
            ' VB's And is evaluated fully here but acts as a plain logical AND on these integer
            ' comparisons. Any other pair, for example (0,1), matches no branch and leaves
            ' CommandText unset before Fill runs.
            If data_active_state = 0 And data_public_state = 0 Then
                .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 AND ranges.collection_id=@collection_id ORDER BY ranges.range_name ASC, ranges.range_code ASC"
            ElseIf data_active_state = 1 And data_public_state = 0 Then
                .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 AND ranges.collection_id=@collection_id ORDER BY ranges.range_name ASC, ranges.range_code ASC"
            ElseIf data_active_state = 1 And data_public_state = 1 Then
                .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 AND ranges.public_item=1 AND ranges.collection_id=@collection_id ORDER BY ranges.range_name ASC, ranges.range_code ASC"
            End If
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()
        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same rows and order as the (1,1) case of the method above.
    ''' </summary>
    Public Shared Function get_active_public_ranges_by_collection_id(ByVal collection_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 AND ranges.public_item=1 AND ranges.collection_id=@collection_id ORDER BY ranges.range_name ASC, ranges.range_code ASC"
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()
        Return dbds.Tables(0)
        End Using
    End Function
    Public Shared Function get_active_current_ranges() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            ' Ranges with no collection get a NULL collection_name, which MySQL places first in an
            ' ascending sort.
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 ORDER BY collection_name ASC, ranges.range_name ASC"
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Lists active ranges for picking an association partner. For example, with include 4 and
    ''' exclude 9, every active range except 9 is returned; if both are 9, range 9 stays in because
    ''' the OR keeps it.
    ''' </summary>
    Public Shared Function get_active_current_ranges_available_for_association(ByVal include_r1_id As Integer, ByVal exclude_r2_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@include_r1_id", MySqlDbType.Int16).Value = include_r1_id
            .Parameters.Add("@exclude_r2_id", MySqlDbType.Int16).Value = exclude_r2_id

            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1")
            sb.Append(" AND (ranges.id <> @exclude_r2_id OR ranges.id = @include_r1_id) ORDER BY ranges.range_name ASC, ranges.range_code ASC")
            .CommandText = sb.ToString
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Builds the partner list for range current_range_1_id. It leaves out that range itself and
    ''' any range already linked to it in either column of associated_ranges, but it always keeps
    ''' current_range_2_id so an existing pairing can still be shown as selected.
    ''' </summary>
    Public Shared Function get_active_current_ranges_available_for_association_with_r1(ByVal current_range_1_id As Integer, ByVal current_range_2_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@current_range_1_id", MySqlDbType.Int16).Value = current_range_1_id
            .Parameters.Add("@current_range_2_id", MySqlDbType.Int16).Value = current_range_2_id

            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1 ")
            sb.Append("AND ranges.id <> @current_range_1_id ")
            sb.Append("AND ( ")
            sb.Append(" (ranges.id = @current_range_2_id) ")
            sb.Append(" OR ")
            sb.Append(" ( ")
            ' The two NOT IN subqueries cover both directions, since a link may be stored with
            ' range 1 in either column. For example, with current_range_1_id 5, current_range_2_id
            ' 8 and links (5,8) and (2,5), range 8 is kept, range 2 is dropped and range 5 is
            ' dropped by the earlier test.
            sb.Append("   ranges.id NOT IN (SELECT associated_ranges.range_2_id FROM associated_ranges WHERE associated_ranges.range_1_id=@current_range_1_id) ")
            sb.Append(" 	AND ")
            sb.Append(" 	ranges.id NOT IN (SELECT associated_ranges.range_1_id FROM associated_ranges WHERE associated_ranges.range_2_id=@current_range_1_id) ")
            sb.Append(" ) ")
            sb.Append(")  ")
            sb.Append("ORDER BY ranges.range_name ASC, ranges.range_code ASC ")
            .CommandText = sb.ToString
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns only active ranges that appear in no associated_ranges row at all, on either side.
    ''' </summary>
    Public Shared Function get_active_current_ranges_available_for_association_no_filter() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1")
            sb.Append(" AND (ranges.id NOT IN (SELECT associated_ranges.range_1_id FROM associated_ranges) AND ranges.id NOT IN (SELECT associated_ranges.range_2_id FROM associated_ranges)) ORDER BY ranges.range_name ASC, ranges.range_code ASC")
            .CommandText = sb.ToString
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns every active range, with no association filter, ordered like the other association
    ''' pickers.
    ''' </summary>
    Public Shared Function get_all_active_current_ranges_for_association() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active=1")
            sb.Append(" ORDER BY ranges.range_name ASC, ranges.range_code ASC")
            .CommandText = sb.ToString
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Finds the ranges linked to range_id in either direction, keeping only those that are active
    ''' and public and whose collection is active and public.
    ''' </summary>
    Public Shared Function get_active_current_range_associates_by_range_id(ByVal range_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ")
            sb.Append("ranges.active=1 AND ranges.public_item=1 AND collections.active=1 AND collections.public_item=1 AND ")
            sb.Append("(ranges.id in (select associated_ranges.range_2_id from associated_ranges where associated_ranges.range_1_id=@range_id) ")
            sb.Append("or ")
            sb.Append("ranges.id in (select associated_ranges.range_1_id from associated_ranges where associated_ranges.range_2_id=@range_id))")

            .CommandText = sb.ToString
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns the ranges linked, in either direction, to any range that holds one of the listed
    ''' products. No active or public checks apply here.
    ''' </summary>
    Public Shared Function get_active_current_range_associates_by_product_id_csv(ByVal product_id_csv As String) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn

            Dim filter_clauses As New StringBuilder
            Dim id_index As Integer = 0
            For Each id In product_id_csv.Split(",")
                If filter_clauses.ToString.Trim.Length <> 0 Then filter_clauses.Append(" OR ")
                id_index = id_index + 1
                .Parameters.AddWithValue("@product_id_" & id_index, id)
                filter_clauses.Append("products.id=@product_id_" & id_index)
            Next


            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ")
            ' The same filter text is placed in both subqueries, so each @product_id_n name
            ' appears twice in the SQL but is bound once. The two IN tests are joined by a bare
            ' OR, because no other WHERE conditions need to group with them.
            sb.Append("ranges.id in (select associated_ranges.range_2_id from associated_ranges where associated_ranges.range_1_id IN (SELECT products.range_id From products WHERE (" & filter_clauses.ToString & ")))")
            sb.Append(" OR ")
            sb.Append("ranges.id in (select associated_ranges.range_1_id from associated_ranges where associated_ranges.range_2_id IN (SELECT products.range_id From products WHERE (" & filter_clauses.ToString & ")))")

            .CommandText = sb.ToString
        End With

        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Public variant of the method above: the associated ranges and their collections must be
    ''' active and public.
    ''' </summary>
    Public Shared Function get_active_public_current_range_associates_by_product_id_csv(ByVal product_id_csv As String) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn

            Dim filter_clauses As New StringBuilder
            Dim id_index As Integer = 0
            For Each id In product_id_csv.Split(",")
                If filter_clauses.ToString.Trim.Length <> 0 Then filter_clauses.Append(" OR ")
                id_index = id_index + 1
                .Parameters.AddWithValue("@product_id_" & id_index, id)
                filter_clauses.Append("products.id=@product_id_" & id_index)
            Next


            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE collections.active=1 AND collections.public_item=1 AND ranges.active=1 AND ranges.public_item=1 AND ")
            ' Unlike the non-public version, the two IN tests are wrapped in parentheses so the
            ' flag conditions before them apply to both sides of the OR.
            sb.Append("(ranges.id in (select associated_ranges.range_2_id from associated_ranges where associated_ranges.range_1_id IN (SELECT products.range_id From products WHERE (" & filter_clauses.ToString & ")))")
            sb.Append(" OR ")
            sb.Append("ranges.id in (select associated_ranges.range_1_id from associated_ranges where associated_ranges.range_2_id IN (SELECT products.range_id From products WHERE (" & filter_clauses.ToString & "))))")

            .CommandText = sb.ToString
        End With

        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Lists ranges for an index page, with optional equality filters and caller-supplied sort
    ''' text. ranges.active &gt;= 0 excludes rows with active = -1, which
    ''' get_expired_unused_range_record treats as unused placeholders.
    ''' </summary>
    Public Shared Function get_all_index_items_range_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd
            .Connection = dbconn

            Dim sb As New StringBuilder
            sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active >=0")

            ' Each filter row must supply filter_column, filter_value and instructor_id columns. A
            ' Nothing table or one with zero rows adds no conditions.
            If Not IsNothing(dt_list_filters) Then
                'check if there are any rows to process
                If Not dt_list_filters.Rows.Count = 0 Then

                    'loop through the current filters adding them to the search
                    sb.Append(" AND")

                    Dim filter_count As Integer = 0
                    ' instructor_id names each parameter, so every row needs a distinct
                    ' instructor_id value. For example, a row ("ranges.collection_id", "7", 2)
                    ' adds " `ranges`.`collection_id` = @filter_value_2", bound as the integer 7.
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        filter_count = filter_count + 1

                        'look for filter values that are numeric, if so pass them as numbers othrwise treat them as strings
                        If IsNumeric(filter_row.Item("filter_value").ToString) Then
                            ' IsNumeric also accepts decimals, and CInt rounds them with banker's
                            ' rounding, so "2.5" is bound as 2 and "3.5" as 4.
                            .Parameters.Add("@filter_value_" & filter_row.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row.Item("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & filter_row.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row.Item("filter_value").ToString
                        End If

                        'append the search remembering to add the 'and' clause if its not the first item
                        If filter_count > 1 Then sb.Append(" AND")
                        ' Only the column name goes into the SQL text, and it is first quoted by
                        ' quote_column_identifier. The value always travels as a parameter.
                        sb.Append(" " & quote_column_identifier(filter_row.Item("filter_column").ToString) & " = @filter_value_" & filter_row.Item("instructor_id").ToString)

                    Next
                End If
            End If

            ' validated_order_clause either returns the text unchanged or throws before any query
            ' runs. A Nothing or empty order_string appends only a space, leaving the rows
            ' unsorted.
            sb.Append(" " & validated_order_clause(order_string))
            .CommandText = sb.ToString

        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)
        dbconn.Close()
        dbconn.Dispose()


        Return dbds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Wraps each dot-separated part of a column name in backticks. It trims spaces and any
    ''' surrounding backticks, then doubles inner ones, so "ranges.range_name" becomes
    ''' "`ranges`.`range_name`" and "a`b" becomes "`a``b`".
    ''' </summary>
    Private Shared Function quote_column_identifier(ByVal column_name As String) As String
        Dim parts() As String = column_name.Trim.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = "`" & parts(i).Trim.Trim("`"c).Replace("`", "``") & "`"
        Next
        Return String.Join(".", parts)
    End Function
    Private Shared Function validated_order_clause(ByVal order_string As String) As String
        ' An identifier is a letter or underscore followed by letters, digits or underscores,
        ' optionally in backticks, with at most one table prefix before a dot.
        Dim ident As String = "`?[A-Za-z_][A-Za-z0-9_]*`?(\.`?[A-Za-z_][A-Za-z0-9_]*`?)?"
        Dim term As String = ident & "(\s+(ASC|DESC))?"
        ' The whole string must be blank or one ORDER BY list of such identifiers, each with an
        ' optional ASC or DESC. Function calls, expressions, numbers and extra clauses such as
        ' LIMIT do not match.
        Dim pattern As String = "^\s*(ORDER\s+BY\s+" & term & "(\s*,\s*" & term & ")*)?\s*$"
        ' For example, "ORDER BY ranges.range_name DESC, range_code" passes unchanged, "ORDER BY
        ' RAND()" throws ArgumentException, and Nothing is returned as is.
        If order_string Is Nothing OrElse Regex.IsMatch(order_string, pattern, RegexOptions.IgnoreCase) Then Return order_string
        Throw New ArgumentException("Invalid sort order.", "order_string")
    End Function
    ''' <summary>
    ''' Returns at most one range with active = -1 whose lock_timestamp is more than an hour old, or
    ''' an empty table when none qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_range_record() As DataTable
        'open connection
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            ' Formatting to seconds and parsing back with CDate drops the fractional seconds from
            ' the cutoff time. For example, at 14:30:15.8 the cutoff becomes 13:30:15.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1.0, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            ' LIMIT 1 without ORDER BY means that, when several rows qualify, which one comes back
            ' is up to the server.
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active =-1 AND ranges.lock_timestamp < @target_timestamp LIMIT 1"
        End With
        Dim dbda As New MySqlDataAdapter
        dbda.SelectCommand = dbcmd
        Dim dbds As New DataSet
        dbda.Fill(dbds)

        'close connection
        dbconn.Close()
        dbconn.Dispose()

        Return dbds.Tables(0)
        End Using
    End Function

End Class
