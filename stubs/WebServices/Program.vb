' Stands in, on 127.0.0.1, for the outside web services the site calls (Web.config appSettings
' point there): Google geocoding on port 8091, postcodes.io on 8092, the Facebook Graph API on 8093,
' the Facebook JavaScript SDK on 8094 and the image service on 8095. The answers are computed from
' places.txt beside this file; what the Facebook feed and the image service are asked for is
' appended to files in /tmp/sydavia-stubs (or the folder given as the first argument).
Imports System.IO
Imports System.Net
Imports System.Threading

Public Class Reply
    Public Status As Integer = 200
    Public ContentType As String = "application/json"
    Public Body As String = ""
End Class

Module Program
    Public Home As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Public Records As String = "/tmp/sydavia-stubs"
    Private ReadOnly record_lock As New Object

    Sub Main(args As String())
        If args.Length > 0 Then Records = args(0)
        Directory.CreateDirectory(Records)
        Dim listener As New HttpListener
        For Each port In {8091, 8092, 8093, 8094, 8095}
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        Next
        listener.Start()
        Console.WriteLine("Web service stand-ins on 127.0.0.1:8091-8095")
        Do
            Dim context = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        Loop
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        Dim reply As Reply
        Try
            Dim request = context.Request
            Dim segments = request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(s) Uri.UnescapeDataString(s)).ToArray
            Select Case request.Url.Port
                Case 8091 : reply = Geocoding.Answer(Param(request.Url.Query, "address"))
                Case 8092 : reply = PostcodesIo.Answer(segments)
                Case 8093 : reply = FacebookGraph.Answer(request, segments)
                Case 8094 : reply = New Reply With {.ContentType = "application/javascript", .Body = File.ReadAllText(Path.Combine(Home, "sdk.js"))}
                Case Else : reply = ImageService.Answer(Param(request.Url.Query, "iid"))
            End Select
        Catch ex As Exception
            reply = New Reply With {.Status = 500, .ContentType = "text/plain", .Body = ex.Message}
        End Try
        Dim bytes = Text.Encoding.UTF8.GetBytes(reply.Body)
        context.Response.StatusCode = reply.Status
        context.Response.ContentType = reply.ContentType & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>A value of a query string or form body, decoded ("+" is a space).</summary>
    Public Function Param(query As String, name As String) As String
        For Each pair In query.TrimStart("?"c).Split("&"c)
            Dim kv = pair.Split({"="c}, 2)
            If WebUtility.UrlDecode(kv(0)) = name Then Return WebUtility.UrlDecode(If(kv.Length > 1, kv(1), ""))
        Next
        Return Nothing
    End Function

    ''' <summary>Appends a line to a record file and returns the line count, this one included.</summary>
    Public Function Record(name As String, line As String) As Integer
        SyncLock record_lock
            Dim file_path = Path.Combine(Records, name)
            File.AppendAllText(file_path, line & vbLf)
            Return File.ReadAllLines(file_path).Length
        End SyncLock
    End Function

    Public Function JsonString(s As String) As String
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function
End Module
