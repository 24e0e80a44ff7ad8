' Serves one NGB22 record as a filled-in PDF form, and only to users who hold either the NGB22
' clerk or reviewer role under Discharges. Page_Load checks the role, then passes the query-string
' ID to OutputNGB22. OutputNGB22 loads the record, decrypts a blank PDF template into memory and
' copies the first data entry's properties into named form fields. It then password-protects the
' result and writes its bytes straight to the response. Both methods get the current user and the
' record through one ClassFactory instance that is built on first use. Each constant holds the
' name of a field in the template, as passed to SetFormField.
Partial Class NGB22_Report_PDF
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Empty until the ClassFactory function first runs, then reused for the rest of this page
    ''' instance's request.
    ''' </summary>
    Dim moClassFactory As ClassFactory

    ''' <summary>
    ''' Each value must match a field name inside the decrypted template, because SetFormField
    ''' locates fields by these strings. Renaming a field in the template means changing its
    ''' constant here too.
    ''' </summary>
    Const NGB22_PDF_FIELD_SVC = "SVC"
    Const NGB22_PDF_FIELD_STATE = "STATE"
    Const NGB22_PDF_FIELD_RESERVE = "RESERVE"
    Const NGB22_PDF_FIELD_SOLDIER_NAME = "Block1"
    Const NGB22_PDF_FIELD_COMPONENT = "Block2"
    Const NGB22_PDF_FIELD_SOLDIER_SSN = "Block3"
    Const NGB22_PDF_FIELD_SOLDIER_DATE_OF_ENLISTMENT = "Block4"
    Const NGB22_PDF_FIELD_SOLDIER_RANK = "Block5A"
    Const NGB22_PDF_FIELD_SOLDIER_PAY_GRADE = "Block5B"
    Const NGB22_PDF_FIELD_SOLDIER_DATE_OF_RANK = "Block6"
    Const NGB22_PDF_FIELD_SOLDIER_DOB = "Block7"
    Const NGB22_PDF_FIELD_STATION = "Block8A"
    Const NGB22_PDF_FIELD_EFFECTIVE_DATE = "Block8B"
    Const NGB22_PDF_FIELD_COMMAND_TRANSFERRED = "Block9"
    Const NGB22_PDF_FIELD_NET_SERVICE_YRS = "Block10A_YRS"
    Const NGB22_PDF_FIELD_NET_SERVICE_MOS = "Block10A_MN"
    Const NGB22_PDF_FIELD_NET_SERVICE_DAYS = "Block10A_DY"
    Const NGB22_PDF_FIELD_PRIOR_RC_SERVICE_YRS = "Block10B_YR"
    Const NGB22_PDF_FIELD_PRIOR_RC_SERVICE_MOS = "Block10B_MN"
    Const NGB22_PDF_FIELD_PRIOR_RC_SERVICE_DAYS = "Block10B_DY"
    Const NGB22_PDF_FIELD_PRIOR_FED_SERVICE_YRS = "Block10C_YR"
    Const NGB22_PDF_FIELD_PRIOR_FED_SERVICE_MOS = "Block10C_MN"
    Const NGB22_PDF_FIELD_PRIOR_FED_SERVICE_DAYS = "Block10C_DY"
    Const NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_PAY_YRS = "Block10D_YR"
    Const NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_PAY_MOS = "Block10D_MN"
    Const NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_PAY_DAYS = "Block10D_DY"
    Const NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_RETIRED_PAY_YRS = "Block10E_YR"
    Const NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_RETIRED_PAY_MOS = "Block10E_MN"
    Const NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_RETIRED_PAY_DAYS = "Block10E_DY"
    Const NGB22_PDF_FIELD_SERVICE_OBLIGATION_TERM_DATE = "Block11"
    Const NGB22_PDF_FIELD_MILITARY_EDUCATION = "Block12"
    Const NGB22_PDF_FIELD_PRIMARY_SPECIALTY = "Block13"
    Const NGB22_PDF_FIELD_HIGH_SCHOOL = "Block14_K12"
    Const NGB22_PDF_FIELD_COLLEGE = "Block14_EDU"
    Const NGB22_PDF_FIELD_HIGH_SCHOOL_YRS = "Block14_K12_YRS"
    Const NGB22_PDF_FIELD_COLLEGE_YRS = "Block14_EDU_YRS"
    Const NGB22_PDF_FIELD_AWARDS = "Block15"
    Const NGB22_PDF_FIELD_SGLI = "SGLI"
    Const NGB22_PDF_FIELD_SGLI_AMOUNT = "Block16_AMT"
    Const NGB22_PDF_FIELD_SECURITY = "Block17"
    Const NGB22_PDF_FIELD_REMARKS = "Block18"
    Const NGB22_PDF_FIELD_MAILING_ADDRESS_AFTER_SEP = "Block19"
    Const NGB22_PDF_FIELD_SOLDIER_SIGNATURE = "Block20"
    Const NGB22_PDF_FIELD_AUTHORIZING_OFFICER = "Block21"
    Const NGB22_PDF_FIELD_AUTHORIZING_OFFICER_SIGNATURE = "Block22"
    Const NGB22_PDF_FIELD_AUTHORITY_REASON = "Block23"
    Const NGB22_PDF_FIELD_CHARACTER_OF_SERVICE = "Block24"
    Const NGB22_PDF_FIELD_TYPE_OF_CERTIFICATE = "Block25"
    Const NGB22_PDF_FIELD_REENLISTMENT_ELIGIBILITY = "Block26"
    Const NGB22_PDF_FIELD_REQUEST_DECLINE_COPIES = "COPIES"
    Const NGB22_PDF_FIELD_INITIALS = "BLOCK27_INITIALS"

    ''' <summary>
    ''' Builds the factory from the current Request, Session and Server on the first call and
    ''' returns that same instance on every later call. So Page_Load and OutputNGB22 share one
    ''' factory.
    ''' </summary>
    Private Function ClassFactory() As ClassFactory
        'This function is here so that you don't have to pass around stuff from page to page
        If moClassFactory Is Nothing Then moClassFactory = New ClassFactory(Request, Session, Server)
        ClassFactory = moClassFactory
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This is the first use of ClassFactory in a request, so the factory is created here.
        Dim loCurrentUser As User = ClassFactory.CurrentUser()
        Dim AllowedRoles As String

        ' HasAnyRole receives a comma-separated list under the "Discharges" scope, so holding
        ' either role is enough.
        AllowedRoles = ROLE_DISCHARGES_NGB22_CLERK & "," & ROLE_DISCHARGES_NGB22_REVIEWER

        If Not loCurrentUser.HasAnyRole("Discharges", AllowedRoles) Then
            ' Throwing here stops the request before any record is read or PDF bytes are produced,
            ' and the message includes the user's login.
            Throw New Exception("Error - you do not have access to this page!" & vbCrLf & loCurrentUser.Login)
        End If

        ' CLng throws on a non-numeric ID, so such a request fails before OutputNGB22 runs.
        OutputNGB22(CLng(Request.QueryString("ID")))
    End Sub

    Public Sub OutputNGB22(ByVal NGB22ID As Long)
        ' Clearing and buffering make sure only the PDF bytes go out, since nothing is sent until
        ' the Flush at the end.
        Response.Clear()
        Response.ContentType = "application/pdf"
        Response.BufferOutput = True

        ' Get the NGB22
        Dim oNGB22 As NGB22 = ClassFactory.NGB22(NGB22ID)
        'If it doent exist thorw an error
        If oNGB22.NGB22DataCollection().Count = 0 Then
            ' A record with no data entries counts as not found, which also keeps the read of
            ' entry 1 below from running on an empty collection.
            Throw New Exception("NGB22ID of " & NGB22ID.ToString() & " not found!")
        End If

        Dim oPDF As MelnoDor.twPDF
        Dim arrFileContents As Byte(), oMemoryStream As System.IO.MemoryStream

        ' The template is kept encrypted on disk. It is decrypted to bytes with the configured key
        ' and opened from memory, so the stored file is never written to.
        arrFileContents = twStringCrypto.DecryptFileToByteArray(Server.MapPath(NGB22_PDF_FILE), NGB22_PDF_FILE_ENCRYPTION_KEY)
        oMemoryStream = New System.IO.MemoryStream(arrFileContents)
        oPDF = New MelnoDor.twPDF(oMemoryStream)

        ' Set before any SetFormField call, so it is in effect for every field filled below.
        oPDF.ProtectFieldsAfterUpdate = True

        'no address for field clerk so first one is what clerk made
        Dim loNGB22Data As NGB22.NGB22Data
        ' Only this entry fills the form; any other entries in the collection are never read.
        loNGB22Data = oNGB22.NGB22DataCollection(1)

        Dim Filename As String

        With loNGB22Data
            ' The download name is "NGB22 ", the full name, then a space and the effective date as
            ' eight digits (year, month, day) when one is stored, then ".pdf". With no effective
            ' date the result is "NGB22 " plus the name plus ".pdf".
            Filename = "NGB22 " & loNGB22Data.GetProperty("Soldier/Name/Full")
            If loNGB22Data.GetProperty("EffectiveDate").Length > 0 Then
                Filename = Filename & " " & Format(CDate(loNGB22Data.GetProperty("EffectiveDate")), "yyyyMMdd")
            End If
            Filename = Filename & ".pdf"

            ' The page title reuses the file name; the download name itself comes from the
            ' content-disposition header near the end.
            Title = Filename

            oPDF.SetFormField(NGB22_PDF_FIELD_AUTHORITY_REASON, loNGB22Data.GetProperty("DischargeReasons"))

            ' Pay grade code, full name and title are joined with single spaces, and a space is
            ' added only after non-empty text. For example, grade "O5", name "A B" and title "CDR"
            ' give "O5 A B CDR", while an empty grade gives "A B CDR" with no leading space.
            Dim lsAuthorizingOfficerDetails As String = loNGB22Data.GetProperty("AuthorizingOfficer/PayGrade/@Code")
            If lsAuthorizingOfficerDetails.Length > 0 Then lsAuthorizingOfficerDetails = lsAuthorizingOfficerDetails & " "
            lsAuthorizingOfficerDetails = lsAuthorizingOfficerDetails & loNGB22Data.GetProperty("AuthorizingOfficer/Name/Full")
            If lsAuthorizingOfficerDetails.Length > 0 Then lsAuthorizingOfficerDetails = lsAuthorizingOfficerDetails & " "
            lsAuthorizingOfficerDetails = lsAuthorizingOfficerDetails & loNGB22Data.GetProperty("AuthorizingOfficer/Title")
            oPDF.SetFormField(NGB22_PDF_FIELD_AUTHORIZING_OFFICER, lsAuthorizingOfficerDetails)

            oPDF.SetFormField(NGB22_PDF_FIELD_AWARDS, loNGB22Data.GetProperty("Awards"))

            oPDF.SetFormField(NGB22_PDF_FIELD_CHARACTER_OF_SERVICE, loNGB22Data.GetProperty("CharacterOfService"))


            ' The college and high school name fields and the initials field are always written
            ' blank; only the years-completed values come from the record.
            oPDF.SetFormField(NGB22_PDF_FIELD_COLLEGE, "")

            oPDF.SetFormField(NGB22_PDF_FIELD_COLLEGE_YRS, loNGB22Data.GetProperty("Soldier/CollegeYearsCompleted"))

            oPDF.SetFormField(NGB22_PDF_FIELD_COMMAND_TRANSFERRED, loNGB22Data.GetProperty("TransferredToCommand"))

            oPDF.SetFormField(NGB22_PDF_FIELD_COMPONENT, loNGB22Data.GetProperty("Department"))

            ' A stored date goes through CDate and is written as yyyyMMdd, so a non-empty value
            ' that does not parse as a date throws and stops the whole PDF. An empty value leaves
            ' the field blank. The same pattern is used below for the obligation, enlistment, rank
            ' and birth dates.
            If loNGB22Data.GetProperty("EffectiveDate").Length > 0 Then
                oPDF.SetFormField(NGB22_PDF_FIELD_EFFECTIVE_DATE, Format(CDate(loNGB22Data.GetProperty("EffectiveDate")), "yyyyMMdd"))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_EFFECTIVE_DATE, "")
            End If
            oPDF.SetFormField(NGB22_PDF_FIELD_HIGH_SCHOOL, "")

            oPDF.SetFormField(NGB22_PDF_FIELD_HIGH_SCHOOL_YRS, loNGB22Data.GetProperty("Soldier/HighSchoolYearsCompleted"))

            oPDF.SetFormField(NGB22_PDF_FIELD_INITIALS, "")

            ' FormatAddress combines the four address parts into the single text written to the
            ' mailing-address field.
            Dim lsAddress As String = modDischargesGlobals.FormatAddress(loNGB22Data.GetProperty("Soldier/Address/Line1"), _
                                                                                 loNGB22Data.GetProperty("Soldier/Address/City"), _
                                                                                 loNGB22Data.GetProperty("Soldier/Address/State"), _
                                                                                 loNGB22Data.GetProperty("Soldier/Address/Zip"))

            oPDF.SetFormField(NGB22_PDF_FIELD_MAILING_ADDRESS_AFTER_SEP, lsAddress)

            oPDF.SetFormField(NGB22_PDF_FIELD_MILITARY_EDUCATION, loNGB22Data.GetProperty("MilitaryEducation"))

            ' Service periods are copied as stored, with days, months and years each in its own
            ' field; no arithmetic or checking happens here.
            oPDF.SetFormField(NGB22_PDF_FIELD_NET_SERVICE_DAYS, loNGB22Data.GetProperty("Service/Net/Days"))

            oPDF.SetFormField(NGB22_PDF_FIELD_NET_SERVICE_MOS, loNGB22Data.GetProperty("Service/Net/Months"))

            oPDF.SetFormField(NGB22_PDF_FIELD_NET_SERVICE_YRS, loNGB22Data.GetProperty("Service/Net/Years"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIMARY_SPECIALTY, loNGB22Data.GetProperty("PrimarySpecialties"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIOR_FED_SERVICE_DAYS, loNGB22Data.GetProperty("Service/PriorFederal/Days"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIOR_FED_SERVICE_MOS, loNGB22Data.GetProperty("Service/PriorFederal/Months"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIOR_FED_SERVICE_YRS, loNGB22Data.GetProperty("Service/PriorFederal/Years"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIOR_RC_SERVICE_DAYS, loNGB22Data.GetProperty("Service/PriorReserveComponent/Days"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIOR_RC_SERVICE_MOS, loNGB22Data.GetProperty("Service/PriorReserveComponent/Months"))

            oPDF.SetFormField(NGB22_PDF_FIELD_PRIOR_RC_SERVICE_YRS, loNGB22Data.GetProperty("Service/PriorReserveComponent/Years"))

            oPDF.SetFormField(NGB22_PDF_FIELD_REENLISTMENT_ELIGIBILITY, loNGB22Data.GetProperty("ReenlistmentEligibility/@Code"))

            oPDF.SetFormField(NGB22_PDF_FIELD_REMARKS, loNGB22Data.GetProperty("Remarks"))


            ' RequestCopy "1" writes REQUEST and "0" writes DECLINE. Any other value, including
            ' empty, leaves the field blank.
            If loNGB22Data.GetProperty("RequestCopy") = "1" Then
                oPDF.SetFormField(NGB22_PDF_FIELD_REQUEST_DECLINE_COPIES, "REQUEST")
            ElseIf loNGB22Data.GetProperty("RequestCopy") = "0" Then
                oPDF.SetFormField(NGB22_PDF_FIELD_REQUEST_DECLINE_COPIES, "DECLINE")
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_REQUEST_DECLINE_COPIES, "")
            End If

            oPDF.SetFormField(NGB22_PDF_FIELD_RESERVE, loNGB22Data.GetProperty("ReserveOfThe"))

            ' Investigation types and dates share one field, separated by a space only when types
            ' are present.
            Dim lsSIT As String = loNGB22Data.GetProperty("SecurityInvestigationTypes")
            If lsSIT.Length > 0 Then lsSIT = lsSIT & " "
            lsSIT = lsSIT & loNGB22Data.GetProperty("SecurityInvestigationDates")
            oPDF.SetFormField(NGB22_PDF_FIELD_SECURITY, lsSIT)

            If loNGB22Data.GetProperty("Soldier/ServiceObligationTerminationDate").Length > 0 Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SERVICE_OBLIGATION_TERM_DATE, Format(CDate(loNGB22Data.GetProperty("Soldier/ServiceObligationTerminationDate")), "yyyyMMdd"))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SERVICE_OBLIGATION_TERM_DATE, "")
            End If

            ' The SGLI field gets "1" only when coverage reads "1" after HandleNulls. Every other
            ' value, including an empty one, writes "2".
            If HandleNulls(loNGB22Data.GetProperty("Soldier/SGLICoverage")) = "1" Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SGLI, "1")
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SGLI, "2")
            End If

            ' Only numeric amounts are written, formatted as currency by the current culture; for
            ' example "400000" becomes "$400,000.00" under US settings. Anything else leaves the
            ' field blank.
            If IsNumeric(loNGB22Data.GetProperty("Soldier/SGLIAmount")) Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SGLI_AMOUNT, FormatCurrency(loNGB22Data.GetProperty("Soldier/SGLIAmount")))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SGLI_AMOUNT, "")
            End If

            If loNGB22Data.GetProperty("Soldier/DateOfEnlistment").Length > 0 Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_DATE_OF_ENLISTMENT, Format(CDate(loNGB22Data.GetProperty("Soldier/DateOfEnlistment")), "yyyyMMdd"))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_DATE_OF_ENLISTMENT, "")
            End If

            If loNGB22Data.GetProperty("Soldier/DateOfRank").Length > 0 Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_DATE_OF_RANK, Format(CDate(loNGB22Data.GetProperty("Soldier/DateOfRank")), "yyyyMMdd"))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_DATE_OF_RANK, "")
            End If

            If loNGB22Data.GetProperty("Soldier/DateOfBirth").Length > 0 Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_DOB, Format(CDate(loNGB22Data.GetProperty("Soldier/DateOfBirth")), "yyyyMMdd"))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_DOB, "")
            End If

            oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_NAME, loNGB22Data.GetProperty("Soldier/Name/Full"))

            oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_PAY_GRADE, loNGB22Data.GetProperty("Soldier/PayGrade/@Code"))

            oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_RANK, loNGB22Data.GetProperty("Soldier/Rank/@Code"))

            ' Only a value exactly nine characters long goes through FormatSSN; any other length,
            ' including empty, is written as stored.
            If loNGB22Data.GetProperty("Soldier/SSN").Length = 9 Then
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_SSN, modDischargesGlobals.FormatSSN(loNGB22Data.GetProperty("Soldier/SSN")))
            Else
                oPDF.SetFormField(NGB22_PDF_FIELD_SOLDIER_SSN, loNGB22Data.GetProperty("Soldier/SSN"))
            End If

            oPDF.SetFormField(NGB22_PDF_FIELD_STATE, loNGB22Data.GetProperty("NationalGuardOf"))

            oPDF.SetFormField(NGB22_PDF_FIELD_STATION, loNGB22Data.GetProperty("Soldier/Organization/Name"))

            oPDF.SetFormField(NGB22_PDF_FIELD_SVC, loNGB22Data.GetProperty("ServiceInThe"))

            ' The pay and retired-pay totals are copied as stored, just like the service periods
            ' above.
            oPDF.SetFormField(NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_PAY_DAYS, loNGB22Data.GetProperty("Service/TotalPay/Days"))

            oPDF.SetFormField(NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_PAY_MOS, loNGB22Data.GetProperty("Service/TotalPay/Months"))

            oPDF.SetFormField(NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_PAY_YRS, loNGB22Data.GetProperty("Service/TotalPay/Years"))

            oPDF.SetFormField(NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_RETIRED_PAY_DAYS, loNGB22Data.GetProperty("Service/TotalRetiredPay/Days"))

            oPDF.SetFormField(NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_RETIRED_PAY_MOS, loNGB22Data.GetProperty("Service/TotalRetiredPay/Months"))

            oPDF.SetFormField(NGB22_PDF_FIELD_TOTAL_SERVICE_FOR_RETIRED_PAY_YRS, loNGB22Data.GetProperty("Service/TotalRetiredPay/Years"))


            oPDF.SetFormField(NGB22_PDF_FIELD_TYPE_OF_CERTIFICATE, loNGB22Data.GetProperty("TypeOfDischargeCertificate"))

        End With

        ' Called after every field is filled and before Save, so the saved bytes carry the owner
        ' password.
        oPDF.PasswordProtectFileWithOwnerPassword("PDF_OWNER_PASSWORD")

        Dim mstmResults As New System.IO.MemoryStream()

        ' Writes the finished document into a separate stream, leaving the template stream
        ' unchanged.
        oPDF.Save(mstmResults)
        ' Closing the stream leaves its bytes readable through ToArray, so they can still be
        ' written below.
        mstmResults.Close()

        Dim lsPreview As String = Request.QueryString("Preview")
        ' Only Preview equal to "false", in any letter case, adds the attachment header with the
        ' built file name. Any other value sends the bytes without a download name.
        If HandleNulls(lsPreview).ToLower = "false" Then
            Response.AppendHeader("content-disposition", "attachment; filename=""" & Filename & """")
        End If

        ' ToArray copies the saved bytes out of the closed stream into the buffered response.
        Response.BinaryWrite(mstmResults.ToArray())
        Response.Flush()

        ' Ends the request right after the flush, so no page markup is appended to the PDF bytes;
        ' in ASP.NET this raises ThreadAbortException to stop the page.
        Response.End()

    End Sub

End Class
