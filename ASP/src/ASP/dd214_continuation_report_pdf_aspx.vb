' Builds the page object for dd214_continuation_report_pdf.aspx on top of the
' dd214_continuation_report_pdf code-behind and runs its requests in ASP compatibility mode. The
' first instance caches the string resource and the file dependency list in shared fields.
' FrameworkInitialize then attaches that resource, builds a head-and-form control tree and
' registers the dependencies. Requests enter through BeginProcessRequest and EndProcessRequest,
' which hand off to the AspCompat pipeline, so the base page's Load handler runs on a
' single-threaded apartment thread. The markup built here is not rendered when the Load handler
' ends the response after writing the PDF.
Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()> _
    Public Class dd214_continuation_report_pdf_aspx
        Inherits Global.dd214_continuation_report_pdf
        Implements System.Web.IHttpAsyncHandler

        ''' <summary>
        ''' Set once the first instance has filled the two shared caches below, so every later
        ''' instance skips that work.
        ''' </summary>
        Private Shared __initialized As Boolean

        ''' <summary>
        ''' Holds the string resource read by the first instance; each page gets it in
        ''' FrameworkInitialize at offset 0.
        ''' </summary>
        Private Shared __stringResource As Object

        ''' <summary>
        ''' Holds the wrapped dependencies on the markup file and its code-behind, which are added
        ''' to every instance so the framework tracks changes to either file.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/dd214_continuation_report_pdf.aspx"
            If Not dd214_continuation_report_pdf_aspx.__initialized Then
                dd214_continuation_report_pdf_aspx.__stringResource = Me.ReadStringResource()
                Dim dependencies(1) As String
                dependencies(0) = "~/dd214_continuation_report_pdf.aspx"
                dependencies(1) = "~/dd214_continuation_report_pdf.aspx.vb"
                dd214_continuation_report_pdf_aspx.__fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                dd214_continuation_report_pdf_aspx.__initialized = True
            End If
            ' Runs on every construction, outside the one-time block, so each instance gets this
            ' script timeout.
            Me.Server.ScriptTimeout = 30000000
            ' Works with the IHttpAsyncHandler methods below to send requests through the
            ' AspCompat path, which the ClassFactory objects tested elsewhere in this program as
            ' COM components rely on.
            Me.AspCompatMode = True
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' False means Page_Load is not bound by naming convention; the code-behind's
                ' Handles Me.Load clause is what attaches it.
                Return False
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Function __BuildControl__control3() As System.Web.UI.HtmlControls.HtmlTitle
            Dim __ctrl As System.Web.UI.HtmlControls.HtmlTitle
            __ctrl = New System.Web.UI.HtmlControls.HtmlTitle()
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Function __BuildControl__control2() As System.Web.UI.HtmlControls.HtmlHead
            Dim __ctrl As System.Web.UI.HtmlControls.HtmlHead
            ' This server-side head is what lets the code-behind assign Me.Title, because the page
            ' framework refuses a title on a page without one.
            __ctrl = New System.Web.UI.HtmlControls.HtmlHead("head")
            Dim __ctrl1 As System.Web.UI.HtmlControls.HtmlTitle = Me.__BuildControl__control3()
            Dim __parser As System.Web.UI.IParserAccessor = CType(__ctrl, System.Web.UI.IParserAccessor)
            __parser.AddParsedSubObject(__ctrl1)
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Function __BuildControlform1() As System.Web.UI.HtmlControls.HtmlForm
            Dim __ctrl As System.Web.UI.HtmlControls.HtmlForm
            __ctrl = New System.Web.UI.HtmlControls.HtmlForm()
            ' Fills the base class's protected form1 field so the code-behind can reach the form.
            Me.form1 = __ctrl
            __ctrl.ID = "form1"
            Dim __parser As System.Web.UI.IParserAccessor = CType(__ctrl, System.Web.UI.IParserAccessor)
            __parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "    <div>" & vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Sub __BuildControlTree(ByVal __ctrl As dd214_continuation_report_pdf_aspx)
            ' Culture is set up before any child control is created.
            Me.InitializeCulture()
            Dim __ctrl1 As System.Web.UI.HtmlControls.HtmlHead
            Dim __ctrl2 As System.Web.UI.HtmlControls.HtmlForm
            ' Children are added in markup order, and that order is the render order: doctype and
            ' html open tag, head, body open tag, form, then the closing tags.
            Dim __parser As System.Web.UI.IParserAccessor = CType(__ctrl, System.Web.UI.IParserAccessor)
            __parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            __ctrl1 = Me.__BuildControl__control2()
            __parser.AddParsedSubObject(__ctrl1)
            __parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            __ctrl2 = Me.__BuildControlform1()
            __parser.AddParsedSubObject(__ctrl2)
            __parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' Uses the resource cached by the constructor, and is attached before the tree is
            ' built.
            Me.SetStringResourcePointer(dd214_continuation_report_pdf_aspx.__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(dd214_continuation_report_pdf_aspx.__fileDependencies)
            ' Marks the request collections for validation, so a dangerous-looking value in the
            ' query string, such as in DD214ID or Preview, raises an error when it is first read.
            Me.Request.ValidateInput()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a fixed value that identifies this page type to the page framework; it must
            ' not change between requests.
            Return -1616687229
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Overridable Function BeginProcessRequest(ByVal context As System.Web.HttpContext, ByVal cb As System.AsyncCallback, ByVal data As Object) As System.IAsyncResult Implements System.Web.IHttpAsyncHandler.BeginProcessRequest
            ' Starts the request on the AspCompat pipeline, which calls ProcessRequest below;
            ' EndProcessRequest must receive the IAsyncResult returned here.
            Return Me.AspCompatBeginProcessRequest(context, cb, data)
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Overridable Sub EndProcessRequest(ByVal ar As System.IAsyncResult) Implements System.Web.IHttpAsyncHandler.EndProcessRequest
            Me.AspCompatEndProcessRequest(ar)
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            ' Runs the normal page life cycle, which raises Load and so the code-behind's
            ' Page_Load.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
