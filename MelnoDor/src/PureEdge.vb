''' <summary>
''' Handles PureEdge fill-in forms
''' </summary>
Public Class PureEdge

	Dim _FormData As String

	''' <summary>
	''' Raised when a form field value is requested.
	''' </summary>
	''' <param name="sDataName">
	''' Supplied by the form field being evaluated. It may contain a field name or special commands.
	''' </param>
	''' <param name="sData">
	''' The value of the field. This is the value which needs to be set.
	''' </param>
	Public Event RequestData(ByVal sDataName As String, ByRef sData As String)

	''' <summary>
	''' Initializes a new PureEdge object with the specified file
	''' </summary>
	''' <param name="sFormFileName">The file name of a PureEdge XML form</param>
	Public Sub New(ByVal sFormFileName As String)
		' Make sure the file exists
		If Not Microsoft.VisualBasic.FileIO.FileSystem.FileExists(sFormFileName) Then
			Throw New Exception("Form not found: " & sFormFileName)
		End If

		' Load the file
		Dim oSR As System.IO.StreamReader = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileReader(sFormFileName)

		' Read it into the _FormData field
		_FormData = oSR.ReadToEnd
		oSR.Close()
	End Sub

	''' <summary>
	''' Initializes a new PureEdge object with the specified byte array
	''' </summary>
	''' <param name="oByteArray">A byte array of a PureEdge XML form</param>
	Public Sub New(ByVal oByteArray() As Byte)
		' Get all the form data from the byte array to the _FormData field
		Dim oEncoding As New System.Text.UTF8Encoding
		_FormData = oEncoding.GetString(oByteArray)
	End Sub

	''' <summary>
	''' Replace the fill-in fields' values with the respective data.
	''' </summary>
	''' <param name="sValueDelimiters">Defaults to "@@". The function will go through all instances of two of these strings and replace their contents with the appropriate field value.</param>
	''' <returns>Filled in form as a string.</returns>
	Public Function FillFormFields(Optional ByVal sValueDelimiters As String = "@@") As String
		' Set up start, end, length, and return value variables
		Dim iStart As Integer = _FormData.IndexOf(sValueDelimiters)
		Dim iEnd, iLength As Integer
		Dim sDataName, sReturn As String
		Dim sData As String = ""
		sReturn = _FormData

		' Loop through the string
		While iStart > 0
			' Fill start and end based on the value delimiter length
			iStart += sValueDelimiters.Length
			iEnd = _FormData.IndexOf(sValueDelimiters, iStart) - 1
			If iEnd < 0 Then Exit While


			' Get the data name
			iLength = iEnd - iStart + 1
			sDataName = _FormData.Substring(iStart, iLength)

			' Raise the RequestData event
			RaiseEvent RequestData(sDataName, sData)

			' Make special characters readable
			sData = ReplaceSpecialCharacters(sData)

			' Put the data back into the string
			sReturn = sReturn.Replace(sValueDelimiters & sDataName & sValueDelimiters, sData)

			' Find the next instance of the value delimiter
			iStart = _FormData.IndexOf(sValueDelimiters, iEnd + sValueDelimiters.Length)
		End While

		Return sReturn
	End Function

	''' <summary>
	''' Changes special characters into their equivalent names with preceding ampersands, as XML requires
	''' </summary>
	''' <param name="sData">The string to evaluate</param>
	''' <returns>The evaluated string</returns>
	Private Function ReplaceSpecialCharacters(ByVal sData As String) As String
		Return sData.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
	End Function

End Class
