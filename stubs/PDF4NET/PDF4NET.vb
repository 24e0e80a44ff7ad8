' Stand-in for the PDF4NET library, which no registry serves. It has just the members twPDF
' calls and hands the work on to PDFsharp: opening a document, filling and protecting its
' AcroForm fields, flattening, the owner password and permissions, and saving.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.AcroForms
Imports PdfSharp.Pdf.IO
Imports O2S.Components.PDF4NET.Forms
Imports O2S.Components.PDF4NET.Forms.XFA
Imports O2S.Components.PDF4NET.Security

Public Class PDFDocument

    Private ReadOnly moDoc As PdfSharp.Pdf.PdfDocument

    Shared Sub New()
        PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
    End Sub

    Public Sub New(ByVal sFileName As String)
        moDoc = PdfReader.Open(sFileName, PdfDocumentOpenMode.Modify)
    End Sub

    Public Sub New(ByVal oStream As System.IO.Stream)
        moDoc = PdfReader.Open(oStream, PdfDocumentOpenMode.Modify)
    End Sub

    Public ReadOnly Property Form As PDFForm
        Get
            Return New PDFForm(moDoc.AcroForm)
        End Get
    End Property

    ' PDFsharp reads no XFA, so a document's XFA part is left as it is and has no subforms here.
    Public ReadOnly Property XFAForm As New XFAForm()

    Public Property SecurityManager As PDFSecurityManager

    Public Sub FlattenFormFields()
        moDoc.Flatten()
    End Sub

    Public Sub SaveToFile(ByVal sFileName As String)
        ApplySecurity()
        moDoc.Save(sFileName)
    End Sub

    Public Sub SaveToStream(ByVal oStream As System.IO.Stream)
        ApplySecurity()
        moDoc.Save(oStream, False)
    End Sub

    Private Sub ApplySecurity()
        If SecurityManager Is Nothing Then Exit Sub
        With moDoc.SecuritySettings
            ' PDFsharp encrypts with a 128-bit key (AES) once a password is set.
            .OwnerPassword = System.Text.Encoding.ASCII.GetString(SecurityManager.OwnerPassword)
            .PermitAssembleDocument = SecurityManager.AllowAssembleDocument
            .PermitExtractContent = SecurityManager.AllowExtractContent
            .PermitFormsFill = SecurityManager.AllowFormsFill
            .PermitAnnotations = SecurityManager.AllowInteractiveEdit
            .PermitModifyDocument = SecurityManager.AllowModifyDocument
            .PermitPrint = SecurityManager.AllowPrint
            .PermitFullQualityPrint = SecurityManager.FullQualityPrint
        End With
    End Sub

End Class

Namespace Forms

    Public Class PDFForm
        Private ReadOnly moAcroForm As PdfAcroForm

        Friend Sub New(ByVal oAcroForm As PdfAcroForm)
            moAcroForm = oAcroForm
        End Sub

        ' Nothing where the document has no field of that name.
        Public ReadOnly Property Fields(ByVal sName As String) As PDFField
            Get
                If moAcroForm Is Nothing Then Return Nothing
                Dim oField As PdfAcroField = moAcroForm.Fields(sName)
                If oField Is Nothing Then Return Nothing
                Return New PDFField(oField)
            End Get
        End Property
    End Class

    Public Class PDFField
        Private ReadOnly moField As PdfAcroField

        Friend Sub New(ByVal oField As PdfAcroField)
            moField = oField
        End Sub

        Public WriteOnly Property Value As String
            Set(ByVal sValue As String)
                If TypeOf moField Is PdfTextField Then
                    CType(moField, PdfTextField).Text = sValue
                Else
                    moField.Value = New PdfString(sValue)
                End If
            End Set
        End Property

        Public WriteOnly Property [ReadOnly] As Boolean
            Set(ByVal bValue As Boolean)
                moField.ReadOnly = bValue
            End Set
        End Property
    End Class

    Namespace XFA

        Public Enum XFAContentType
            Text
            [Integer]
            [Decimal]
            Float
            [Date]
            [Boolean]
        End Enum

        Public Enum XFAContentAccess
            Open
            [Protected]
        End Enum

        Public Class XFAForm
            Public ReadOnly Property Subforms As New List(Of XFASubform)
        End Class

        Public Class XFASubform
            Public ReadOnly Property Subforms As New List(Of XFASubform)
            Private ReadOnly moFields As New Dictionary(Of String, XFAField)

            Public ReadOnly Property Fields(ByVal sName As String) As XFAField
                Get
                    Dim oField As XFAField = Nothing
                    moFields.TryGetValue(sName, oField)
                    Return oField
                End Get
            End Property
        End Class

        Public Class XFAField
            Public Property ValueType As XFAContentType
            Public Property Value As Object
            Public Property Access As XFAContentAccess
        End Class

    End Namespace

End Namespace

Namespace Security

    Public Enum EncryptionKeySize
        Key40Bit
        Key128Bit
    End Enum

    Public Class PDFSecurityManager
        ''' <summary>
        ''' ApplySecurity never reads this, so Key40Bit gives the same encryption as Key128Bit in
        ''' this stub, unlike PDF4NET, where this property picks the key length.
        ''' </summary>
        Public Property KeySize As EncryptionKeySize
        Public Property OwnerPassword As Byte()
        ''' <summary>
        ''' ApplySecurity never reads this either, so unlike in PDF4NET it has no effect on the
        ''' saved file's permissions.
        ''' </summary>
        Public Property AllowAccessibilityExtractContent As Boolean
        Public Property AllowAssembleDocument As Boolean
        Public Property AllowExtractContent As Boolean
        Public Property AllowFormsFill As Boolean
        Public Property AllowInteractiveEdit As Boolean
        Public Property AllowModifyDocument As Boolean
        Public Property AllowPrint As Boolean
        Public Property FullQualityPrint As Boolean
    End Class

End Namespace
