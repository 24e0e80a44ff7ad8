''' <summary>
''' Stores, reads and deletes binary documents through stored procedures on the inherited
''' connection. Fetch fills the inherited Dataset, Insert returns the new document's ID, and both
''' Insert and Delete pass the current user's login. The constructor that takes only a connection
''' passes no user, so Insert and Delete depend on a user being available through the base class.
''' </summary>
Public Class Document
	Inherits BasicDischargesObject

	Private Const usp_Documents_SEL As String = "usp_Documents_SEL"
	Private Const usp_Documents_Data_SEL As String = "usp_Documents_Data_SEL"
	Private Const usp_Documents_INS As String = "usp_Documents_INS"
	Private Const usp_Documents_DEL As String = "usp_Documents_DEL"

	Public Sub New(ByRef oCurrentUser As User, ByRef oConnection As SqlClient.SqlConnection)
		MyBase.New(oCurrentUser, oConnection)

	End Sub

	Public Sub New(ByRef oConnection As SqlClient.SqlConnection)
		MyBase.New(oConnection)
	End Sub

	Public Sub Fetch(lDocumentID As Long)
		Dim oCMD As New SqlClient.SqlCommand()
		Dim oDA As SqlClient.SqlDataAdapter

		oCMD.CommandText = usp_Documents_Data_SEL
		oCMD.CommandType = CommandType.StoredProcedure
		oCMD.Connection = CN
		oCMD.Parameters.AddWithValue("@DocumentID", lDocumentID)

		' Each fetch replaces the inherited Dataset with a new one named Documents, filled with
		' the result sets of the data procedure.
		Dataset = New DataSet("Documents")
		oDA = New SqlClient.SqlDataAdapter(oCMD)
		oDA.Fill(Dataset)

	End Sub

	Public Function Insert(ByRef bDocumentData() As Byte, _
		 Optional ByVal lAttachedDocumentID As Integer = nothing, _
		 Optional ByVal sAttachedDocumentType As String = "", _
		 Optional ByVal sName As String = "", _
		 Optional ByVal sDocumentType As String = "", _
		 Optional ByVal sNotes As String = "") As Long

		Dim oCMD As New SqlClient.SqlCommand()

		oCMD.CommandText = usp_Documents_INS
		oCMD.CommandType = CommandType.StoredProcedure
		oCMD.Connection = CN
		' The new document's ID comes back through this InputOutput Int parameter once the
		' procedure has run, and it is returned widened to Long.
		oCMD.Parameters.Add("@DocumentID",SqlDbType.Int)
		oCMD.Parameters("@DocumentID").Direction=ParameterDirection.InputOutput

		' Optional arguments are sent only when they are given. Nothing for an Integer is 0, so an
		' unattached document leaves out @AttachedToDocumentID and the procedure's own default
		' applies. Empty strings likewise leave out their parameters.
		if lAttachedDocumentID > 0 then oCMD.Parameters.AddWithValue("@AttachedToDocumentID", lAttachedDocumentID)
		if sAttachedDocumentType.Length > 0 then oCMD.Parameters.AddWithValue("@AttachedToDocumentType", sAttachedDocumentType)
		if sName.Length > 0 then oCMD.Parameters.AddWithValue("@Name", sName)
		if sDocumentType.Length > 0 then oCMD.Parameters.AddWithValue("@DocumentType", sDocumentType)
		if sNotes.Length > 0 then oCMD.Parameters.AddWithValue("@Notes", sNotes)

		oCMD.Parameters.AddWithValue("@DocumentData", bDocumentData)
		oCMD.Parameters.AddWithValue("@Login", CurrentUser.Login)

		oCMD.ExecuteNonQuery()
		Insert = oCMD.Parameters("@DocumentID").Value

	End Function

	Public Sub Delete(lDocumentID As Long)
		Dim oCMD As New SqlClient.SqlCommand()

		oCMD.CommandText = usp_Documents_DEL
		oCMD.CommandType = CommandType.StoredProcedure
		oCMD.Connection = CN
		oCMD.Parameters.AddWithValue("@DocumentID", lDocumentID)
		oCMD.Parameters.AddWithValue("@Login", CurrentUser.Login)

		oCMD.ExecuteNonQuery()
	End Sub

End Class
