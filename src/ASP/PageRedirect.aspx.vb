' Builds the page's markup as a tree of controls: a head taken from a string resource, a status
' image, a hidden message block and an iframe. The constructor fills shared resource data the
' first time the type is created. FrameworkInitialize then points the page at that resource,
' assembles the tree through the builder functions, registers file dependencies and turns on
' request validation. Each builder assigns its control to the matching page member (Head1,
' divStatus, divMessage, CallingPageDiv) before returning it, so other page code can reach these
' controls.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class common_pageredirect_aspx
        Inherits Global.UserCheck
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Shared by every instance of the page and filled by the first constructor that sees
        ''' __initialized as False.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/Common/PageRedirect.aspx"
            ' Only the first construction reads the resource and builds the two-entry dependency
            ' list; later instances reuse the shared values.
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                Dim dependencies(1) As String
                dependencies(0) = "~/Common/PageRedirect.aspx"
                dependencies(1) = "~/Common/PageRedirect.aspx.vb"
                __fileDependencies = GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds and is set again on every construction of the
            ' page.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops handlers such as Page_Load from being wired by name automatically.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControlHead1() As HtmlHead
            Dim ctrl As New HtmlHead("head")
            Head1 = ctrl
            ctrl.ID = "Head1"
            Dim parser As IParserAccessor = ctrl
            ' The head's markup is read from the string resource as a block of length 489 at
            ' offset 0, so the resource pointer must already be set.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 489, True))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivStatus() As HtmlGenericControl
            Dim ctrl As New HtmlGenericControl("div")
            divStatus = ctrl
            ctrl.ID = "divStatus"
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        <img src=""Image/32-1.gif"" style=""border: none;padding-left:350px; width: 30px"" />" & vbCrLf & "    "))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivMessage() As HtmlGenericControl
            Dim ctrl As New HtmlGenericControl("div")
            divMessage = ctrl
            ctrl.ID = "divMessage"
            ' Renders nothing until other code sets Visible to True.
            ctrl.Visible = False
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        " & vbCrLf & "    "))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlCallingPageDiv() As HtmlGenericControl
            ' The control is typed as a generic HTML control but renders an iframe tag.
            Dim ctrl As New HtmlGenericControl("iframe")
            CallingPageDiv = ctrl
            ctrl.ID = "CallingPageDiv"
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "width:95%; height: 600px; border: 0px; ")
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            " & vbCrLf & "        "))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal ctrl As common_pageredirect_aspx)
            InitializeCulture()
            Dim parser As IParserAccessor = ctrl
            ' Literals and built controls are added in sequence, and this sequence is the order in
            ' which they render.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            parser.AddParsedSubObject(__BuildControlHead1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControldivStatus())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControldivMessage())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div style=""width:100%"">" & vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControlCallingPageDiv())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "   " & vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' This must run before __BuildControlTree, because __BuildControlHead1 reads its
            ' markup from this resource.
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            AddWrappedFileDependencies(__fileDependencies)
            ' After this call, later reads of form, query string and cookie values are checked for
            ' potentially dangerous input.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a fixed constant rather than computing a value from the page's content.
            Return 2055104405
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Adds no behaviour of its own, so request handling is entirely the base class's.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
