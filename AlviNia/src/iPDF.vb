Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.Serialization

Namespace AlviNia
''' <summary>
''' Contract implemented by PDF. It inherits ISerializable, so implementers must provide
''' GetObjectData.
''' </summary>
Public Interface iPDF
    Inherits Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Licensekey is ByRef, so an empty argument can come back filled with a stored key.
    ''' </summary>
    Function IsAnyThing_Licensed(Optional ByRef Licensekey As String = "") As Boolean

    ''' <summary>
    ''' Defines, if the current License is allowed to execute this command. This function is set to True for SDK licenses
    ''' </summary>
    ''' <remarks>not COM and C++ compatible, but .Net and Java</remarks>
    ReadOnly Property Licensed(Optional LicenseKey As String = "") As Boolean

    ''' <summary>
    ''' Highest score across the stored keys. sdk keys and eval keys without users count as 25, and
    ''' unlimited keys as 999.
    ''' </summary>
    Function Highest_UserCount() As Integer
    ''' <summary>
    ''' Loads a Password protected PDF into the Mem for further processing
    ''' </summary>
    ''' <param name="PDFFilePath">must be a password protected PDF File</param>
    ''' <param name="OwnwerPass">Opwner Pass for the Password protected PDF File</param>
    ''' <param name="LicenseKey">Enter your licensekey</param>
    ''' <returns>True if successfully loaded</returns>
    Function LoadPDF2Mem(PDFFilePath As String, Optional OwnwerPass As String = "", Optional LicenseKey As String = "") As Boolean

    ''' <summary>
    ''' Clears the loaded path and document.
    ''' </summary>
    Sub CloseAll()


    ''' <summary>
    ''' Returns the number of Attachments
    ''' </summary>
    ''' <returns>Number of File Attachments</returns>
    ReadOnly Property AttachmentCount(Optional InputPDF As String = "", Optional OwnwerPass As String = "", Optional ByVal LicenseKey As String = "") As Integer

    ''' <summary>
    ''' These read the cache filled by AttachmentCount. An invalid index gives an empty result, not
    ''' an error.
    ''' </summary>
    ReadOnly Property AttachmentBytes(ByVal Index As Integer) As Byte()

    ReadOnly Property AttachmentName(ByVal Index As Integer) As String

    ''' <summary>
    ''' A TargetPath ending in a backslash is a folder, and the attachment is saved there under its
    ''' own name.
    ''' </summary>
    Function SaveAttachment(TargetPath As String, Index As Integer, Optional ByVal DoOverWrite As Boolean = False) As Boolean

    ''' <summary>
    ''' Event fired when Property SignFolder is requested
    ''' </summary>
    ''' <param name="PDFSignFolder">if nothing is returned the Default Sign folder will be used</param>
    Event SignFolderEvent(ByRef PDFSignFolder As String)

    ''' <summary>
    ''' Raised when StopSigning stops running threads, or when StartSigning finds nothing to watch.
    ''' </summary>
    Event SigningStopped()

    Sub StopSigning()

    ''' <summary>
    ''' Starts one background thread per subfolder of SignFolder and one for SignFolder itself.
    ''' LastErrorSTR reports a missing license.
    ''' </summary>
    Sub StartSigning(Optional ByRef LastErrorSTR As String = "")

    Function SignPDF(ByVal InputPDFPath As String, ByVal Licensekey As String, Optional ByVal CertificateSerialNumber As String = "", _
        Optional ByVal SignatureHashtype As Integer = 2, Optional ByVal SignReason As String = "I have seen this document", Optional ByVal SignContact As String = "", Optional ByVal SignLocation As String = "", Optional ByVal OutputPDFPath As String = "", _
            Optional ByVal SignatureImagePath As String = "", Optional ByVal SignatureLeft As Double = 0, Optional ByVal SignatureTop As Double = 0, Optional ByVal SignatureWidth As Double = 0, Optional ByVal SignatureHeight As Double = 0, Optional ByVal SignPage As Integer = 1, Optional ByVal InputPDFPassword As String = "", _
        Optional ByVal DoOverWrite As Boolean = True, Optional ByVal TSAURL As String = "", Optional ByVal signatureLength As Integer = 30000, Optional ByVal SizeIsPercent As Boolean = False, Optional ByVal ForceSettingsGUI As Boolean = False, Optional ByVal StopIfCertNotFound As Boolean = False, _
        Optional ByRef LastErrorSTR As String = "", Optional DoCAdES As Boolean = False, Optional ByVal IncludeCRL As Boolean = False, Optional ByVal PIN As String = "", Optional ByRef CertificateEmailAddress As String = "", Optional ByVal RenderText As String = "", Optional ByVal RenderOnImage As Boolean = False, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As X509Certificate2 = Nothing) As Boolean

    Function ConvertDOC2PDFA(ByVal InputDOC As String, ByVal OutputPDF As String, Licensekey As String, Optional ByRef FunctionError As String = "", Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean

    ''' <summary>
    ''' Returns Nothing when no card or matching certificate is found.
    ''' </summary>
    Function GetDefaultCertificateStoredOnTheCard() As X509Certificate2

End Interface
End Namespace
