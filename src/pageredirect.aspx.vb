Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain


Partial Public Class UserCheck
    Inherits System.Web.UI.Page

    Private ClassObj As New ClassDbFunctions
    ''' <summary>
    ''' Page_Load picks one route per request. PRSERVICE=Y is checked first, so a request that also
    ''' carries ExtUrl=Y still goes to PRLink. Request.Item looks through the query string, form,
    ''' cookies and server variables, so either flag may arrive by any of them. Any exception is
    ''' logged here and the page still renders with whatever state the chosen route left.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim genObj As New GenFunction

        Try

            If Request.Item("PRSERVICE") = "Y" Then
                PRLink()
            ElseIf Request.Item("ExtUrl") = "Y" Then
                CallExternalLink(Request.Item("Url"))
            Else
                OpoLink()
            End If
        Catch ex As Exception
            ' The log line carries the method name and the raw URL, so a failure can be traced
            ' back to the exact incoming query string.
            genObj.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Sub

#Region "OpoLink"

    ''' <summary>
    ''' OpoLink looks up the user named by UName, checks the Session token against that user's
    ''' stored password, and fills the session with the user, the central-hospital flag and HoCode.
    ''' It then sends the browser to a named page (Page without Url) or to a given address (Url).
    ''' For the Ipadvance and IpReceiept pages it instead loads a frame on this page. Every refusal
    ''' hides divStatus and shows divMessage.
    ''' </summary>
    Private Sub OpoLink()
        Dim genObj As New GenFunction
        Dim DS As DataSet
        Dim strSQL2, strError1, strUserId, strMainSQL As String
        Dim UsrPassword, SessionKey, UserCode As String
        UsrPassword = ""
        SessionKey = ""
        strUserId = ""
        UserCode = ""
        strError1 = ""
        Dim ipObj As New IPAdmissionBLL
        Dim regObj As New RegistrationBLL
        Try

            If (Not String.IsNullOrEmpty(Request.QueryString("UName"))) Then
                strUserId = Request.QueryString("UName")
            End If

            If Not String.IsNullOrEmpty(Request.QueryString("Session")) Then
                SessionKey = Request.QueryString("Session")
                ' The key ends with the current time formatted yyyyMMddhh, so it changes every
                ' clock hour. A token built with GetEncriptData in one hour must be read in that
                ' same hour to use the same key. Because hh is a 12-hour clock, 02:00 and 14:00 on
                ' one day give the same last two digits, 02.
                SessionKey = ClassObj.GetDecriptData(SessionKey, "ENCRYPTION_KEY" + DateTime.Now.ToString("yyyyMMddhh"))
            End If

            ' The user name is upper-cased so it matches the upper(USC_NAME) comparison in the
            ' query. Quotes are doubled inside the literal so a name containing ' stays part of
            ' the string.
            strUserId = UCase(strUserId)


            'To get User Details---------------------


            strMainSQL = "Select GRP_KEY,USC_NAME,USC_PASS,US_CODE,USC_REALNAME from USERS where upper(USC_NAME)='" & strUserId.Replace("'", "''") & "'  and USC_STATUS='Y'"
            strError1 = ""

            ' DatasetFill reports failure through strError1 rather than by throwing. The rows land
            ' in a table named LOGINUSERS, which every later check reads.
            DS = ClassObj.DatasetFill("LOGINUSERS", strMainSQL, strError1)


            ' On a query error the method stops, unless ExtFrom is present. In that case it
            ' carries on to the checks below.
            If strError1 <> "" Then
                genObj.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & "Error:" + strError1, Nothing, "", "")
                If (Len(Request("ExtFrom")) > 0) Then
                Else
                    Exit Sub
                End If
            End If
            ' With ExtFrom present this early empty-result check is skipped. The Rows.Count > 0
            ' test further down still sends a zero-row result to Permission Denied.
            If (Len(Request("ExtFrom")) > 0) Then
            Else
                If DS.Tables("LOGINUSERS").Rows.Count = 0 Then

                    divStatus.Visible = False
                    divMessage.Visible = True
                    divMessage.InnerText = "Permission Denied..."


                    Exit Sub
                End If
            End If

            '-------Checking the User ------------------------------------------------------------------------------------'

            If DS.Tables("LOGINUSERS").Rows.Count > 0 Then
                ' The token and the stored password are compared case-insensitively by
                ' upper-casing both. A NULL USC_PASS is treated as "". On a mismatch divMessage is
                ' shown with whatever text it already holds, not the Permission Denied text.
                If UCase(SessionKey) <> UCase(ClassObj.DecriptPass(IIf(IsDBNull(DS.Tables("LOGINUSERS").Rows(0)("USC_PASS")), "", (DS.Tables("LOGINUSERS").Rows(0)("USC_PASS"))))) Then
                    divStatus.Visible = False
                    divMessage.Visible = True

                    Exit Sub
                End If

                ' The name stored in the database replaces the typed one, so later session values
                ' use the database spelling and case.
                strUserId = DS.Tables("LOGINUSERS").Rows(0)("USC_NAME")
                UserCode = DS.Tables("LOGINUSERS").Rows(0)("US_CODE")
                Session("Pwd") = SessionKey
                Session.Item("UserRealName") = IIf(IsDBNull(DS.Tables("LOGINUSERS").Rows(0)("USC_REALNAME")), "", (DS.Tables("LOGINUSERS").Rows(0)("USC_REALNAME")))
                ' When the call comes with ExtFrom, UserName and UserCode are taken from the
                ' request (uname, userCode) instead of from the database row.
                If (Len(Request("ExtFrom")) > 0) Then
                    Session("UserName") = Request("uname")
                    Session("UserCode") = Request("userCode")
                Else
                    Session("UserName") = strUserId
                    Session("UserCode") = UserCode

                End If
            Else
                divStatus.Visible = False
                divMessage.Visible = True
                divMessage.InnerText = "Permission Denied..."

                Exit Sub
            End If


            '--------Central Hospital Flag Setting Start-----

            Dim objhosp As New Cylaza.Mediware.CAS.Domain.HospitalBLL
            Dim obj As New HospitalDto
            Dim crt As New Criteria
            ' Only the first hospital record is used. If there is none, obj is Nothing, reading
            ' CentralHospital throws, and the Catch below logs it.
            obj = objhosp.Retrieve(crt).ElementAtOrDefault(0)


            If obj.CentralHospital Then
                Session("CentralHospital") = "Y"
            Else
                Session("CentralHospital") = "N"
            End If

            '-------Central Hospital Flag Setting End-----

            If (Session("HoCode") = "") Then
                If (Not String.IsNullOrEmpty(Request.QueryString("HoCode"))) Then
                    Session("HoCode") = Request.QueryString("HoCode")
                Else
                    Session("HoCode") = obj.HospitalCode
                End If
            End If

            'If user specifies page name it will validate the checklist name
            If Trim(Request.QueryString("Page")).Length > 0 And Trim(Request.QueryString("Url")).Length = 0 Then
                Dim Strparam As String = ""
                For R As Integer = 0 To Request.QueryString.Count - 1
                    If Request.QueryString.Keys.Item(R).ToUpper = "PAGE" Or Request.QueryString.Keys.Item(R).ToUpper = "UNAME" Or Request.QueryString.Keys.Item(R).ToUpper = "SESSION" Then
                        Continue For
                    End If
                    If (Strparam.Length > 0) Then
                        Strparam = Strparam + "&"
                    End If
                    Strparam = Strparam + Server.UrlEncode(Request.QueryString.Keys.Item(R)) + "=" + Server.UrlEncode(Request.QueryString(R))

                Next
                Dim CheckListName As String
                ' The checklist code is looked up by the Page short name. A lookup error in
                ' strError1 ends the method with no message shown.
                strSQL2 = " Select CK_CODE  From CHECKLISTSETTINGS Where CKS_SHORTNAME='" & Request.QueryString("Page").Replace("'", "''") & "' "


                CheckListName = ClassObj.SingleValue(strSQL2, strError1)
                If strError1 <> "" Then

                    Exit Sub
                End If

                ' Page is trimmed and lower-cased before matching. The three checklist names share
                ' CheckListDetail.aspx and differ only by CK_CODE. Response.Redirect with one
                ' argument ends the response. A name with no Case falls through to the Url test
                ' below, which shows Permission Denied because Url is empty.
                Select Case Trim(Request.QueryString("Page")).ToLower
                    Case "painassesment"
                        Response.Redirect("PainAssessmentSheet.aspx?" & Strparam & "")
                    Case "initalassesment"
                        Response.Redirect("InitialAssessment.aspx?" & Strparam & "")
                    Case "restraintandreleasesheet"
                        Response.Redirect("RestraintandReleaseSheet.aspx?" & Strparam & "")
                    Case "adck01"
                        Response.Redirect("CheckListDetail.aspx?" & Strparam & "&CK_CODE=" + CheckListName)
                    Case "pack01"
                        Response.Redirect("CheckListDetail.aspx?" & Strparam & "&CK_CODE=" + CheckListName)
                    Case "dick01"
                        Response.Redirect("CheckListDetail.aspx?" & Strparam & "&CK_CODE=" + CheckListName)
                    Case "bradenrisk"
                        Response.Redirect("BradenRiskReassessmentSheet.aspx?" & Strparam & "")
                    Case "bloodsugar"
                        Response.Redirect("BloodSugarchart.aspx?" & Strparam & "")
                    Case "medicationreport"
                        Response.Redirect("MedicationReport.aspx?" & Strparam & "")
                    Case "ippatient"
                        Response.Redirect("../Ns/PatientMenu.aspx?CallFrom=NS&" & Strparam & "")
                    Case "passessment"
                        Response.Redirect("../PAssessment/DoctorAssessment.aspx?" & Strparam & "")
                    Case "precord"
                        Response.Redirect("../PR/PatientRecord.aspx?CallFrom=NS&" & Strparam & "")
                    Case "hdrequest"
                        Response.Redirect("../PR/DialysisRequest.aspx?" & Strparam & "")
                    Case "dietbooking"
                        Response.Redirect("../NS/DietBooking.aspx?" & Strparam & "")
                    Case "treatmentsummary"
                        Response.Redirect("../EMR/WSTreatmentSummary.aspx?" & Strparam & "")
                    Case "spectaclelist"
                        Response.Redirect("../EMR/PendingSpectacleIssue.aspx?" & Strparam & "")
                    Case "labteststatus"
                        Response.Redirect("../LabResult/TestStatus.aspx?CallFrom=PB&" & Strparam & "")
                    Case "ipadvance"
                        Response.Redirect("../IP/IPAdvance.aspx?CallFrom=PB&" & Strparam & "")
                    Case "ivparticulate"
                        Response.Redirect("../NS/NSparticulateReporting.aspx?Cmodule=PH&" & Strparam & "")
                    Case "refundrequestapproval"
                        Response.Redirect("../Collection/RefundRequestApproval.aspx?callingfrom=PB&" & Strparam & "")
                End Select

            End If
            ' In this branch the Url value is taken raw, not encoded, and becomes the start of
            ' Strparam. Pairs seen before it are discarded, and later ones are appended with &.
            ' Example: Url=../x.aspx?a=1&IpNo=5 gives "../x.aspx?a=1&IpNo=5".
            If Trim(Request.QueryString("Url")).Length > 0 Then
                Dim Strparam As String = ""
                For R As Integer = 0 To Request.QueryString.Count - 1
                    If Request.QueryString.Keys.Item(R).ToUpper = "PAGE" Or Request.QueryString.Keys.Item(R).ToUpper = "UNAME" Or Request.QueryString.Keys.Item(R).ToUpper = "SESSION" Then
                        Continue For
                    End If
                    If Request.QueryString.Keys.Item(R).ToUpper = "URL" Then
                        Strparam = Request.QueryString(R)
                    Else
                        If (Strparam.Length > 0) Then
                            Strparam = Strparam + "&"
                        End If
                        Strparam = Strparam + Server.UrlEncode(Request.QueryString.Keys.Item(R)) + "=" + Server.UrlEncode(Request.QueryString(R))

                    End If
                Next

                Dim tbl As New DataTable
                ' The counter comes from the first settings row for the IpCounter and HoCode pair.
                ' An empty table leaves strCounter as "", which the Ipadvance and IpReceiept
                ' branches reject by throwing.
                tbl = regObj.GetsettingsofSelectedCounter(Request.QueryString("IpCounter"), Session("HoCode"))
                Dim strCounter As String
                If tbl.Rows.Count <> 0 Then
                    strCounter = tbl.AsEnumerable().ElementAtOrDefault(0).Item("OPC_IPCOLLCOUNTER").ToString
                Else
                    strCounter = ""

                End If


                '---IP Advance Department--Start------'


                If Request.QueryString("Page") = "Ipadvance" Then


                    ' For IP advance, a HoCode in the query string replaces the session value even
                    ' when one was already set above.
                    If Not String.IsNullOrEmpty(Request.QueryString("HoCode")) Then
                        Session("HoCode") = Request.QueryString("HoCode")
                    End If


                    ' IsNothing tests whether each argument is present in any request collection.
                    ' A missing one throws, and the Catch logs it with no message on the page.
                    If Not IsNothing(Request("usCode")) And Not IsNothing(Request("IpCounter")) And Not IsNothing(Request("UName")) Then
                        divStatus.Visible = False


                        If strCounter <> "" Then
                            Session("IpCounter") = strCounter
                            tbl = ipObj.GetCounter(Session("HoCode"))
                            ' The counter's description is read from the row whose CN_CODE equals
                            ' the chosen counter. Select(...)(0) throws if no row matches.
                            Session("CounterName") = tbl.Select(" CN_CODE='" & Session("IpCounter") & "' ")(0).Item("CNC_DESC")
                        Else
                            Throw New Exception("IP Counter not found ")
                        End If


                        Dim showdetail As HtmlControl
                        showdetail = Me.FindControl("CallingPageDiv")
                        ' Instead of redirecting, the page renders with the CallingPageDiv element
                        ' pointing at the IP advance screen.
                        showdetail.Attributes("src") = "../IP/IPAdvance.aspx?CallFrom=PB"
                    Else
                        Throw New Exception("PBCollection One of the Calling Argument is missing HoCode,IpCounter,usCode ")
                    End If

                    '---IP Advance Department--End------'

                ElseIf Request.QueryString("Page") = "IpReceiept" Then


                    divStatus.Visible = False


                    If strCounter <> "" Then
                        Session("IpCounter") = strCounter

                    Else
                        Throw New Exception("IP Counter not found ")
                    End If


                    Dim showdetail As HtmlControl
                    showdetail = Me.FindControl("CallingPageDiv")

                    ' The receipt screen is loaded into the same frame element. This branch does
                    ' not require usCode, IpCounter or UName to be present.
                    showdetail.Attributes("src") = "../IP/ReceiptEntry.aspx"


                Else
                    ' Any other Page value that comes with Url redirects to the rebuilt address,
                    ' after LocalUrl has checked it.
                    Response.Redirect(LocalUrl(Strparam))
                End If

            Else
                ' Reached when Url is absent, which includes a Page value that matched no Case
                ' above.
                divStatus.Visible = False
                divMessage.Visible = True
                divMessage.InnerText = "Permission Denied..."


                Exit Sub
            End If


        Catch ex As Exception
            genObj.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' DS is disposed only on the exception path.
            If Not IsNothing(DS) Then DS.Dispose()

        End Try
    End Sub

#End Region

#Region "Patient Treatment"


    ''' <summary>
    ''' PRLink runs the same user and token check as OpoLink, then marks the session as PRSERVICE
    ''' and always takes HoCode from the hospital record. Only a Url parameter leads anywhere;
    ''' without it the page shows Permission Denied.
    ''' </summary>
    Private Sub PRLink()
        Dim genObj As New GenFunction
        Dim DS As DataSet
        Dim strError1, strUserId, strMainSQL As String
        Dim UsrPassword, SessionKey, UserCode As String
        UsrPassword = ""
        SessionKey = ""
        strUserId = ""
        UserCode = ""
        strError1 = ""
        Try

            If (Not String.IsNullOrEmpty(Request.QueryString("UName"))) Then
                strUserId = Request.QueryString("UName")
            End If

            If Not String.IsNullOrEmpty(Request.QueryString("Session")) Then
                SessionKey = Request.QueryString("Session")
                SessionKey = ClassObj.GetDecriptData(SessionKey, "ENCRYPTION_KEY" + DateTime.Now.ToString("yyyyMMddhh"))
            End If

            strUserId = UCase(strUserId)


            'To get User Details---------------------


            strMainSQL = "Select GRP_KEY,USC_NAME,USC_PASS,US_CODE from USERS where upper(USC_NAME)='" & strUserId.Replace("'", "''") & "'  and USC_STATUS='Y'"
            strError1 = ""

            DS = ClassObj.DatasetFill("LOGINUSERS", strMainSQL, strError1)


            If strError1 <> "" Then
                ' The error is only logged; execution continues to the row check below.
                genObj.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & "Error:" + strError1, Nothing, "", "")
            End If
            If DS.Tables("LOGINUSERS").Rows.Count = 0 Then

                divStatus.Visible = False
                divMessage.Visible = True
                divMessage.InnerText = "Permission Denied..."


                Exit Sub
            End If

            '-------Checking the User ------------------------------------------------------------------------------------'

            If DS.Tables("LOGINUSERS").Rows.Count > 0 Then
                If UCase(SessionKey) <> UCase(ClassObj.DecriptPass(IIf(IsDBNull(DS.Tables("LOGINUSERS").Rows(0)("USC_PASS")), "", (DS.Tables("LOGINUSERS").Rows(0)("USC_PASS"))))) Then
                    divStatus.Visible = False
                    divMessage.Visible = True

                    Exit Sub
                End If

                strUserId = DS.Tables("LOGINUSERS").Rows(0)("USC_NAME")
                UserCode = DS.Tables("LOGINUSERS").Rows(0)("US_CODE")
                ' Here UserRealName receives the database USC_NAME, and UserName comes straight
                ' from the request's uname.
                Session("PRSERVICE") = "Y"
                Session("Pwd") = SessionKey
                Session("UserName") = Request("uname")
                Session("UserRealName") = strUserId

            End If


            Dim objhosp As New Cylaza.Mediware.CAS.Domain.HospitalBLL
            Dim obj As New HospitalDto
            Dim crt As New Criteria
            obj = objhosp.Retrieve(crt).ElementAtOrDefault(0)


            If obj.CentralHospital Then
                Session("CentralHospital") = "Y"
            Else
                Session("CentralHospital") = "N"
            End If

            ' Unlike OpoLink, HoCode is overwritten on every call, ignoring any query-string or
            ' existing session value.
            Session("HoCode") = obj.HospitalCode

            'If user specifies page name it will validate the checklist name
            If Trim(Request.QueryString("Page")).Length > 0 And Trim(Request.QueryString("Url")).Length = 0 Then
                Dim Strparam As String = ""
                For R As Integer = 0 To Request.QueryString.Count - 1
                    If Request.QueryString.Keys.Item(R).ToUpper = "PAGE" Or Request.QueryString.Keys.Item(R).ToUpper = "UNAME" Or Request.QueryString.Keys.Item(R).ToUpper = "SESSION" Then
                        Continue For
                    End If
                    If (Strparam.Length > 0) Then
                        Strparam = Strparam + "&"
                    End If
                    Strparam = Strparam + Server.UrlEncode(Request.QueryString.Keys.Item(R)) + "=" + Server.UrlEncode(Request.QueryString(R))

                Next

            End If
            ' Url is rebuilt the same way as in OpoLink: the raw Url value first, then the other
            ' encoded pairs except Page, UName and Session.
            If Trim(Request.QueryString("Url")).Length > 0 Then
                Dim Strparam As String = ""
                For R As Integer = 0 To Request.QueryString.Count - 1
                    If Request.QueryString.Keys.Item(R).ToUpper = "PAGE" Or Request.QueryString.Keys.Item(R).ToUpper = "UNAME" Or Request.QueryString.Keys.Item(R).ToUpper = "SESSION" Then
                        Continue For
                    End If
                    If Request.QueryString.Keys.Item(R).ToUpper = "URL" Then
                        Strparam = Request.QueryString(R)
                    Else
                        If (Strparam.Length > 0) Then
                            Strparam = Strparam + "&"
                        End If
                        Strparam = Strparam + Server.UrlEncode(Request.QueryString.Keys.Item(R)) + "=" + Server.UrlEncode(Request.QueryString(R))

                    End If
                Next

                ' Passing False lets the response continue instead of ending it, so the page
                ' finishes rendering while the browser receives the redirect.
                Response.Redirect(LocalUrl(Strparam), False)

            Else
                divStatus.Visible = False
                divMessage.Visible = True
                divMessage.InnerText = "Permission Denied..."


                Exit Sub
            End If


        Catch ex As Exception
            genObj.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            If Not IsNothing(DS) Then DS.Dispose()

        End Try


    End Sub

#End Region

#Region "External Link Call"


#Region "CallExternalLink"

    ''' <summary>
    ''' CallExternalLink appends the session's user name, HoCode and a token to LinkAddress. The
    ''' token is the session password encrypted with the same hour-stamped key that OpoLink and
    ''' PRLink decrypt with. The suffix starts with &amp;, so LinkAddress is expected to carry its
    ''' own ?. Example: "Target.aspx?x=1" with user AB and HoCode H1 becomes
    ''' "Target.aspx?x=1&amp;UName=AB&amp;HoCode=H1&amp;Session=" followed by the token.
    ''' </summary>
    Private Function CallExternalLink(ByVal LinkAddress As String) As Boolean
        Dim genObj As New GenFunction

        Try
            Dim RecVal As String = ""
            RecVal = "&UName=" & Server.UrlEncode(Session("UserName")) & "&HoCode=" & Server.UrlEncode(Session("HoCode")) & "&Session=" & genObj.GetEncriptData(Session("Pwd"), "ENCRYPTION_KEY" + DateTime.Now.ToString("yyyyMMddhh"))
            Response.Redirect(LocalUrl(LinkAddress & RecVal), False)

        Catch ex As Exception
            genObj.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Function

#End Region

#End Region

#Region "LocalUrl"

    'A redirect stays on this site: an address on another host is refused.
    Private Function LocalUrl(ByVal LinkAddress As String) As String
        ' The address is resolved against the current request URL, so relative paths such as
        ' ../IP/ReceiptEntry.aspx keep the current host and port and pass. An absolute address
        ' whose host or port differs fails the Authority comparison. A malformed address makes the
        ' Uri constructor throw, which the caller's Catch logs.
        If New Uri(Request.Url, LinkAddress).Authority <> Request.Url.Authority Then
            Throw New Exception("Url is not on this site : " & LinkAddress)
        End If
        ' The caller gets back the address exactly as given, not the resolved absolute form.
        Return LinkAddress
    End Function

#End Region


End Class
