Option Strict On

Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports UserServicesBO

''' <summary>
''' Holds the role names, form file names and keys for the Discharges application, plus the helpers
''' that build its connection and format display text.
''' </summary>
Public Module modDischargesGlobals
  ''' <summary>
  ''' Used as the application key when reading the connection string from the registry.
  ''' </summary>
  Public Const APP_DISCHARGES = "Discharges"
  Public Const ROLE_DISCHARGES_DD214_CLERK = "DD214 Clerk"
  Public Const ROLE_DISCHARGES_DD214_REVIEWER = "DD214 Reviewer"
  Public Const ROLE_DISCHARGES_NGB22_CLERK = "NGB22 Clerk"
  Public Const ROLE_DISCHARGES_NGB22_REVIEWER = "NGB22 Reviewer"
  Public Const ROLE_DISCHARGES_STATE_CLERK = "State Clerk"
  Public Const ROLE_DISCHARGES_UNIT_CLERK = "Unit Clerk"
  Public Const ROLE_DISCHARGES_ADMINISTRATOR = "Admin"

  Public Const DD214_PDF_FILE = "dd0214_Encrypted.pdf"
  Public Const DD214_PDF_FILE_NO_ESIGNATURE = "DD214_NoSignature_Encrypted.pdf"
  Public Const DD214_CONTINUATION_PDF_FILE = "dd0214c_Encrypted.pdf"
  Public Const DD214_CONTINUATION_PDF_FILE_NO_ESIGNATURE = "dd0214c_NoSignature_Encrypted.pdf"
  Public Const DD215_PDF_FILE = "dd0215_Encrypted.pdf"
  Public Const PDF_MAX_LEN As Long = 5000000
  Public Const DD214_ADOBE_PASSWORD = "<ADOBE_PASSWORD>"
  Public Const NGB22_ADOBE_PASSWORD = DD214_ADOBE_PASSWORD
  Public Const DD214_FILE_ENCRYPTION_KEY = "Dd214Tpl"
  Public Const NGB22_FILE_ENCRYPTION_KEY = "Ngb22Xfd"

  Public Const NGB22_XFDL_FILE = "NGB22_Encrypted.xfdl"
  Public Const NGB22_PDF_FILE = "NGB22_With_Digital_Signature_Encrypted.pdf"
  Public Const NGB22_PDF_FILE_ENCRYPTION_KEY = "Ngb22Pdf"

  ''' <summary>
  ''' Shared across all callers of the module. An empty value means the string has not been loaded
  ''' yet.
  ''' </summary>
  Private gsDischargesCNString As String = ""

  ''' <summary>
  ''' The registry value is decrypted and converted once, then served from the cache. On a blank
  ''' result the cache stays empty and the method throws, so the next call reads the registry again.
  ''' </summary>
  Public Function DischargesCNString() As String
    Dim sTempCNString As String
    If gsDischargesCNString.Length = 0 Then

      sTempCNString = DecryptString(GetApplicationRegistryKey(APP_DISCHARGES, "CNString"))

      If Len(Trim(sTempCNString)) = 0 Then
        gsDischargesCNString = ""
        Throw New System.Exception("Discharges CNString is blank or registry read failed!")
      Else
        gsDischargesCNString = ConvertToSQLConnectionString(sTempCNString)
      End If

    End If

    Return gsDischargesCNString
  End Function

  ''' <summary>
  ''' Each call returns a new, already opened connection, and the caller is responsible for it.
  ''' ClassFactory caches one per factory.
  ''' </summary>
  Public Function DischargesCN() As SqlClient.SqlConnection
    Dim oCN As SqlClient.SqlConnection

    oCN = New SqlClient.SqlConnection(DischargesCNString)
    oCN.Open()
    Return oCN
  End Function

  ''' <summary>
  ''' A trimmed 9-character value is split 3-2-4, so "123456789" becomes "123-45-6789". Any other
  ''' length, such as "123-45-6789", comes back trimmed but otherwise unchanged.
  ''' </summary>
  Public Function FormatSSN(ByVal sSSN As String) As String
    sSSN = sSSN.Trim
    If sSSN.Length = 9 Then
      FormatSSN = sSSN.Substring(0, 3)
      FormatSSN &= "-" & sSSN.Substring(3, 2)
      FormatSSN &= "-" & sSSN.Substring(5, 4)
    Else
      FormatSSN = sSSN
    End If
  End Function

  ''' <summary>
  ''' Joins the trimmed parts with ", " and a space before the zip, so ("1 Main St", "Springfield",
  ''' "IL", "627011234") gives "1 Main St, Springfield, IL 62701-1234".
  ''' </summary>
  Public Function FormatAddress(ByVal StreetAddress As String, ByVal City As String, ByVal State As String, ByVal Zip As String) As String
    Dim s As String

    s = StreetAddress.Trim
    If s.Length > 0 Then s &= ", "

    s &= City.Trim
    If City.Trim.Length > 0 Then s &= ", "

    s &= State.Trim
    If State.Trim.Length > 0 Then s &= " "

    ' A zip longer than 5 characters gets a dash after the fifth, followed by at most four more
    ' characters, so "6270112" becomes "62701-12".
    If Zip.Trim.Length > 5 Then
      s &= Zip.Trim.Substring(0, 5) & "-" & Zip.Trim.Substring(5, Math.Min(4, Zip.Trim.Length - 5))
    Else
      s &= Zip.Trim
    End If

    ' Removes separators left by blank trailing parts, so ("1 Main St", "", "", "") gives "1 Main
    ' St" rather than "1 Main St, ".
    Return s.Trim(" "c, ","c)
  End Function
End Module
