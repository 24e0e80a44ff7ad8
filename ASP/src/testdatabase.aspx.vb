''' <summary>
''' Checks the CMSWebServices and Discharges database connections by running a count query on each
''' and writing the outcome into lblMessage. Each check has its own Try block, so one failed
''' connection still lets the other be tested. With ShowCN=true in the query string, each connection
''' string is shown first, with its password removed by WithoutPassword.
''' </summary>
Public Class TestDatabase
    Inherits System.Web.UI.Page

    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Clears the placeholder text from the markup so that only results appear.
            Me.lblMessage.Text = ""
            OutputMessage("Testing CMSWebServices connection.")
            If Not IsNothing(Request.QueryString("ShowCN")) Then
                ' The comparison ignores letter case, so True and TRUE also show the string.
                If Request.QueryString("ShowCN").ToLower = "true" Then
                    OutputMessage(WithoutPassword(modCMSWebServicesGlobals.CMSWebServicesCNString))
                End If
            End If
            Dim oCN As SqlClient.SqlConnection = modCMSWebServicesGlobals.CMSWebServicesCN
            Dim oCmd As New SqlClient.SqlCommand("select count(*) from wsUsers", oCN)
            oCmd.CommandType = CommandType.Text
            Dim oDS As New DataSet("Users")
            Dim oDB As New SqlClient.SqlDataAdapter(oCmd)
            ' Fill opens a closed connection itself and closes it again afterward; the Close call
            ' below covers a connection that was already open.
            oDB.Fill(oDS)
            OutputMessage("CMSWebServices connection ok.")
            ' count(*) returns one row with one column, which is read as Rows(0).Item(0).
            OutputMessage("Query returned " & oDS.Tables(0).Rows(0).Item(0) & " user records...")
            oCN.Close()
            OutputMessage("")
        Catch ex As Exception
            OutputMessage("Error opening CMSWebServices connection!")
            OutputException(ex)
        End Try

        Try
            OutputMessage("Testing Discharges connection.")
            If Not IsNothing(Request.QueryString("ShowCN")) Then
                ' The comparison ignores letter case, as in the first check.
                If Request.QueryString("ShowCN").ToLower = "true" Then
                    OutputMessage(WithoutPassword(modDischargesGlobals.DischargesCNString))
                End If
            End If
            Dim oCN As SqlClient.SqlConnection = modDischargesGlobals.DischargesCN
            Dim oCmd As New SqlClient.SqlCommand("select count(*) from NGB22", oCN)
            oCmd.CommandType = CommandType.Text
            Dim oDS As New DataSet("Users")
            Dim oDB As New SqlClient.SqlDataAdapter(oCmd)
            oDB.Fill(oDS)
            OutputMessage("Discharges connection ok.")
            ' Reads the single count value, the same way as the first check.
            OutputMessage("Query returned " & oDS.Tables(0).Rows(0).Item(0) & " NGB22 records...")
            oCN.Close()
        Catch ex As Exception
            OutputMessage("Error opening Discharges connection!")
            OutputException(ex)
        End Try

    End Sub

    Private Sub OutputException(ByRef oEx As Exception)
        OutputMessage(oEx.Message)
        ' Walks the inner exception chain, writing the outermost message first.
        If Not IsNothing(oEx.InnerException) Then
            OutputException(oEx.InnerException)
        End If
    End Sub

    Private Sub OutputMessage(ByVal sMessage As String)
        Me.lblMessage.Text &= sMessage & "<br/>"
    End Sub

    Private Function WithoutPassword(ByVal sConnectionString As String) As String
        Dim oBuilder As New SqlClient.SqlConnectionStringBuilder(sConnectionString)
        ' Removes the Password key so the rest of the connection string can be shown on the page.
        oBuilder.Remove("Password")
        Return oBuilder.ConnectionString
    End Function

End Class
