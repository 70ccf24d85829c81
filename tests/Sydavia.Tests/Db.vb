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

    ''' <summary>
    ''' A staff user of the test's own with the seeded admin's password: a sign-in ends the user's
    ''' other session, so tests that sign in as one shared account would sign each other out.
    ''' </summary>
    Public Function NewStaff(Optional type As Integer = 1, Optional asm As Integer = 0) As (Id As Long, Email As String)
        Dim email = Guid.NewGuid.ToString("N") & "@example.test"
        Return (Exec("INSERT INTO user_base (user_type, asm_number, active, first_name, surname, email, password, salt) SELECT @p0, @p1, 1, 'Staff', @p2, @p3, password, salt FROM user_base WHERE id = 1", type, asm, Unique("Admin"), email), email)
    End Function

    ''' <summary>A password as the site stores it, the way login_v3 checks it: Base64(SHA-512(salt &amp; password)).</summary>
    Public Function PasswordHash(salt As String, password As String) As String
        Return Convert.ToBase64String(Security.Cryptography.SHA512.HashData(Encoding.UTF8.GetBytes(salt & password)))
    End Function

    ''' <summary>Whether the password of the retailer's auto log-in account is this text.</summary>
    Public Function AutoLoginPasswordIs(retailerId As Long, password As String) As Boolean
        Dim saltAndHash = Value("SELECT CONCAT_WS('|', salt, password) FROM user_base WHERE retailer_id = @p0 AND generic_user = 1", retailerId).Split("|"c)
        Return PasswordHash(saltAndHash(0), password) = saltAndHash(1)
    End Function

    ''' <summary>A name no other test row has.</summary>
    Public Function Unique(prefix As String) As String
        Return prefix & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function
End Module
