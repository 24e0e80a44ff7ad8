''' <summary>
''' Holds one NGB22 record loaded in two ways. FetchByID fills the inherited Dataset from the
''' usp_NGB22_SEL stored procedure on the inherited CN connection, and it also takes XML from the
''' NGB22BO business object keyed by the user's session key. NGB22DataCollection wraps each
''' NGB22s/NGB22 element of that XML as an NGB22Data node. The collection is built on the first call
''' and the same one is returned later, so NGB22BO must be set and FetchByID must run before it is
''' used.
''' </summary>
Public Class NGB22
  Inherits BasicDischargesObject

  Private mlID As Long
  Private Const usp_NGB22_SEL As String = "usp_NGB22_SEL"

  Private moNGB22BO As Object
  Private moXML As BasicXMLDataObject
  Private moNGB22DataCol As Collection

  Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection)
    moCurrentUser = oCurrentUser
  End Sub

  Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection, ByVal lID As Long)
    moCurrentUser = oCurrentUser
    NGB22BO = CreateObject("DischargesBO.NGB22BO")
    FetchByID(lID)
  End Sub

  Public Sub FetchByID(ByVal lID As Long)
    Dim oCMD As SqlClient.SqlCommand
    Dim oDataAdapter As SqlClient.SqlDataAdapter

    ' The command runs the stored procedure on the inherited CN connection, passing the record ID
    ' as @NGB22ID.
    oCMD = New SqlClient.SqlCommand(usp_NGB22_SEL, CN)
    oCMD.CommandType = CommandType.StoredProcedure
    oCMD.Parameters.AddWithValue("@NGB22ID", lID)

    Dataset = New DataSet("NGB22")
    oDataAdapter = New SqlClient.SqlDataAdapter(oCMD)
    oDataAdapter.Fill(Dataset)
    ' This calls NGB22BO, so it fails unless a business object was assigned first, as the
    ' three-argument constructor and ClassFactory.NGB22 both do.
    moXML = New BasicXMLDataObject(NGB22BO.FetchByID(moCurrentUser.SessionKey, lID))
  End Sub

#Region "NGB22BO Property Procs"
  Public Property NGB22BO() As DischargesBO.NGB22BO
    Get
      NGB22BO = CType(moNGB22BO, DischargesBO.NGB22BO)
    End Get
    Set(ByVal Value As DischargesBO.NGB22BO)
      moNGB22BO = Value
    End Set
  End Property

  Public Function NGB22DataCollection() As Collection
    Dim oNGB22Data As NGB22Data
    Dim oNode As Xml.XmlNode

    If moNGB22DataCol Is Nothing Then
      moNGB22DataCol = New Collection

      ' The path has no prefixes, so unlike DA4836 no namespace manager is needed.
      For Each oNode In moXML.SelectNodes("NGB22s/NGB22")
        oNGB22Data = New NGB22Data(moXML, oNode)
        moNGB22DataCol.Add(oNGB22Data)
      Next
    End If

    Return moNGB22DataCol
  End Function
#End Region

  Public Class NGB22Data
    Inherits BasicXMLDataObject.BasicXMLDataNode

    Public Sub New(ByRef oParentXMLDataObject As BasicXMLDataObject, ByRef oNode As Xml.XmlNode)
      MyBase.New(oParentXMLDataObject, oNode)
    End Sub


  End Class
End Class
