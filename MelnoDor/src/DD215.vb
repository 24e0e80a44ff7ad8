''' <summary>
''' Loads one or several DD215 records as XML from a lazily created DD214BO business object, after
''' checking that the current user holds a DD214 Clerk or DD214 Reviewer role in Discharges. Fetch
''' or FetchIDList must run before DD215DataCollection, which wraps each DD215 element of the loaded
''' XML in a DD215Data object. Each DD215Data exposes its correction entries as DD215CorrectionsData
''' objects in the same way. Every wrapper shares the parent XML object, and both collections are
''' built on first request and cached.
''' </summary>
Public Class DD215
    Inherits BasicDischargesObject

    Private moDD214BO As DischargesBO.DD214BO
    Private moXML As BasicXMLDataObject
    Private moCurrentDD215Node As Xml.XmlNode
    Private moDD215DataCol As Collection

    ''' <summary>
    ''' The business object is created on first use through late-bound CreateObject, and that same
    ''' instance is reused for every later fetch.
    ''' </summary>
    Private Function DD214BO() As DischargesBO.DD214BO
        If moDD214BO Is Nothing Then
            moDD214BO = CreateObject("DischargesBO.DD214BO")
        End If

        DD214BO = moDD214BO
    End Function

    Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection)
        MyBase.New(oCurrentUser, oCN)
        moCurrentUser = oCurrentUser
    End Sub

    Public Sub New(ByRef oCurrentUser As User, ByRef oCN As SqlClient.SqlConnection, lDD215ID As Long)
        MyBase.New(oCurrentUser, oCN)

        Fetch(lDD215ID)
    End Sub

    Public Sub Fetch(lDD215ID As Long)
        ' A user without either listed Discharges role gets an exception naming their login, and
        ' the business object is not called.
        If Not CurrentUser.HasAnyRole("Discharges", "DD214 Clerk,DD214 Reviewer") Then
            Throw New Exception("User, " & CurrentUser.Login & " does not have rights to view this DD215!  " &
                                                "Must have the Discharges DD214 Clerk, DD214 Reviewer, or Administrator role.")
        End If

        ' The returned XML replaces any previously loaded document.
        moXML = New BasicXMLDataObject(DD214BO.DD215FetchByID(moCurrentUser.SessionKey, lDD215ID))
    End Sub

    Public Sub FetchIDList(sIDList As String)
        If Not CurrentUser.HasAnyRole("Discharges", "DD214 Clerk,DD214 Reviewer") Then
            Throw New Exception("User, " & CurrentUser.Login & " does not have rights to view this DD215!  " &
                                                "Must have the Discharges DD214 Clerk, DD214 Reviewer, or Administrator role.")
        End If

        moXML = New BasicXMLDataObject(DD214BO.DD215FetchMultipleByID(CurrentUser.SessionKey, sIDList))
    End Sub

    Public Function DD215DataCollection() As Collection
        Dim oDD215Data As DD215Data
        Dim oNode As Xml.XmlNode

        ' The collection is built only on the first call, from whatever XML is loaded at that
        ' moment, so later calls return the same collection even if Fetch runs again in between.
        If moDD215DataCol Is Nothing Then
            moDD215DataCol = New Collection

            ' Each DD215 element under the DD215s root becomes one DD215Data, and items are added
            ' in document order.
            For Each oNode In moXML.SelectNodes("DD215s/DD215")
                oDD215Data = New DD215Data(moXML, oNode)

                moDD215DataCol.Add(oDD215Data)
            Next
        End If

        DD215DataCollection = moDD215DataCol
    End Function


    Public Class DD215Data
        Inherits BasicXMLDataObject.BasicXMLDataNode

        Private moCorrections As Collection

        Public Sub New(ByRef oParentXMLDataObject As BasicXMLDataObject, ByRef oNode As Xml.XmlNode)
            MyBase.New(oParentXMLDataObject, oNode)
        End Sub

        Public Function Corrections() As Collection
            Dim oCorrection As DD215CorrectionsData
            Dim oNode As Xml.XmlNode

            ' Corrections are built once per node from the Correction children of its Corrections
            ' element, and a node with none yields an empty collection.
            If moCorrections Is Nothing Then
                moCorrections = New Collection

                For Each oNode In moNode.SelectNodes("Corrections/Correction")
                    oCorrection = New DD215CorrectionsData(moParentXMLDataObject, oNode)

                    moCorrections.Add(oCorrection)
                Next
            End If

            Corrections = moCorrections
        End Function
    End Class

    Public Class DD215CorrectionsData
        Inherits BasicXMLDataObject.BasicXMLDataNode

        Public Sub New(ByRef oParentXMLDataObject As BasicXMLDataObject, ByRef oNode As Xml.XmlNode)
            MyBase.New(oParentXMLDataObject, oNode)
        End Sub
    End Class
End Class
