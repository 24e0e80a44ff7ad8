''' <summary>
''' Serves a DA4836 form as an XFDL document filled with one record's data. Page_Load requires the
''' current user to hold one of the listed roles under Discharges and a DA4836ID in the query
''' string. OutputDA4836 then loads the record, opens the XFDL template and writes the filled result
''' to the response. The PureEdge object raises RequestData with a field name, and
''' moPureEdge_RequestData sets the value from the record. For that reason moDA4836 is assigned
''' before the PureEdge object is created.
''' </summary>
Public Class DA4836_PureEdge
    Inherits System.Web.UI.Page

    Private moClassFactory As ClassFactory
    Private WithEvents moPureEdge As PureEdge

    Private Const FILE_DA4836_XFDL As String = "DA4836.xfdl"
    Private moDA4836 As DA4836

    ''' <summary>
    ''' Lazily creates one ClassFactory per page instance from the current request, session and
    ''' server objects, and reuses it for both the user check and the record lookup.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory
        If moClassFactory Is Nothing Then
            moClassFactory = New ClassFactory(Request, Session, Server)
        End If
        Return moClassFactory
    End Function


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oUser As User = ClassFactory().CurrentUser
        ' Comma-separated role list passed as one string to HasAnyRole for the Discharges area;
        ' access is granted when HasAnyRole reports a match.
        Dim sAuthorizedRoles As String = "NGB22 Clerk,NGB22 Reviewer,Admin,DD214 Clerk,DD214 Reviewer,State Clerk,Unit Clerk"

        If Not oUser.HasAnyRole("Discharges", sAuthorizedRoles) Then
            ' A denied user gets an exception carrying their login, not a redirect.
            Throw New Exception("Error - you do not have access to this page!" & vbNewLine & oUser.Login)
        End If

        If Request.QueryString("DA4836ID") Is Nothing Then
            Throw New Exception("Must provide the DA4836ID parameter in the querystring!")
        End If

        ' The query string value is a String while OutputDA4836 takes a Long, so it is converted
        ' implicitly; a non-numeric value throws a cast exception here, before anything is
        ' written.
        OutputDA4836(Request.QueryString("DA4836ID"))
    End Sub

    Private Sub OutputDA4836(ByVal lDA4836ID As Long)
        ' Clears anything already buffered, so the XFDL document is the only body content.
        Response.Clear()
        Dim sContentType As String = "application/vnd.xfdl"
        ' Debug=true, in any letter case, keeps the response's existing content type instead of
        ' labelling the output application/vnd.xfdl.
        If Not IsNothing(Request.QueryString("Debug")) AndAlso Request.QueryString("Debug").ToUpper = "TRUE" Then
            sContentType = Response.ContentType
        End If
        Response.ContentType = sContentType
        Response.BufferOutput = True

        moDA4836 = ClassFactory().DA4836(lDA4836ID)

        ' An empty data collection is treated as a missing record.
        If moDA4836.DA4836DataCollection.Count = 0 Then
            Throw New Exception("DA4836, " & lDA4836ID & " not found!")
        Else

            ' The template name is resolved against the current request's directory, so
            ' DA4836.xfdl is expected beside this page.
            moPureEdge = New PureEdge(Server.MapPath(FILE_DA4836_XFDL))
            Response.Write(moPureEdge.FillFormFields("@@"))

            ' Response.End stops the page after the flush by raising a ThreadAbortException, so
            ' the markup from the page's control tree is never appended to the XFDL output.
            Response.Flush()
            Response.End()

        End If
    End Sub

    Protected Sub moPureEdge_RequestData(ByVal sDataName As String, ByRef sData As String) Handles moPureEdge.RequestData
        ' Every field is answered from the collection item at index 1, and each property is read
        ' by its name prefixed with @.
        With CType(moDA4836.DA4836DataCollection(1), DA4836.DA4836Data)
            Select Case sDataName
                Case "Date", "DDForm4Date"
                    sData = FormatXMLDate(.GetProperty("@" & sDataName))
                Case "DDForm4BasicPayEntryDate", "SignatureDate"
                    sData = FormatXMLDate(.GetProperty("@" & sDataName))
                ' ETS is first cut to its date part, then re-parsed and written as yyyyMMdd; text
                ' that IsDate rejects, including an empty value, becomes an empty string.
                Case "DDForm4ETS"
                    sData = FormatXMLDate(.GetProperty("@" & sDataName))
                    If IsDate(sData) Then
                        sData = Format(CType(sData, Date), "yyyyMMdd")
                    Else
                        sData = ""
                    End If
                Case "OathMonth", "OathCurrentAgreementMonth", "CertifyingOfficerMonth"
                    ' And evaluates both sides, so IsNumeric runs even on empty text; a value such
                    ' as 3 becomes March through MonthName with full month names.
                    If .GetProperty("@" & sDataName).Length > 0 And IsNumeric(.GetProperty("@" & sDataName)) Then
                        sData = MonthName(CInt(.GetProperty("@" & sDataName)), False)
                    Else
                        sData = ""
                    End If
                ' MemberOf_1 to MemberOf_5 form a checkbox group: each is on only when MemberOfID
                ' equals its own digit as a string, so at most one is on, and an ID outside 1 to 5
                ' or written as 01 leaves all off.
                Case "MemberOf_1"
                    If .GetProperty("@MemberOfID") = "1" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                Case "MemberOf_2"
                    If .GetProperty("@MemberOfID") = "2" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                Case "MemberOf_3"
                    If .GetProperty("@MemberOfID") = "3" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                Case "MemberOf_4"
                    If .GetProperty("@MemberOfID") = "4" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                Case "MemberOf_5"
                    If .GetProperty("@MemberOfID") = "5" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                ' The ExtensionRegulation boxes follow the same on/off pattern for
                ' ExtensionRegulationID values 1 and 2.
                Case "ExtensionRegulation_1"
                    If .GetProperty("@ExtensionRegulationID") = "1" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                Case "ExtensionRegulation_2"
                    If .GetProperty("@ExtensionRegulationID") = "2" Then
                        sData = "on"
                    Else
                        sData = "off"
                    End If
                ' Rank and branch are appended only when non-empty, each after a comma and space;
                ' with rank R and an empty branch, name N becomes N, R.
                Case "CertifyingOfficerName"
                    sData = .GetProperty("@CertifyingOfficerName")
                    If Len(.GetProperty("@CertifyingOfficerRank")) > 0 Then
                        sData = sData & ", " & .GetProperty("@CertifyingOfficerRank")
                    End If
                    If Len(.GetProperty("@CertifyingOfficerBranch")) > 0 Then
                        sData = sData & ", " & .GetProperty("@CertifyingOfficerBranch")
                    End If
                Case Else
                    ' Any other field is copied unchanged from the property of the same name.
                    sData = .GetProperty("@" & sDataName)
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Keeps only the text before the first T, turning an XML date-time shaped like
    ''' yyyy-MM-ddThh:mm:ss into yyyy-MM-dd; text with no T, or with T as its first character, is
    ''' returned unchanged.
    ''' </summary>
    Private Function FormatXMLDate(ByVal sDate As String) As String
        If sDate.IndexOf("T") > 0 Then
            Return sDate.Substring(0, sDate.IndexOf("T"))
        Else
            Return sDate
        End If
    End Function

End Class
