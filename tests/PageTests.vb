'Each job of ~/Common/PageRedirect.aspx, asked of the site that run.sh serves.
Public Class PageTests
    Private Shared ReadOnly PageUrl As String = "http://127.0.0.1:" & ConfigurationManager.AppSettings("SitePort") & "/Common/PageRedirect.aspx?"
    Private Const Spinner As String = "Image/32-1.gif"

    'A Session token made as a calling module makes it.
    Private Shared Function Token(ByVal strPassword As String, Optional ByVal strKey As String = "ENCRYPTION_KEY") As String
        Return New GenFunction().GetEncriptData(strPassword, strKey + DateTime.Now.ToString("yyyyMMddhh"))
    End Function

    'One client keeps one session; redirects are read, not followed.
    Private Shared Function NewClient() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer})
    End Function

    Private Shared Function GetPage(ByVal client As HttpClient, ByVal strQuery As String) As HttpResponseMessage
        Return client.GetAsync(PageUrl & strQuery).Result
    End Function

    Private Shared Function Body(ByVal strQuery As String) As String
        Dim response As HttpResponseMessage = GetPage(NewClient(), strQuery)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Location(ByVal client As HttpClient, ByVal strQuery As String) As String
        Dim response As HttpResponseMessage = GetPage(client, strQuery)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Return response.Headers.Location.OriginalString
    End Function

    <Fact>
    Public Sub UnknownUserIsDenied()
        Dim strBody As String = Body("UName=nobody")
        Assert.Contains("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />", strBody)
        Assert.Contains("<div id=""divMessage"">Permission Denied...</div>", strBody)
        Assert.DoesNotContain(Spinner, strBody)
    End Sub
End Class
