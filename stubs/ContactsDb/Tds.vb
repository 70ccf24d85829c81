' Part of the stand-in for the external SQL Server of the contacts (see ContactsDb.vb): the TDS 7.4
' wire format, as much of it as Mono's System.Data.SqlClient uses with that server.
Imports System.IO
Imports System.Text

Module Tds
    Public Const PreLogin As Byte = &H12, Login7 As Byte = &H10, Batch As Byte = 1, Rpc As Byte = 3, Attention As Byte = 6
    Public Const IntN As Byte = &H26, GuidN As Byte = &H24, DateTimeN As Byte = &H6F, NVarChar As Byte = &HE7
    Public Const DoneToken As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF
    ''' <summary>
    ''' Always 4096, and that size is announced at log-in; the size the client asks for in Login7 is
    ''' never read, unlike SQL Server, which adopts the requested size.
    ''' </summary>
    Const PacketSize = 4096
    ' Latin1_General_CI_AS, the server's default collation.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}

    Public Structure Column
        Public Name As String, Type As Byte, Size As Integer
        Public Sub New(name As String, type As Byte, size As Integer)
            Me.Name = name : Me.Type = type : Me.Size = size
        End Sub
    End Structure

    ''' <summary>One client message (its packets joined), or Nothing when the client has gone.</summary>
    Function Receive(s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim h = ReadFully(s, 8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim data = ReadFully(s, h(2) * 256 + h(3) - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (h(1) And 1) = 1 Then Return body.ToArray
        Loop
    End Function

    Private Function ReadFully(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = s.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ''' <summary>Sends a reply (tabular result) in packets of the size agreed at log-in.</summary>
    Sub Send(s As Stream, payload As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - pos)
            Dim h As Byte() = {4, If(pos + n = payload.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}
            s.Write(h, 0, 8)
            s.Write(payload, pos, n)
            pos += n : id += 1
        Loop While pos < payload.Length
        s.Flush()
    End Sub

    ''' <summary>Version 11.0, no encryption (so the log-in comes in clear), no instance, no MARS.</summary>
    Function PreLoginReply() As Byte()
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    ''' <summary>Any log-in is accepted: database, collation and packet size, then the log-in ack.</summary>
    Function LoginReply() As Byte()
        Dim w As New TokenWriter
        w.EnvChange(1, "external_sydavia", "master")
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        w.EnvChange(4, PacketSize.ToString, PacketSize.ToString)
        Dim prog = "ContactsDb"
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + 2 * prog.Length)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4}) : w.BVarChar(prog) : w.Write(New Byte() {11, 0, 0, 0})
        w.Done(DoneToken, 0, 0, 0)
        Return w.Bytes
    End Function

    ''' <summary>The text of a SQL batch, after its headers.</summary>
    Function BatchText(msg As Byte()) As String
        Dim headers = BitConverter.ToInt32(msg, 0)
        Return Encoding.Unicode.GetString(msg, headers, msg.Length - headers)
    End Function

    ''' <summary>
    ''' The parameters of an RPC (sp_executesql: the statement, the declarations, then the named
    ''' values), by name and value.
    ''' </summary>
    Function RpcParams(msg As Byte()) As List(Of KeyValuePair(Of String, Object))
        Dim r As New BinaryReader(New MemoryStream(msg))
        ' The procedure name or id is skipped unread, so every RPC is treated as sp_executesql,
        ' unlike SQL Server, which calls the procedure it names.
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength = r.ReadUInt16()
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim list As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < msg.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The status flags of each parameter are skipped, so output parameters get no values
            ' back, unlike SQL Server.
            r.ReadByte()
            list.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Return list
    End Function

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case IntN, GuidN
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                If type = GuidN Then Return New Guid(b)
                Dim whole(7) As Byte
                Array.Copy(b, whole, b.Length)
                Return BitConverter.ToInt64(whole, 0)
            Case NVarChar
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                If max <> &HFFFF Then
                    Dim n = r.ReadUInt16()
                    Return If(n = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(n)))
                End If
                If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim text As New MemoryStream
                Do
                    Dim chunk = r.ReadBytes(r.ReadInt32())
                    If chunk.Length = 0 Then Return Encoding.Unicode.GetString(text.ToArray)
                    text.Write(chunk, 0, chunk.Length)
                Loop
        End Select
        ' Only intn, uniqueidentifier and nvarchar parameters are read here; any other type
        ' throws, where SQL Server accepts it.
        Throw New NotSupportedException("The contacts stand-in reads no parameters of TDS type " & type)
    End Function

    ''' <summary>Writes the tokens of a reply.</summary>
    Class TokenWriter
        Inherits BinaryWriter
        Sub New()
            MyBase.New(New MemoryStream, Encoding.Unicode)
        End Sub

        Function Bytes() As Byte()
            Return CType(BaseStream, MemoryStream).ToArray
        End Function

        Sub BVarChar(s As String)
            Write(CByte(s.Length)) : Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Sub EnvChange(type As Byte, value As String, old As String)
            Write(CByte(&HE3)) : Write(CUShort(3 + 2 * (value.Length + old.Length))) : Write(type) : BVarChar(value) : BVarChar(old)
        End Sub

        Sub Done(token As Byte, status As UShort, command As UShort, count As Long)
            Write(token) : Write(status) : Write(command) : Write(count)
        End Sub

        Sub ReturnStatus()
            ' The return status is always 0 in this stub, whereas SQL Server sends the procedure's
            ' own status.
            Write(CByte(&H79)) : Write(0)
        End Sub

        Sub [Error](number As Integer, message As String)
            Dim server = "ContactsDb"
            Write(CByte(&HAA)) : Write(CUShort(14 + 2 * (message.Length + server.Length)))
            Write(number) : Write(CByte(1)) : Write(CByte(16))
            Write(CUShort(message.Length)) : Write(Encoding.Unicode.GetBytes(message))
            BVarChar(server) : BVarChar("") : Write(1)
        End Sub

        Sub Columns(cols As Column())
            Write(CByte(&H81)) : Write(CUShort(cols.Length))
            For Each c In cols
                Write(0) : Write(CUShort(1)) : Write(c.Type)
                If c.Type = NVarChar Then
                    Write(CUShort(c.Size * 2)) : Write(Collation)
                Else
                    Write(CByte(c.Size))
                End If
                BVarChar(c.Name)
            Next
        End Sub

        Sub Row(cols As Column(), values As Object())
            Write(CByte(&HD1))
            For i = 0 To cols.Length - 1
                Dim v = values(i), c = cols(i)
                If c.Type = NVarChar Then
                    If IsDBNull(v) Then Write(UShort.MaxValue) Else Write(CUShort(2 * CStr(v).Length)) : Write(Encoding.Unicode.GetBytes(CStr(v)))
                ElseIf IsDBNull(v) Then
                    Write(CByte(0))
                Else
                    Dim b As Byte()
                    Select Case c.Type
                        Case GuidN : b = Guid.Parse(v.ToString).ToByteArray
                        Case DateTimeN
                            Dim d As DateTime = v
                            b = BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)).Concat(BitConverter.GetBytes(CInt(d.TimeOfDay.TotalMilliseconds * 0.3))).ToArray
                        Case Else : b = BitConverter.GetBytes(CLng(v)).Take(c.Size).ToArray
                    End Select
                    Write(CByte(b.Length)) : Write(b)
                End If
            Next
        End Sub
    End Class
End Module
