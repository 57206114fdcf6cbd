Imports System.Security.Cryptography.X509Certificates
Imports EldeRia.EldeRia

Namespace AlviNia
''' <summary>
''' Contract implemented by PDFForms. The members are declared as PDFForms implements them.
''' </summary>
Public Interface iPDFForms

    ''' <summary>
    ''' Always returns 1.
    ''' </summary>
    Function info() As Integer

    ''' <summary>
    ''' Flattens all form fields of InputPDF (or the loaded PDF) and saves the result to OutputPDF. An existing
    ''' OutputPDF is kept unless OverWriteTarget is set; the result is whether OutputPDF exists.
    ''' </summary>
    Function SealAndFlatten(OutputPDF As String, Optional OverWriteTarget As Boolean = False, Optional InputPDF As String = "", Optional LicenseKey As String = "") As Boolean

    ''' <summary>
    ''' Loads InputPDFPath (or the stored input path) into memory. LastErrorString tells the outcome.
    ''' </summary>
    Sub LoadPDF2Mem(Optional InputPDFPath As String = "", Optional LicenseKey As String = "")

    ''' <summary>
    ''' Writes FormFieldData into the element XMLFieldName of the single ftx:ControlData node of the XMP.
    ''' Takes effect on the next Save; the result is always Nothing.
    ''' </summary>
    Function WriteData2XMPField(XMLFieldName As String, FormFieldData As String) As String

    ''' <summary>
    ''' Returns the value of a form field, or "" when no field has that name. FormFieldType comes back
    ''' set only when the field is found.
    ''' </summary>
    Function ReadDataFromFormField(FormFieldName As String, Optional ByRef FormFieldType As Integer = -1) As String

    ''' <summary>
    ''' Writes FormFieldData into a form field and returns the name of the field written, or "" when none was.
    ''' </summary>
    Function WriteData2FormField(FormFieldName As String, FormFieldData As String, Optional SetFormFieldAsReadOnly As Boolean = False, Optional ByRef FontSize As Double = -1.0, Optional ByRef IncludeFonts As Boolean = True, Optional ReUseExistingFont As Boolean = False) As String

    ''' <summary>
    ''' Saves the loaded PDF with its XMP to OutputPDF. Returns False when not licensed.
    ''' </summary>
    Function Save(Optional OutputPDF As String = "", Optional DoOverWrite As Boolean = False, Optional LibraryLicense As String = "", Optional CheckFormFieldFonts As Boolean = False) As Boolean

    ''' <summary>
    ''' Wrapper of SignAndSave for COM callers: certificates as Object, the hash type as an integer code
    ''' (1 SHA-1, 2 SHA-256, 3 SHA-384, 5 SHA-512).
    ''' </summary>
    Function Sign_And_Save(Optional CertificateSerialNumber As String = "", Optional OutputPDF As String = "", Optional DoOverWrite As Boolean = False, Optional SignPage As Integer = 1, Optional SignReason As String = "", Optional SignContact As String = "", Optional SignLocation As String = "", Optional SignatureHashtype As Integer = 2, Optional SignatureImagePath As String = "", Optional SignatureLeft As Double = 0, Optional SignatureTop As Double = 0, Optional SignatureWidth As Double = 0, Optional SignatureHeight As Double = 0, Optional InputPDFPassword As String = "", Optional TSAURL As String = "", Optional signatureLength As Integer = 30000, Optional SizeIsPercent As Boolean = False, Optional ForceSettingsGUI As Boolean = False, Optional StopIfCertNotFound As Boolean = False, Optional ByRef Sign_x509 As Object = Nothing, Optional ByRef LastSignError As String = "", Optional DoCAdES As Boolean = False, Optional IncludeCRL As Boolean = False, Optional PIN As String = "", Optional ByRef CertficateEMailAddress As String = "", Optional RenderText As String = "", Optional RenderOnImage As Boolean = False, Optional StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As Object = Nothing, Optional LibraryLicense As String = "", Optional ByVal CheckFormFieldFonts As Boolean = False, Optional UseExistingSignatureField As String = "") As Boolean

    ''' <summary>
    ''' Makes all fields read-only, saves and signs the loaded PDF into OutputPDF. Returns False when not
    ''' licensed, with the reason in LastSignError.
    ''' </summary>
    Function SignAndSave(Optional CertificateSerialNumber As String = "", Optional OutputPDF As String = "", Optional DoOverWrite As Boolean = False, Optional SignPage As Integer = 1, Optional SignReason As String = "I have seen this document", Optional SignContact As String = "", Optional SignLocation As String = "", Optional SignatureHashtype As JalroMexNewLib.HashTypes = JalroMexNewLib.HashTypes.SHA256, Optional SignatureImagePath As String = "", Optional SignatureLeft As Double = 0, Optional SignatureTop As Double = 0, Optional SignatureWidth As Double = 0, Optional SignatureHeight As Double = 0, Optional InputPDFPassword As String = "", Optional TSAURL As String = "", Optional signatureLength As Integer = 30000, Optional SizeIsPercent As Boolean = False, Optional ForceSettingsGUI As Boolean = False, Optional StopIfCertNotFound As Boolean = False, Optional ByRef Sign_x509 As X509Certificate2 = Nothing, Optional ByRef LastSignError As String = "", Optional DoCAdES As Boolean = False, Optional IncludeCRL As Boolean = False, Optional PIN As String = "", Optional ByRef CertficateEMailAddress As String = "", Optional RenderText As String = "", Optional RenderOnImage As Boolean = False, Optional StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As X509Certificate2 = Nothing, Optional LibraryLicense As String = "", Optional ByVal CheckFormFieldFonts As Boolean = False, Optional UseExistingSignatureField As String = "") As Boolean

End Interface
End Namespace
