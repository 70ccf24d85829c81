Imports MySql.Data.MySqlClient

''' <summary>The tests' own rows: statements take their values as @p0, @p1 ….</summary>
Public Module Db
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("SYDAVIA_DB"), "Server=127.0.0.1;Port=3307;Database=sydavia;Uid=sydavia;Pwd=sydavia;SslMode=None;CharSet=utf8mb4")

    Private Function Command(conn As MySqlConnection, sql As String, args As Object()) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, conn)
        For i = 0 To args.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return cmd
    End Function

    ''' <summary>Runs the statement; after an INSERT it returns the new id.</summary>
    Public Function Exec(sql As String, ParamArray args As Object()) As Long
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Dim cmd = Command(conn, sql, args)
            cmd.ExecuteNonQuery()
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray args As Object()) As Object
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Return Command(conn, sql, args).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The statement's single value as a number (a count, as a rule).</summary>
    Public Function Count(sql As String, ParamArray args As Object()) As Integer
        Return CInt(Scalar(sql, args))
    End Function

    ''' <summary>The statement's single value as text; NULL and no row give "".</summary>
    Public Function Value(sql As String, ParamArray args As Object()) As String
        Return Convert.ToString(Scalar(sql, args))
    End Function

    ''' <summary>A name no other test row has.</summary>
    Public Function Unique(prefix As String) As String
        Return prefix & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function
End Module
