Imports System.Data.SqlClient

Public Class BasicDischargesObject
    Inherits BasicObject

    ' Integrates managers for the object and subproperties
    Public Sub New()
        ' This binds to the discharges database through modDischargesGlobals, not the
        ' CMSWebServices connection string.
        MyBase.New(modDischargesGlobals.DischargesCNString)
    End Sub

    ' overload to set object CN
    Public Sub New(ByRef oCN As SqlClient.SqlConnection)
        MyBase.New(oCN)
    End Sub

    ' overload sets current user and CN
    Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection)
        MyBase.New(oCurrentUser, oCN)
    End Sub

End Class
