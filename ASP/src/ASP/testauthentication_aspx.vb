' Builds a page on top of the TestAuthentication base that renders an XHTML document whose head
' holds an empty title and whose form holds one label. The constructor works out the markup and
' code-behind file dependencies once, keeps them in shared fields and turns on ASP compatibility
' mode. FrameworkInitialize then builds the control tree, attaches those dependencies and switches
' on request input validation. Asynchronous requests go through the ASP-compatibility begin and
' end calls.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    <CompilerGlobalScope()>
    Public Class testauthentication_aspx
        Inherits TestAuthentication
        Implements IHttpAsyncHandler

        ''' <summary>
        ''' Shared by all instances and set after the first construction, so the dependency list is
        ''' worked out only once per application domain.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Filled by the constructor and read by FrameworkInitialize, so an instance must be
        ''' constructed before its tree is initialized.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/TestAuthentication.aspx"
            If Not __initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/TestAuthentication.aspx"
                dependencies(1) = "~/TestAuthentication.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds.
            Me.Server.ScriptTimeout = 30000000
            ' Compatibility mode runs the request on a single-threaded apartment thread, and
            ' BeginProcessRequest relies on it through AspCompatBeginProcessRequest.
            Me.AspCompatMode = True
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' Returning False stops handlers such as Page_Load from being wired by name, so
                ' any base-class handlers must be attached explicitly.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlTitle
            Dim titleControl As HtmlTitle = New HtmlTitle()
            Return titleControl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim headControl As HtmlHead = New HtmlHead("head")
            Dim titleControl As HtmlTitle = Me.__BuildControl__control3()
            Dim parser As IParserAccessor = headControl
            parser.AddParsedSubObject(titleControl)
            Return headControl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControllblMessage() As Label
            Dim labelControl As Label = New Label()
            ' The field is assigned before any styling, so the base class can reach the same label
            ' instance through lblMessage.
            Me.lblMessage = labelControl
            ' The stylesheet theme is applied before ID and Text are set, so those explicit values
            ' take precedence over the skin.
            labelControl.ApplyStyleSheetSkin(Me)
            labelControl.ID = "lblMessage"
            ' "Label" is what renders unless code changes Text before rendering.
            labelControl.Text = "Label"
            Return labelControl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim formControl As HtmlForm = New HtmlForm()
            Me.form1 = formControl
            formControl.ID = "form1"
            Dim messageLabel As Label
            Dim parser As IParserAccessor = formControl
            ' Children render in the order they are added, so the label sits between the opening
            ' and closing div literals.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div>" & vbCrLf & vbCrLf & "        "))
            messageLabel = Me.__BuildControllblMessage()
            parser.AddParsedSubObject(messageLabel)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return formControl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As testauthentication_aspx)
            ' Culture is set before any control is created, so culture-dependent setup sees the
            ' right culture.
            Me.InitializeCulture()
            Dim headControl As HtmlHead
            Dim formControl As HtmlForm
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            headControl = Me.__BuildControl__control2()
            parser.AddParsedSubObject(headControl)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            formControl = Me.__BuildControlform1()
            parser.AddParsedSubObject(formControl)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' ValidateInput makes the request collections validated when they are first read, not
            ' at this call.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' A fixed value that identifies this page type.
            Return 973532629
        End Function

        <DebuggerNonUserCode()>
        Public Overridable Function BeginProcessRequest(ByVal context As HttpContext, ByVal cb As AsyncCallback, ByVal data As Object) As IAsyncResult Implements IHttpAsyncHandler.BeginProcessRequest
            Return Me.AspCompatBeginProcessRequest(context, cb, data)
        End Function

        <DebuggerNonUserCode()>
        Public Overridable Sub EndProcessRequest(ByVal ar As IAsyncResult) Implements IHttpAsyncHandler.EndProcessRequest
            Me.AspCompatEndProcessRequest(ar)
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Synchronous requests go straight to the base page pipeline, without the
            ' compatibility wrapper.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
