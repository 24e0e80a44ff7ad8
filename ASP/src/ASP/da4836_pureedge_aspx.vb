' Builds the page object for DA4836_PureEdge.aspx on top of the DA4836_PureEdge class, which
' supplies the page's Load logic. The constructor sets the virtual path and, through shared
' fields, loads the string resource and file dependency list once. FrameworkInitialize then
' applies the culture and builds a fixed XHTML tree: a head with an empty title, and a body
' holding form1 around an empty div. Requests enter through the async handler methods, which run
' the page in ASP compatibility mode.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class da4836_pureedge_aspx
        Inherits Global.DA4836_PureEdge
        Implements System.Web.IHttpAsyncHandler

        ''' <summary>
        ''' Shared across all instances, so the resource read and dependency list built in the
        ''' constructor happen on the first construction and are reused afterwards.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Read once, then handed to SetStringResourcePointer in FrameworkInitialize for every
        ''' instance.
        ''' </summary>
        Private Shared __stringResource As Object
        ''' <summary>
        ''' Wrapped list of the markup and code-behind paths, attached to each instance in
        ''' FrameworkInitialize.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/DA4836_PureEdge.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                Dim dependencies(1) As String
                dependencies(0) = "~/DA4836_PureEdge.aspx"
                dependencies(1) = "~/DA4836_PureEdge.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds, so this large value lets a request run far
            ' longer than the default before ASP.NET aborts it; it is set on every construction,
            ' not only the first.
            Me.Server.ScriptTimeout = 30000000
            ' Compatibility mode runs the request on a single-threaded apartment thread, which is
            ' why processing goes through the AspCompat begin and end calls below.
            Me.AspCompatMode = True
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' With False, ASP.NET does not wire Page_* methods by name, so the base class's
                ' Page_Load runs only through its Handles clause.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlTitle
            Dim title As HtmlTitle = New HtmlTitle()
            Return title
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim head As HtmlHead = New HtmlHead("head")
            Dim title As HtmlTitle = Me.__BuildControl__control3()
            ' Children are added through IParserAccessor, the same path the markup parser uses, so
            ' the title becomes a child of the head.
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(title)
            Return head
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim form As HtmlForm = New HtmlForm()
            Me.form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div>" & vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return form
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As da4836_pureedge_aspx)
            ' Culture is applied before any control is created, so every control built below sees
            ' the request's culture.
            Me.InitializeCulture()
            Dim head As HtmlHead
            Dim form As HtmlForm
            Dim parser As IParserAccessor = __ctrl
            ' Literals and controls are added in document order, and the page renders its children
            ' in that order, so reordering these calls reorders the HTML output.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            head = Me.__BuildControl__control2()
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            form = Me.__BuildControlform1()
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' Points the page at the shared string resource before the control tree is built.
            Me.SetStringResourcePointer(__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation, so later reads of query string, form or cookie values
            ' that look like markup raise an exception; the base class's query string reads go
            ' through this check.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -1616687229
        End Function

        <DebuggerNonUserCode()>
        Public Overridable Function BeginProcessRequest(ByVal context As HttpContext, ByVal cb As AsyncCallback, ByVal data As Object) As IAsyncResult Implements IHttpAsyncHandler.BeginProcessRequest
            ' Both halves delegate to the AspCompat helpers, so the whole request, Page_Load
            ' included, runs on the apartment thread set up by compatibility mode.
            Return Me.AspCompatBeginProcessRequest(context, cb, data)
        End Function

        <DebuggerNonUserCode()>
        Public Overridable Sub EndProcessRequest(ByVal ar As IAsyncResult) Implements IHttpAsyncHandler.EndProcessRequest
            Me.AspCompatEndProcessRequest(ar)
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
