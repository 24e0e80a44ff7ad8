''' <summary>
''' Holds one DA4836 record, fetched as XML through a DischargesBO.DA4836BO business object using
''' the current user's session key. A business object must be assigned before FetchByID runs, and
''' the three-argument constructor does this itself. FetchByID loads the XML and builds its
''' namespace manager. DA4836DataCollection then wraps each rs:data/z:row element as a DA4836Data
''' node, builds the collection on the first call and returns that same collection on later calls.
''' </summary>
Public Class DA4836
	Inherits BasicDischargesObject
	Private mlID As Long
	Private Const usp_DA4836_SEL As String = "usp_DA4836_SEL"

	Private moDA4836BO As Object
	Private moXML As BasicXMLDataObject
	Private moDA4836DataCol As Collection

	Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection)
		moCurrentUser = oCurrentUser
	End Sub

	Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection, ByVal lID As Long)
		moCurrentUser = oCurrentUser
		DA4836BO = CreateObject("DischargesBO.DA4836BO")
		FetchByID(lID)
	End Sub

	Public Sub FetchByID(ByVal lID As Long)
		moXML = New BasicXMLDataObject(DA4836BO.DA4836Fetch(moCurrentUser.SessionKey, lID))
		moXML.CreateXMLDatasetNamespaceManager()
	End Sub

#Region "DA4836BO Property Procs"
	Public Property DA4836BO() As DischargesBO.DA4836BO
		Get
			DA4836BO = CType(moDA4836BO, DischargesBO.DA4836BO)
		End Get
		Set(ByVal Value As DischargesBO.DA4836BO)
			moDA4836BO = Value
		End Set
	End Property

	Public Function DA4836DataCollection() As Collection
		Dim oDA4836Data As DA4836Data
		Dim oNode As Xml.XmlNode

		If moDA4836DataCol Is Nothing Then
			moDA4836DataCol = New Collection

			' The rs and z prefixes resolve only through the namespace manager created in
			' FetchByID, so FetchByID must run before this method.
			For Each oNode In moXML.SelectNodes("xml/rs:data/z:row", moXML.NamespaceManager)
				oDA4836Data = New DA4836Data(moXML, oNode)
				moDA4836DataCol.Add(oDA4836Data)
			Next
		End If

		Return moDA4836DataCol
	End Function
#End Region

	Public Class DA4836Data
		Inherits BasicXMLDataObject.BasicXMLDataNode

		Public Sub New(ByRef oParentXMLDataObject As BasicXMLDataObject, ByRef oNode As Xml.XmlNode)
			MyBase.New(oParentXMLDataObject, oNode)
		End Sub


	End Class
End Class
