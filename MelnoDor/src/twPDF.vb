Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Forms
Imports O2S.Components.PDF4NET.Forms.XFA
Imports O2S.Components.PDF4NET.Security

Public Class twPDF

    ''' <summary>
    ''' Appears only in exception messages, and the stream constructor leaves it unset.
    ''' </summary>
    Private msInputFileName As String
    ''' <summary>
    ''' Default target for Save(). Only the two-name constructor sets it, so other instances must
    ''' pass a file name to Save.
    ''' </summary>
    Private msOutputFileName As String
    Private moPDFDoc As PDFDocument
    ''' <summary>
    ''' When True, each field written afterwards is made read-only (standard form) or Protected (XFA
    ''' form).
    ''' </summary>
    Private mbProtectFieldsAfterWriting As Boolean = False

    Public Sub New(ByVal sInputFileName As String, ByVal sOutputFileName As String)
        msInputFileName = sInputFileName
        msOutputFileName = sOutputFileName
        moPDFDoc = New PDFDocument(sInputFileName)
    End Sub

    Public Sub New(ByVal sInputFileName As String)
        msInputFileName = sInputFileName
        moPDFDoc = New PDFDocument(sInputFileName)
    End Sub

    Public Sub New(ByVal oStream As System.IO.Stream)
        moPDFDoc = New PDFDocument(oStream)
    End Sub

    ''' <summary>
    ''' A document counts as XFA when its XFA form has at least one top-level subform. Otherwise
    ''' fields are set through the standard form field collection.
    ''' </summary>
    Private Function UseXFAForm() As Boolean
        If moPDFDoc.XFAForm.Subforms.Count > 0 Then
            UseXFAForm = True
        Else
            UseXFAForm = False
        End If
    End Function

    Public Property ProtectFieldsAfterUpdate() As Boolean
        Get
            Return mbProtectFieldsAfterWriting
        End Get
        Set(ByVal value As Boolean)
            mbProtectFieldsAfterWriting = value
        End Set
    End Property

    Public Sub SetFormField(ByVal sFieldName As String, ByVal sValue As String)
        ' The form type is checked again on every call, and the value is routed to the matching
        ' setter.
        If UseXFAForm() Then
            SetFormFieldXFA(sFieldName, sValue)
        Else
            SetFormFieldStandard(sFieldName, sValue)
        End If
    End Sub

    Public Sub SetFormFieldStandard(ByVal sFieldName As String, ByVal sValue As String)
        ' A name that isn't found raises an exception instead of being skipped.
        Dim oField As PDFField = moPDFDoc.Form.Fields(sFieldName)

        If oField Is Nothing Then
            Throw New Exception("Could not find PDF form field [" & sFieldName & "]!")
        End If

        oField.Value = sValue

        If ProtectFieldsAfterUpdate Then
            oField.ReadOnly = True
        End If
    End Sub

    Public Sub SetFormFieldXFA(ByVal sFieldName As String, ByVal sValue As String)
        Dim oField As XFAField = FindField(sFieldName)

        If oField Is Nothing Then
            Throw New Exception("Form field [" & sFieldName & "] not found in document [" & msInputFileName & "]")
        End If

        ' The text is converted to the field's declared type. A value that fails IsNumeric or
        ' IsDate leaves the field unchanged, so "12a" sent to an Integer field does not alter it.
        Select Case oField.ValueType
            Case XFAContentType.[Integer]
                If IsNumeric(sValue) Then
                    oField.Value = CLng(sValue)
                End If
            Case XFAContentType.[Decimal], XFAContentType.Float
                If IsNumeric(sValue) Then
                    oField.Value = CDec(sValue)
                End If
            Case XFAContentType.[Date]
                If IsDate(sValue) Then
                    oField.Value = CDate(sValue)
                End If
            Case XFAContentType.[Boolean]
                ' Only "1" or "true" in any letter case sets True; "yes", "0" or an empty string
                ' all set False.
                If sValue = "1" Or sValue.ToLower() = "true" Then
                    oField.Value = True
                Else
                    oField.Value = False
                End If
            Case Else
                oField.Value = sValue
        End Select

        If ProtectFieldsAfterUpdate Then
            oField.Access = XFAContentAccess.[Protected]
        End If
    End Sub

    ''' <summary>
    ''' Top-level subforms are searched in order and the first match is returned, so when a name is
    ''' duplicated the earliest subform wins.
    ''' </summary>
    Private Function FindField(ByVal sFieldName As String) As XFAField
        Dim oField As XFAField
        Dim iCtr As Integer

        For iCtr = 0 To moPDFDoc.XFAForm.Subforms.Count - 1
            oField = FindFieldInForm(sFieldName, moPDFDoc.XFAForm.Subforms(iCtr))

            If Not IsNothing(oField) Then
                Return oField
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The search is depth-first: this subform's own fields are checked before recursing into each
    ''' child subform in order. Nothing is returned when no branch has the name.
    ''' </summary>
    Private Function FindFieldInForm(ByVal sFieldName As String, ByRef oSubForm As XFASubform) As XFAField
        Dim oField As XFAField = oSubForm.Fields(sFieldName)
        Dim iCtr As Integer

        If Not IsNothing(oField) Then
            Return oField
        Else
            For iCtr = 0 To oSubForm.Subforms.Count - 1
                oField = FindFieldInForm(sFieldName, oSubForm.Subforms(iCtr))

                If Not IsNothing(oField) Then
                    Return oField
                End If
            Next

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An explicit file name overrides the constructor's output name, and when neither is set an
    ''' exception is thrown.
    ''' </summary>
    Public Sub Save(Optional ByVal sOutputFile As String = "")
        If sOutputFile.Length = 0 Then
            sOutputFile = msOutputFileName
        End If

        If sOutputFile.Length = 0 Then
            Throw New Exception("Could not save PDF file [" & msInputFileName & "]: output file not set!")
        End If

        moPDFDoc.SaveToFile(sOutputFile)
    End Sub

    Public Sub Save(ByRef oMemoryStream As System.IO.MemoryStream)
        moPDFDoc.SaveToStream(oMemoryStream)
    End Sub

    Public Sub FlattenFormFields()
        moPDFDoc.FlattenFormFields()
    End Sub

    ''' <summary>
    ''' Any existing security manager is replaced, and only an owner password is set, with 128-bit
    ''' encryption. ASCII encoding turns non-ASCII characters into '?'.
    ''' </summary>
    Public Sub PasswordProtectFileWithOwnerPassword(ByVal sPassword As String)
        moPDFDoc.SecurityManager = New PDFSecurityManager()

        With moPDFDoc.SecurityManager
            .KeySize = EncryptionKeySize.Key128Bit
            .OwnerPassword = System.Text.Encoding.ASCII.GetBytes(sPassword)
            ' Printing at full quality, content extraction and interactive edits stay allowed,
            ' while assembly, form filling and modification are blocked.
            .AllowAccessibilityExtractContent = True
            .AllowAssembleDocument = False
            .AllowExtractContent = True
            .AllowFormsFill = False
            .AllowInteractiveEdit = True
            .AllowModifyDocument = False
            .AllowPrint = True
            .FullQualityPrint = True
        End With
    End Sub

End Class
