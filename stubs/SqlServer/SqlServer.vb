' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1 that
' answers what Mono's System.Data.SqlClient sends (PRELOGIN without encryption, LOGIN7, SQL
' batches and RPC calls) and hands every statement on to SQLite, one database file per database
' name a login asks for. Usage: SqlServer.exe PORT DATA_DIR SCHEMA_DIR. A database that has no
' file yet is made from SCHEMA_DIR/<name>.sql.
' A stored procedure is a row of the database's StoredProcedures table (Name, Body): the
' statements of Body run with the parameters the call sends (those it leaves out are NULL). A
' result set whose columns are all named "@..." is not sent: its first row gives the values of
' the output parameters of those names.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module SqlServer

    Friend DataDir As String
    Friend SchemaDir As String

    Sub Main(ByVal args() As String)
        DataDir = args(1)
        SchemaDir = args(2)
        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oListener.Start()
        Do
            Dim oSession As New Session(oListener.AcceptTcpClient())
            Dim oThread As New Threading.Thread(AddressOf oSession.Run)
            oThread.IsBackground = True
            oThread.Start()
        Loop
    End Sub

End Module

Class Session

    Friend Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly CreateLock As New Object
    Private ReadOnly moClient As TcpClient
    Private ReadOnly moStream As NetworkStream
    Private miPacketSize As Integer = 4096
    Private moCN As SqliteConnection

    Public Sub New(ByVal oClient As TcpClient)
        moClient = oClient
        moStream = oClient.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim iType As Integer
                Dim aData() As Byte = ReadMessage(iType)
                If aData Is Nothing Then Exit Do
                Dim oOut As New TdsWriter()
                Select Case iType
                    Case 18 : Prelogin(oOut)
                    Case 16 : Login(aData, oOut)
                    Case 1 : Batch(aData, oOut)
                    Case 3 : Rpc(aData, oOut)
                    ' Nothing is cancelled here, because each request has already run to its end
                    ' before the next message is read; SQL Server stops the request that is still
                    ' running.
                    Case 6 : oOut.Done(&HFD, &H20, 0) ' attention: acknowledged
                    Case Else : oOut.Done(&HFD, 0, 0)
                End Select
                Send(oOut.ToArray())
            Loop
        Catch ex As IOException
        Finally
            If moCN IsNot Nothing Then moCN.Dispose()
            moClient.Close()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef iType As Integer) As Byte()
        Dim oMessage As New MemoryStream()
        Do
            Dim aHeader() As Byte = ReadBytes(8)
            If aHeader Is Nothing Then Return Nothing
            iType = aHeader(0)
            oMessage.Write(ReadBytes(aHeader(2) * 256 + aHeader(3) - 8), 0, aHeader(2) * 256 + aHeader(3) - 8)
            If (aHeader(1) And 1) = 1 Then Return oMessage.ToArray()
        Loop
    End Function

    Private Function ReadBytes(ByVal iCount As Integer) As Byte()
        Dim aData(iCount - 1) As Byte
        Dim iRead As Integer = 0
        While iRead < iCount
            Dim iNow As Integer = moStream.Read(aData, iRead, iCount - iRead)
            If iNow = 0 Then Return Nothing
            iRead += iNow
        End While
        Return aData
    End Function

    Private Sub Send(ByVal aData() As Byte)
        Dim iOffset As Integer = 0
        Dim iPacket As Integer = 1
        Do
            Dim iLength As Integer = Math.Min(miPacketSize - 8, aData.Length - iOffset)
            Dim bLast As Boolean = iOffset + iLength >= aData.Length
            Dim aHeader() As Byte = {4, CByte(If(bLast, 1, 0)), CByte((iLength + 8) >> 8), CByte((iLength + 8) And 255), 0, 0, CByte(iPacket And 255), 0}
            moStream.Write(aHeader, 0, 8)
            moStream.Write(aData, iOffset, iLength)
            iOffset += iLength
            iPacket += 1
            If bLast Then Exit Do
        Loop
    End Sub
#End Region

#Region "Login"
    ' Options: version, encryption (2: not supported), instance, thread id, MARS (off).
    Private Sub Prelogin(ByVal oOut As TdsWriter)
        Dim aOptions(,) As Integer = {{0, 6}, {1, 1}, {2, 1}, {3, 4}, {4, 1}}
        Dim iOffset As Integer = 26
        For i As Integer = 0 To 4
            oOut.Write(CByte(aOptions(i, 0)))
            oOut.Write(CByte(iOffset >> 8)) : oOut.Write(CByte(iOffset And 255))
            oOut.Write(CByte(0)) : oOut.Write(CByte(aOptions(i, 1)))
            iOffset += aOptions(i, 1)
        Next
        oOut.Write(CByte(&HFF))
        oOut.Write(New Byte() {15, 0, 7, 208, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    ''' <summary>
    ''' Of LOGIN7, only the database name and requested packet size are read. The user name and
    ''' password are never checked, whereas SQL Server refuses a login it cannot authenticate.
    ''' </summary>
    Private Sub Login(ByVal aData() As Byte, ByVal oOut As TdsWriter)
        Dim sDatabase As String = Encoding.Unicode.GetString(aData, BitConverter.ToUInt16(aData, 68), BitConverter.ToUInt16(aData, 70) * 2)
        If sDatabase.Length = 0 Then sDatabase = "master"
        Dim iRequested As Integer = BitConverter.ToInt32(aData, 8)
        Try
            moCN = OpenDatabase(sDatabase)
        Catch ex As Exception
            oOut.ErrorToken(4060, "Cannot open database """ & sDatabase & """ requested by the login. " & ex.Message)
            oOut.Done(&HFD, 2, 0)
            Exit Sub
        End Try
        If iRequested >= 512 AndAlso iRequested <= 32767 Then miPacketSize = iRequested
        Dim oAck As New TdsWriter()
        oAck.Write(CByte(1))
        oAck.Write(New Byte() {&H74, 0, 0, 4})
        oAck.BVarChar("Microsoft SQL Server")
        oAck.Write(New Byte() {15, 0, 7, 208})
        oOut.Write(CByte(&HAD)) : oOut.Write(CUShort(oAck.Length)) : oOut.Write(oAck.ToArray())
        Dim oEnv As New TdsWriter()
        oEnv.Write(CByte(1)) : oEnv.BVarChar(sDatabase) : oEnv.BVarChar("master")
        oOut.EnvChange(oEnv.ToArray())
        oEnv = New TdsWriter()
        oEnv.Write(CByte(7)) : oEnv.Write(CByte(5)) : oEnv.Write(Collation) : oEnv.Write(CByte(0))
        oOut.EnvChange(oEnv.ToArray())
        oEnv = New TdsWriter()
        oEnv.Write(CByte(4)) : oEnv.BVarChar(CStr(miPacketSize)) : oEnv.BVarChar("4096")
        oOut.EnvChange(oEnv.ToArray())
        oOut.Done(&HFD, 0, 0)
    End Sub

    Private Shared Function OpenDatabase(ByVal sName As String) As SqliteConnection
        Dim sFile As String = Path.Combine(DataDir, sName & ".db")
        SyncLock CreateLock
            Dim bNew As Boolean = Not File.Exists(sFile)
            Dim oCN As New SqliteConnection("Data Source=" & sFile & ";Version=3;Default Timeout=30")
            oCN.Open()
            Dim sSchema As String = Path.Combine(SchemaDir, sName & ".sql")
            If bNew AndAlso File.Exists(sSchema) Then
                Using oCMD As New SqliteCommand(File.ReadAllText(sSchema), oCN)
                    oCMD.ExecuteNonQuery()
                End Using
            End If
            Return oCN
        End SyncLock
    End Function
#End Region

#Region "Requests"
    ' ALL_HEADERS, then the statement text.
    Private Sub Batch(ByVal aData() As Byte, ByVal oOut As TdsWriter)
        Dim iHeaders As Integer = BitConverter.ToInt32(aData, 0)
        Dim sSQL As String = Encoding.Unicode.GetString(aData, iHeaders, aData.Length - iHeaders)
        Try
            Dim oOutputs As New Dictionary(Of String, Object)
            Execute(sSQL, New List(Of SqliteParameter), oOut, &HFD, oOutputs)
            oOut.Done(&HFD, 0, 0)
        Catch ex As Exception
            ' Every failure is sent with the fixed number 50000 and the same fixed state and
            ' class, whatever went wrong, while SQL Server sends the number of the error that
            ' actually occurred.
            oOut.ErrorToken(50000, ex.Message)
            oOut.Done(&HFD, 2, 0)
        End Try
    End Sub

    ' ALL_HEADERS, the procedure (name, or id 10 for sp_executesql), option flags, then parameters.
    Private Sub Rpc(ByVal aData() As Byte, ByVal oOut As TdsWriter)
        Dim oIn As New BinaryReader(New MemoryStream(aData), Encoding.Unicode)
        oIn.ReadBytes(oIn.ReadInt32() - 4)
        Dim sProc As String
        Dim iNameLength As Integer = oIn.ReadUInt16()
        If iNameLength = &HFFFF Then
            sProc = If(oIn.ReadUInt16() = 10, "sp_executesql", "")
        Else
            sProc = New String(oIn.ReadChars(iNameLength))
        End If
        oIn.ReadUInt16()
        Dim oParameters As New List(Of SqliteParameter)
        Dim oOutputNames As New List(Of String)
        While oIn.BaseStream.Position < oIn.BaseStream.Length
            Dim sName As String = New String(oIn.ReadChars(oIn.ReadByte()))
            Dim bOutput As Boolean = (oIn.ReadByte() And 1) = 1
            oParameters.Add(New SqliteParameter(sName, If(ReadValue(oIn), DBNull.Value)))
            If bOutput Then oOutputNames.Add(sName)
        End While
        Try
            Dim sSQL As String
            If sProc.ToLower = "sp_executesql" Then
                sSQL = CStr(oParameters(0).Value)
                oParameters.RemoveRange(0, Math.Min(2, oParameters.Count))
            Else
                Using oCMD As New SqliteCommand("SELECT Body FROM StoredProcedures WHERE Name = @Name", moCN)
                    oCMD.Parameters.AddWithValue("@Name", sProc)
                    sSQL = TryCast(oCMD.ExecuteScalar(), String)
                End Using
                If sSQL Is Nothing Then Throw New Exception("Could not find stored procedure '" & sProc & "'.")
            End If
            Dim oOutputs As New Dictionary(Of String, Object)
            Execute(sSQL, oParameters, oOut, &HFF, oOutputs)
            oOut.Write(CByte(&H79)) : oOut.Write(0)
            For i As Integer = 0 To oOutputNames.Count - 1
                Dim oValue As Object = DBNull.Value
                If Not oOutputs.TryGetValue(oOutputNames(i).ToLower, oValue) Then oValue = oParameters.Find(Function(p) p.ParameterName = oOutputNames(i)).Value
                oOut.Write(CByte(&HAC)) : oOut.Write(CUShort(i)) : oOut.BVarChar(oOutputNames(i)) : oOut.Write(CByte(1))
                oOut.Write(0) : oOut.Write(CUShort(0))
                ' The output value's wire type follows the value found, not the type the caller
                ' declared, and a NULL goes back as text; SQL Server answers with the declared
                ' type.
                Dim iType As Integer = TdsWriter.TdsType(oValue, "")
                oOut.TypeInfo(iType)
                oOut.Value(iType, oValue)
            Next
            oOut.Done(&HFE, 0, 0)
        Catch ex As Exception
            oOut.ErrorToken(50000, ex.Message)
            oOut.Done(&HFE, 2, 0)
        End Try
    End Sub

    ' Runs the statements and writes each result set (or keeps it as output values).
    Private Sub Execute(ByVal sSQL As String, ByVal oParameters As List(Of SqliteParameter), ByVal oOut As TdsWriter,
                        ByVal iDoneToken As Integer, ByVal oOutputs As Dictionary(Of String, Object))
        ' Batches, procedure bodies and sp_executesql text all run as SQLite SQL, so T-SQL-only
        ' syntax such as DECLARE, IF or TOP fails here even though SQL Server accepts it.
        Using oCMD As New SqliteCommand(sSQL, moCN)
            oCMD.Parameters.AddRange(oParameters.ToArray())
            Dim sText As String = Regex.Replace(sSQL, "'[^']*'|""[^""]*""", "")
            For Each oMatch As Match In Regex.Matches(sText, "@\w+")
                ' Each @name still in the text after quoted parts are stripped, and not supplied
                ' by the call, is bound as NULL. SQL Server instead fails on an undeclared
                ' variable or on a procedure parameter with no default that was not passed.
                If Not oCMD.Parameters.Contains(oMatch.Value) Then oCMD.Parameters.AddWithValue(oMatch.Value, DBNull.Value)
            Next
            Using oReader As SqliteDataReader = oCMD.ExecuteReader()
                Do
                    If oReader.FieldCount = 0 Then Continue Do
                    Dim oRows As New List(Of Object())
                    While oReader.Read()
                        Dim aRow(oReader.FieldCount - 1) As Object
                        oReader.GetValues(aRow)
                        oRows.Add(aRow)
                    End While
                    Dim bOutputs As Boolean = True
                    For i As Integer = 0 To oReader.FieldCount - 1
                        bOutputs = bOutputs AndAlso oReader.GetName(i).StartsWith("@")
                    Next
                    If bOutputs Then
                        For i As Integer = 0 To oReader.FieldCount - 1
                            oOutputs(oReader.GetName(i).ToLower) = If(oRows.Count > 0, oRows(0)(i), DBNull.Value)
                        Next
                        Continue Do
                    End If
                    Dim aTypes(oReader.FieldCount - 1) As Integer
                    oOut.Write(CByte(&H81)) : oOut.Write(CUShort(oReader.FieldCount))
                    For i As Integer = 0 To oReader.FieldCount - 1
                        Dim oFirst As Object = DBNull.Value
                        For Each aRow As Object() In oRows
                            If Not IsDBNull(aRow(i)) Then oFirst = aRow(i) : Exit For
                        Next
                        ' The column type comes from its first non-null value, or from its
                        ' declared type if it has none. Every whole number goes out as an 8-byte
                        ' IntType and all text as max-length text, so SqlClient reads a Long where
                        ' SQL Server would send an int column.
                        aTypes(i) = TdsWriter.TdsType(oFirst, oReader.GetDataTypeName(i))
                        oOut.Write(0) : oOut.Write(CUShort(1))
                        oOut.TypeInfo(aTypes(i))
                        oOut.BVarChar(oReader.GetName(i))
                    Next
                    For Each aRow As Object() In oRows
                        oOut.Write(CByte(&HD1))
                        For i As Integer = 0 To aRow.Length - 1
                            oOut.Value(aTypes(i), aRow(i))
                        Next
                    Next
                    oOut.Done(iDoneToken, &H11, oRows.Count)
                Loop While oReader.NextResult()
            End Using
        End Using
    End Sub

    ' Reads TYPE_INFO and a value of the types SqlClient sends for parameters.
    Private Shared Function ReadValue(ByVal oIn As BinaryReader) As Object
        Dim iType As Integer = oIn.ReadByte()
        Select Case iType
            Case &H26, &H68, &H6D, &H6F ' int, bit, float, datetime (nullable forms)
                oIn.ReadByte()
                Dim iLength As Integer = oIn.ReadByte()
                Select Case iLength
                    Case 0 : Return Nothing
                    Case 1 : Return CLng(oIn.ReadByte())
                    Case 2 : Return CLng(oIn.ReadInt16())
                    Case 4 : Return If(iType = &H6D, CDbl(oIn.ReadSingle()), CObj(CLng(oIn.ReadInt32())))
                    Case Else
                        If iType = &H6D Then Return oIn.ReadDouble()
                        If iType = &H6F Then Return New Date(1900, 1, 1).AddDays(oIn.ReadInt32()).AddMilliseconds(oIn.ReadUInt32() * 10.0 / 3)
                        Return oIn.ReadInt64()
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' nvarchar, nchar, varchar, char, varbinary, binary
                Dim iMax As Integer = oIn.ReadUInt16()
                If iType <> &HA5 AndAlso iType <> &HAD Then oIn.ReadBytes(5)
                Dim aData() As Byte
                If iMax = &HFFFF Then
                    If oIn.ReadUInt64() = ULong.MaxValue Then Return Nothing
                    Dim oData As New MemoryStream()
                    Do
                        Dim iChunk As Integer = oIn.ReadInt32()
                        If iChunk = 0 Then Exit Do
                        oData.Write(oIn.ReadBytes(iChunk), 0, iChunk)
                    Loop
                    aData = oData.ToArray()
                Else
                    Dim iLength As Integer = oIn.ReadUInt16()
                    If iLength = &HFFFF Then Return Nothing
                    aData = oIn.ReadBytes(iLength)
                End If
                Select Case iType
                    Case &HA5, &HAD : Return aData
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(aData)
                    Case Else : Return Encoding.Default.GetString(aData)
                End Select
            Case Else
                Throw New NotSupportedException("Parameter type " & iType & " is not supported.")
        End Select
    End Function
#End Region

End Class

' A little-endian token stream.
Class TdsWriter
    Inherits BinaryWriter

    Public Const IntType As Integer = &H26, BitType As Integer = &H68, FloatType As Integer = &H6D
    Public Const DateType As Integer = &H6F, TextType As Integer = &HE7, BinaryType As Integer = &HA5

    Public Sub New()
        MyBase.New(New MemoryStream(), Encoding.Unicode)
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(BaseStream.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    Public Sub BVarChar(ByVal s As String)
        Write(CByte(s.Length))
        Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(ByVal aData() As Byte)
        Write(CByte(&HE3)) : Write(CUShort(aData.Length)) : Write(aData)
    End Sub

    Public Sub Done(ByVal iToken As Integer, ByVal iStatus As Integer, ByVal lRows As Long)
        Write(CByte(iToken)) : Write(CUShort(iStatus)) : Write(CUShort(0)) : Write(lRows)
    End Sub

    Public Sub ErrorToken(ByVal iNumber As Integer, ByVal sMessage As String)
        Dim oToken As New TdsWriter()
        oToken.Write(iNumber) : oToken.Write(CByte(1)) : oToken.Write(CByte(16))
        oToken.Write(CUShort(sMessage.Length)) : oToken.Write(Encoding.Unicode.GetBytes(sMessage))
        oToken.BVarChar("SqlServer") : oToken.BVarChar("") : oToken.Write(0)
        Write(CByte(&HAA)) : Write(CUShort(oToken.Length)) : Write(oToken.ToArray())
    End Sub

    ' The TDS type for a value, or for a column's declared type where it has no value.
    Public Shared Function TdsType(ByVal oValue As Object, ByVal sDeclared As String) As Integer
        If TypeOf oValue Is Boolean Then Return BitType
        If TypeOf oValue Is Date Then Return DateType
        If TypeOf oValue Is Byte() Then Return BinaryType
        If TypeOf oValue Is Double OrElse TypeOf oValue Is Single OrElse TypeOf oValue Is Decimal Then Return FloatType
        If TypeOf oValue Is String Then Return TextType
        If Not IsDBNull(oValue) AndAlso oValue IsNot Nothing Then Return IntType
        sDeclared = sDeclared.ToUpper
        If sDeclared.Contains("DATE") OrElse sDeclared.Contains("TIME") Then Return DateType
        If sDeclared.Contains("INT") OrElse sDeclared.Contains("BIT") Then Return IntType
        If sDeclared.Contains("BLOB") OrElse sDeclared.Contains("BINARY") OrElse sDeclared.Contains("IMAGE") Then Return BinaryType
        Return TextType
    End Function

    Public Sub TypeInfo(ByVal iType As Integer)
        Write(CByte(iType))
        Select Case iType
            Case TextType : Write(CUShort(&HFFFF)) : Write(Session.Collation)
            Case BinaryType : Write(CUShort(&HFFFF))
            Case BitType : Write(CByte(1))
            Case Else : Write(CByte(8))
        End Select
    End Sub

    Public Sub Value(ByVal iType As Integer, ByVal oValue As Object)
        Dim bNull As Boolean = oValue Is Nothing OrElse IsDBNull(oValue)
        Select Case iType
            Case TextType, BinaryType
                If bNull Then Write(ULong.MaxValue) : Exit Sub
                Dim aData() As Byte = If(iType = BinaryType, CType(oValue, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)))
                Write(CULng(aData.Length))
                If aData.Length > 0 Then Write(aData.Length) : Write(aData)
                Write(0)
            Case Else
                If bNull Then Write(CByte(0)) : Exit Sub
                Select Case iType
                    Case BitType : Write(CByte(1)) : Write(CByte(If(Convert.ToBoolean(oValue), 1, 0)))
                    Case FloatType : Write(CByte(8)) : Write(Convert.ToDouble(oValue))
                    Case IntType : Write(CByte(8)) : Write(Convert.ToInt64(oValue))
                    Case DateType
                        Dim dtValue As Date = Convert.ToDateTime(oValue)
                        Write(CByte(8))
                        Write(CInt((dtValue.Date - New Date(1900, 1, 1)).TotalDays))
                        Write(CUInt(Math.Round(dtValue.TimeOfDay.TotalMilliseconds * 3 / 10)))
                End Select
        End Select
    End Sub

End Class
