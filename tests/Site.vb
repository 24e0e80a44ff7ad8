Imports System.Data.SqlClient
Imports System.Net.Http

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the program as README does (start.sh) on the tests' own ports, with its own settings
' and an empty data folder, and ends it when the tests are done.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The test binaries sit two levels below the repository root, which holds start.sh and
    ''' ASP/src.
    ''' </summary>
    Public Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Public ReadOnly Port As Integer
    Public ReadOnly SqlPort As Integer
    ''' <summary>
    ''' Each Site gets a fresh temp folder for its data and registry, so every run starts empty and
    ''' two Site instances don't share files.
    ''' </summary>
    Private ReadOnly msFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "discharges-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly moProcess As Process
    Private ReadOnly moClient As New HttpClient()

    ''' <summary>
    ''' xUnit creates the shared fixture with this constructor: the usual ports, the settings
    ''' pointing at the real database port, then seed data.
    ''' </summary>
    Public Sub New()
        Me.New(18080, 14433, 14433)
        ' The same parameter may be used twice, so each login doubles as its display name.
        Sql("CMSWebServices", "INSERT INTO wsUsers (Login, Name) VALUES (@p0, @p0), (@p1, @p1)", "clerk", "reviewer")
        ' Only clerk gets roles; reviewer has none, which the page tests depend on.
        Sql("CMSWebServices", "INSERT INTO wsUserRoles VALUES (@p0, @p1, @p2), (@p0, @p1, @p3)", "clerk", "Discharges", "DD214 Clerk", "NGB22 Clerk")
        ' Three NGB22 records: Texas/army with SGLI and copies declined; unknown lookups with copies
        ' requested; and one in Massachusetts with neither flag.
        Sql("Discharges", "INSERT INTO NGB22 (ID, ""Soldier/Name/Full"", ""Soldier/SSN"", NationalGuardOf, ServiceInThe, ReserveOfThe, " &
            """Soldier/SGLICoverage"", ""Soldier/SGLIAmount"", RequestCopy, EffectiveDate, ""Soldier/Address/Line1"", ""Soldier/Address/City"", " &
            """Soldier/Address/State"", ""Soldier/Address/Zip"", ""AuthorizingOfficer/Name/Full"", ""AuthorizingOfficer/PayGrade/@Code"", " &
            """AuthorizingOfficer/Title"") VALUES (1, @p0, @p1, @p2, @p3, @p4, 1, @p5, 0, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13), " &
            "(2, @p14, @p1, @p15, @p16, @p17, 0, NULL, 1, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL), " &
            "(3, @p14, NULL, @p18, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL)",
            "POE EDGAR", "111223333", "Texas", "army", "army", "400000", New Date(2012, 1, 2), "1 Main St", "Dover", "DE", "19901",
            "SMITH JOHN", "O3", "Commander", "ROE RICHARD", "Atlantis", "navy", "marines", "Massachusetts")
    End Sub

    ' iSqlPort: where the SQL Server stand-in listens; iSettingsPort: the port the settings name.
    Friend Sub New(ByVal iPort As Integer, ByVal iSqlPort As Integer, ByVal iSettingsPort As Integer)
        Port = iPort
        SqlPort = iSqlPort
        For Each sApplication As String In {"CMSWebServices", "Discharges"}
            ' The layout (registry/LocalMachine/software/<lower-case app>/values.xml) is the one
            ' the Mono registry reads from the folder named by MONO_REGISTRY_PATH below.
            Dim sKey As String = IO.Path.Combine(msFolder, "registry", "LocalMachine", "software", sApplication.ToLower)
            IO.Directory.CreateDirectory(sKey)
            Dim oXML As New Xml.XmlDocument()
            oXML.LoadXml("<values><value name=""CNString"" type=""string"" /></values>")
            ' The connection string carries iSettingsPort, not iSqlPort, so a caller can make the
            ' site look for its database where none listens.
            oXML.DocumentElement.FirstChild.InnerText = EncryptString("Data Source=127.0.0.1," & iSettingsPort & ";Initial Catalog=" & sApplication & ";User ID=discharges;Password=discharges")
            oXML.Save(IO.Path.Combine(sKey, "values.xml"))
        Next
        Dim oInfo As New ProcessStartInfo("bash", IO.Path.Combine(Root, "start.sh")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        oInfo.EnvironmentVariables("PORT") = CStr(iPort)
        ' The FastCGI backend takes the next port, so sites on 18080 and 18090 use 18081 and 18091
        ' and don't collide.
        oInfo.EnvironmentVariables("FCGI_PORT") = CStr(iPort + 1)
        oInfo.EnvironmentVariables("SQL_PORT") = CStr(iSqlPort)
        oInfo.EnvironmentVariables("DATA_DIR") = IO.Path.Combine(msFolder, "data")
        oInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(msFolder, "registry")
        oInfo.EnvironmentVariables("NO_BUILD") = "1"
        moProcess = Process.Start(oInfo)
        ' Polls up to 240 times, 500 ms apart, which gives the site about two minutes to answer
        ' test.aspx successfully.
        For i As Integer = 1 To 240
            Try
                ' Refused connections before the site is up throw, and these are swallowed so that
                ' polling goes on.
                If Http("test.aspx").IsSuccessStatusCode Then Exit Sub
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New Exception("The site did not start on port " & iPort)
    End Sub

    Public Function Http(ByVal sPath As String, Optional ByVal sUser As String = "clerk", Optional ByVal oPost As HttpContent = Nothing) As HttpResponseMessage
        ' A request with a body is sent as POST, one without as GET.
        Dim oRequest As New HttpRequestMessage(If(oPost Is Nothing, HttpMethod.Get, HttpMethod.Post), "http://127.0.0.1:" & Port & "/" & sPath)
        oRequest.Content = oPost
        ' Basic authentication uses the user name as both name and password; Nothing sends no
        ' header at all.
        If sUser IsNot Nothing Then oRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(sUser & ":" & sUser)))
        ' .Result blocks until the response arrives; tests never run in parallel, so this shared
        ' client is used by one request at a time.
        Return moClient.SendAsync(oRequest).Result
    End Function

    Public Function Page(ByVal sPath As String, Optional ByVal sUser As String = "clerk") As String
        Return Http(sPath, sUser).Content.ReadAsStringAsync().Result
    End Function

    ' Runs a statement in a database of the SQL Server stand-in, the values as @p0, @p1, ...
    Public Function Sql(ByVal sDatabase As String, ByVal sSQL As String, ByVal ParamArray aValues() As Object) As Object
        ' Seeding and checks use the tests login, apart from the discharges login that the site
        ' itself uses.
        Using oCN As New SqlConnection("Server=127.0.0.1," & SqlPort & ";Database=" & sDatabase & ";User ID=tests;Password=tests")
            oCN.Open()
            Dim oCMD As New SqlCommand(sSQL, oCN)
            ' Values bind in order as @p0, @p1, ..., and AddWithValue takes each SQL type from the
            ' .NET value.
            For i As Integer = 0 To aValues.Length - 1
                oCMD.Parameters.AddWithValue("@p" & i, aValues(i))
            Next
            ' ExecuteScalar returns the first column of the first row, or Nothing when the
            ' statement yields no rows, as an INSERT does.
            Return oCMD.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill sends SIGTERM to the bash process running start.sh; the first wait covers only the
        ' kill command, and the second gives the site up to 30 seconds to exit.
        Process.Start("kill", "-TERM " & moProcess.Id).WaitForExit()
        moProcess.WaitForExit(30000)
        Try
            ' A folder that still can't be removed is left behind rather than failing the run.
            IO.Directory.Delete(msFolder, True)
        Catch ex As IO.IOException
        End Try
    End Sub

End Class

''' <summary>
''' Binds the name "Site" to one shared Site, created before the first test of the collection and
''' disposed after the last; together with the assembly-wide setting that turns off parallel runs,
''' tests run one at a time against the same data.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
