''' <summary>
''' Loads a DD214 record into the inherited Dataset by running the usp_DD214_SEL stored procedure on
''' the inherited connection, either on demand or from the ID constructor, and returns XML for
''' several records through a DD214BO business object that the caller assigns.
''' </summary>
Public Class DD214
	Inherits BasicDischargesObject

	Private mlID As Long

	Const usp_DD214_SEL As String = "usp_DD214_SEL"

	Private moDD214BO

	Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection)
		moCurrentUser = oCurrentUser
	End Sub

	Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection, lID As Long)
		moCurrentUser = oCurrentUser

		FetchByID(lID)
	End Sub

	Public Sub FetchByID(lID As Long)
		Dim oCMD As New SqlClient.SqlCommand(usp_DD214_SEL, CN)
		oCMD.CommandType = CommandType.StoredProcedure
		oCMD.Parameters.AddWithValue("@DD214ID", lID)

		Dataset = New DataSet("DD214")
		Dim oDA As New SqlClient.SqlDataAdapter(oCMD)
		oDA.Fill(Dataset)
	End Sub

	Public Property DD214BO As DischargesBO.DD214BO
		Get
			Return moDD214BO
		End Get
		Set(value As DischargesBO.DD214BO)
			moDD214BO = value
		End Set
	End Property

	Public Function XMLByIDList(sIDList As String) As String
		' DD214BO must be assigned before this call; the ID list goes to the business object
		' unchanged, together with the user's session key.
		Return DD214BO.FetchMultipleByID(moCurrentUser.SessionKey, sIDList)
	End Function

End Class
