Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

''' <summary>
''' Holds a login name and a session key, and checks application roles through the usp_User_HasRole
''' stored procedure.
''' </summary>
Public Class User
  Private moCN As SqlClient.SqlConnection
  Private msLogin As String
  ''' <summary>
  ''' True when this object opens its own connection, and false when the caller supplied one.
  ''' </summary>
  Private bCleanUpCN As Boolean = False
  Private msSessionKey As String = ""
  Private moCurrentUserBO As Object
  Private Const usp_User_HasRole As String = "usp_User_HasRole"

  ''' <summary>
  ''' Created on the first call and reused after that.
  ''' </summary>
  Private Function CurrentUserBO() As Object
    If moCurrentUserBO Is Nothing Then
      moCurrentUserBO = CreateObject("CMSWebServicesBO.CurrentUserBO")
    End If
    Return moCurrentUserBO
  End Function

  ''' <summary>
  ''' Without a supplied connection, CN opens one on demand and marks it as owned.
  ''' </summary>
  Public Sub New(ByVal sLogin As String)
    Login = sLogin
    bCleanUpCN = True
  End Sub

  Public Sub New(ByVal sLogin As String, ByRef oCN As SqlClient.SqlConnection)
    Login = sLogin
    moCN = oCN
    bCleanUpCN = False
  End Sub

  Public Sub New(ByRef oCN As SqlClient.SqlConnection)
    moCN = oCN
    bCleanUpCN = False
  End Sub

  Public Sub New()
    bCleanUpCN = True
  End Sub

#Region "BasicObject Interface"
  ''' <summary>
  ''' Creates a connection only when none was supplied, and then sets bCleanUpCN to show this object
  ''' owns it.
  ''' </summary>
  Private Function CN() As SqlClient.SqlConnection
    If moCN Is Nothing Then
      moCN = CMSWebServicesCN()
      bCleanUpCN = True
    End If

    Return moCN
  End Function
#End Region

#Region "User Property Procs"
  Public Property SessionKey() As String
    Get
      SessionKey = msSessionKey
    End Get
    Set(ByVal Value As String)
      msSessionKey = Value
    End Set
  End Property

  Public Property Login() As String
    Get
      Login = msLogin
    End Get
    Set(ByVal Value As String)
      Dim asLogin() As String

      msLogin = Value
      ' Strips a domain prefix, so "DOM\jsmith" becomes "jsmith". A backslash at index 0 is not
      ' split, and "A\B\C" keeps only "B".
      If msLogin.IndexOf("\") > 0 Then
        asLogin = msLogin.Split("\"c)
        msLogin = asLogin(1)
      End If

    End Set
  End Property

  Public Function HasRole(ByVal sApplication As String, ByVal sRole As String) As Boolean
    Dim oCMD As SqlClient.SqlCommand
    Dim oReturnParm As System.Data.SqlClient.SqlParameter

    oCMD = New SqlClient.SqlCommand(usp_User_HasRole, CN)
    oCMD.CommandType = CommandType.StoredProcedure
    oCMD.Parameters.AddWithValue("@Login", msLogin)
    oCMD.Parameters.AddWithValue("@Application", sApplication)
    oCMD.Parameters.AddWithValue("@Role", sRole)

    oReturnParm = oCMD.CreateParameter
    With oReturnParm
      .DbType = DbType.Int32
      .ParameterName = "@HasRole"
      .Direction = ParameterDirection.Output
    End With
    oCMD.Parameters.Add(oReturnParm)

    oCMD.ExecuteNonQuery()
    If oCMD.Parameters("@HasRole").Value > 0 Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Checks each trimmed role in turn, with one stored-procedure call per role, and stops at the
  ''' first match. For "Clerk, Admin" it checks "Clerk" and then "Admin". An empty list still makes
  ''' one call, with an empty role.
  ''' </summary>
  Public Function HasAnyRole(ByVal sApplication As String, ByVal sCommaSeperatedRoleList As String) As Boolean
    Dim lCount As Long
    Dim asRoles() As String

    asRoles = sCommaSeperatedRoleList.Split(","c)
    For lCount = 0 To asRoles.Length - 1
      If HasRole(sApplication, asRoles(lCount).Trim) Then
        Return True
      End If
    Next
    Return False
  End Function
#End Region

End Class
