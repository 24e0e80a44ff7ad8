' Serves filled-in DD214 PDF forms to users who hold the DD214 Clerk or DD214 Reviewer role in the
' Discharges module. Page_Load checks the role and then takes one of two paths: an HTML table of
' links when an IDList is given, or a single PDF when a DD214ID is given. Each link in that table
' points back to this same page with one DD214ID and Preview=False, so the two paths chain
' together. The single-PDF path decrypts a form template, writes the record's first data row into
' its fields, password-protects the result and streams the bytes as the response. A lazily created
' ClassFactory supplies the current user and the DD214 data objects to both paths.
Imports System.IO
Imports MelnoDor

Partial Class DD214_Report_PDF
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Cached factory for this page instance; it stays Nothing until the ClassFactory function
    ''' first runs.
    ''' </summary>
    Dim moClassFactory As ClassFactory

    ''' <summary>
    ''' Creates the factory from the current Request, Session and Server on first use and returns
    ''' the same instance on every later call within this request.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory

        ' The lazy check lets Page_Load, OutputList and Output214 all share one factory without
        ' any of them having to create it first.
        If moClassFactory Is Nothing Then moClassFactory = New ClassFactory(Request, Session, Server)
        Return moClassFactory

    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '
        '   check if user has access to this module
        '
        Dim oUser As User = Me.ClassFactory.CurrentUser
        ' The two role names go to HasAnyRole as one comma-separated string, together with the
        ' Discharges module name.
        Dim sRoles As String

        sRoles = "DD214 Clerk,DD214 Reviewer"
        ' The role check runs before either branch, so the list path and the PDF path are both
        ' gated by it.
        If Not oUser.HasAnyRole("Discharges", sRoles) Then Throw New Exception("Error - you do not have access to this page!" & vbCrLf & oUser.Login)

        '
        '   determine how many reports are being requested
        '
        If Not IsNothing(Request.QueryString("IDList")) Then

            ' IDList takes priority: if it is present, any DD214ID in the same query string is
            ' ignored.
            OutputList(Request.QueryString("IDList"))

            ' Exiting here keeps the list request from falling through to the DD214ID check, which
            ' would otherwise throw when only IDList was supplied.
            Exit Sub

        End If

        '
        '   make sure DD214ID was provided
        '
        If Request.QueryString("DD214ID") Is Nothing Then Throw New Exception("Must provide the DD214ID parameter in the querystring!")

        '
        '   build PDF
        '
        Output214(CLng(Request.QueryString("DD214ID")))

    End Sub

    ''' <summary>
    ''' Renders an HTML table with one row per DD214 in the XML returned for the ID list. Each row
    ''' holds a link that reopens this page for a single record. No PDF is produced here, and the
    ''' page renders normally afterward.
    ''' </summary>
    Private Sub OutputList(ByVal sIDList As String)

        '
        '   get DD214DT for the provided ID list
        '
        Dim oDD214 As DD214 = Me.ClassFactory.DD214
        Dim oXML As New Xml.XmlDocument
        ' XMLByIDList returns the data as an XML string, so it is parsed here before the XPath
        ' queries below can run.
        oXML.LoadXml(oDD214.XMLByIDList(sIDList))

        '
        '   setup the table
        '
        Dim oTable As New System.Web.UI.HtmlControls.HtmlTable
        Dim oRow As System.Web.UI.HtmlControls.HtmlTableRow
        Dim oCell As System.Web.UI.HtmlControls.HtmlTableCell

        oRow = New System.Web.UI.HtmlControls.HtmlTableRow
        ' The header row gets the TableHeader CSS class and a single Soldier column, which matches
        ' the one cell added to each data row.
        oRow.Attributes.Add("class", "TableHeader")

        oCell = New System.Web.UI.HtmlControls.HtmlTableCell
        oCell.InnerText = "Soldier"
        oRow.Cells.Add(oCell)

        oTable.Rows.Add(oRow)

        '
        '   for each DD214 found...
        '
        For Each oNode As Xml.XmlNode In oXML.SelectNodes("DD214s/DD214")

            '
            '   setup a row and cell to hold a link to the pdf
            '
            oRow = New System.Web.UI.HtmlControls.HtmlTableRow
            ' A fresh row and cell are created on every pass, so no two records ever share a cell.
            oCell = New System.Web.UI.HtmlControls.HtmlTableCell

            '
            '   create a link to the PDF
            '
            Dim oHyperlink As New System.Web.UI.HtmlControls.HtmlAnchor
            oHyperlink.Attributes.Add("Class", "Hyperlink")
            ' The link text is the soldier's full name, read from the Soldier/Name/Full text node
            ' under each DD214 element.
            oHyperlink.InnerText = oNode.SelectSingleNode("Soldier/Name/Full/text()").Value
            ' The record's ID attribute becomes the DD214ID parameter. Preview=False makes
            ' Output214 send the PDF as a download rather than inline.
            oHyperlink.HRef = "DD214_Report_PDF.aspx" & "?DD214ID=" & oNode.SelectSingleNode("@ID").Value & "&Preview=False"
            oHyperlink.Target = "blank"
            oCell.Controls.Add(oHyperlink)

            '
            '   add the links to the tables
            '
            oRow.Cells.Add(oCell)
            ' Rows are appended in the order the XML lists the DD214 elements, after the header
            ' row.
            oTable.Rows.Add(oRow)

        Next

        '
        '   add table to this page
        '
        Me.Controls.Add(oTable)

    End Sub

    ''' <summary>
    ''' Builds and sends one filled DD214 PDF. It loads the record, picks and decrypts a template,
    ''' copies the first row's columns into named form fields, locks the file with an owner password
    ''' and writes the bytes to the response. It ends the response itself, so nothing rendered after
    ''' it reaches the client.
    ''' </summary>
    Private Sub Output214(ByVal lDD214ID As Long)

        Dim oPDF As twPDF
        Dim sFullPath As String
        Dim sFilename As String
        Dim sPreview As String
        Dim sOfficerName As String
        Dim sRelativeName As String

        Response.Clear()
        Response.ContentType = "application/pdf"
        ' Response.Clear drops anything already buffered, and buffering holds the output back.
        ' Together they let the content-disposition header added near the end still be sent before
        ' Flush.
        Response.BufferOutput = True

        '
        '   get a DD214 DT
        '
        Dim oDD214 As DD214 = Me.ClassFactory.DD214(lDD214ID)

        ' Only row 0 is ever read; an ID with no row raises an error before any PDF work begins.
        If oDD214.Dataset.Tables(0).Rows.Count = 0 Then Throw New Exception("DD214ID of " & Request.QueryString("DD214ID") & " not found!")

        '
        '   set some fields based on the DT
        '
        With oDD214.Dataset.Tables(0).Rows(0)
            ' NotAvailableForSignature selects the template. "1" or "2" use the no-e-signature
            ' file, while "0", any other value and an empty value use the standard file. The same
            ' two codes later stamp the signature field text.
            Select Case HandleNulls(.Item("NotAvailableForSignature"))
                Case "0"
                    sFullPath = Server.MapPath(DD214_PDF_FILE)
                Case "1", "2"
                    sFullPath = Server.MapPath(DD214_PDF_FILE_NO_ESIGNATURE)
                Case Else
                    sFullPath = Server.MapPath(DD214_PDF_FILE)
            End Select

            '
            '   open PDF
            '
            Dim aryDecryptedPDF As Byte() = twStringCrypto.DecryptFileToByteArray(sFullPath, DD214_FILE_ENCRYPTION_KEY)
            ' The decrypted template is opened from memory, so no decrypted copy is written to
            ' disk.
            Dim oMemoryStreamPDF = New MemoryStream(aryDecryptedPDF)
            oPDF = New twPDF(oMemoryStreamPDF)

            'force text fields as text
            oPDF.ProtectFieldsAfterUpdate = True

            '
            '   name file
            '
            sFilename = "DD214 " & HandleNulls(.Item("Name"))
            ' The date suffix is added only when the value is non-empty. A name N with a
            ' separation date gives "DD214 N " followed by the date as yyyyMMdd and ".pdf";
            ' without a date it gives "DD214 N.pdf".
            If HandleNulls(.Item("DateOfSeparation")).Length > 0 Then sFilename &= " " & Format(.Item("DateOfSeparation"), "yyyyMMdd")
            sFilename = sFilename & ".pdf"
            ' The page title reuses the same file name.
            Me.Title = sFilename

            '
            '   12. Last name, First name, MI
            '
            oPDF.SetFormField("name", HandleNulls(.Item("Name")))

            '
            '   12. Grade
            '
            oPDF.SetFormField("grade", HandleNulls(.Item("Rank")))

            '
            '   12. Paygrade
            '
            oPDF.SetFormField("paygrade", HandleNulls(.Item("PayGrade")))

            '
            '   12. Dept
            '
            oPDF.SetFormField("dept", HandleNulls(.Item("Department")))

            '
            '   12a. DATE
            '
            If HandleNulls(.Item("DateEnteredActiveDuty")).Length > 0 Then

                ' Each date is split into three fields: a four-digit year plus two-digit,
                ' zero-padded month and day. Blocks 12a, 12b and 12i all follow this pattern.
                oPDF.SetFormField("years12a", Format(.Item("DateEnteredActiveDuty"), "yyyy"))
                oPDF.SetFormField("mos12a", Format(.Item("DateEnteredActiveDuty"), "MM"))
                oPDF.SetFormField("days12a", Format(.Item("DateEnteredActiveDuty"), "dd"))

            End If

            '
            '   12b. DATE
            '
            If HandleNulls(.Item("DateOfSeparation")).Length > 0 Then

                oPDF.SetFormField("years12b", Format(.Item("DateOfSeparation"), "yyyy"))
                oPDF.SetFormField("mos12b", Format(.Item("DateOfSeparation"), "MM"))
                oPDF.SetFormField("days12b", Format(.Item("DateOfSeparation"), "dd"))

            End If

            '
            '   12c. NET ACTIVE SERVICE THIS PERIOD
            '
            oPDF.SetFormField("years12c", HandleNulls(.Item("NetActiveServiceYears")))
            ' Service-length fields 12c through 12h are written as stored, with no date
            ' formatting.
            oPDF.SetFormField("mos12c", HandleNulls(.Item("NetActiveServiceMonths")))
            oPDF.SetFormField("days12c", HandleNulls(.Item("NetActiveServiceDays")))

            '
            '   12d. TOTAL PRIOR ACTIVE SERVICE
            '
            oPDF.SetFormField("years12d", HandleNulls(.Item("TotalPriorActiveYears")))
            ' These prior-active values fill the months and days boxes of block 12d, in the same
            ' way as 12c.
            oPDF.SetFormField("mos12d", HandleNulls(.Item("TotalPriorActiveMonths")))
            oPDF.SetFormField("days12d", HandleNulls(.Item("TotalPriorActiveDays")))

            '
            '   12e. TOTAL INACTIVE SERVICE
            '
            oPDF.SetFormField("years12e", HandleNulls(.Item("TotalPriorInactiveYears")))
            ' Block 12e reads the columns named TotalPriorInactive.
            oPDF.SetFormField("mos12e", HandleNulls(.Item("TotalPriorInactiveMonths")))
            oPDF.SetFormField("days12e", HandleNulls(.Item("TotalPriorInactiveDays")))

            '
            '   12f. FOREIGN SERVICE
            '
            oPDF.SetFormField("years12f", HandleNulls(.Item("ForeignServiceYears")))
            ' Foreign service fills block 12f's three boxes.
            oPDF.SetFormField("mos12f", HandleNulls(.Item("ForeignServiceMonths")))
            oPDF.SetFormField("days12f", HandleNulls(.Item("ForeignServiceDays")))

            '
            '   12g. SEA SERVICE
            '
            oPDF.SetFormField("years12g", HandleNulls(.Item("SeaServiceYears")))
            ' Sea service fills block 12g's three boxes.
            oPDF.SetFormField("mos12g", HandleNulls(.Item("SeaServiceMonths")))
            oPDF.SetFormField("days12g", HandleNulls(.Item("SeaServiceDays")))

            '
            '   12h. IOT, ETS, ACDUTRA, INACDUTRA
            '
            oPDF.SetFormField("years12h", HandleNulls(.Item("IETYears")))
            ' The IET columns fill block 12h's three boxes.
            oPDF.SetFormField("mos12h", HandleNulls(.Item("IETMonths")))
            oPDF.SetFormField("days12h", HandleNulls(.Item("IETDays")))

            '
            '   12i. DATE
            '
            If HandleNulls(.Item("EffectiveDateOfPayGrade")).Length > 0 Then

                ' The pay-grade effective date is split into three parts like 12a.
                oPDF.SetFormField("years12i", Format(.Item("EffectiveDateOfPayGrade"), "yyyy"))
                oPDF.SetFormField("mos12i", Format(.Item("EffectiveDateOfPayGrade"), "MM"))
                oPDF.SetFormField("days12i", Format(.Item("EffectiveDateOfPayGrade"), "dd"))

            End If

            '
            '   LDR DUTY COMM
            '
            oPDF.SetFormField("yrs_commit", HandleNulls(.Item("LoanRepaymentCommitment")))

            '
            '   ACCRUED LEAVE PAY
            '
            oPDF.SetFormField("leave_paid", HandleNulls(.Item("DaysAccruedLeavePay")))

            '
            '   2. SSN
            '
            If HandleNulls(.Item("SSN")).Length > 0 Then

                ' The SSN is split by position into 3, 2 and 4 characters. For example, 123456789
                ' becomes 123, 45 and 6789.
                oPDF.SetFormField("ssn1", Left(.Item("SSN"), 3))
                oPDF.SetFormField("ssn2", Mid(.Item("SSN"), 4, 2))
                oPDF.SetFormField("ssn3", Mid(.Item("SSN"), 6, 4))

            End If

            '
            '   3. DATE OF BIRTH
            '
            If HandleNulls(.Item("DateOfBirth")).Length > 0 Then oPDF.SetFormField("birth_date", Format(.Item("DateOfBirth"), "yyyyMMdd"))

            '
            '   RES_TERM_DATE
            '
            If HandleNulls(.Item("ServiceObligationTermDate")).Length > 0 Then

                ' A value that parses as a date is reformatted to yyyyMMdd. Otherwise the stored
                ' text is kept with its hyphens removed, so a value such as 12-34 that IsDate
                ' rejects is written as 1234.
                If IsDate(.Item("ServiceObligationTermDate")) Then
                    oPDF.SetFormField("res_term_date", Format(CDate(.Item("ServiceObligationTermDate")), "yyyyMMdd"))
                Else
                    oPDF.SetFormField("res_term_date", Replace(.Item("ServiceObligationTermDate"), "-", ""))
                End If

            End If

            '
            '   17. PLACE OF ENTRY INTO ACTIVE DUTY (City and State)
            '
            oPDF.SetFormField("place_entry", FormatAddress(HandleNulls(.Item("EntryStreetAddress")), HandleNulls(.Item("EntryCity")), HandleNulls(.Item("EntryState")), HandleNulls(.Item("EntryZip"))))

            '
            '   18. HOME OF RECORD AT TIME OF ENTRY INTO ACTIVE DUTY (City and State)
            '
            oPDF.SetFormField("home_entry", FormatAddress(HandleNulls(.Item("EntryHomeStreetAddress")), HandleNulls(.Item("EntryHomeCity")), HandleNulls(.Item("EntryHomeState")), HandleNulls(.Item("EntryHomeZip"))))

            '
            '   20. IF TRANSFERRED OR DISCHARGED WHILE SERVING IN A RESERVE COMPONENT, CHECK APPROPRIATE BOX
            '   TRANSFERRED TO COMMAND     
            '
            oPDF.SetFormField("comm_trans", HandleNulls(.Item("TransferredToCommand")))

            '
            '   21. LAST DUTY ASSIGNMENT AND MAJOR COMMAND
            '
            oPDF.SetFormField("last_duty", HandleNulls(.Item("LastDutyAssignment")))

            '
            '   22. PLACE OF SEPARATION (Including City and State)
            '   STATION WHERE EFFECTED
            '
            oPDF.SetFormField("sep_station", HandleNulls(.Item("StationEffected")))

            '
            '   26. YES OR NO
            '
            oPDF.SetFormField("xsgli", HandleNulls(.Item("SGLICoverage")))

            '
            '   26. AMOUNT
            '
            oPDF.SetFormField("sglicov", HandleNulls(.Item("SGLIAmount")))

            '
            '   29. PRIMARY SPECIALTY
            '
            oPDF.SetFormField("prim_spec", HandleNulls(.Item("PrimarySpecialties")))

            '
            '   30. DECORATIONS, MEDALS, BADGES, CITATIONS AND CAMPAIGN RIBBONS AWARDED OR AUTHORIZED
            '
            oPDF.SetFormField("decorations", HandleNulls(.Item("Awards")))

            '
            '   31. a. MILITARY EDUCATION, Including Correspondence Courses
            '
            oPDF.SetFormField("mil_ed", HandleNulls(.Item("MilitaryEducation")))

            '
            '   31. b. IF COMMISSIONED IN THE REGULAR SERVICE, CHECK YES IF ANY PART OF PERIOD SHOWN IN 12d WAS SPENT AT A SERVICE ACADEMY
            '
            If HandleNulls(.Item("CommissionedServiceAcademy")) = "1" Then

                ' Checkbox-style fields receive the text yes or no. Only an exact "1" gives yes;
                ' empty and any other value give no.
                oPDF.SetFormField("xacad", "yes")

            Else

                oPDF.SetFormField("xacad", "no")

            End If

            '
            '   32. a. IF SERVICE SCHOOL ROTC SCHOLARSHIP CHECK YES
            '
            If HandleNulls(.Item("CommissionedROTCScholarship")) = "1" Then

                ' The ROTC box follows the same "1"-means-yes rule.
                oPDF.SetFormField("xrotc", "yes")

            Else

                oPDF.SetFormField("xrotc", "no")

            End If

            '
            '   32. b. IF ENLISTED UNDER LOAN REPAYMENT PROGRAM CHECK YES
            '
            If HandleNulls(.Item("EnlistedUnderLoanRepayment")) = "1" Then

                ' The loan repayment box follows the same "1"-means-yes rule.
                oPDF.SetFormField("xloan", "yes")

            Else

                oPDF.SetFormField("xloan", "no")

            End If

            '
            '   34. DATE MOST RECENT DENTAL EXAMINATION (YYYYMMDD) AND CLASSIFICATION
            '
            If HandleNulls(.Item("DentalExam")) = "1" Then

                ' The dental exam box follows the same "1"-means-yes rule.
                oPDF.SetFormField("xdental", "yes")

            Else

                oPDF.SetFormField("xdental", "no")

            End If

            '
            '   35. REMARKS
            '
            oPDF.SetFormField("remarks", HandleNulls(.Item("Remarks")))

            '
            '   36. MAILING ADDRESS AFTER SEPARATION
            '
            oPDF.SetFormField("mail_addr", FormatAddress(HandleNulls(.Item("AddressStreetAfterSep")), HandleNulls(.Item("AddressCityAfterSep")), HandleNulls(.Item("AddressStateAfterSep")), HandleNulls(.Item("AddressZipAfterSep"))))

            ' The send_copy6 text field takes the DirOfVetAffairs value, and its checkbox below
            ' follows the "1"-means-yes rule.
            oPDF.SetFormField("send_copy6", HandleNulls(.Item("DirOfVetAffairs")))

            If HandleNulls(.Item("SendCopyToVetAffairs")) = "1" Then

                oPDF.SetFormField("xcopy6", "yes")

            Else

                oPDF.SetFormField("xcopy6", "no")

            End If

            '
            '   37. a. MEMBER REQUESTS A COPY BE SENT TO BD VETERANS AFFAIRS OFFICE BY CHECKING "YES".
            '
            If HandleNulls(.Item("SendCopyToVetAffairsDC")) = "1" Then

                ' The xcopy3 box is driven by a separate column, SendCopyToVetAffairsDC.
                oPDF.SetFormField("xcopy3", "yes")

            Else

                oPDF.SetFormField("xcopy3", "no")

            End If

            '
            '   45. NAME GRADE AND TITLE OF AUTHORIZED OFFICER
            '
            sOfficerName = HandleNulls(.Item("AuthOfficerName"))
            ' Name, grade and title are joined with ", ", and a separator is added only after a
            ' non-empty name or grade. An empty name with grade G and title T gives "G, T", while
            ' all three present give "N, G, T".
            If HandleNulls(.Item("AuthOfficerName")).Length > 0 Then sOfficerName &= ", "
            sOfficerName &= HandleNulls(.Item("AuthOfficerGrade"))
            If HandleNulls(.Item("AuthOfficerGrade")).Length > 0 Then sOfficerName &= ", "
            sOfficerName &= HandleNulls(.Item("AuthOfficerTitle"))
            oPDF.SetFormField("off_auth", sOfficerName)

            '
            '   SEPARATION AUTHORITY
            '
            oPDF.SetFormField("sep_auth", HandleNulls(.Item("SeparationAuthority")))

            '
            '   46. SEPARATION, DISCHARGE, RETURNED TO CONTROL
            '
            oPDF.SetFormField("type_sep", HandleNulls(.Item("TypeOfSeparationDescription")))

            '
            '   47. CHARACTER OF SERVICE
            '
            oPDF.SetFormField("char_svc", HandleNulls(.Item("CharacterOfService")))

            '
            '   48. SEPARATION CODE
            '
            oPDF.SetFormField("sep_code", HandleNulls(.Item("SeparationCode")))

            '
            '   49. REENTRY CODE
            '
            oPDF.SetFormField("reentry", HandleNulls(.Item("RECode")))

            '
            '   50. NARRATIVE
            '
            oPDF.SetFormField("narr", HandleNulls(.Item("ReasonForSeparation")))

            '
            '   51. DATES OF TIME LOST DURING THIS PERIOD
            '
            oPDF.SetFormField("dates_lost", HandleNulls(.Item("DatesOfTimeLost")))

            '
            '   NEAREST RELATIVE
            '
            sRelativeName = HandleNulls(.Item("RelativeName"))
            ' The relative's name goes on its own line only when it is non-empty. The address
            ' follows on one line, so the field has at most two lines.
            If sRelativeName.Length > 0 Then sRelativeName &= vbCrLf
            sRelativeName = sRelativeName & FormatAddressSingleLine(HandleNulls(.Item("RelativeAddressStreet")), HandleNulls(.Item("RelativeAddressCity")), HandleNulls(.Item("RelativeAddressState")), HandleNulls(.Item("RelativeAddressZip")))
            oPDF.SetFormField("relative", sRelativeName)

            '
            '   SERVICE MEMBER SIGNATURE
            '
            Select Case HandleNulls(.Item("NotAvailableForSignature"))
                Case "1"
                    ' "1" and "2" are the same codes that chose the no-e-signature template; any
                    ' other value leaves the signature field untouched.
                    oPDF.SetFormField("SoldierSignature", "NOT AVAILABLE TO SIGN")
                Case "2"
                    oPDF.SetFormField("SoldierSignature", "REFUSED TO SIGN")
            End Select

            '
            '   password protect from editing
            '
            oPDF.PasswordProtectFileWithOwnerPassword("PDF_OWNER_PASSWORD")

        End With

        '
        '   define memory stream for the PDF
        '
        Dim oMemoryStream = New MemoryStream()

        '
        '   output PDF
        '
        oPDF.Save(oMemoryStream)

        ' MemoryStream.ToArray still returns the written bytes after Close, which is why the
        ' stream can be closed before the BinaryWrite below.
        oMemoryStream.Close()

        sPreview = Request.QueryString("Preview")
        ' Only a Preview value of false, in any letter case, adds the attachment header that makes
        ' the browser download the file under sFilename. A missing or different value leaves the
        ' PDF to be shown inline.
        If HandleNulls(sPreview).ToLower() = "false" Then
            Response.AppendHeader("content-disposition", "attachment; filename=""" & sFilename & """")
        End If
        Response.BinaryWrite(oMemoryStream.ToArray())

        Response.Flush()
        ' Response.End stops further page processing, so the page's own markup is not appended
        ' after the PDF bytes.
        Response.End()

    End Sub

    ''' <summary>
    ''' Builds a multi-line address: the street, then a line break if the street is non-empty, then
    ''' "City, ST  Zip". A ZIP longer than five characters gets a hyphen after the fifth, so
    ''' 123456789 becomes 12345-6789 and 1234567 becomes 12345-67. A five-digit ZIP is left
    ''' unchanged.
    ''' </summary>
    Private Function FormatAddress(ByVal sStreetAddress As String, ByVal sCity As String, ByVal sState As String, ByVal sZip As String) As String

        FormatAddress = ""
        FormatAddress &= sStreetAddress
        If sStreetAddress.Length > 0 Then FormatAddress &= vbCrLf
        FormatAddress &= sCity
        If sCity.Length > 0 Then FormatAddress &= ", "
        FormatAddress &= sState
        If sState.Length > 0 Then FormatAddress &= "  "
        If sZip.Length > 5 Then sZip = Left(sZip, 5) & "-" & Mid(sZip, 6)
        FormatAddress &= sZip

    End Function

    ''' <summary>
    ''' Reuses FormatAddress and turns its single line break into ", ", so street S, city C, state
    ''' ST and ZIP 123456789 give "S, C, ST  12345-6789".
    ''' </summary>
    Private Function FormatAddressSingleLine(ByVal sStreetAddress As String, ByVal sCity As String, ByVal sState As String, ByVal sZip As String) As String

        Return FormatAddress(sStreetAddress, sCity, sState, sZip).Replace(vbCrLf, ", ")

    End Function
End Class
