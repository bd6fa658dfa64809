'Each job of ~/Common/PageRedirect.aspx, asked of the site that run.sh serves.
Public Class PageTests
    ''' <summary>
    ''' The port comes from the SitePort setting; the trailing "?" lets each test append its query
    ''' string directly.
    ''' </summary>
    Private Shared ReadOnly PageUrl As String = "http://127.0.0.1:" & ConfigurationManager.AppSettings("SitePort") & "/Common/PageRedirect.aspx?"
    ''' <summary>
    ''' The spinner appears when the page answers an off-site Url with content instead of a
    ''' redirect, and is absent from refusals and embedded screens.
    ''' </summary>
    Private Const Spinner As String = "Image/32-1.gif"

    'A Session token made as a calling module makes it.
    Private Shared Function Token(ByVal strPassword As String, Optional ByVal strKey As String = "ENCRYPTION_KEY") As String
        ' The key gets the current date and hour appended; "hh" is the 12-hour clock, so 1 a.m.
        ' and 1 p.m. of one day share a suffix.
        Return New GenFunction().GetEncriptData(strPassword, strKey + DateTime.Now.ToString("yyyyMMddhh"))
    End Function

    'One client keeps one session; redirects are read, not followed.
    Private Shared Function NewClient() As HttpClient
        ' Without auto-redirect the 302 and its Location can be asserted; the cookie container
        ' keeps the session cookie, so later calls on one client share a session.
        Return New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer})
    End Function

    Private Shared Function GetPage(ByVal client As HttpClient, ByVal strQuery As String) As HttpResponseMessage
        Return client.GetAsync(PageUrl & strQuery).Result
    End Function

    Private Shared Function Body(ByVal strQuery As String) As String
        Dim response As HttpResponseMessage = GetPage(NewClient(), strQuery)
        ' Body always uses a fresh client, so the request carries no earlier sign-in.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Location(ByVal client As HttpClient, ByVal strQuery As String) As String
        Dim response As HttpResponseMessage = GetPage(client, strQuery)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' OriginalString keeps a relative Location as the server sent it, so tests can compare
        ' paths such as "/Module/next.aspx" exactly.
        Return response.Headers.Location.OriginalString
    End Function

    <Fact>
    Public Sub UnknownUserIsDenied()
        Dim strBody As String = Body("UName=nobody")
        Assert.Contains("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />", strBody)
        Assert.Contains("<div id=""divMessage"">Permission Denied...</div>", strBody)
        Assert.DoesNotContain(Spinner, strBody)
    End Sub

    <Fact>
    Public Sub RefusalsShowTheMessageAreaWithoutSpinner()
        Assert.Contains("Permission Denied...", Body("UName=olduser&Session=" & Token("old123") & "&Url=/next.aspx"))
        ' A token of another user's password and a token under another key are both refused for
        ' admin.
        For Each strToken As String In {Token("nurse123"), Token("admin123", "ANOTHER_KEY")}
            Dim strBody As String = Body("UName=admin&Session=" & strToken & "&Url=/next.aspx")
            Assert.Contains("<div id=""divMessage"">", strBody)
            Assert.DoesNotContain(Spinner, strBody)
        Next
    End Sub

    <Fact>
    Public Sub ModulePageLinkRedirectsToThePage()
        Dim client As HttpClient = NewClient()
        Assert.EndsWith("/PainAssessmentSheet.aspx?PatNo=1", Location(client, "UName=admin&Session=" & Token("admin123") & "&Page=painassesment&PatNo=1"))
        ' The Page value picks the target; PatNo is passed on, and pack01 also adds CK_CODE=CK02.
        Assert.EndsWith("/CheckListDetail.aspx?PatNo=1&CK_CODE=CK02", Location(client, "UName=admin&Session=" & Token("admin123") & "&Page=pack01&PatNo=1"))
    End Sub

    <Fact>
    Public Sub UrlLinkRedirectsToTheUrlOnThisSiteWithTheOtherParameters()
        Dim strQuery As String = "UName=nurse1&Session=" & Token("nurse123") & "&Url="
        Assert.Equal("/Module/next.aspx?a=1&PatNo=7", Location(NewClient(), strQuery & "/Module/next.aspx?a=1&PatNo=7"))
        ' An absolute Url on another host is not redirected to; the body carries the spinner
        ' instead.
        Assert.Contains(Spinner, Body(strQuery & "http://module.example/next.aspx"))
    End Sub

    <Fact>
    Public Sub IpAdvanceEmbedsTheAdvanceScreenOrLogsAMissingCounter()
        ' A random 32-digit usCode makes the query unique, so the log assertion can only match
        ' this run's entry.
        Dim strQuery As String = "UName=nurse1&Session=" & Token("nurse123") & "&Page=Ipadvance&Url=x&usCode=" & Guid.NewGuid().ToString("N") & "&IpCounter="
        Dim strBody As String = Body(strQuery & "C01")
        Assert.Contains(" src=""../IP/IPAdvance.aspx?CallFrom=PB""", strBody)
        Assert.DoesNotContain(Spinner, strBody)
        Body(strQuery & "C02")
        ' The site's log is read under src, four folders up from the test output, through the same
        ' LogFile setting.
        Dim strLog As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src", ConfigurationManager.AppSettings("LogFile")))
        Assert.Contains("Method : OpoLink , Exception: IP Counter not found  Exception Path : /Common/PageRedirect.aspx?" & strQuery & "C02", strLog)
    End Sub

    <Fact>
    Public Sub IpReceiptEmbedsTheReceiptScreen()
        Assert.Contains(" src=""../IP/ReceiptEntry.aspx""", Body("UName=nurse1&Session=" & Token("nurse123") & "&Page=IpReceiept&Url=x&IpCounter=C01"))
    End Sub

    <Fact>
    Public Sub PatientRecordServiceRedirectsToTheUrlOnly()
        Dim strQuery As String = "PRSERVICE=Y&UName=admin&Session=" & Token("admin123")
        Assert.Equal("/PR/service.aspx", Location(NewClient(), strQuery & "&Url=/PR/service.aspx"))
        Assert.Contains(Spinner, Body(strQuery & "&Url=http://records.example/service.aspx"))
        Assert.Contains("Permission Denied...", Body(strQuery))
    End Sub

    <Fact>
    Public Sub ExternalLinkPassesTheSignedInUserOn()
        Dim client As HttpClient = NewClient()
        ' Signing in first leaves admin in this client's session for the ExtUrl calls that follow.
        Location(client, "UName=admin&Session=" & Token("admin123") & "&Page=painassesment")
        Assert.Contains(Spinner, Body("ExtUrl=Y&Url=http://other.example/in.aspx?a=1"))
        Dim strLink As String = Location(client, "ExtUrl=Y&Url=/Other/in.aspx?a=1")
        Assert.StartsWith("/Other/in.aspx?a=1&UName=ADMIN&HoCode=H01&Session=", strLink)
        ' 9 is the length of "&Session=", so the token is everything after it.
        Dim strToken As String = strLink.Substring(strLink.IndexOf("&Session=") + 9)
        ' The token the site issued signs admin in on a new client.
        Assert.EndsWith("/PainAssessmentSheet.aspx?PatNo=2", Location(NewClient(), "UName=admin&Session=" & strToken & "&Page=painassesment&PatNo=2"))
    End Sub

    <Fact>
    Public Sub ExtFromFillsTheSessionForAUserInUsersOnly()
        Assert.Contains("Permission Denied...", Body("ExtFrom=HIS&uname=visitor&userCode=V9&Url=/External/a.aspx"))
        Dim client As HttpClient = NewClient()
        Assert.Equal("/External/a.aspx", Location(client, "ExtFrom=HIS&uname=nurse1&Session=" & Token("nurse123") & "&userCode=V9&Url=/External/a.aspx"))
        ' Here UName keeps the case given in uname, while the admin link above carries it as
        ' ADMIN.
        Assert.StartsWith("/Other/in.aspx&UName=nurse1&HoCode=H01&Session=", Location(client, "ExtUrl=Y&Url=/Other/in.aspx"))
    End Sub
End Class
