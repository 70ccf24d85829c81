' Small helpers that turn text into URL route segments and make a one-off HTTP request. route_safe
' and short_route_safe are independent string transforms, and make_web_request fetches a URI and
' returns its trimmed body.
Imports System.IO
Imports System.Net
Public Class general_tools

    Public Enum user_types
        master_admin = 1
        company_admin = 4
    End Enum

    Function route_safe(ByVal source_string As String) As String
        'https://www.dotnet-tricks.com/Tutorial/csharp/CYC7090512-Remove-Specific-Html-Tags-or-all-HTML-Tags-using-Regular-Expression
        '&#228;  ä
        '&#246;	 ö
        '&#252;	 ü
        '&#223;	 ß

        Dim tmp_txt As String = String.Empty

        ' Order matters: spaces become hyphens first, then disallowed characters are removed, and
        ' the removals can leave hyphens side by side for the next step to merge.
        tmp_txt = source_string.Replace(" ", "-")
        Dim r As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9 \-_äöüß -]")

        tmp_txt = r.Replace(tmp_txt, "")
        ' Example: "Oak & Pine" becomes "Oak-&-Pine", then "Oak--Pine", then "Oak-Pine".
        tmp_txt = System.Text.RegularExpressions.Regex.Replace(tmp_txt, "--+", "-")

        Return tmp_txt
    End Function

    Function short_route_safe(ByVal source_string As String) As String
        ' Lowercases the text and swaps three umlauts for plain vowels; ß and all other characters
        ' are kept.
        Return LCase(source_string).Replace("ä", "a").Replace("ö", "o").Replace("ü", "u")
    End Function

    Function make_web_request(ByVal URI As String) As String
        'KeyCDN function to inspire a pull
        Dim myWebRequest As WebRequest = WebRequest.Create(URI)
        ' Using disposes the response when the method returns, and the whole body is read before
        ' that.
        Using myWebResponse As WebResponse = myWebRequest.GetResponse()
        Dim ReceiveStream As Stream = myWebResponse.GetResponseStream()
        Dim readStream As StreamReader = New StreamReader(ReceiveStream)

        Return readStream.ReadToEnd().Trim()
        End Using
    End Function

End Class
