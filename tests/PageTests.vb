Imports System.Net.Http
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.AcroForms
Imports PdfSharp.Pdf.IO

' The jobs, asked of the running site over HTTP as a browser would.
<Collection("Site")>
Public Class PageTests

    ''' <summary>
    ''' The one Site that xUnit shares across the "Site" collection, so every test here talks to the
    ''' same running program and the same seeded databases.
    ''' </summary>
    Private ReadOnly moSite As Site

    ''' <summary>
    ''' xUnit passes the collection fixture in through this constructor; the class never starts or
    ''' stops the site itself.
    ''' </summary>
    Public Sub New(ByVal oSite As Site)
        moSite = oSite
    End Sub

    ' The PDF the page wrote, nothing after its end, opened with its owner password.
    Private Shared Function OpenPDF(ByVal oResponse As HttpResponseMessage, ByVal sOwnerPassword As String) As PdfDocument
        ' A page that fails sends HTML rather than a PDF, so the media type is checked before any
        ' bytes are parsed.
        Assert.Equal("application/pdf", oResponse.Content.Headers.ContentType.MediaType)
        ' PDFsharp here needs the font resolver that the PDF4NET stand-in sets up.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(O2S.Components.PDF4NET.PDFDocument).TypeHandle)
        ' The whole body is read at once; .Result blocks, which is acceptable in a test that runs
        ' one request at a time.
        Dim aPDF() As Byte = oResponse.Content.ReadAsByteArrayAsync().Result
        ' Trailing whitespace is trimmed first, so any bytes written after the document's end
        ' other than whitespace make this fail.
        Assert.EndsWith("%%EOF", Text.Encoding.ASCII.GetString(aPDF).TrimEnd())
        ' Opening without a password must fail, which proves the page encrypted the document; the
        ' next line then opens it with the owner password for modification.
        Assert.ThrowsAny(Of Exception)(Function() PdfReader.Open(New System.IO.MemoryStream(aPDF), PdfDocumentOpenMode.Modify))
        Return PdfReader.Open(New System.IO.MemoryStream(aPDF), sOwnerPassword, PdfDocumentOpenMode.Modify)
    End Function

    ''' <summary>
    ''' Reads a form field's value by name; the cast means a name that is missing or not a text
    ''' field makes the test fail with an exception instead of a mismatch.
    ''' </summary>
    Private Shared Function Field(ByVal oPDF As PdfDocument, ByVal sName As String) As String
        Return CType(oPDF.AcroForm.Fields(sName), PdfTextField).Text
    End Function

    ''' <summary>
    ''' The page shows a timestamp in the form M/d/yyyy h:mm:ss AM/PM, and the site demands sign-in
    ''' even for this page.
    ''' </summary>
    <Fact>
    Public Sub TestPageShowsTheTime()
        Dim sPage As String = moSite.Page("test.aspx")
        Assert.Matches("The time is \d{1,2}/\d{1,2}/\d{4} \d{1,2}:\d\d:\d\d [AP]M\.\.\.", sPage)
        Assert.Contains("If you see the time above, ASP.NET is working.", sPage)
        ' Passing Nothing as the user sends no Authorization header, so the request must be
        ' refused with 401.
        Assert.Equal(Net.HttpStatusCode.Unauthorized, moSite.Http("test.aspx", Nothing).StatusCode)
    End Sub

    <Fact>
    Public Sub TestDatabaseCountsUsersAndNGB22Records()
        ' With ShowCN the page also prints the connection string it used, which must name the port
        ' the tests' database listens on and leave out the password.
        Dim sPage As String = moSite.Page("TestDatabase.aspx?ShowCN=true")
        ' The counts match what the Site constructor seeds: two users (clerk and reviewer) and
        ' three NGB22 records.
        Assert.Contains("CMSWebServices connection ok.<br/>Query returned 2 user records...", sPage)
        Assert.Contains("Discharges connection ok.<br/>Query returned 3 NGB22 records...", sPage)
        Assert.Contains("Data Source=127.0.0.1," & moSite.SqlPort & ";Initial Catalog=Discharges;User ID=discharges<br/>", sPage)
        Assert.DoesNotContain("Password", sPage)
    End Sub

    <Fact>
    Public Sub TestAuthenticationSignsInAndKeepsAnIssuedKey()
        ' The page signs in the basic-auth user and prints the session key it got; the key is
        ' captured as a run of word characters.
        Dim oMatch = Text.RegularExpressions.Regex.Match(moSite.Page("TestAuthentication.aspx"),
            "Authentication test passed\.<br/>User is: clerk<br/>Session Key: (\w+)<br/>")
        Assert.True(oMatch.Success)
        Dim sKey As String = oMatch.Groups(1).Value
        ' Sending the issued key back must show it again, since the sign-in service knows it for
        ' the life of the process.
        Assert.Contains("Session Key: " & sKey & "<br/>", moSite.Page("TestAuthentication.aspx?SessionKey=" & sKey))
        ' A key that was never issued must not be echoed as a session key.
        Assert.DoesNotContain("Session Key: forged<br/>", moSite.Page("TestAuthentication.aspx?SessionKey=forged"))
    End Sub

    <Fact>
    Public Sub PageRefusesAUserWithoutItsRole()
        ' reviewer is seeded with no roles at all, so the documents page has to reject it.
        Dim oResponse = moSite.Http("Documents.aspx?Operation=NEW", "reviewer")
        ' The refusal arrives as a server error whose body still carries the message and the
        ' user's name.
        Assert.Equal(Net.HttpStatusCode.InternalServerError, oResponse.StatusCode)
        Assert.Contains("Error - you do not have access to this page!<br />reviewer", oResponse.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub TestComponentsCreatesBoth()
        Assert.Contains("Testing NGB22 COM creation...<br/>Test passed...<br/><br/>Testing DD214 COM creation...<br/>Test passed...<br/>",
                        moSite.Page("TestComponents.aspx"))
    End Sub

    ''' <summary>
    ''' Record 21 has every field filled in; record 22 has only a name, which is enough for it to
    ''' appear in the list page.
    ''' </summary>
    <Fact>
    Public Sub DD214ReportFillsTheRecord()
        moSite.Sql("Discharges", "INSERT INTO DD214 (ID, Name, SSN, DateEnteredActiveDuty, DateOfSeparation, RelativeName, RelativeAddressStreet, " &
                   "RelativeAddressCity, RelativeAddressState, RelativeAddressZip, NotAvailableForSignature, Continuation) VALUES " &
                   "(21, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 2, @p9), (22, @p10, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, NULL)",
                   "DOE JOHN A", "123456789", New Date(2001, 2, 3), New Date(2010, 5, 1), "JANE DOE", "1 Main St", "Dover", "DE", "199011234",
                   "Item 35 continued", "ROE JANE")
        ' Preview=False makes the page send the PDF as a download, named after the record.
        Dim oResponse = moSite.Http("DD214_Report_PDF.aspx?DD214ID=21&Preview=False")
        ' The file name joins the form name, the soldier's name and the separation date as
        ' yyyyMMdd: 2010-05-01 gives 20100501.
        Assert.Equal("attachment; filename=""DD214 DOE JOHN A 20100501.pdf""", String.Join("", oResponse.Content.Headers.GetValues("content-disposition")))
        Dim oPDF = OpenPDF(oResponse, "PDF_OWNER_PASSWORD")
        ' The SSN 123456789 splits 3-2-4 into 123, 45 and 6789; the entry date 2001-02-03 fills
        ' the year, month and day boxes; the zip 199011234 becomes 19901-1234 after two spaces;
        ' NotAvailableForSignature = 2 prints the refusal text.
        Assert.Equal({"DOE JOHN A", "123", "45", "6789", "2001", "02", "03", "JANE DOE" & vbCrLf & "1 Main St, Dover, DE  19901-1234", "REFUSED TO SIGN"},
                     {"name", "ssn1", "ssn2", "ssn3", "years12a", "mos12a", "days12a", "relative", "SoldierSignature"}.Select(Function(s) Field(oPDF, s)).ToArray())

        ' The continuation page fills its own form from the same record and is opened with its own
        ' owner password.
        Dim oContinuation = OpenPDF(moSite.Http("dd214_continuation_report_pdf.aspx?DD214ID=21"), "<PDF_OWNER_PASSWORD>")
        Assert.Equal({"DOE JOHN A", "Item 35 continued", "REFUSED TO SIGN"}, {"mbr_name", "cont", "SoldierSignature"}.Select(Function(s) Field(oContinuation, s)).ToArray())

        ' IDList gives an HTML list of download links instead of a PDF; the & in each link is
        ' HTML-encoded as &amp;.
        Dim sList As String = moSite.Page("DD214_Report_PDF.aspx?IDList=21,22")
        Assert.Contains("href=""DD214_Report_PDF.aspx?DD214ID=21&amp;Preview=False"" target=""blank"">DOE JOHN A</a>", sList)
        Assert.Contains("href=""DD214_Report_PDF.aspx?DD214ID=22&amp;Preview=False"" target=""blank"">ROE JANE</a>", sList)
    End Sub

    <Fact>
    Public Sub DD215ReportFillsTheRecordAndItsCorrections()
        ' SendCopy6 is set and no other copy flag is, which is what makes xcopy6 read yes and
        ' xcopy3 read no below.
        moSite.Sql("Discharges", "INSERT INTO DD215 (ID, ""Soldier/Name/Full"", ""Soldier/SSN"", CorrectedSeparationDate, SendCopy6, ""AuthorizingOfficer/PayGrade/@Code"") " &
                   "VALUES (31, @p0, @p1, @p2, 1, @p3)", "ROE RICHARD", "987654321", New Date(2011, 6, 7), "O3")
        ' Each correction row holds the record ID, its position, an item number and the corrected
        ' text; position n fills the fields itemn and corrn.
        moSite.Sql("Discharges", "INSERT INTO DD215Corrections VALUES (31, 1, @p0, @p1), (31, 2, @p2, @p3)", "18", "Remarks corrected", "24", "Honorable")
        Dim oResponse = moSite.Http("DD215_Report_PDF.aspx?DD215ID=31&Preview=False")
        Assert.Equal("attachment; filename=""DD215 ROE RICHARD 20110607.pdf""", String.Join("", oResponse.Content.Headers.GetValues("content-disposition")))
        Dim oPDF = OpenPDF(oResponse, "OWNER_PASSWORD_PLACEHOLDER")
        ' The corrected separation date 2011-06-07 appears as 20110607, both here and in the file
        ' name.
        Assert.Equal({"ROE RICHARD", "987", "65", "4321", "20110607", "18", "Remarks corrected", "24", "Honorable", "yes", "no", "O3"},
                     {"mbr_name", "ssn1", "ssn2", "ssn3", "sep_date", "item1", "corr1", "item2", "corr2", "xcopy6", "xcopy3", "off_grade"}.Select(Function(s) Field(oPDF, s)).ToArray())
        Assert.Contains("href=""DD215_Report_PDF.aspx?DD215ID=31&amp;Preview=False"" target=""blank"">ROE RICHARD</a>", moSite.Page("DD215_Report_PDF.aspx?IDList=31"))
    End Sub

    ' Record 1 holds SGLI coverage and declines copies, 2 has no coverage and requests them, 3 neither.
    <Fact>
    Public Sub NGB22ReportFillsTheRecordAndItsBranches()
        ' Records 1 to 3 come from the Site constructor, not from this test.
        Dim oPDF = OpenPDF(moSite.Http("NGB22_Report_PDF.aspx?ID=1"), "PDF_OWNER_PASSWORD")
        ' The raw SSN gets dashes, the amount 400000 is written as currency, and SGLI shows 1 for
        ' coverage.
        Assert.Equal({"POE EDGAR", "111-22-3333", "20120102", "1 Main St, Dover, DE 19901", "O3 SMITH JOHN Commander", "Texas", "1", "DECLINE", "$400,000.00"},
                     {"Block1", "Block3", "Block8B", "Block19", "Block21", "STATE", "SGLI", "COPIES", "Block16_AMT"}.Select(Function(s) Field(oPDF, s)).ToArray())
        oPDF = OpenPDF(moSite.Http("NGB22_Report_PDF.aspx?ID=2"), "PDF_OWNER_PASSWORD")
        ' No coverage gives SGLI 2, and a missing amount leaves Block16_AMT empty rather than
        ' showing $0.00.
        Assert.Equal({"2", "REQUEST", ""}, {"SGLI", "COPIES", "Block16_AMT"}.Select(Function(s) Field(oPDF, s)).ToArray())
        oPDF = OpenPDF(moSite.Http("NGB22_Report_PDF.aspx?ID=3"), "PDF_OWNER_PASSWORD")
        ' With both flags NULL, SGLI still shows 2 while COPIES stays empty, so the two flags
        ' treat NULL differently.
        Assert.Equal({"2", ""}, {"SGLI", "COPIES"}.Select(Function(s) Field(oPDF, s)).ToArray())
    End Sub

    <Fact>
    Public Sub UnknownRecordsAreNotFound()
        ' No record 404 exists in any table, and each page words its not-found message in its own
        ' way.
        Assert.Contains("DD214ID of 404 not found!", moSite.Page("DD214_Report_PDF.aspx?DD214ID=404"))
        Assert.Contains("215, 404 not found!", moSite.Page("DD215_Report_PDF.aspx?DD215ID=404"))
        Assert.Contains("NGB22ID of 404 not found!", moSite.Page("NGB22_Report_PDF.aspx?ID=404"))
        Assert.Contains("NGB22, 404 not found!", moSite.Page("NGB22_PureEdge.aspx?NGB22ID=404"))
        Assert.Contains("DA4836, 404 not found!", moSite.Page("DA4836_PureEdge.aspx?DA4836ID=404"))
    End Sub

    <Fact>
    Public Sub NGB22FormFillsTheRecord()
        ' The form comes back as XFDL, an XML document whose values the test reads by the sid of
        ' the element around them.
        Dim oResponse = moSite.Http("NGB22_PureEdge.aspx?NGB22ID=1")
        Assert.Equal("application/vnd.xfdl", oResponse.Content.Headers.ContentType.MediaType)
        Dim oXML As New Xml.XmlDocument()
        oXML.LoadXml(oResponse.Content.ReadAsStringAsync().Result)
        ' The dictionary is keyed by each value's parent sid, so two elements sharing a sid would
        ' make ToDictionary throw.
        Dim oValues = oXML.GetElementsByTagName("value").Cast(Of Xml.XmlNode).ToDictionary(Function(n) n.ParentNode.Attributes("sid").Value, Function(n) n.InnerText)
        ' Texas and army are looked up into cell names; coverage 1 turns SGLIYes on, and
        ' RequestCopy 0 turns CopyNo on; the address spans two lines with two spaces before the
        ' zip; the officer reads name, grade, title.
        Assert.Equal({"111-22-3333", "on", "off", "off", "on", "CELL324", "CELL5", "CELL7", "1 Main St" & vbCrLf & "Dover, DE  19901", "SMITH JOHN, O3, Commander", "POE EDGAR"},
                     {"SSN", "SGLIYes", "SGLINo", "CopyYes", "CopyNo", "NationalGuardOf", "ServiceInThe", "ReserveOfThe", "Address", "AuthorizingOfficer", "Name"}.Select(Function(s) oValues(s)).ToArray())
        ' Values the lookups don't know leave the cells empty.
        Dim sUnknown As String = moSite.Page("NGB22_PureEdge.aspx?NGB22ID=2")
        Assert.Contains("<field sid=""NationalGuardOf""><value></value>", sUnknown)
        Assert.Contains("<field sid=""ServiceInThe""><value></value>", sUnknown)
        Assert.Contains("<field sid=""ReserveOfThe""><value></value>", sUnknown)
        Assert.Contains("<check sid=""CopyYes""><value>on</value>", sUnknown)
        ' Record 3's state is known to the lookup even though its other lookup columns are NULL.
        Assert.Contains("<field sid=""NationalGuardOf""><value>CELL332</value>", moSite.Page("NGB22_PureEdge.aspx?NGB22ID=3"))
    End Sub

    <Fact>
    Public Sub DA4836FormFillsTheRecord()
        ' The name holds an ampersand so that XML escaping can be checked; OathMonth 3 and
        ' MemberOfID 2 choose among fixed options.
        moSite.Sql("Discharges", "INSERT INTO DA4836 (ID, Name, Date, DDForm4ETS, OathMonth, MemberOfID, CertifyingOfficerName, CertifyingOfficerRank, " &
                   "CertifyingOfficerBranch) VALUES (41, @p0, @p1, @p2, 3, 2, @p3, @p4, @p5)", "DOE & SONS", New Date(2010, 5, 1), New Date(2012, 3, 4), "SMITH", "CPT", "Army")
        Dim oResponse = moSite.Http("DA4836_PureEdge.aspx?DA4836ID=41")
        Assert.Equal("application/vnd.xfdl", oResponse.Content.Headers.ContentType.MediaType)
        Dim sForm As String = oResponse.Content.ReadAsStringAsync().Result
        ' Date appears as yyyy-MM-dd while DDForm4ETS appears as yyyyMMdd; month 3 is spelled
        ' March; MemberOfID 2 turns on only MemberOf_2.
        For Each sExpected As String In {"""Name""><value>DOE &amp; SONS<", """Date""><value>2010-05-01<", """DDForm4ETS""><value>20120304<",
                                         """OathMonth""><value>March<", """MemberOf_1""><value>off<", """MemberOf_2""><value>on<",
                                         """MemberOf_3""><value>off<", """CertifyingOfficer""><value>SMITH, CPT, Army<"}
            Assert.Contains(sExpected, sForm)
        Next
        ' Debug=true makes the same page answer as HTML instead of XFDL.
        Assert.Equal("text/html", moSite.Http("DA4836_PureEdge.aspx?DA4836ID=41&Debug=true").Content.Headers.ContentType.MediaType)
    End Sub

    ''' <summary>
    ''' Posts a new document the way a browser submits the form, and returns the page that answers
    ''' the post.
    ''' </summary>
    Private Function Upload(ByVal sQuery As String, ByVal aFile() As Byte, ByVal sFileName As String, ByVal sName As String) As String
        ' The form is fetched first because an ASP.NET postback needs the hidden state fields that
        ' this page issued.
        Dim sForm As String = moSite.Page("Documents.aspx?Operation=NEW&" & sQuery)
        Dim oPost As New MultipartFormDataContent()
        For Each sHidden As String In {"__VIEWSTATE", "__VIEWSTATEGENERATOR", "__EVENTVALIDATION"}
            Dim oMatch = Text.RegularExpressions.Regex.Match(sForm, "id=""" & sHidden & """ value=""([^""]*)""")
            ' A hidden field the page did not render is left out rather than sent empty.
            If oMatch.Success Then oPost.Add(New StringContent(oMatch.Groups(1).Value), sHidden)
        Next
        oPost.Add(New StringContent(sName), "txtName")
        oPost.Add(New StringContent("Orders"), "txtDocumentType")
        oPost.Add(New StringContent(""), "txtNotes")
        oPost.Add(New StringContent("Submit"), "cmdSubmit")
        ' The file part carries its own file name, which the site uses for the stored name and
        ' later for the download.
        oPost.Add(New ByteArrayContent(aFile), "fileUploadDocument", sFileName)
        ' The post goes out as clerk, one of the roles that may add documents.
        Return moSite.Http("Documents.aspx?Operation=NEW&" & sQuery, "clerk", oPost).Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub DocumentsUploadOpenAndDelete()
        Dim aText() As Byte = Text.Encoding.ASCII.GetBytes("line one" & vbCrLf & "line two")
        ' Any binary file will do; only its bytes are compared after the round trip.
        Dim aPDF() As Byte = System.IO.File.ReadAllBytes(System.IO.Path.Combine(Site.Root, "ASP", "src", "dd0215_Encrypted.pdf"))
        ' Bigger than nginx keeps in memory, so that it spools the upload to its temp folder.
        ReDim Preserve aPDF(300000)
        ' A plain callback name comes back as a script that calls it on the opener and then closes
        ' the window.
        Dim sClosed As String = Upload("Callback=refreshList", aText, "orders.txt", "my orders")
        Assert.Contains("window.opener.refreshList();" & vbCrLf & "window.close();", sClosed)
        ' With a callback such as alert(1), the answer must hold no window.opener call at all; the
        ' upload is also attached to DD214 record 7.
        Assert.DoesNotContain("window.opener", Upload("AttachedToDocumentID=7&AttachedToDocumentType=DD214&Callback=alert(1)", aPDF, "scan.pdf", ""))
        ' The stored name is the typed name plus the file's extension ("my orders" and orders.txt
        ' give "my orders.txt"); with no typed name, the file name is kept.
        Dim iText As Long = moSite.Sql("Discharges", "SELECT DocumentID FROM Documents WHERE Name = @p0", "my orders.txt")
        Dim iPDF As Long = moSite.Sql("Discharges", "SELECT DocumentID FROM Documents WHERE Name = @p0 AND AttachedToDocumentID = 7 AND AttachedToDocumentType = @p1", "scan.pdf", "DD214")
        ' Each tuple holds the document ID, the bytes sent, the expected media type and the
        ' download file name.
        For Each oCase In {Tuple.Create(iText, aText, "text/plain", "my orders.txt"), Tuple.Create(iPDF, aPDF, "application/pdf", "scan.pdf")}
            Dim oResponse = moSite.Http("Documents.aspx?Operation=OPEN&DocumentID=" & oCase.Item1)
            ' The whole body must match, including the zero padding of the PDF, so nothing may be
            ' cut off or added on the way through the proxy or the store.
            Assert.Equal(oCase.Item2, oResponse.Content.ReadAsByteArrayAsync().Result)
            Assert.Equal(oCase.Item3, oResponse.Content.Headers.ContentType.MediaType)
            Assert.Equal("attachment; filename=""" & oCase.Item4 & """", String.Join("", oResponse.Content.Headers.GetValues("content-disposition")))
        Next
        ' Deleting with a callback answers with the same opener script, and a later open must
        ' report the ID as not found.
        Dim sDeleted As String = moSite.Page("Documents.aspx?Operation=DELETE&DocumentID=" & iText & "&Callback=refreshList")
        Assert.Contains("window.opener.refreshList();", sDeleted)
        Assert.Contains("DocumentID of " & iText & " not found!", moSite.Page("Documents.aspx?Operation=OPEN&DocumentID=" & iText))
    End Sub

    <Fact>
    Public Sub DocumentsPostWithoutFileStoresNothing()
        Dim lBefore As Long = moSite.Sql("Discharges", "SELECT COUNT(*) FROM Documents")
        ' An empty byte array stands for a post with no file in it.
        Dim sPage As String = Upload("Callback=refreshList", {}, "empty.txt", "nothing")
        ' Without a stored file the page must not close the window, and the row count must stay
        ' the same.
        Assert.DoesNotContain("window.close();", sPage)
        Assert.Equal(lBefore, CLng(moSite.Sql("Discharges", "SELECT COUNT(*) FROM Documents")))
    End Sub

End Class

' With the SQL Server stand-in out of reach, TestDatabase names the failure and its causes.
Public Class DatabaseDownTests

    <Fact>
    Public Sub TestDatabaseReportsTheFailure()
        ' The site and the database run on their usual ports, but the settings name port 14435,
        ' where nothing listens, so both connections fail; port 18090 keeps this site apart from
        ' the shared one on 18080.
        Using oSite As New Site(18090, 14434, 14435)
            Dim sPage As String = oSite.Page("TestDatabase.aspx")
            ' The page reports the failure for each database in turn instead of stopping after the
            ' first.
            Assert.Contains("Error opening CMSWebServices connection!<br/>Error opening CMSWebServices connect<br/>", sPage)
            Assert.Contains("Error opening Discharges connection!<br/>", sPage)
        End Using
    End Sub

End Class
