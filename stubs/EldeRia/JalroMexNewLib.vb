' STAND-IN: a small working replacement for the outside form-field engine
' "EldeRia.EldeRia.JalroMexNewLib", which is not in the code and not served as a package. Only the
' members that AlviNia.PDFForms calls, written from those calls. The work is done with
' iTextSharp.LGPLv2.Core (PdfReader, PdfStamper, AcroFields): the PDF is held in memory as bytes and
' every change is one stamper pass over them.
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports iTextSharp.text.pdf

Namespace EldeRia.EldeRia

    ''' <summary>
    ''' Kinds of form fields as FormFieldType reports them. PDFForms lists the kinds 1 to 5.
    ''' </summary>
    Public Enum FormFieldTypes
        None = 0
        Text = 1
        CheckBox = 2
        Radio = 3
        ComboBox = 4
        ListBox = 5
        PushButton = 6
        Signature = 7
    End Enum

    Public Class JalroMexNewLib

        Public Enum HashTypes
            SHA1
            SHA256
            SHA384
            SHA512
        End Enum

        ' The engine checks the key it is given once more. This stand-in knows no key format, so
        ' every key answers "not licensed"; only a test may set this flag (by reflection).
        Private Shared _Licensed As Boolean = False

        Private _LicenseKey As String = ""
        Private _Password As String = ""
        Private _PDF() As Byte = Nothing
        Private _Names As New List(Of String)

        ''' <summary>
        ''' Loads InputPDF into memory. Password is the owner password of a protected PDF.
        ''' ForcePDFA and ForEditing are taken as given; this stand-in loads every PDF for editing
        ''' and does no PDF/A conversion.
        ''' </summary>
        Public Sub New(LicenseKey As String, InputPDF As String, Password As String, ForcePDFA As Boolean, ForEditing As Boolean)
            _LicenseKey = If(LicenseKey, "")
            _Password = If(Password, "")
            _PDF = File.ReadAllBytes(InputPDF)
            ReadNames()
        End Sub

        Private Shared Function Licensed(LicenseKey As String) As Boolean
            Return _Licensed
        End Function

        Private Shared Function OpenReader(PDF() As Byte, Password As String) As PdfReader
            If String.IsNullOrEmpty(Password) Then Return New PdfReader(PDF)
            Return New PdfReader(PDF, Encoding.UTF8.GetBytes(Password))
        End Function

        Private Function OpenReader() As PdfReader
            Return OpenReader(_PDF, _Password)
        End Function

        Private Sub ReadNames()
            Dim reader As PdfReader = OpenReader()
            _Names = reader.AcroFields.Fields.Keys.ToList()
            reader.Close()
        End Sub

        ''' <summary>One stamper pass over PDF, with XMP as its metadata when given.</summary>
        Private Shared Function Stamp(PDF() As Byte, Password As String, Work As Action(Of PdfStamper), XMP As String) As Byte()
            Dim reader As PdfReader = OpenReader(PDF, Password)
            Using ms As New MemoryStream()
                Dim stamper As New PdfStamper(reader, ms)
                If Not String.IsNullOrEmpty(XMP) Then stamper.XmpMetadata = Encoding.UTF8.GetBytes(XMP.TrimStart(ChrW(&HFEFF)))
                If Work IsNot Nothing Then Work(stamper)
                stamper.Close()
                reader.Close()
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>One stamper pass over the document in memory.</summary>
        Private Sub Change(Work As Action(Of PdfStamper), Optional XMP As String = "")
            _PDF = Stamp(_PDF, _Password, Work, XMP)
            ReadNames()
        End Sub

        Private Function Name(Index As Integer) As String
            If Index < 1 Or Index > _Names.Count Then Return ""
            Return _Names(Index - 1)
        End Function

        ''' <summary>The XMP packet of the document, "" when it has none.</summary>
        Public ReadOnly Property MetaData As String
            Get
                Dim reader As PdfReader = OpenReader()
                Dim xmp() As Byte = reader.Metadata
                reader.Close()
                If xmp Is Nothing Then Return ""
                Return Encoding.UTF8.GetString(xmp).TrimStart(ChrW(&HFEFF))
            End Get
        End Property

        ''' <summary>Number of form fields; they are numbered from 1.</summary>
        Public ReadOnly Property FormFields As Integer
            Get
                Return _Names.Count
            End Get
        End Property

        Public Function FormFieldName(Index As Integer) As String
            Return Name(Index)
        End Function

        ''' <summary>Number of the field with that exact name, 0 when there is none.</summary>
        Public Function FormFieldID(FieldName As String) As Integer
            Return _Names.IndexOf(FieldName) + 1
        End Function

        Public Function FormFieldType(Index As Integer) As Integer
            If Name(Index) = "" Then Return FormFieldTypes.None
            Dim reader As PdfReader = OpenReader()
            Dim t As Integer = reader.AcroFields.GetFieldType(Name(Index))
            reader.Close()
            Select Case t
                Case AcroFields.FIELD_TYPE_TEXT : Return FormFieldTypes.Text
                Case AcroFields.FIELD_TYPE_CHECKBOX : Return FormFieldTypes.CheckBox
                Case AcroFields.FIELD_TYPE_RADIOBUTTON : Return FormFieldTypes.Radio
                Case AcroFields.FIELD_TYPE_COMBO : Return FormFieldTypes.ComboBox
                Case AcroFields.FIELD_TYPE_LIST : Return FormFieldTypes.ListBox
                Case AcroFields.FIELD_TYPE_PUSHBUTTON : Return FormFieldTypes.PushButton
                Case AcroFields.FIELD_TYPE_SIGNATURE : Return FormFieldTypes.Signature
            End Select
            Return FormFieldTypes.None
        End Function

        Public Function FormFieldValue(Index As Integer) As String
            If Name(Index) = "" Then Return ""
            Dim reader As PdfReader = OpenReader()
            Dim v As String = reader.AcroFields.GetField(Name(Index))
            reader.Close()
            Return If(v, "")
        End Function

        ''' <summary>The options of a radio group or check box as a comma list, without "Off".</summary>
        Public Function FormFieldSubNames(Index As Integer) As String
            If Name(Index) = "" Then Return ""
            Dim reader As PdfReader = OpenReader()
            Dim states() As String = reader.AcroFields.GetAppearanceStates(Name(Index))
            reader.Close()
            If states Is Nothing Then Return ""
            Return String.Join(",", states.Where(Function(s) s <> "Off").Distinct())
        End Function

        Public Sub SetFormFieldTextSize(Index As Integer, Size As Double)
            If Name(Index) = "" Then Exit Sub
            Change(Sub(st) st.AcroFields.SetFieldProperty(Name(Index), "textsize", CSng(Size), Nothing))
        End Sub

        ''' <summary>
        ''' Writes Data into the field. A FontSize above 0 sets the text size, -1 lets the size follow
        ''' the field (auto size). IncludeFonts, CheckBoxAsBox and ReUseExistingFont are taken as
        ''' given: the appearances use the standard fonts, and the field's own look is kept.
        ''' </summary>
        Public Sub SetFormFieldValue(Index As Integer, Data As String, SetReadOnly As Boolean, ByRef FontSize As Double, ByRef IncludeFonts As Boolean, UpdateAppearanceStreams As Boolean, CheckBoxAsBox As Boolean, ReUseExistingFont As Boolean)
            Dim n As String = Name(Index)
            If n = "" Then Exit Sub
            Dim size As Single = CSng(FontSize)
            Change(Sub(st)
                       If size > 0 Then
                           st.AcroFields.SetFieldProperty(n, "textsize", size, Nothing)
                       ElseIf size = -1 Then
                           st.AcroFields.SetFieldProperty(n, "textsize", 0.0F, Nothing)
                       End If
                       st.AcroFields.SetField(n, If(Data, ""))
                       If SetReadOnly Then st.AcroFields.SetFieldProperty(n, "setfflags", PdfFormField.FF_READ_ONLY, Nothing)
                   End Sub)
        End Sub

        Public Sub AllFormFieldsReadOnly()
            Change(Sub(st)
                       For Each n As String In _Names
                           st.AcroFields.SetFieldProperty(n, "setfflags", PdfFormField.FF_READ_ONLY, Nothing)
                       Next
                   End Sub)
        End Sub

        ''' <summary>Draws the fields' values into the pages and removes the fields.</summary>
        Public Sub SealAndFlattenAllFormFields()
            Change(Sub(st) st.FormFlattening = True)
        End Sub

        ''' <summary>
        ''' Regenerates the field appearances, so that each names the font it is drawn with in
        ''' the document's own resources.
        ''' </summary>
        Public Sub CheckEmbeddedFormFieldFonts()
            Change(AddressOf Regenerate)
        End Sub

        Private Sub Regenerate(st As PdfStamper)
            For Each n As String In _Names
                st.AcroFields.RegenerateField(n)
            Next
        End Sub

        ''' <summary>
        ''' Writes the document with XMP as its metadata packet (kept as it is when XMP is empty),
        ''' with fresh field appearances when UpdateAppearanceStreams is set.
        ''' An existing file is replaced only with OverWrite. Encrypt, UserPassword and OwnerPassword
        ''' are taken as given; the callers pass False, "", "", and this stand-in writes unencrypted.
        ''' Not licensed, nothing is written.
        ''' </summary>
        Public Sub SavePDFToFile(FilePath As String, OverWrite As Boolean, XMP As String, Encrypt As Boolean, UpdateAppearanceStreams As Boolean, UserPassword As String, OwnerPassword As String)
            If Not Licensed(_LicenseKey) Then Exit Sub
            If File.Exists(FilePath) And Not OverWrite Then Exit Sub
            Change(Sub(st)
                       If UpdateAppearanceStreams Then Regenerate(st)
                   End Sub, XMP)
            File.WriteAllBytes(FilePath, _PDF)
        End Sub

        ''' <summary>
        ''' Signs the PDF file InputPDF into OutputPDF with the shared signing of the stand-ins
        ''' (StubPdfSigning): with Sign_x509, or else the certificate of that serial number from the
        ''' personal store; Usedx509 and CertficateEMailAddress come back from it. XMP, when given,
        ''' becomes the metadata of the signed file. An earlier signature is always kept, so
        ''' KeepSignatures is taken as given. This stand-in has no settings window, card, PIN, time
        ''' stamp, CRL or existing-field placement: ForceSettingsGUI, StopIfCertNotFound, PIN, TSAURL,
        ''' IncludeCRL, DoCAdES, StichOnTopOfEachOther and UseExistingSignatureField are taken as
        ''' given. Not licensed, nothing is signed.
        ''' </summary>
        Public Function SignPDF(InputPDF As String, LicenseKey As String, CertificateSerialNumber As String, SignatureHashtype As HashTypes, SignReason As String, SignContact As String, SignLocation As String, OutputPDF As String, SignatureImagePath As String, SignatureLeft As Double, SignatureTop As Double, SignatureWidth As Double, SignatureHeight As Double, SignPage As Integer, InputPDFPassword As String, DoOverWrite As Boolean, TSAURL As String, signatureLength As Integer, SizeIsPercent As Boolean, ForceSettingsGUI As Boolean, StopIfCertNotFound As Boolean, ByRef Sign_x509 As X509Certificate2, ByRef LastSignError As String, DoCAdES As Boolean, IncludeCRL As Boolean, PIN As String, ByRef CertficateEMailAddress As String, RenderText As String, RenderOnImage As Boolean, StichOnTopOfEachOther As Boolean, ByRef Usedx509 As X509Certificate2, XMP As String, KeepSignatures As Boolean, UseExistingSignatureField As String) As Boolean
            If Not Licensed(LicenseKey) Then
                LastSignError = "Not licensed"
                Return False
            End If
            If File.Exists(OutputPDF) And Not DoOverWrite Then
                LastSignError = "Output PDF exists"
                Return False
            End If
            Dim cert As X509Certificate2 = Sign_x509
            If cert Is Nothing OrElse Not cert.HasPrivateKey Then cert = StubPdfSigning.FindCertificateBySerial(CertificateSerialNumber)
            If cert Is Nothing Then
                LastSignError = "Certificate not found: " & CertificateSerialNumber
                Return False
            End If

            Dim input() As Byte = File.ReadAllBytes(InputPDF)
            If Not String.IsNullOrEmpty(XMP) Then input = Stamp(input, InputPDFPassword, Nothing, XMP)
            If Not StubPdfSigning.Sign(input, OutputPDF, cert, SignReason, SignLocation, SignContact, RenderText, SignatureImagePath, SignPage,
                                       SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, SizeIsPercent, RenderOnImage,
                                       SignatureHashtype.ToString().Replace("SHA", "SHA-"), InputPDFPassword, signatureLength, LastSignError) Then Return False
            Usedx509 = cert
            CertficateEMailAddress = cert.GetNameInfo(X509NameType.EmailName, False)
            Return True
        End Function

    End Class
End Namespace
