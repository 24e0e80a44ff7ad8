''' <summary>
''' Streams a filled electronic form for one NGB22 record. Page_Load checks that the current user
''' holds a permitted Discharges role and that NGB22ID is in the query string. OutputNGB22 then
''' loads the record, decrypts the form template and hands it to PureEdge, which asks for field
''' values through its RequestData event. moPureEdge_RequestData answers those requests from the
''' record's first data item, using the three Cell helpers to turn state, service and reserve names
''' into cell identifiers. moNGB22 must be set before filling starts so the handler can read it.
''' </summary>
Public Class NGB22_PureEdge
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Private WithEvents moPureEdge As PureEdge
    Private moNGB22 As NGB22
    Private moClassFactory As ClassFactory

    ''' <summary>
    ''' Creates the factory lazily from the current Request, Session and Server, then returns that
    ''' same instance for the rest of the page's life.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory
        If IsNothing(moClassFactory) Then
            moClassFactory = New ClassFactory(Request, Session, Server)
        End If
        Return moClassFactory
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim oCurrentUser As User = ClassFactory.CurrentUser()
        ' HasAnyRole receives "Discharges" and a comma-separated list of two roles. A user holding
        ' none of them gets an exception that carries their login.
        If Not oCurrentUser.HasAnyRole("Discharges", "NGB22 Clerk,NGB22 Reviewer") Then
            Throw New Exception("Error - you do not have access to this page!" & vbNewLine & oCurrentUser.Login)
        End If

        ' A missing NGB22ID stops the request. A present value is converted to Long in the call
        ' below, so a non-numeric value also raises an exception.
        If Request.QueryString("NGB22ID") Is Nothing Then
            Throw New Exception("Must provide the NGB22ID parameter in the querystring!")
        End If
        OutputNGB22(Request.QueryString("NGB22ID"))

    End Sub

    Private Sub OutputNGB22(ByVal lNGB22ID As Long)
        ' Discards anything already buffered, so the response contains only the form output.
        Response.Clear()
        Dim sContentType As String = "application/vnd.xfdl"
        ' When Debug is "true" in any letter case, the current content type is kept instead of the
        ' form MIME type.
        If Not IsNothing(Request.QueryString("Debug")) Then
            If Request.QueryString("Debug").ToUpper = "TRUE" Then
                sContentType = Response.ContentType
            End If
        End If
        Response.ContentType = sContentType
        Response.BufferOutput = True
        ' Assigned to the field rather than a local, because moPureEdge_RequestData reads moNGB22
        ' while FillFormFields runs.
        moNGB22 = ClassFactory.NGB22(lNGB22ID)
        ' An empty collection means no record exists for the ID. The handler below indexes item 1,
        ' so at least one item is required.
        If moNGB22.NGB22DataCollection.Count = 0 Then
            Throw New Exception("NGB22, " & lNGB22ID & " not found!")
        End If
        Dim aTemplateBytes As Byte() = twStringCrypto.DecryptFileToByteArray(Server.MapPath(NGB22_XFDL_FILE), NGB22_FILE_ENCRYPTION_KEY)
        moPureEdge = New PureEdge(aTemplateBytes)
        ' The filled form is written in one piece. Flush sends it, and Response.End stops page
        ' processing, so none of the page's own markup follows it.
        Response.Write(moPureEdge.FillFormFields("@@"))
        Response.Flush()
        Response.End()
    End Sub


    Protected Sub moPureEdge_RequestData(ByVal sDataName As String, ByRef sData As String) Handles moPureEdge.RequestData
        ' Every requested field is answered from the first data item (index 1) of the record.
        Dim oData As NGB22.NGB22Data = moNGB22.NGB22DataCollection(1)
        With oData
            Select Case sDataName
                Case "Soldier/SSN"
                    sData = FormatSSN(.GetProperty("Soldier/SSN"))
                ' The Yes/No pair is mirrored. SGLICoverage "1" sets Yes on and No off; any other
                ' value, including empty, sets Yes off and No on.
                Case "Soldier/SGLICoverageYes"
                    If .GetProperty("Soldier/SGLICoverage") = "1" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                Case "Soldier/SGLICoverageNo"
                    If .GetProperty("Soldier/SGLICoverage") = "1" Then
                        sData = "off"
                    Else
                        sData = "on"
                    End If

                ' RequestCopy has three states. "1" gives Yes on and No off, "0" gives Yes off and
                ' No on, and any other value leaves both boxes empty.
                Case "RequestCopyYes"
                    If .GetProperty("RequestCopy") = "1" Then
                        sData = "on"
                    ElseIf .GetProperty("RequestCopy") = "0" Then
                        sData = "off"
                    Else
                        sData = ""
                    End If
                Case "RequestCopyNo"
                    If .GetProperty("RequestCopy") = "1" Then
                        sData = "off"
                    ElseIf .GetProperty("RequestCopy") = "0" Then
                        sData = "on"
                    Else
                        sData = ""
                    End If
                Case "ServiceInThe"
                    sData = ServiceInTheCell(.GetProperty("ServiceInThe"))
                Case "NationalGuardOf"
                    sData = NationalGuardOfCell(.GetProperty("NationalGuardOf"))
                Case "ReserveOfThe"
                    sData = ReserveOfCell(.GetProperty("ReserveOfThe"))
                ' Each separator is added only when the part before it is non-empty. For example,
                ' Line1 "12 Main St", City "Springfield", State "IL" and Zip "62701" give "12 Main
                ' St", a newline, then "Springfield, IL  62701". With an empty City, the second
                ' line is "IL  62701".
                Case "Soldier/Address"
                    sData = .GetProperty("Soldier/Address/Line1")
                    If sData.Length > 0 Then
                        sData = sData & vbNewLine
                    End If
                    sData = sData & .GetProperty("Soldier/Address/City")
                    If .GetProperty("Soldier/Address/City").Length > 0 Then
                        sData = sData & ", "
                    End If
                    sData = sData & .GetProperty("Soldier/Address/State")
                    If .GetProperty("Soldier/Address/State").Length > 0 Then
                        sData = sData & "  "
                    End If
                    sData = sData & .GetProperty("Soldier/Address/Zip")
                ' Joins name, pay-grade code and title, adding ", " after each non-empty name or
                ' grade. For example, "Name", "O4" and "Title" give "Name, O4, Title".
                Case "AuthorizingOfficer"
                    sData = .GetProperty("AuthorizingOfficer/Name/Full")
                    If .GetProperty("AuthorizingOfficer/Name/Full").Length > 0 Then
                        sData = sData & ", "
                    End If
                    sData = sData & .GetProperty("AuthorizingOfficer/PayGrade/@Code")
                    If .GetProperty("AuthorizingOfficer/PayGrade/@Code").Length > 0 Then
                        sData = sData & ", "
                    End If
                    sData = sData & .GetProperty("AuthorizingOfficer/Title")
                ' Any other field name is looked up directly as a property path on the data item.
                Case Else
                    sData = .GetProperty(sDataName)
            End Select
        End With 'oData
    End Sub
    ''' <summary>
    ''' Compares the state or territory name in lower case and returns the form's National Guard
    ''' cell identifier. A few alternate spellings map to the same cells: "colorado " with a
    ''' trailing space, "okalahoma" and "virgina". An unmatched name returns an empty string.
    ''' </summary>
    Private Function NationalGuardOfCell(ByVal sState As String) As String
        Select Case sState.ToLower
            Case "alabama"
                Return "CELL282"
            Case "alaska"
                Return "CELL283"
            Case "arizona"
                Return "CELL284"
            Case "arkansas"
                Return "CELL285"
            Case "california"
                Return "CELL286"
            Case "colorado", "colorado "
                Return "CELL287"
            Case "connecticut"
                Return "CELL288"
            Case "delaware"
                Return "CELL289"
            Case "district of columbia"
                Return "CELL290"
            Case "florida"
                Return "CELL291"
            Case "georgia"
                Return "CELL292"
            Case "guam"
                Return "CELL1"
            Case "hawaii"
                Return "CELL293"
            Case "idaho"
                Return "CELL294"
            Case "illinois"
                Return "CELL295"
            Case "indiana"
                Return "CELL296"
            Case "iowa"
                Return "CELL297"
            Case "kansas"
                Return "CELL298"
            Case "kentucky"
                Return "CELL299"
            Case "louisiana"
                Return "CELL300"
            Case "maine"
                Return "CELL301"
            Case "maryland"
                Return "CELL302"
            Case "massachusetts"
                Return "CELL332"
            Case "michigan"
                Return "CELL303"
            Case "minnesota"
                Return "CELL304"
            Case "mississippi"
                Return "CELL305"
            Case "missouri"
                Return "CELL306"
            Case "montana"
                Return "CELL307"
            Case "nebraska"
                Return "CELL308"
            Case "nevada"
                Return "CELL309"
            Case "new hampshire"
                Return "CELL310"
            Case "new jersey"
                Return "CELL311"
            Case "new mexico"
                Return "CELL312"
            Case "new york"
                Return "CELL313"
            Case "north carolina"
                Return "CELL314"
            Case "north dakota"
                Return "CELL315"
            Case "ohio"
                Return "CELL316"
            Case "oklahoma", "okalahoma"
                Return "CELL317"
            Case "oregon"
                Return "CELL318"
            Case "pennsylvania"
                Return "CELL319"
            Case "puerto rico"
                Return "CELL3"
            Case "rhode island"
                Return "CELL320"
            Case "south carolina"
                Return "CELL321"
            Case "south dakota"
                Return "CELL322"
            Case "tennessee"
                Return "CELL323"
            Case "texas"
                Return "CELL324"
            Case "utah"
                Return "CELL325"
            Case "vermont"
                Return "CELL326"
            Case "virgin islands"
                Return "CELL2"
            Case "virginia", "virgina"
                Return "CELL327"
            Case "washington"
                Return "CELL328"
            Case "west virginia"
                Return "CELL329"
            Case "wisconsin"
                Return "CELL330"
            Case "wyoming"
                Return "CELL331"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Maps "army" or "air", in any letter case, to its cell identifier. Any other value returns an
    ''' empty string.
    ''' </summary>
    Private Function ServiceInTheCell(ByVal sService As String) As String
        Select Case sService.ToLower
            Case "army"
                Return "CELL5"
            Case "air"
                Return "CELL4"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Maps "air force" or "army", in any letter case, to the reserve cell identifier. Anything
    ''' else returns an empty string.
    ''' </summary>
    Private Function ReserveOfCell(ByVal sReserve As String) As String
        Select Case sReserve.ToLower
            Case "air force"
                Return "CELL6"
            Case "army"
                Return "CELL7"
            Case Else
                Return ""
        End Select
    End Function

End Class
