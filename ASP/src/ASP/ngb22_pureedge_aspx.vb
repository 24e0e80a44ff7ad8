' Serves the NGB22_PureEdge.aspx page by deriving from the NGB22_PureEdge code-behind and building
' its static XHTML shell as a control tree: the doctype, a head with an empty title, and form1
' holding an empty div. The constructor records the page path and, on first use only, the .aspx
' and .vb files whose changes invalidate it. FrameworkInitialize then builds the tree, attaches
' those dependencies and turns on request validation. Requests arrive through the
' ASP-compatibility begin/end pair.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class ngb22_pureedge_aspx
        Inherits Global.NGB22_PureEdge
        Implements IHttpAsyncHandler

        ''' <summary>
        ''' Shared by every instance in the application domain. The first constructor builds the
        ''' dependency list, and later instances reuse it.
        ''' </summary>
        Private Shared initialized As Boolean
        Private Shared fileDependencies As Object

        Public Sub New()
            Me.AppRelativeVirtualPath = "~/NGB22_PureEdge.aspx"
            If Not initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/NGB22_PureEdge.aspx"
                dependencies(1) = "~/NGB22_PureEdge.aspx.vb"
                fileDependencies = GetWrappedFileDependencies(dependencies)
                initialized = True
            End If
            ' Applied on every construction. AspCompatMode makes the page run on a single-threaded
            ' apartment thread, which the AspCompat begin and end calls below rely on.
            Server.ScriptTimeout = 30000000
            AspCompatMode = True
        End Sub

        ''' <summary>
        ''' False turns off name-based wiring of page events, so the code-behind's Load handler is
        ''' attached only through its Handles clause.
        ''' </summary>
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

        Private Function BuildForm1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div>" & vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return form
        End Function

        Private Sub BuildControlTree(ByVal page As ngb22_pureedge_aspx)
            InitializeCulture()
            Dim parser As IParserAccessor = page
            ' Children render in the order they are added, so the literal text before and after
            ' head and form must be added around them in exactly this sequence.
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
            ' Marks the request collections for validation, so potentially dangerous input raises
            ' an exception when the page later reads them, such as the query string in Page_Load.
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            Return -1616687229
        End Function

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
