' Stands in for the Facebook Graph API (graph.facebook.com), as fb_post_form calls it:
' GET /{page id}?fields=access_token&access_token={user token} answers a page access token, and
' POST /v2.12/{page id}/feed (link, access_token) is recorded in facebook-feed.txt as
' "<page id> TAB <link> TAB <access token>" and answered with the post id <page id>_<line number>.
' It stands in for a sign-in service, so no token is checked; only a page token request without
' a user token is refused (400, OAuthException), as Facebook refuses it.
Imports System.IO
Imports System.Net

Module FacebookGraph
    Public Function Answer(request As HttpListenerRequest, segments As String()) As Reply
        If request.HttpMethod = "GET" AndAlso String.IsNullOrEmpty(Param(request.Url.Query, "access_token")) Then
            Return New Reply With {.Status = 400, .Body = "{""error"":{""message"":""An active access token must be used to query information about the current user."",""type"":""OAuthException"",""code"":2500}}"}
        End If
        If request.HttpMethod = "POST" AndAlso segments.Last = "feed" Then
            Dim body = New StreamReader(request.InputStream).ReadToEnd
            Dim page_id = segments(segments.Length - 2)
            Dim n = Record("facebook-feed.txt", String.Join(vbTab, page_id, Param(body, "link"), Param(body, "access_token")))
            Return New Reply With {.Body = "{""id"":" & JsonString(page_id & "_" & n) & "}"}
        End If
        Return New Reply With {.Body = "{""access_token"":" & JsonString("page-" & Param(request.Url.Query, "access_token")) & ",""id"":" & JsonString(segments(0)) & "}"}
    End Function
End Module
