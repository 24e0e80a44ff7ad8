' Builds the page object for TestDatabase.aspx over the TestDatabase code-behind: a head with an
' empty title and a form holding the lblMessage label that the diagnostics write into. The first
' instance caches the file dependency list in a shared field. FrameworkInitialize then builds the
' control tree, registers the dependencies and turns on request validation. Requests run
' synchronously through ProcessRequest, with no AspCompat handling and no string resource.
Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()> _
    Public Class testdatabase_aspx
        Inherits Global.TestDatabase

        ''' <summary>
        ''' Guards the one-time fill of __fileDependencies and stays True for the life of the
        ''' application domain.
        ''' </summary>
        Private Shared __initialized As Boolean

        ''' <summary>
        ''' Holds the dependencies on TestDatabase.aspx and TestDatabase.aspx.vb, shared by every
        ''' instance and added to each one in FrameworkInitialize.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/TestDatabase.aspx"
            If Not testdatabase_aspx.__initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/TestDatabase.aspx"
                dependencies(1) = "~/TestDatabase.aspx.vb"
                testdatabase_aspx.__fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                testdatabase_aspx.__initialized = True
            End If
            ' Set for each instance, outside the one-time block.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' False, so Page_Load is attached only through the code-behind's Handles Me.Load
                ' clause and not by naming convention.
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
            ' Gives the page a server-side head, which the framework needs before a page title can
            ' be set.
            __ctrl = New System.Web.UI.HtmlControls.HtmlHead("head")
            Dim __ctrl1 As System.Web.UI.HtmlControls.HtmlTitle = Me.__BuildControl__control3()
            Dim __parser As System.Web.UI.IParserAccessor = CType(__ctrl, System.Web.UI.IParserAccessor)
            __parser.AddParsedSubObject(__ctrl1)
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Function __BuildControllblMessage() As System.Web.UI.WebControls.Label
            Dim __ctrl As System.Web.UI.WebControls.Label
            __ctrl = New System.Web.UI.WebControls.Label()
            ' Fills the code-behind's lblMessage field, which Page_Load clears and then appends
            ' to.
            Me.lblMessage = __ctrl
            ' Applies the page's stylesheet theme skin first, so the ID and Text set after it take
            ' precedence over the skin.
            __ctrl.ApplyStyleSheetSkin(Me)
            __ctrl.ID = "lblMessage"
            ' Placeholder text, which Page_Load replaces with an empty string before it writes any
            ' result.
            __ctrl.Text = "Label"
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Function __BuildControlform1() As System.Web.UI.HtmlControls.HtmlForm
            Dim __ctrl As System.Web.UI.HtmlControls.HtmlForm
            __ctrl = New System.Web.UI.HtmlControls.HtmlForm()
            Me.form1 = __ctrl
            __ctrl.ID = "form1"
            Dim __ctrl1 As System.Web.UI.WebControls.Label
            Dim __parser As System.Web.UI.IParserAccessor = CType(__ctrl, System.Web.UI.IParserAccessor)
            ' The label sits inside the form's div, between two literal whitespace blocks.
            __parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "    <div>" & vbCrLf & "    " & vbCrLf & "        "))
            __ctrl1 = Me.__BuildControllblMessage()
            __parser.AddParsedSubObject(__ctrl1)
            __parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Sub __BuildControlTree(ByVal __ctrl As testdatabase_aspx)
            ' Culture is set up before any child control is created.
            Me.InitializeCulture()
            Dim __ctrl1 As System.Web.UI.HtmlControls.HtmlHead
            Dim __ctrl2 As System.Web.UI.HtmlControls.HtmlForm
            ' Children are added in markup order, which is also the render order: doctype and html
            ' open tag, head, body open tag, form, then the closing tags.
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
            Me.__BuildControlTree(Me)
            ' Registers the shared dependencies on this instance after the tree exists.
            Me.AddWrappedFileDependencies(testdatabase_aspx.__fileDependencies)
            ' Request validation then applies to later reads, such as QueryString("ShowCN") in
            ' Page_Load.
            Me.Request.ValidateInput()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a fixed value that identifies this page type to the page framework.
            Return 973532629
        End Function

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            ' Runs the normal page life cycle, which raises Load for the database checks.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
