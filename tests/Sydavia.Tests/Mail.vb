''' <summary>The mails the site writes to its pickup folder.</summary>
Public Module Mail
    Public ReadOnly Folder As String = If(Environment.GetEnvironmentVariable("SYDAVIA_MAIL"), "/tmp/sydavia-mail")

    ''' <summary>The text of every mail written since the given time that contains the given text.</summary>
    Public Function Since(start As DateTime, Optional containing As String = "") As List(Of String)
        Dim found As New List(Of String)
        If Not IO.Directory.Exists(Folder) Then Return found
        For Each f In IO.Directory.GetFiles(Folder, "*.eml")
            If IO.File.GetLastWriteTime(f) < start.AddSeconds(-1) Then Continue For
            Dim body = Decode(IO.File.ReadAllText(f))
            If body.Contains(containing) Then found.Add(body)
        Next
        Return found
    End Function

    ''' <summary>Undoes quoted-printable and base64 bodies so that tests can read the text.</summary>
    Private Function Decode(raw As String) As String
        Dim text = raw
        If raw.Contains("quoted-printable") Then
            text = Regex.Replace(raw, "=\r?\n", "")
            text = Regex.Replace(text, "=([0-9A-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
        End If
        If Not raw.Contains("base64") Then Return text
        For Each m As Match In Regex.Matches(raw, "\r?\n\r?\n([A-Za-z0-9+/=\r\n]{40,})")
            Try
                text &= Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value.Replace(vbCr, "").Replace(vbLf, "")))
            Catch
            End Try
        Next
        Return text
    End Function
End Module
