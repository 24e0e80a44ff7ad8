' The rules the jobs rest on, called directly.
Public Class RuleTests

    <Fact>
    Public Sub ConnectionStringsConvertForSqlClient()
        ' Data Source becomes Server and Initial Catalog becomes Database; other pairs pass
        ' through unchanged.
        Assert.Equal("Server=S;Database=D;Integrated Security=SSPI", ConvertToSQLConnectionString("Data Source=S;Initial Catalog=D;Integrated Security=SSPI"))
        ' Keys match whatever their case, spaces around pairs are trimmed, the trailing semicolon
        ' goes, and Integrated Security=no is dropped while an SSPI value is kept.
        Assert.Equal("Server=127.0.0.1,1433;Database=D;User ID=u;Password=p", ConvertToSQLConnectionString(" data source=127.0.0.1,1433; INITIAL CATALOG=D;User ID=u;Password=p;Integrated Security=no;"))
    End Sub

    <Fact>
    Public Sub CaesarEncodingGoesBothWays()
        ' Each character of the expected text is three code points above the input: D becomes G, a
        ' space becomes # and = becomes @.
        Assert.Equal("Gdwd#Vrxufh@V", EncryptString("Data Source=S"))
        Assert.Equal("Data Source=S", DecryptString("Gdwd#Vrxufh@V"))
        ' Text that is only whitespace decodes to the empty string rather than to shifted
        ' characters.
        Assert.Equal("", DecryptString("   "))
    End Sub

    <Fact>
    Public Sub RegistryValueIsWrittenAndRead()
        ' The key is created and closed first, so that setting and reading the value work on a key
        ' that already exists.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\DischargesTests").Close()
        SetApplicationRegistryKey("DischargesTests", "CNString", "value 1")
        Assert.Equal("value 1", GetApplicationRegistryKey("DischargesTests", "CNString"))
    End Sub

    <Fact>
    Public Sub LoginDropsTheDomain()
        ' The domain and backslash are dropped; a name without a domain is kept as it is.
        Assert.Equal("clerk", New User("DOMAIN\clerk").Login)
        Assert.Equal("clerk", New User("clerk").Login)
    End Sub

    <Fact>
    Public Sub SSNAndAddressFormats()
        ' Surrounding spaces are trimmed before a 9-digit number is split 3-2-4 with dashes.
        Assert.Equal("123-45-6789", FormatSSN(" 123456789 "))
        ' Input that isn't nine digits is returned unchanged.
        Assert.Equal("12345", FormatSSN("12345"))
        ' A 9-digit zip is split 5-4, and a missing street leaves no leading comma.
        Assert.Equal("1 Main St, Dover, DE 19901-1234", FormatAddress("1 Main St", "Dover", "DE", "199011234"))
        Assert.Equal("Dover, DE 19901", FormatAddress("", "Dover", "DE", "19901"))
    End Sub

    <Fact>
    Public Sub StringAndFileEncryptionRoundTrip()
        ' The first two arguments are an IV string and a key string; the ciphertext must differ
        ' from the plain text and decode back to it.
        Dim sSecret As String = twStringCrypto.EncryptString("iv", "key", "Data Source=S")
        Assert.NotEqual("Data Source=S", sSecret)
        Assert.Equal("Data Source=S", twStringCrypto.DecryptString("iv", "key", sSecret))
        ' Calls at the same time with other keys keep their own.
        Threading.Tasks.Parallel.For(0, 2000, Sub(i) Assert.Equal("Data Source=" & i, twStringCrypto.DecryptString("iv" & i, "key" & i, twStringCrypto.EncryptString("iv" & i, "key" & i, "Data Source=" & i))))
        Dim sPlain As String = IO.Path.GetTempFileName(), sSealed As String = IO.Path.GetTempFileName(), sOpened As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(sPlain, "%PDF-1.4 template")
        ' An eight-character password works for files, while the five-character one below must
        ' throw.
        twStringCrypto.EncryptFile(sPlain, sSealed, "Abcdefgh")
        Assert.NotEqual(IO.File.ReadAllBytes(sPlain), IO.File.ReadAllBytes(sSealed))
        twStringCrypto.DecryptFile(sSealed, sOpened, "Abcdefgh")
        Assert.Equal(IO.File.ReadAllBytes(sPlain), IO.File.ReadAllBytes(sOpened))
        ' Decrypting to a byte array must give the same bytes as decrypting to a file.
        Assert.Equal(IO.File.ReadAllBytes(sPlain), twStringCrypto.DecryptFileToByteArray(sSealed, "Abcdefgh"))
        Assert.Throws(Of Exception)(Sub() twStringCrypto.EncryptFile(sPlain, sSealed, "short"))
    End Sub

    <Fact>
    Public Sub PDFFieldsAreSetFlattenedAndSavedToFile()
        Dim sTemplate As String = IO.Path.Combine(Site.Root, "ASP", "src", "dd0214c_Encrypted.pdf")
        Dim sInput As String = IO.Path.GetTempFileName()
        ' The template is stored encrypted and has to be decrypted to a plain file before twPDF
        ' can open it.
        twStringCrypto.DecryptFile(sTemplate, sInput, DD214_FILE_ENCRYPTION_KEY)
        Dim sOut As String = IO.Path.GetTempFileName()
        ' twPDF reads the first path and writes the second only when Save is called.
        Dim oPDF As New twPDF(sInput, sOut)
        oPDF.SetFormField("mbr_name", "DOE JOHN")
        ' Setting a field the form does not have throws instead of being ignored.
        Assert.Throws(Of Exception)(Sub() oPDF.SetFormField("no_such_field", "x"))
        oPDF.FlattenFormFields()
        oPDF.Save()
        Dim oSaved = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
        Dim oField = CType(oSaved.AcroForm.Fields("mbr_name"), PdfSharp.Pdf.AcroForms.PdfTextField)
        Assert.Equal("DOE JOHN", oField.Text)
        ' Flattening keeps the value but marks the field read-only, as read back through PDFsharp.
        Assert.True(oField.ReadOnly)
    End Sub

    <Fact>
    Public Sub FormFieldsAreFilledAndEscaped()
        ' Fields are marked @@Name@@ in the template; a name may appear more than once.
        Dim oForm As New PureEdge(Text.Encoding.UTF8.GetBytes("<form><a>@@First@@</a><b>@@Second@@ and @@First@@</b></form>"))
        ' RequestData is raised with the field name and a ByRef value, which the handler fills.
        AddHandler oForm.RequestData, Sub(sName As String, ByRef sData As String) sData = sName & " & co"
        ' Each occurrence is replaced, and the supplied value is XML-escaped, so & becomes &amp;.
        Assert.Equal("<form><a>First &amp; co</a><b>Second &amp; co and First &amp; co</b></form>", oForm.FillFormFields())
    End Sub

End Class

' The business objects called directly against the running databases. HasAnyRole asks the
' CMSWebServices database for each role of a comma list in turn.
<Collection("Site")>
Public Class RoleTests

    Private ReadOnly moSite As Site

    Public Sub New(ByVal oSite As Site)
        moSite = oSite
    End Sub

    <Fact>
    Public Sub HasAnyRoleReadsACommaList()
        ' The test connects directly as the tests login, not through the site's own settings.
        Using oCN As New SqlClient.SqlConnection("Server=127.0.0.1," & moSite.SqlPort & ";Database=CMSWebServices;User ID=tests;Password=tests")
            oCN.Open()
            ' A User built with a domain login and an open connection checks its roles against
            ' that connection.
            Dim oUser As New User("DOMAIN\clerk", oCN)
            ' Items are trimmed before comparing, so " NGB22 Clerk " matches one of clerk's two
            ' seeded roles while Admin and State Clerk match neither.
            Assert.True(oUser.HasAnyRole("Discharges", "Admin, NGB22 Clerk ,State Clerk"))
            Assert.False(oUser.HasAnyRole("Discharges", "Admin, State Clerk"))
            ' A role that exists under another application doesn't count.
            Assert.False(oUser.HasAnyRole("Other", "NGB22 Clerk"))
        End Using
    End Sub

    ' The constructors that take an ID fetch the record through their business object.
    <Fact>
    Public Sub RecordsAreFetchedByTheConstructorsThatTakeAnID()
        Dim sCN As String = "Server=127.0.0.1," & moSite.SqlPort & ";Database=Discharges;User ID=tests;Password=tests"
        ' The connection string is given both as an environment variable and as a registry value,
        ' so the business objects can reach the tests' database.
        Environment.SetEnvironmentVariable("DISCHARGES_BO_CN", sCN)
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Discharges").Close()
        ' The registry copy is turned back into the Data Source / Initial Catalog form and
        ' Caesar-encoded, the same way Site stores its settings.
        SetApplicationRegistryKey("Discharges", "CNString", EncryptString(sCN.Replace("Server", "Data Source").Replace("Database", "Initial Catalog")))
        Dim oNGB22 As New NGB22(New User("clerk"), Nothing, 1)
        ' The collection is indexed from 1, and each item reads its columns by their path-style
        ' names.
        Assert.Equal("POE EDGAR", CType(oNGB22.NGB22DataCollection(1), NGB22.NGB22Data).GetProperty("Soldier/Name/Full"))
        ' An unknown ID gives an empty collection rather than an exception.
        Assert.Equal(0, New DA4836(New User("clerk"), Nothing, 404).DA4836DataCollection.Count)
    End Sub

End Class
