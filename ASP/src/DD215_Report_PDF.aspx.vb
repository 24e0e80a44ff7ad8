' Serves DD215 correction forms to users who hold either the clerk or the reviewer role in the
' Discharges area. Page_Load checks those roles, then either renders an HTML table of links for
' the records named by the IDList query value, or streams one record, chosen by DD215ID, as a
' filled PDF. Each link in the list points back to this same page with a DD215ID and
' Preview=False, so clicking it takes the PDF path as a download. Both paths reach the current
' user and the DD215 data through the lazily built ClassFactory.
Partial Public Class DD215_Report_PDF
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    'PROPERTIES
    '==========
    Private moClassFactory As ClassFactory
    ''' <summary>
    ''' Builds the factory from the current request, session and server on the first call, then
    ''' returns that same instance for the rest of the page's lifetime.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory
        If IsNothing(moClassFactory) Then
            moClassFactory = New ClassFactory(Request, Session, Server)

        End If
        '------------------------------------------
        ClassFactory = moClassFactory
    End Function

    'METHODS
    '=======
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim oCurrentUser As User
        Dim sRoles As String

        oCurrentUser = ClassFactory().CurrentUser()

        ' Both role names are joined into one comma-separated string for HasAnyRole.
        sRoles = "DD214 Clerk," & _
                "DD214 Reviewer"

        'Security Check
        '--------------
        If oCurrentUser.HasAnyRole("Discharges", sRoles) = False Then
            ' Throwing here ends the request before any record is fetched, and the message
            ' includes the user's login.
            Throw New Exception("Error - you do not have access to this page!" & vbNewLine & oCurrentUser.Login)

        End If
        '-------------

        If IsNothing(Request.QueryString("IDList")) = False Then
            OutputList(Request.QueryString("IDList"))
        Else
            If Request.QueryString("DD215ID") Is Nothing Then
                Throw New Exception("Must provide the DD215ID parameter in the querystring!")
            End If
            ' The query string value is converted to Long by Output215's parameter, so a
            ' non-numeric value fails with an exception.
            Output215(Request.QueryString("DD215ID"))

        End If


    End Sub
    '--------------------------------------------------------------------------------
    Private Sub OutputList(ByVal sIDList As String)
        Dim oHtmlTable As HtmlControls.HtmlTable
        Dim oHtmlRow As HtmlControls.HtmlTableRow
        Dim oHtmlCell As HtmlControls.HtmlTableCell
        Dim oDD215 As DD215
        Dim oDD215Data As DD215.DD215Data

        oDD215 = ClassFactory().DD215
        ' FetchIDList loads the records that DD215DataCollection enumerates below. The table gets
        ' one data row per record, or only the header row if none are returned.
        oDD215.FetchIDList(sIDList)

        oHtmlTable = New HtmlControls.HtmlTable
        '----------
        'Header Row
        '----------
        oHtmlRow = New HtmlControls.HtmlTableRow
        oHtmlRow.Attributes.Add("class", "TableHeader")
        '----------
        'Soldier
        '----------
        oHtmlCell = New HtmlControls.HtmlTableCell
        oHtmlCell.InnerText = "Soldier"
        oHtmlRow.Cells.Add(oHtmlCell)

        oHtmlTable.Rows.Add(oHtmlRow)
        '----------
        'Data Rows
        '----------
        For Each oDD215Data In oDD215.DD215DataCollection()
            oHtmlRow = New HtmlControls.HtmlTableRow
            '----------
            'ID
            '----------
            oHtmlCell = New HtmlControls.HtmlTableCell
            Dim oAnchor As HtmlControls.HtmlAnchor = New HtmlControls.HtmlAnchor
            oAnchor.Attributes.Add("Class", "Hyperlink")
            oAnchor.InnerText = oDD215Data.GetProperty("Soldier/Name/Full")
            ' Preview=False makes the target request add the attachment header, so the PDF
            ' downloads under its generated file name.
            oAnchor.HRef = "DD215_Report_PDF.aspx?DD215ID=" & oDD215Data.GetProperty("@ID") & "&Preview=False"
            oAnchor.Target = "blank"

            oHtmlCell.Controls.Add(oAnchor)

            oHtmlRow.Cells.Add(oHtmlCell)

            '----------------------------------------
            'Add Row
            '----------------------------------------
            oHtmlTable.Rows.Add(oHtmlRow)

        Next

        'Output Table
        Me.Controls.Add(oHtmlTable)


    End Sub
    '--------------------------------------------------------------------------------
    Private Sub Output215(ByVal lDD215ID As Long)
        Dim oPDF As MelnoDor.twPDF
        Dim sPreview As String
        Dim oResponseStream As IO.MemoryStream
        Dim oDD215 As DD215
        Dim oDD215Data As DD215.DD215Data
        Dim oCorrection As DD215.DD215CorrectionsData

        ' Clearing and buffering before any output means only the PDF bytes reach the client, and
        ' any page markup is discarded.
        Response.Clear()
        Response.ContentType = "application/pdf"
        Response.BufferOutput = True

        oDD215 = ClassFactory().DD215(lDD215ID)
        If oDD215.DD215DataCollection().Count = 0 Then
            Throw New Exception("215, " & lDD215ID & " not found!")

        Else
            ' The collection is read at index 1 to get the single requested record.
            oDD215Data = oDD215.DD215DataCollection()(1)

        End If

        Dim sPDFName As String = Server.MapPath(DD215_PDF_FILE)
        ' The template is stored encrypted on disk and is decrypted fully into memory before the
        ' PDF object reads it.
        Dim bPDF As Byte() = twStringCrypto.DecryptFileToByteArray(sPDFName, DD214_FILE_ENCRYPTION_KEY)
        Dim oPDF_Stream As IO.MemoryStream = New IO.MemoryStream(bPDF)
        oPDF = New MelnoDor.twPDF(oPDF_Stream)

        oPDF.ProtectFieldsAfterUpdate = True
        '--------------------

        oResponseStream = New IO.MemoryStream()


        '--------------------------------------------
        'Fill out the PDF
        '============================================
        '----------
        'Defaults
        '----------
        Dim sTitle As String = ""
        With oDD215Data
            ' For a full name X with a corrected separation date, the title becomes "DD215 X
            ' yyyyMMdd.pdf". Without that date it is just "DD215 X.pdf".
            sTitle = "DD215 " & modCMSWebServicesGlobals.HandleNulls(.GetProperty("Soldier/Name/Full"))

            If .GetProperty("CorrectedSeparationDate").Length > 0 Then
                ' CDate runs only when the value is non-empty, and a non-empty value that is not a
                ' date raises an exception.
                sTitle &= " " & Format(CDate(.GetProperty("CorrectedSeparationDate")), "yyyyMMdd")
            End If

            sTitle &= ".pdf"

            ' The same title is reused below as the download file name.
            Me.Title = sTitle

            'Page 1
            '------
            oPDF.SetFormField("mbr_name", .GetProperty("Soldier/Name/Full"))
            oPDF.SetFormField("dept", .GetProperty("Department"))
            ' Splits the SSN into 3-2-4 parts. For example, 123456789 fills "123", "45" and
            ' "6789".
            oPDF.SetFormField("ssn1", Left(.GetProperty("Soldier/SSN"), 3))
            oPDF.SetFormField("ssn2", Mid(.GetProperty("Soldier/SSN"), 4, 2))
            oPDF.SetFormField("ssn3", Right(.GetProperty("Soldier/SSN"), 4))
            oPDF.SetFormField("mail_addr", .GetProperty("Soldier/Address"))
            If .GetProperty("CorrectedSeparationDate").Length > 0 Then
                oPDF.SetFormField("sep_date", Format(CDate(.GetProperty("CorrectedSeparationDate")), "yyyyMMdd"))
            End If

            For Each oCorrection In .Corrections()
                ' Each correction fills a numbered field pair. Correction number 2 writes item2
                ' with the item changed and corr2 with the correction's own node text.
                oPDF.SetFormField("item" & oCorrection.GetProperty("@Number"), oCorrection.GetProperty("@ItemNumberChanged"))
                oPDF.SetFormField("corr" & oCorrection.GetProperty("@Number"), oCorrection.GetProperty("."))

            Next

            oPDF.SetFormField("send_copy6", .GetProperty("SendCopy6To"))

            ' The checkbox gets "yes" only when the flag is exactly "1". Any other value,
            ' including empty, writes "no".
            If .GetProperty("SendCopy6") = "1" Then
                oPDF.SetFormField("xcopy6", "yes")

            Else
                oPDF.SetFormField("xcopy6", "no")

            End If
            If .GetProperty("SendCopy3") = "1" Then
                oPDF.SetFormField("xcopy3", "yes")
            Else
                oPDF.SetFormField("xcopy3", "no")

            End If
            If .GetProperty("Date").Length > 0 Then
                oPDF.SetFormField("mbr_date", Format(CDate(.GetProperty("Date")), "yyyyMMdd"))
            End If


            oPDF.SetFormField("off_name", .GetProperty("AuthorizingOfficer/Name/Full"))
            oPDF.SetFormField("off_grade", .GetProperty("AuthorizingOfficer/PayGrade/@Code"))
            oPDF.SetFormField("off_title", .GetProperty("AuthorizingOfficer/Title"))


        End With

        ' This is applied after all fields are set and before saving, so the saved bytes carry the
        ' owner password.
        oPDF.PasswordProtectFileWithOwnerPassword("OWNER_PASSWORD_PLACEHOLDER")

        'Save
        '----
        oPDF.Save(oResponseStream)

        ' Closing the stream leaves its bytes readable through ToArray.
        oResponseStream.Close()

        '-------------
        'Output File 
        '=============
        sPreview = Request.QueryString("Preview")

        'If the Value equals False, add the header needed to have the file prompted for download
        If modCMSWebServicesGlobals.HandleNulls(sPreview).ToLower = "false" Then
            ' The comparison ignores case and tolerates a missing value. Any other Preview value
            ' sends no disposition header.
            Response.AppendHeader("content-disposition", "attachment; filename=""" & sTitle & """")

        End If
        Response.BinaryWrite(oResponseStream.ToArray())
        Response.Flush()
        ' Response.End stops further page processing, so no page markup follows the PDF bytes.
        Response.End()

    End Sub

End Class
