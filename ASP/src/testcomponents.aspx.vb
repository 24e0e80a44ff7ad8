''' <summary>
''' Checks that the ClassFactory can create NGB22 and DD214 objects, writing either a pass line or
''' the failure with its full exception chain into lblMessage. Each check has its own Try block, so
''' a failure creating the first object still lets the second check run.
''' </summary>
Public Class TestComponents
    Inherits System.Web.UI.Page

    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Private Sub OutputException(ByRef oEx As Exception)
        ' Writes the outer message first, then recurses into each inner exception in turn.
        OutputMessage(oEx.Message)
        If Not IsNothing(oEx.InnerException) Then
            OutputException(oEx.InnerException)
        End If
    End Sub

    Private Sub OutputMessage(ByVal sMessage As String)
        Me.lblMessage.Text &= sMessage & "<br/>"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oClassFactory As New ClassFactory(Request, Session, Server)

        Dim oNGB22 As NGB22
        Try
            OutputMessage("Testing NGB22 COM creation...")
            oNGB22 = oClassFactory.NGB22
            OutputMessage("Test passed...")
        Catch ex As Exception
            OutputMessage("Error creating NGB22 COM Component!")
            OutputException(ex)
        End Try

        ' The empty message leaves a blank line between the two checks.
        OutputMessage("")

        Dim oDD214 As DD214
        Try
            OutputMessage("Testing DD214 COM creation...")
            oDD214 = oClassFactory.DD214

            OutputMessage("Test passed...")
        Catch ex As Exception
            OutputMessage("Error creating DD214 COM Component!")
            OutputException(ex)

        End Try
    End Sub

End Class
