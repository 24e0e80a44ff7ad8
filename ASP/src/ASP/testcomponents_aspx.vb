' Serves the TestComponents.aspx page by deriving from the TestComponents code-behind and building
' its XHTML shell as a control tree. The tree holds the doctype, a head with an empty title, and
' form1 whose div wraps the lblMessage label. The constructor records the page path and, on first
' use only, the .aspx and .vb files whose changes invalidate it. FrameworkInitialize builds the
' tree, attaches those dependencies and enables request validation. Requests run through the
' ASP-compatibility begin/end pair, and automatic event wiring by method name is switched off.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class testcomponents_aspx
        Inherits Global.TestComponents
        Implements IHttpAsyncHandler

        ''' <summary>
        ''' Shared across all instances. It is set once the first constructor has wrapped the
        ''' dependency list, so later constructions skip rebuilding it.
        ''' </summary>
        Private Shared initialized As Boolean
        Private Shared fileDependencies As Object

        Public Sub New()
            Me.AppRelativeVirtualPath = "~/TestComponents.aspx"
            If Not initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/TestComponents.aspx"
                dependencies(1) = "~/TestComponents.aspx.vb"
                fileDependencies = GetWrappedFileDependencies(dependencies)
                initialized = True
            End If
            Server.ScriptTimeout = 30000000
            ' Runs the page on a single-threaded apartment thread, which
            ' AspCompatBeginProcessRequest and AspCompatEndProcessRequest below depend on.
            AspCompatMode = True
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        Private Function BuildTitle() As HtmlTitle
            Return New HtmlTitle()
        End Function

        Private Function BuildHead() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim title As HtmlTitle = BuildTitle()
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(title)
            Return head
        End Function

        ''' <summary>
        ''' The label is stored in lblMessage before anything else so the code-behind can reach it.
        ''' The theme skin is applied before ID and Text are set, so these explicit values take
        ''' precedence over the skin's.
        ''' </summary>
        Private Function BuildLabelMessage() As Label
            Dim label As New Label()
            lblMessage = label
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblMessage"
            label.Text = ""
            Return label
        End Function

        Private Function BuildForm1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            ' The label is added between two literal fragments, so it renders inside form1's div.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div>" & vbCrLf & vbCrLf & "    "))
            Dim label As Label = BuildLabelMessage()
            parser.AddParsedSubObject(label)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return form
        End Function

        Private Sub BuildControlTree(ByVal page As testcomponents_aspx)
            InitializeCulture()
            Dim parser As IParserAccessor = page
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            Dim head As HtmlHead = BuildHead()
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            Dim form As HtmlForm = BuildForm1()
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            AddWrappedFileDependencies(fileDependencies)
            ' Request collections are validated when first read, so potentially dangerous input
            ' throws instead of reaching the page code.
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            Return 973532629
        End Function

        ''' <summary>
        ''' Asynchronous entry point. It delegates to the AspCompat machinery, which runs the normal
        ''' page pipeline on an apartment-threaded worker and later completes through
        ''' EndProcessRequest.
        ''' </summary>
        Public Overridable Function BeginProcessRequest(ByVal context As HttpContext, ByVal cb As AsyncCallback, ByVal data As Object) As IAsyncResult Implements IHttpAsyncHandler.BeginProcessRequest
            Return AspCompatBeginProcessRequest(context, cb, data)
        End Function

        Public Overridable Sub EndProcessRequest(ByVal ar As IAsyncResult) Implements IHttpAsyncHandler.EndProcessRequest
            AspCompatEndProcessRequest(ar)
        End Sub

        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
