Imports System.Web
Imports Microsoft.Win32
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Each character code is shifted by a key and wrapped so results stay in 1 to 128. Decoding uses
''' the same function with the key negated.
''' </summary>
Module modCeasarEncryption

    Public Function CeasarCodes(ByVal iAscii As Integer, ByVal iKey As Integer) As Integer

        ' With iAscii 65 and key 3 the result is ((65+3-1) Mod 128)+1 = 68. With 68 and key -3 it
        ' is back to 65.
        CeasarCodes = (((iAscii + iKey) - 1) Mod 128) + 1

    End Function

    Public Function EncryptString(ByVal strInput As String) As String

        Dim intCodes() As Integer
        Dim strOutput As String
        Dim strSplitter() As String
        Dim intCharAsciiCodes() As Integer
        Dim intI As Integer

        strOutput = ""

        ' An empty input gives zero-length arrays, so the loop is skipped and "" is returned.
        ReDim strSplitter(Len(strInput) - 1)
        ReDim intCodes(Len(strInput) - 1)
        ReDim intCharAsciiCodes(Len(strInput) - 1)

        For intI = 0 To Len(strInput) - 1
            strSplitter(intI) = Mid(strInput, intI + 1, 1)
            intCharAsciiCodes(intI) = Asc(strSplitter(intI))
            intCodes(intI) = CeasarCodes(intCharAsciiCodes(intI), 3)
            strOutput = strOutput & Chr(intCodes(intI))
        Next

        EncryptString = strOutput

    End Function

    Public Function DecryptString(ByVal strEncoded As String) As String

        Dim intCharAsciiCodes() As Integer
        Dim strSplitter() As String
        Dim strOutput As String
        Dim intCodes() As Integer
        Dim intI As Integer

        strOutput = ""

        ' Blank or whitespace-only input returns "" without decoding.
        If Len(Trim(strEncoded)) < 1 Then
            strOutput = ""
        Else
            ReDim strSplitter(Len(strEncoded) - 1)
            ReDim intCharAsciiCodes(Len(strEncoded) - 1)
            ReDim intCodes(Len(strEncoded) - 1)
            For intI = 0 To Len(strEncoded) - 1
                strSplitter(intI) = Mid(strEncoded, intI + 1, 1)
                intCharAsciiCodes(intI) = Asc(strSplitter(intI))
                intCodes(intI) = CeasarCodes(intCharAsciiCodes(intI), -3)
                strOutput = strOutput & Chr(intCodes(intI))
            Next
        End If

        DecryptString = strOutput

    End Function


End Module

Public Class BasicXMLDataObject
    Inherits XmlDocument

    Private moNSManager As XmlNamespaceManager

    Public Sub New(ByVal sXML As String)

        MyBase.New()
        Me.LoadXml(sXML)

    End Sub

    Public Property NamespaceManager() As XmlNamespaceManager

        Get
            NamespaceManager = moNSManager
        End Get

        Set(ByVal value As XmlNamespaceManager)
            moNSManager = value
        End Set

    End Property

    ' initializes a namespace manager for the XmlDataDocument
    Public Sub CreateXMLDatasetNamespaceManager()

        moNSManager = New XmlNamespaceManager(Me.NameTable)
        ' The rs and z prefixes must be registered before any XPath that uses them. Call this
        ' before GetNodeValue or BasicXMLDataNodesCollection.
        moNSManager.AddNamespace("rs", "urn:schemas-microsoft-com:rowset")
        moNSManager.AddNamespace("z", "#RowsetSchema")

    End Sub

    ' gets the value of the node at the xpath location
    Public Function GetNodeValue(ByVal sXPath As String, Optional ByRef oStartNode As XmlNode = Nothing) As String

        'If we have not been given an intial
        'search point, use the entire document
        If IsNothing(oStartNode) Then
            ' oStartNode is ByRef, so a caller that passed Nothing gets its variable set to the
            ' document node.
            oStartNode = Me.SelectSingleNode(".", moNSManager)
        End If

        'get the node at the xpath
        Dim oNode As XmlNode = oStartNode.SelectSingleNode(sXPath, moNSManager)

        If (oNode Is Nothing) Then
            'no node, return empty string
            GetNodeValue = ""
        Else
            Select Case oNode.NodeType
                Case XmlNodeType.Text
                    'if it's a text node
                    If oNode.InnerText Is Nothing Then
                        GetNodeValue = ""
                    Else
                        GetNodeValue = oNode.InnerText
                    End If
                ' An element yields only its first text child, so an element with no text gives
                ' "".
                Case XmlNodeType.Element
                    'else if it's en element
                    'get the text of the first child
                    GetNodeValue = GetNodeValue("text()", oNode)
                Case XmlNodeType.Attribute
                    'else if it's an attribute
                    'get it's value
                    GetNodeValue = oNode.Value
                Case Else
                    GetNodeValue = ""
            End Select
        End If
    End Function

    ' returns a collection of BasicXMLDataNode objects for nodes at the xpath
    ' location relative to the start node
    Public Function BasicXMLDataNodesCollection(ByVal sXPath As String) As Collection

        Dim oNodes As XmlNodeList
        Dim oNode As XmlNode
        Dim oColl As New Collection
        Dim oBasicNode As BasicXMLDataNode

        'Select a nodelist
        oNodes = Me.SelectNodes(sXPath, moNSManager)

        'iterate nodes creating a BasicXMLDataNode with each
        For Each oNode In oNodes
            ' Each node keeps a reference to this document so GetProperty can use the same
            ' namespace manager.
            oBasicNode = New BasicXMLDataNode(Me, oNode)
            oColl.Add(oBasicNode)
        Next

        ' The Collection is 1-based and is empty when nothing matches.
        BasicXMLDataNodesCollection = oColl

    End Function

    '-----------------------------------------------
    'BasicXMLDataNode class
    '------------------------------------------------
    Public Class BasicXMLDataNode

        'Class Variables
        Protected moParentXMLDataObject As BasicXMLDataObject
        Protected moNode As XmlNode

        'class constructor
        Public Sub New(ByRef oParentXMLDataObject As BasicXMLDataObject, ByRef oNode As XmlNode)
            moNode = oNode
            moParentXMLDataObject = oParentXMLDataObject
        End Sub

        'get a property (stored value) of the node at the context
        Public Function GetProperty(ByVal sXPath As String) As String
            GetProperty = moParentXMLDataObject.GetNodeValue(sXPath, moNode)
        End Function

    End Class

End Class

Module modCMSWebServicesGlobals

    Private gsCNString As String = ""

    Public Function GetApplicationRegistryKey(ByVal sApplication As String, ByVal sKey As String) As String

        Return Registry.LocalMachine.OpenSubKey("Software")?.OpenSubKey(sApplication)?.GetValue(sKey)?.ToString

    End Function

    Public Sub SetApplicationRegistryKey(ByVal sApplication As String, ByVal sKey As String, ByVal sValue As String)

        ' The subkey is opened writable and the value is stored as a string. This needs write
        ' access to HKLM.
        Registry.LocalMachine.OpenSubKey("Software").OpenSubKey(sApplication, True).SetValue(sKey, sValue)

    End Sub


    Public Function ConvertToSQLConnectionString(ByVal sCNString As String) As String

        Dim sAns As String
        Dim sCNVars() As String
        Dim sCNVar() As String
        Dim lCPtr As Long
        Dim sUserID As String
        Dim sPassword As String
        Dim sDataSource As String
        Dim sIntegratedSecurity As String
        Dim sInitialCatalog As String

        'split the connection string into its name=value pairs
        sCNVars = sCNString.Split(";"c)

        'now iterate the string variable array and build the other variables
        sInitialCatalog = ""
        sUserID = ""
        sPassword = ""
        sDataSource = ""
        sIntegratedSecurity = ""
        For lCPtr = 0 To sCNVars.Length - 1
            sCNVar = sCNVars(lCPtr).Split({"="c}, 2)
            ' Keys are trimmed and compared case-insensitively. Values are kept as written,
            ' unknown keys and empty segments are ignored, and a repeated key keeps its last
            ' value.
            Select Case sCNVar(0).Trim.ToUpper
                Case "INITIAL CATALOG"
                    sInitialCatalog = sCNVar(1)
                Case "USER ID"
                    sUserID = sCNVar(1)
                Case "PASSWORD"
                    sPassword = sCNVar(1)
                Case "DATA SOURCE"
                    sDataSource = sCNVar(1)
                Case "INTEGRATED SECURITY"
                    sIntegratedSecurity = sCNVar(1)
            End Select
        Next

        Select Case sIntegratedSecurity.ToUpper
            ' "Data Source=S;Initial Catalog=D;Integrated Security=SSPI" becomes
            ' "Server=S;Database=D;Integrated Security=SSPI". Any other value sends the user ID
            ' and password instead.
            Case "SSPI", "TRUE"
                sAns = "Server=" & sDataSource & ";Database=" & sInitialCatalog & ";Integrated Security=" & sIntegratedSecurity
            Case Else
                sAns = "Server=" & sDataSource & ";Database=" & sInitialCatalog & ";User ID=" & sUserID & ";Password=" & sPassword
        End Select

        Return sAns

    End Function


    Public Function CMSWebServicesCNString() As String

        Dim sCN As String
        Dim sCNEncoded As String

        ' The converted string is cached for the life of the process, so registry changes are only
        ' seen after a restart.
        If gsCNString.Length = 0 Then
            'get the connection string from the registry
            sCNEncoded = GetApplicationRegistryKey("CMSWebServices", "CNString")
            If Len(Trim(sCNEncoded)) = 0 Then
                Throw New Exception("CMSWebServices CNString value in registry is invalid or registry read failed!")
            End If
            ' The registry value is stored encoded and must be decoded before its pairs can be
            ' parsed.
            sCN = DecryptString(sCNEncoded)
            'put our connection string into a more .net friendly format
            gsCNString = ConvertToSQLConnectionString(sCN)
        End If

        Return gsCNString

    End Function

    ''' <summary>
    ''' The connection is returned already open. The caller must close or dispose it.
    ''' </summary>
    Public Function CMSWebServicesCN() As SqlConnection

        Dim oCN As SqlConnection

        Try
            oCN = New SqlConnection(CMSWebServicesCNString)
            oCN.Open()
        Catch ex As Exception
            ' Open failures are rewrapped with the original kept as the inner exception.
            If oCN IsNot Nothing Then oCN.Dispose()
            Throw New Exception("Error opening CMSWebServices connect", ex)
        End Try

        Return oCN

    End Function

    'Handles DBNulls and returns a string.  Do not use this for small or large integers.
    Function HandleNulls(ByRef oObj As Object) As String

        'Added to handle nulls from the database.  Needed because the cint function will throw an exception.
        If IsNothing(oObj) Then
            HandleNulls = ""
        ElseIf IsDBNull(oObj) Then
            HandleNulls = ""
        Else
            HandleNulls = oObj.ToString
        End If

    End Function

End Module
