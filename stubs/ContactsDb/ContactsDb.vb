' Stand-in for the external SQL Server that holds the contacts view Vw12ContactDetails, which the
' site reaches through System.Data.SqlClient and the connection string external_sydavia_db
' (opt.aspx, GDPR.aspx). It listens on 127.0.0.1:14330 (or the port given as its argument), speaks
' as much TDS as Mono's SqlClient needs (Tds.vb) and runs only the statements those pages send,
' handing them on to the MariaDB table external_sydavia.Vw12ContactDetails (contacts.sql).
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MySql.Data.MySqlClient

Module ContactsDb
    Const MariaDb = "Server=127.0.0.1;Port=3307;Database=external_sydavia;Uid=sydavia;Pwd=sydavia;SslMode=None;CharSet=utf8mb4"
    Const SelectList = "SELECT [Key],UID,Title,FirstName,Surname,OptIn,OptInDate,email FROM Vw12ContactDetails"
    Const ByKey = " WHERE Vw12ContactDetails.[Key]=@recordKey"

    ' Every statement the site sends to this server; no other is run.
    ReadOnly Statements As String() = {
        SelectList & " WHERE [Key] = @contact_id",
        SelectList & " WHERE Vw12ContactDetails.UID = @target_UID",
        SelectList & " ORDER BY Surname ASC",
        SelectList & " WHERE ([Key] = 1812001885 OR [Key] = 1812001884) ORDER BY Surname ASC",
        "UPDATE Vw12ContactDetails SET Vw12ContactDetails.OptIn=@OptIn, Vw12ContactDetails.OptInDate=@OptInDate, Vw12ContactDetails.UID=Null" & ByKey,
        "UPDATE Vw12ContactDetails SET Vw12ContactDetails.OptIn=@OptIn, Vw12ContactDetails.OptInDate=@OptInDate" & ByKey,
        "UPDATE Vw12ContactDetails SET Vw12ContactDetails.UID=@new_UID" & ByKey,
        "UPDATE Vw12ContactDetails SET Vw12ContactDetails.OptIn=0" & ByKey}

    ' The view's columns as SQL Server sends them: bigint, uniqueidentifier, nvarchar, tinyint, datetime.
    ReadOnly Columns As Column() = {New Column("Key", IntN, 8), New Column("UID", GuidN, 16),
        New Column("Title", NVarChar, 50), New Column("FirstName", NVarChar, 100), New Column("Surname", NVarChar, 100),
        New Column("OptIn", IntN, 1), New Column("OptInDate", DateTimeN, 8), New Column("email", NVarChar, 255)}

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 14330))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Do
                Dim type As Byte
                Dim msg = Receive(s, type)
                If msg Is Nothing Then Return
                Select Case type
                    Case PreLogin : Send(s, PreLoginReply())
                    Case Login7 : Send(s, LoginReply())
                    Case Batch : Send(s, Run(BatchText(msg), {}, DoneToken))
                    Case Rpc
                        Dim p = RpcParams(msg)
                        Send(s, Run(p(0).Value, p.Skip(2), DoneInProc))
                    Case Attention
                        Dim w As New TokenWriter
                        w.Done(DoneToken, &H20, 0, 0)
                        Send(s, w.Bytes)
                End Select
            Loop
        End Using
    End Sub

    ''' <summary>Runs one of the known statements on MariaDB and writes its result as tokens.</summary>
    Private Function Run(sql As String, params As IEnumerable(Of KeyValuePair(Of String, Object)), done As Byte) As Byte()
        Dim w As New TokenWriter
        Try
            If Not Statements.Contains(sql) Then Throw New ServerError(208, "The contacts stand-in does not run: " & sql)
            Using conn As New MySqlConnection(MariaDb)
                conn.Open()
                Dim cmd As New MySqlCommand(sql.Replace("[Key]", "`Key`"), conn)
                For Each p In params
                    cmd.Parameters.AddWithValue(p.Key, ToColumnType(p.Key, p.Value))
                Next
                If sql.StartsWith("SELECT") Then
                    Dim count = 0
                    w.Columns(Columns)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            Dim values(Columns.Length - 1) As Object
                            r.GetValues(values)
                            w.Row(Columns, values)
                            count += 1
                        End While
                    End Using
                    w.Done(done, &H10, &HC1, count)
                Else
                    w.Done(done, &H10, &HC5, cmd.ExecuteNonQuery())
                End If
            End Using
        Catch ex As Exception
            w.Error(If(TypeOf ex Is ServerError, CType(ex, ServerError).Number, 50000), ex.Message)
            If done = DoneToken Then w.Done(DoneToken, 2, 0, 0) Else w.Done(DoneProc, 2, 0, 0)
            Return w.Bytes
        End Try
        If done = DoneInProc Then w.ReturnStatus() : w.Done(DoneProc, 0, 0, 0)
        Return w.Bytes
    End Function

    ''' <summary>
    ''' The implicit conversions SQL Server makes of the nvarchar values: a date read day first (the
    ''' login's language is British), a UID read as a GUID. Bad text fails as it does there.
    ''' </summary>
    Private Function ToColumnType(name As String, value As Object) As Object
        If TypeOf value IsNot String Then Return value
        If name = "@OptInDate" Then
            Dim d As DateTime
            If DateTime.TryParse(value, CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.None, d) Then Return d
            Throw New ServerError(241, "Conversion failed when converting date and/or time from character string.")
        End If
        If name.EndsWith("_UID") Then
            Dim g As Guid
            If Guid.TryParse(value, g) Then Return g.ToString()
            Throw New ServerError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
        End If
        Return value
    End Function

    Private Class ServerError
        Inherits Exception
        Public ReadOnly Number As Integer
        Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class
End Module
