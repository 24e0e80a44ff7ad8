Imports Microsoft.VisualBasic
Imports DischargesBO

''' <summary>
''' Hands out discharge-form objects that all share this factory's one lazily built User and its
''' cached connections, so every object made by one factory uses the same session key and database
''' connection.
''' </summary>
Public Class ClassFactory
  Private moRequest As System.Web.HttpRequest
  Private moSession As System.Web.SessionState.HttpSessionState
  Private moServer As System.Web.HttpServerUtility
  Private moCMSWebServicesCN As SqlClient.SqlConnection
  Private moDischargesCN As SqlClient.SqlConnection
  Private moCurrentUser As User

  ''' <summary>
  ''' Keeps the request, session and server so that CurrentUser can later read LOGON_USER, the
  ''' SessionKey session item and the SessionKey query string.
  ''' </summary>
  Public Sub New(ByRef oRequest As System.Web.HttpRequest, ByRef oSession As System.Web.SessionState.HttpSessionState, ByRef oServer As System.Web.HttpServerUtility)
    moRequest = oRequest
    moSession = oSession
    moServer = oServer
  End Sub

  ''' <summary>
  ''' The connection is created on the first call and the same object is returned after that.
  ''' </summary>
  Public Function CMSWebServicesConnection() As SqlClient.SqlConnection
    If moCMSWebServicesCN Is Nothing Then
      moCMSWebServicesCN = CMSWebServicesCN()
    End If
    Return moCMSWebServicesCN
  End Function

  ''' <summary>
  ''' DischargesCN returns a newly opened connection, so this cache means each factory opens at most
  ''' one Discharges connection.
  ''' </summary>
  Public Function DischargesConnection() As SqlClient.SqlConnection
    If moDischargesCN Is Nothing Then
      moDischargesCN = DischargesCN()
    End If
    Return moDischargesCN
  End Function

  ''' <summary>
  ''' The User is built only once, but its session key is worked out again on every call, and each
  ''' factory method below calls this. The session value is applied first and the query string value
  ''' second, so a non-blank query string key wins. A key that the business object rejects is
  ''' replaced by a fresh integrated Windows login.
  ''' </summary>
  Public Function CurrentUser() As User
    Dim oCurrentUserBO As UserServicesBO.CurrentUserBO
    Dim sException As String

    ' A new business object is created on every call, even when the User is already cached.
    oCurrentUserBO = CreateObject("UserServicesBO.CurrentUserBO")

    If moCurrentUser Is Nothing Then
      moCurrentUser = New User(moRequest.ServerVariables("LOGON_USER"), CMSWebServicesConnection())
    End If

    'Must use this form.  Frequently SessionKey = nothing
    If Not IsNothing(moSession.Item("SessionKey")) AndAlso moSession.Item("SessionKey").Trim.Length > 0 Then
      moCurrentUser.SessionKey = moSession.Item("SessionKey").Trim
    End If

    If Not IsNothing(moRequest.QueryString.Item("SessionKey")) AndAlso moRequest.QueryString.Item("SessionKey").Trim.Length > 0 Then
      moCurrentUser.SessionKey = moRequest.QueryString.Item("SessionKey").Trim
    End If


    If Not oCurrentUserBO.IsSessionValid(moCurrentUser.SessionKey) Then
      moCurrentUser.SessionKey = oCurrentUserBO.LoginIntegratedWindowsWithName(moCurrentUser.Login)
    End If

    ' An empty key means both the supplied keys and the login failed. The message holds the login,
    ' the NT user or the error from asking for it, and only the length of the connection string.
    If moCurrentUser.SessionKey.Length = 0 Then
      sException = "User, " & moCurrentUser.Login & " ["

      Try
        sException = sException & oCurrentUserBO.GetNTUser & "] "
      Catch ex As Exception
        sException = sException & "Error calling GetNTUser: " & Err.Description & "]"
      End Try

      sException = sException & "SessionKey not created!  SQL Connection Length: " & CMSWebServicesCNString.Length
      Throw New Exception(sException)
    End If

    Return moCurrentUser
  End Function

  ''' <summary>
  ''' The overload with an ID passes it to the DD214 constructor. In both overloads the business
  ''' object is attached only after the constructor returns.
  ''' </summary>
  Public Function DD214() As DD214
    Dim oDD214 As DD214

    oDD214 = New DD214(CurrentUser(), DischargesConnection())
    oDD214.DD214BO = CreateObject("DischargesBO.DD214BO")
    Return oDD214
  End Function

  Public Function DD214(ByVal lID As Long) As DD214
    Dim oDD214 As DD214

    oDD214 = New DD214(CurrentUser(), DischargesConnection(), lID)
    oDD214.DD214BO = CreateObject("DischargesBO.DD214BO")
    Return oDD214
  End Function

  ''' <summary>
  ''' Unlike the other forms, no business object is attached here.
  ''' </summary>
  Public Function DD215(ByVal lDD215ID As Long) As DD215
    Return New DD215(CurrentUser(), DischargesConnection(), lDD215ID)
  End Function

  Public Function DD215() As DD215
    Return New DD215(CurrentUser(), DischargesConnection())
  End Function

  Public Function Document() As Document
    Return New Document(CurrentUser(), DischargesConnection())
  End Function

  Public Function NGB22() As NGB22
    Dim oNGB22 As NGB22

    oNGB22 = New NGB22(CurrentUser(), DischargesConnection())
    oNGB22.NGB22BO = CreateObject("DischargesBO.NGB22BO")
    Return oNGB22
  End Function

  ''' <summary>
  ''' The two-argument constructor is used, and the business object is set before FetchByID because
  ''' NGB22.FetchByID calls NGB22BO.FetchByID.
  ''' </summary>
  Public Function NGB22(ByVal lNGB22ID As Long) As NGB22
    Dim oNGB22 As NGB22

    oNGB22 = New NGB22(CurrentUser(), DischargesConnection())
    With oNGB22
      .NGB22BO = CreateObject("DischargesBO.NGB22BO")
      .FetchByID(lNGB22ID)
    End With
    Return oNGB22
  End Function

  ''' <summary>
  ''' The order is the same as for NGB22: DA4836.FetchByID calls DA4836BO.DA4836Fetch, so the
  ''' business object must be assigned first.
  ''' </summary>
  Public Function DA4836(ByVal lDA4836ID As Long) As DA4836
    Dim oDA4836 As DA4836

    oDA4836 = New DA4836(CurrentUser(), DischargesConnection())
    With oDA4836
      .DA4836BO = CreateObject("DischargesBO.DA4836BO")
      .FetchByID(lDA4836ID)
    End With
    Return oDA4836
  End Function
End Class
