' Reports on one page whether the current user can be resolved. Page_Load builds a ClassFactory,
' reads CurrentUser, and appends the login and session key to lblMessage. On failure it appends an
' error line followed by every message in the exception's chain.
Imports System.Web.UI.WebControls

Public Class TestAuthentication
    Inherits System.Web.UI.Page

    Protected WithEvents lblMessage As Label
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Recurses through InnerException, writing the outermost message first, so each nested cause
    ''' appears on its own line below the one it wraps.
    ''' </summary>
    Private Sub OutputException(ByRef oEx As Exception)
        OutputMessage(oEx.Message)
        If Not IsNothing(oEx.InnerException) Then
            OutputException(oEx.InnerException)
        End If
    End Sub
    Private Sub OutputMessage(ByVal sMessage As String)
        lblMessage.Text = lblMessage.Text & sMessage & "<br/>"
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            lblMessage.Text = ""
            OutputMessage("Testing authentication...")
            Dim oFactory As New ClassFactory(Request, Session, Server)
            Dim oUser As User = oFactory.CurrentUser
            OutputMessage("Authentication test passed.")
            OutputMessage("User is: " & oUser.Login)
            OutputMessage("Session Key: " & oUser.SessionKey)
        Catch ex As Exception
            OutputMessage("Error testing authentication...")
            OutputException(ex)
        End Try


    End Sub
End Class
