' Streams a filled-in DD214 continuation PDF for the record named by the DD214ID query value,
' after checking that the user holds a DD214 clerk or reviewer role. Page_Load checks access and
' input, then hands the ID to Output214Continuation. That method loads the record through the
' lazily built ClassFactory, picks and decrypts a template, fills its form fields and writes the
' password-protected result. The response is cleared, written and ended there, so no page markup
' follows the PDF.
Imports MelnoDor

Public Class dd214_continuation_report_pdf
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Private moClassFactory As ClassFactory

    ''' <summary>
    ''' Creates the factory on the first call from the current Request, Session and Server, then
    ''' returns that same instance for the rest of the page's life.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory
        If moClassFactory Is Nothing Then
            moClassFactory = New ClassFactory(Request, Session, Server)
        End If
        Return moClassFactory
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oUser As User
        oUser = Me.ClassFactory.CurrentUser
        Dim sValidRoles As String
        sValidRoles = "DD214 Clerk,DD214 Reviewer"
        ' The role list is one comma-separated string checked under "Discharges"; a failed check
        ' throws with the user's login appended.
        If Not oUser.HasAnyRole("Discharges", sValidRoles) Then
            Throw New Exception("Error - you do not have access to this page!" & vbNewLine & oUser.Login)
        End If

        If Request.QueryString("DD214ID") Is Nothing Then
            Throw New Exception("Must provide the DD214ID parameter in the querystring!")
        End If
        ' The query value is a string and is converted implicitly to the Long parameter.
        Output214Continuation(Request.QueryString("DD214ID"))
    End Sub

    Private Sub Output214Continuation(ByVal lDD214ID As Long)
        ' Clears any buffered output so the PDF bytes are the first thing in the body.
        Response.Clear()
        Response.ContentType = "application/pdf"
        Response.BufferOutput = True
        Dim oDD214 As DD214 = Me.ClassFactory.DD214(lDD214ID)
        ' An empty first table means no such record, and the raw query value is echoed in the
        ' error.
        If oDD214.Dataset.Tables(0).Rows.Count = 0 Then
            Throw New Exception("DD214ID of " & Request.QueryString("DD214ID") & " not found!")
        End If

        Dim oDR As DataRow = oDD214.Dataset.Tables(0).Rows(0)
        Dim sNotAvailableForSignature As String = HandleNulls(oDR("NotAvailableForSignature"))

        Dim sTemplatePath As String
        ' For example, "1" or "2" picks the template without the electronic signature, while "0"
        ' and any other value pick the standard template.
        Select Case sNotAvailableForSignature
            Case "0"
                sTemplatePath = Server.MapPath(DD214_CONTINUATION_PDF_FILE)
            Case "1", "2"
                sTemplatePath = Server.MapPath(DD214_CONTINUATION_PDF_FILE_NO_ESIGNATURE)
            Case Else
                sTemplatePath = Server.MapPath(DD214_CONTINUATION_PDF_FILE)
        End Select

        Dim aOrig As Byte()
        ' The template file is stored encrypted; it is decrypted into a byte array in memory and
        ' opened from a MemoryStream.
        aOrig = twStringCrypto.DecryptFileToByteArray(sTemplatePath, DD214_FILE_ENCRYPTION_KEY)
        Dim oMS As New IO.MemoryStream(aOrig)
        Dim oPDF As New twPDF(oMS)
        ' Set before the SetFormField calls it applies to.
        oPDF.ProtectFieldsAfterUpdate = True

        Dim sFileName As String
        sFileName = "DD214C " & HandleNulls(oDR("Name"))
        ' The date is added only when one is present, formatted as yyyyMMdd after a space, so the
        ' file name reads "DD214C", the name, the optional date, then ".pdf".
        If HandleNulls(oDR("DateOfSeparation")).Length > 0 Then
            sFileName &= " " & Format$(oDR("DateOfSeparation"), "yyyyMMdd")
        End If
        sFileName &= ".pdf"
        ' The title reuses the download name; setting it relies on the head in the page's control
        ' tree.
        Me.Title = sFileName

        oPDF.SetFormField("mbr_name", HandleNulls(oDR("Name")))
        oPDF.SetFormField("dept", HandleNulls(oDR("Department")))

        If HandleNulls(oDR("SSN")).Length > 0 Then
            ' For example, SSN 123456789 gives ssn1 123, ssn2 45 and ssn3 6789.
            oPDF.SetFormField("ssn1", Left$(oDR("SSN"), 3))
            oPDF.SetFormField("ssn2", Mid$(oDR("SSN"), 4, 2))
            oPDF.SetFormField("ssn3", Mid$(oDR("SSN"), 6, 4))
        End If

        ' Joins name, grade and title, adding ", " after each non-empty name or grade; for
        ' example, name A, no grade and title C gives "A, C".
        Dim sOfficerInfo As String
        sOfficerInfo = HandleNulls(oDR("AuthOfficerName"))
        If HandleNulls(oDR("AuthOfficerName")).Length > 0 Then
            sOfficerInfo &= ", "
        End If
        sOfficerInfo &= HandleNulls(oDR("AuthOfficerGrade"))
        If HandleNulls(oDR("AuthOfficerGrade")).Length > 0 Then
            sOfficerInfo &= ", "
        End If
        sOfficerInfo &= HandleNulls(oDR("AuthOfficerTitle"))
        oPDF.SetFormField("off_auth", sOfficerInfo)

        oPDF.SetFormField("cont", HandleNulls(oDR("Continuation")))

        ' Re-reads the same column: "1" and "2" write a status into the signature field, while "0"
        ' leaves that field unset.
        Select Case HandleNulls(oDR("NotAvailableForSignature"))
            Case "1"
                oPDF.SetFormField("SoldierSignature", "NOT AVAILABLE TO SIGN")
            Case "2"
                oPDF.SetFormField("SoldierSignature", "REFUSED TO SIGN")
        End Select

        ' Applied before saving, so the saved bytes carry the protection.
        oPDF.PasswordProtectFileWithOwnerPassword("<PDF_OWNER_PASSWORD>")

        Dim writer = New IO.MemoryStream()
        oPDF.Save(writer)
        ' ToArray still returns the contents of a MemoryStream after Close.
        writer.Close()

        Dim sPreview As String
        sPreview = Request.QueryString("Preview")
        ' Only Preview=false, in any letter case, adds the attachment header; a missing or
        ' different value sends the PDF with no content-disposition header.
        If HandleNulls(sPreview).ToLower = "false" Then
            Response.AppendHeader("content-disposition", "attachment; filename=""" & sFileName & """")
        End If
        Response.BinaryWrite(writer.ToArray())
        Response.Flush()
        ' Ends the request here, so the page's own markup is not rendered after the PDF.
        Response.End()
    End Sub

End Class
