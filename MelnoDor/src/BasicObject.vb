Public Class BasicObject

	Public Sub New()
		' Set the CleanCN flag so CN will get disposed of when the object is disposed.
		mbCleanCN = True
	End Sub

	Public Sub New(ByVal sCNString As String)
		' When instantiating a new CN object, set the CleanCN flag to true so CN will get disposed of
		' when the object is disposed
		CNString = sCNString
		mbCleanCN = True
	End Sub

	Public Sub New(ByRef oCN As SqlClient.SqlConnection)
		' Set the CN object.
		moCN = oCN
		mbCleanCN = True
	End Sub

	Public Sub New(ByRef oCurrentUser as User, ByRef oCN As SqlClient.SqlConnection)
		' Set the CN object.
		moCN = oCN
		mbCleanCN = True

		moCurrentUser = oCurrentUser
	End Sub

	Protected moCN As SqlClient.SqlConnection
	Public Property CN() As SqlClient.SqlConnection
		Get
			' If a CN object has not been set or instantiated, create it, specifying the connection string.  Then set
			' the CleanCN flag to true so CN will get disposed of when the object is disposed.
			If moCN Is Nothing Then
				moCN = New SqlClient.SqlConnection(CNString)
				moCN.Open()

				mbCleanCN = True
			End If

			Return moCN
		End Get
		Set(ByVal value As SqlClient.SqlConnection)
			moCN = value

			' Since a CN object is being passed in from somewhere else, set the CleanCN flag to false so we don't 
			' mess with it.
			mbCleanCN = False
		End Set
	End Property

	Protected mbCleanCN As Boolean = False

	Protected msCNString As String = ""
	Public Property CNString() As String
		Get
			Return msCNString
		End Get
		Set(ByVal value As String)
			msCNString = value
		End Set
	End Property

	Protected moDataset As DataSet
	Public Property Dataset() As DataSet
		Get
			Return moDataset
		End Get
		Set(ByVal value As DataSet)
			moDataset = value
		End Set
	End Property

	Protected mlCurrentRowIndex As Long = 0
	Protected moCurrentUser As User
	Public Property CurrentUser As User
		Get
			Return moCurrentUser
		End Get
		Set(value As User)
			moCurrentUser = value
		End Set
	End Property

End Class
