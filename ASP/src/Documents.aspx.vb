Imports System.Data
Imports System.Text.RegularExpressions

Partial Public Class Documents
    Inherits System.Web.UI.Page

    Protected WithEvents fileUploadDocument As System.Web.UI.WebControls.FileUpload
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentType As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents chkUploadAnotherDocument As System.Web.UI.WebControls.CheckBox
    Protected WithEvents divUpload As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divDelete As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents frmUpload As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents bodyDocuments As System.Web.UI.HtmlControls.HtmlGenericControl

    Private moClassFactory As ClassFactory

    ''' <summary>
    ''' Creates the ClassFactory on first use from the current Request, Session and Server, then
    ''' reuses that one instance for the rest of this page request.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory
        If moClassFactory Is Nothing Then
            moClassFactory = New ClassFactory(Request, Session, Server)
        End If

        Return moClassFactory
    End Function


    ''' <summary>
    ''' Every request must pass the role check for "Discharges" with one of the listed roles, or an
    ''' exception naming the user's login is thrown. A first request then dispatches on the
    ''' Operation query value, and a postback always means the upload form was submitted.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objUser As User

        objUser = ClassFactory.CurrentUser()
        If Not objUser.HasAnyRole("Discharges", "DD214 Clerk,DD214 Reviewer,Admin,NGB22 Clerk,NGB22 Reviewer,State Clerk,Unit Clerk") Then
            Throw New Exception("Error - you do not have access to this page!" & vbNewLine & objUser.Login)
        End If
        If Page.IsPostBack = False Then
            'If they came here from a link, we want to output the indicated document

            Select Case Request.QueryString("Operation").ToUpper

                Case "NEW"

                    ' Pre-fills the document type so a new upload is filed under the type the
                    ' caller asked for.
                    If IsNothing(Request.QueryString("DocumentType")) = False Then _
                        txtDocumentType.Text = Request.QueryString("DocumentType")
                Case "OPEN"
                    ' The DocumentID query value is converted implicitly to Long by the
                    ' OpenDocument parameter.
                    OpenDocument(Request.QueryString("DocumentID"))
                Case "DELETE"
                    DeleteDocument(Request.QueryString("DocumentID"))

            End Select

        Else

            UploadFile()

        End If

    End Sub

    ''' <summary>
    ''' Fetches one stored document and streams its bytes back as a download, ending the response so
    ''' no page markup follows.
    ''' </summary>
    Private Sub OpenDocument(ByVal lDocumentID As Long)
        Dim objDocument As Document
        Dim nRow As DataRow
        Dim sFileName As String
        Dim sFileExt As String

        objDocument = ClassFactory.Document
        objDocument.Fetch(lDocumentID)

        ' An unknown ID throws rather than returning an empty download.
        If objDocument.Dataset.Tables(0).Rows.Count = 0 Then _
            Throw New Exception("DocumentID of " & lDocumentID & " not found!")

        nRow = objDocument.Dataset.Tables(0).Rows(0)
        sFileName = nRow("Name")

        sFileExt = ""
        ' The extension is the text after the last dot, for example "report.final.PDF" (length 16,
        ' last dot at 12) gives Right(16 - 13) = "PDF", which matches "pdf". A name with no dot,
        ' or only a leading dot, leaves it empty and is served as plain text.
        If sFileName.IndexOf(".") > 0 Then _
            sFileExt = Right(sFileName, sFileName.Length - (sFileName.LastIndexOf(".") + 1))

        Response.Clear()

        Select Case sFileExt.ToLower
            Case "txt", ""
                Response.ContentType = "text/plain"
            Case "htm", "html"
                Response.ContentType = "Text/HTML"
            Case "pdf"
                Response.ContentType = "application/pdf"
            Case "xls"
                Response.ContentType = "application/vnd.ms-excel"
            Case "doc"
                Response.ContentType = "application/msword"
            ' Any extension not listed is sent as a generic binary stream.
            Case Else
                Response.ContentType = "application/octet-stream"

        End Select

        ' These headers stop the browser guessing a different content type and opening the file in
        ' place, so the declared type and the attachment disposition apply.
        Response.AddHeader("X-Content-Type-Options", "nosniff")
        Response.AddHeader("X-Download-Options", "noopen")

        'This section writes the binary data to the response
        Response.AddHeader("content-disposition", "attachment; filename=""" & sFileName & """")
        Response.BinaryWrite(nRow("DocumentData"))
        ' Ending the response here stops the rest of the page lifecycle from appending page HTML
        ' after the file bytes.
        Response.End()

    End Sub


    ''' <summary>
    ''' Deletes the document, switches the page to its delete view, and registers script that runs
    ''' when the page loads to notify the opener and close the window.
    ''' </summary>
    Private Sub DeleteDocument(ByVal sDocumentID As String)
        Dim objDocument As Document
        Dim sScript As String

        divUpload.Style.Add("Display", "none")
        divDelete.Style("Display") = "block"

        objDocument = ClassFactory.Document
        objDocument.Delete(sDocumentID)

        sScript = "<script language=""javascript"" >" & vbNewLine & _
            "function body_onload() {" & vbNewLine
        ' The callback is added only if it looks like a plain or dotted identifier. For example,
        ' "refreshList" or "grid.reload" match, but "x();y" does not and is left out.
        If IsNothing(Request.QueryString("Callback")) = False AndAlso _
            Regex.IsMatch(Request.QueryString("Callback"), "^[A-Za-z_$][A-Za-z0-9_$.]*$") Then _
            sScript &= "window.opener." & Request.QueryString("Callback") & "();" & vbNewLine

        sScript &= "window.close();" & vbNewLine & _
            "}" & vbNewLine & vbNewLine & "</script>"

        ' The script is registered with key "Startup", and the body's onload attribute is what
        ' invokes body_onload.
        ClientScript.RegisterStartupScript(Type.GetType("System.String"), "Startup", sScript)
        bodyDocuments.Attributes.Add("onload", "body_onload();")

    End Sub

    ''' <summary>
    ''' Stores the posted file with its attachment link, name, type and notes. Then it either clears
    ''' the form for another upload or closes the window, notifying the opener.
    ''' </summary>
    Private Sub UploadFile()
        Dim lAttachedToDocumentID As Long
        Dim sAttachedToDocumentType As String
        Dim bDocumentData() As Byte
        Dim sName As String
        Dim objDocument As Document
        Dim sScript As String

        'Verify that there is a file available for upload
        If fileUploadDocument.PostedFile.ContentLength <= 0 Then _
            Exit Sub

        ' Reached only when the posted file has content. An empty upload returns earlier without
        ' inserting anything.
        objDocument = ClassFactory.Document

        'Resize the array to the size of the file
        ReDim bDocumentData(fileUploadDocument.PostedFile.ContentLength - 1)

        'Read the file from the InputStream directly into the Byte array
        fileUploadDocument.PostedFile.InputStream.Read(bDocumentData, 0, fileUploadDocument.PostedFile.ContentLength)

        'Get the other attributes for this attachment
        If IsNothing(Request.QueryString("AttachedToDocumentID")) = True Then
            ' Zero is passed when the upload is not linked to another document.
            lAttachedToDocumentID = 0
        Else
            lAttachedToDocumentID = Request.QueryString("AttachedtoDocumentID")
        End If

        sAttachedToDocumentType = ""
        If IsNothing(Request.QueryString("AttachedToDocumentType")) = False Then _
            sAttachedToDocumentType = Request.QueryString("AttachedToDocumentType")

        ' The typed name wins, and a blank name falls back to the client's file name.
        sName = txtName.Text.Trim
        If sName.Length = 0 Then _
            sName = fileUploadDocument.PostedFile.FileName

        ' Strips any path, so "C:\Docs\memo.doc" becomes "memo.doc".
        If sName.IndexOf("\") > 0 Then _
            sName = sName.Remove(0, sName.LastIndexOf("\") + 1)

        ' A typed name without an extension borrows the posted file's extension, dot included. For
        ' example, "Memo" plus "C:\Docs\memo.doc" gives "Memo.doc".
        If sName.IndexOf(".") <= 0 Then
            'Give it the file type
            If fileUploadDocument.PostedFile.FileName.IndexOf(".") > 0 Then
                Dim sOldName As String = fileUploadDocument.PostedFile.FileName
                sName &= Right(sOldName, sOldName.Length - sOldName.LastIndexOf("."))
            End If
        End If

        'Insert the new document with all appropriate parameters
        objDocument.Insert(bDocumentData, lAttachedToDocumentID, sAttachedToDocumentType, _
                    sName, txtDocumentType.Text, _
                    txtNotes.Text)

        ' With "upload another" checked, the window stays open and name and notes are cleared,
        ' while the document type is kept for the next file.
        If chkUploadAnotherDocument.Checked = True Then
            'Just reset the form
            txtName.Text = ""
            txtNotes.Text = ""
            Exit Sub
        End If

        'We just uploaded something, now we need to notify the parent and close it.

        sScript = "<script language=""javascript"" >" & vbNewLine & _
            "function body_onload() {" & vbNewLine
        ' The same identifier check and close-window script as the delete path is used after a
        ' successful upload.
        If IsNothing(Request.QueryString("Callback")) = False AndAlso _
            Regex.IsMatch(Request.QueryString("Callback"), "^[A-Za-z_$][A-Za-z0-9_$.]*$") Then _
            sScript &= "window.opener." & Request.QueryString("Callback") & "();" & vbNewLine

        sScript &= "window.close();" & vbNewLine & _
            "}" & vbNewLine & vbNewLine & "</script>"

        ClientScript.RegisterStartupScript(Type.GetType("System.String"), "Startup", sScript)
        bodyDocuments.Attributes.Add("onload", "body_onload();")

    End Sub

End Class
