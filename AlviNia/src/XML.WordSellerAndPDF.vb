' Fills seller and creditor placeholders in a Word template, converts DOCX, DOC and RTF files to
' PDF, signs PDFs and reads embedded file attachments out of a PDF. The document work is handed to
' LorbeLio.docx and JalroMex.NET.PDF objects. Conversion and attachment loading first settle a
' license key from the parameter or the shared license fields and check it before any file work.
' Attachment access keeps state between calls: LoadPDF2Mem records the path and creates the shared
' pdf object, AttachmentCount extracts the attachments and caches them in PDFFileAttachments, and
' the index-based properties and SaveAttachment read that cache until CloseAll clears it. Most
' methods run under On Error Resume Next, so failures come back as False, empty results or error
' text rather than exceptions.
Imports System.Xml
Imports System.IO

Imports JalroMex.NET
Imports LorbeLio
Imports System.Drawing

Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "Private Variables"
#End Region

#Region "Helper"

#Region "sub Docx"
    ''' <summary>
    ''' Replaces each seller and creditor placeholder token in the already-open document with the
    ''' matching value from the import data, one token per loop pass. Missing values become empty
    ''' text, so every listed token is removed from the template even when the data lacks it.
    ''' </summary>
    Private Sub Docx_Seller(ByRef ZUGFeRDImportData As iXML.ZUGFeRD, ByRef doc As LorbeLio.docx, Optional ByVal ConverDecimalDot2Comma As Boolean = False)
        ' With errors resumed, a failing lookup (for example Seller.TAX(1) when only one tax entry
        ' exists) skips only the assignment. Temp keeps the "" set at the top of the pass, so that
        ' placeholder is replaced with empty text and the loop continues.
        On Error Resume Next
        Dim Temp As String
        Dim I As Integer = 0

        ' A missing document ends the sub before any replacement is made.
        If (doc Is Nothing) Then
            Exit Sub
        End If

        ' Each of the 21 passes handles exactly one placeholder through the Select Case below;
        ' adding a token needs both a new Case and a higher upper bound.
        For I = 1 To 21

            ' Temp is reset on every pass because a failed lookup would otherwise leave the
            ' previous pass's value in place.
            Temp = ""
            Temp = ""
            Select Case I
                Case 1
                    Temp = ZUGFeRDImportData.Seller.Name
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.Name]", Temp)
                Case 2
                    Temp = ZUGFeRDImportData.Seller.PersonName

                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.PersonName]", Temp)
                Case 3
                    Temp = ZUGFeRDImportData.Seller.AddressLine1
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.AddressLine1]", Temp)
                Case 4
                    Temp = ZUGFeRDImportData.Seller.AddressLine2
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.AddressLine2]", Temp)
                Case 5
                    Temp = ZUGFeRDImportData.Seller.AddressLine3
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.AddressLine3]", Temp)
                Case 6
                    Temp = ZUGFeRDImportData.Seller.PostCode
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.PostCode]", Temp)
                Case 7
                    Temp = ZUGFeRDImportData.Seller.City
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.City]", Temp)
                Case 8
                    Temp = ZUGFeRDImportData.Seller.Country
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.Country]", Temp)
                Case 9
                    Temp = ZUGFeRDImportData.Seller.Department
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.Department]", Temp)
                Case 10
                    ' The first and second tax entries map to [Seller.TAXNumber] and
                    ' [Seller.TAXNumber1] respectively.
                    Temp = ZUGFeRDImportData.Seller.TAX(0).TAXNumber
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.TAXNumber]", Temp)
                Case 11
                    Temp = ZUGFeRDImportData.Seller.TAX(1).TAXNumber
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.TAXNumber1]", Temp)
                Case 12
                    Temp = ZUGFeRDImportData.Seller.Telephone
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.Telephone]", Temp)
                Case 13
                    Temp = ZUGFeRDImportData.Seller.email
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.Email]", Temp)
                Case 14
                    ' Bank details come only from the first payment means entry; this sub reads no
                    ' further entries.
                    Temp = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).CreditorFinancialAccount.IBANID
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Creditor.IBAN]", Temp)
                Case 15
                    Temp = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).CreditorFinancialAccount.FinancialInstitution.Name
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Creditor.Bankname]", Temp)
                Case 16
                    Temp = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).CreditorFinancialAccount.FinancialInstitution.BICID
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Creditor.BIC]", Temp)
                Case 17
                    Temp = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Creditor.BLZ]", Temp)
                Case 18
                    Temp = ZUGFeRDImportData.Seller.ID
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.ID]", Temp)
                Case 19
                    Temp = ZUGFeRDImportData.Seller.GlobalID.Value
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.GlobalID]", Temp)
                Case 20
                    Temp = ZUGFeRDImportData.Seller.URIUniversalCommunication.URIID
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.URIUniversalCommunication]", Temp)
                Case 21
                    Temp = ZUGFeRDImportData.Seller.FAX
                    If Temp Is Nothing Then Temp = ""
                    doc.ReplaceText("[Seller.fax]", Temp)
                Case Else
                    Exit Sub
            End Select

            Temp = ""

        Next I

        Err.Clear()
    End Sub

#End Region

#Region "ConvertDot2Comma"

    ''' <summary>
    ''' Turns a dot-decimal amount into German formatting when requested. For example, "1234.5"
    ''' becomes "1234,5", NumberAfterComma = 6 - 4 - 1 = 1, it parses with de-DE as 1234.5 and
    ''' formats with "N1" to "1.234,5". Because Ammount is ByRef, the caller's variable is rewritten
    ''' too.
    ''' </summary>
    Private Function ConvertDot2Comma(ByRef Ammount As String, Optional ByVal ConverDecimalDot2Comma As Boolean = False) As String

        ' The default result is the input unchanged, which is what comes back when the flag is
        ' off, the text is empty or it has no dot.
        ConvertDot2Comma = Ammount

        Try

            If ConverDecimalDot2Comma Then

                If Ammount Is Nothing OrElse Ammount = "" Then Exit Function

                If Ammount.Contains("."c) Then

                    Ammount = Replace(Ammount, ".", ",")

                    Dim CultDE As System.Globalization.CultureInfo
                    Dim Formatstring As String
                    Dim NumberAfterComma As Integer

                    CultDE = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")
                    NumberAfterComma = 0


                    If Ammount.Contains(","c) Then
                        ' The decimal count is measured from the first comma, which after the
                        ' replacement is the former first dot, so the output keeps as many
                        ' decimals as the input had.
                        NumberAfterComma = Ammount.Length - Ammount.IndexOf(",") - 1
                    End If

                    Dim Value As Double

                    ' If parsing fails, the dot-to-comma text is returned without grouping. An
                    ' exception anywhere is swallowed and leaves whatever result was last
                    ' assigned.
                    If System.Double.TryParse(Ammount, Globalization.NumberStyles.Any, CultDE, Value) Then
                        Formatstring = "N" & NumberAfterComma

                        Ammount = Value.ToString(Formatstring, CultDE)
                    End If


                    ConvertDot2Comma = Ammount

                End If
            End If
        Catch ex As Exception

        End Try


    End Function

#End Region

#End Region

    ''' <summary>
    ''' Converts a .docx, .doc or .rtf file to PDF through LorbeLio.docx and returns True only if
    ''' the target file exists afterwards. Output_PDF_Path is ByRef, so when it is left blank the
    ''' caller gets back the default path, which is the input path plus ".pdf"; for example,
    ''' "report.docx" gives "report.docx.pdf".
    ''' </summary>
    Public Function ConvertDOCX2PDF(ByVal Input_DOCX_Path As String, Optional ByRef Output_PDF_Path As String = "", Optional ByVal DoOverWrite As Boolean = True, Optional ByVal Licensekey As String = "", Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean Implements iXML.ConvertDOCX2PDF
        On Error Resume Next


        Dim dd As String
        Dim Ext As String = ""
        Dim docx As LorbeLio.docx

        ConvertDOCX2PDF = False

        docx = Nothing

        ' dd holds the lowercased calling executable name; matching substrings further down set
        ' _licensed.
        dd = LCase(Trim(Calling_exe))

        'InputExists?'
        If Input_DOCX_Path <> "" Then
            ' A nonexistent input is blanked so it falls through to the "Input not specified"
            ' branch.
            If Not System.IO.File.Exists(Input_DOCX_Path) Then
                Input_DOCX_Path = ""
            End If
        End If


        ' Keys are resolved in this order: the parameter, then LicenseString, then
        ' DotNetLicenseKey. Whichever key results is then copied into either shared field that is
        ' still blank.
        If Trim(Licensekey) = "" Then
            Licensekey = LicenseString
        End If


        If Trim(Licensekey) = "" Then
            Licensekey = DotNetLicenseKey
        End If

        If Trim(DotNetLicenseKey) = "" And Licensekey <> "" Then
            DotNetLicenseKey = Licensekey
        End If

        If Trim(LicenseString) = "" And Licensekey <> "" Then
            LicenseString = Licensekey
        End If


        ' A successful check with the resolved key stores it in both shared fields.
        If _licensed = False Then
            If Licensekey <> "" Then
                If Licensed(Licensekey) Then
                    LicenseString = Licensekey
                    DotNetLicenseKey = Licensekey
                End If
            End If
        End If

        If _licensed = False Then
            If InStr(LCase(dd), "convert2pdfa") > 0 Then
                _licensed = True
            End If
            If InStr(LCase(dd), LCase("JalroMexViewer")) > 0 Then
                _licensed = True
            End If

            If InStr(LCase(dd), LCase("JalroMexEditor")) > 0 Then
                _licensed = True
            End If

            If InStr(LCase(dd), LCase("JalroMexEdit")) > 0 Then
                _licensed = True
            End If

            If InStr(LCase(dd), LCase("PDFViewer")) > 0 Then
                _licensed = True
            End If
        End If

        ' Licensed("") is the final gate. The error text is only set when no earlier message
        ' exists, a pattern used throughout so the first failure reason is kept.
        If Licensed("") = False Then
            If Last_Error = "" Then Last_Error = "Not licensed"
            Exit Function
        End If

        If Input_DOCX_Path <> "" Then

            ' Ext is the text after the last dot, lowercased: "C:\a\Report.DOCX" gives "docx". A
            ' path without any dot yields the whole path, which fails the type check.
            Ext = LCase(Split(Input_DOCX_Path, ".")(UBound(Split(Input_DOCX_Path, "."))))

            If Ext = "docx" Or Ext = "doc" Or Ext = "rtf" Then

                If Trim(Output_PDF_Path) = "" Then
                    Output_PDF_Path = Input_DOCX_Path & ".pdf"
                End If

                If Output_PDF_Path <> "" Then

                    ' With DoOverWrite False, an existing output is left alone and the call fails
                    ' with "Output exists already"; the same happens if deletion fails.
                    If System.IO.File.Exists(Output_PDF_Path) Then
                        If DoOverWrite Then
                            System.IO.File.Delete(Output_PDF_Path)
                        End If
                    End If

                    If Not System.IO.File.Exists(Output_PDF_Path) Then
                        docx = New LorbeLio.docx(Licensekey)
                        ' If the constructor throws, error resumption leaves docx at the Nothing
                        ' assigned earlier, so this branch reports the failure.
                        If docx Is Nothing Then
                            If Last_Error = "" Then Last_Error = "Could not create object"
                            ConvertDOCX2PDF = False
                        Else

                            ConvertDOCX2PDF = docx.ConvertDOCX2PDF(Input_DOCX_Path, Output_PDF_Path, DoOverWrite, Licensekey)

                            ' The file check overrides whatever the converter returned, so a True
                            ' result without an output file still yields False.
                            If Not System.IO.File.Exists(Output_PDF_Path) Then
                                ConvertDOCX2PDF = False
                            End If
                            If Last_Error = "" Then Last_Error = docx.LastError
                        End If


                        docx = Nothing

                    Else
                        If Last_Error = "" Then Last_Error = "Output exists already"
                        ConvertDOCX2PDF = False
                    End If
                Else
                    If Last_Error = "" Then Last_Error = "Output is not specified"
                End If
            Else
                If Last_Error = "" Then Last_Error = "Input is of wrong type"
            End If
        Else
            If Last_Error = "" Then Last_Error = "Input not specified"
        End If


        Err.Clear()

    End Function


#Region "PDF Sign"
    ''' <summary>
    ''' Passes the PDF bytes to JalroMex.NET.PDF.ChangePDF_hashFingerPrint and returns its result;
    ''' if the PDF object cannot be created, the function returns Nothing.
    ''' </summary>
    Public Function ChangePDF_hashFingerPrint( _
    ByVal InputBytes() As Byte, _
    Optional ByVal PDFPassword As String = "", _
    Optional ByVal Licensekey As String = "") As Byte()
        On Error Resume Next
        Dim pdf As JalroMex.NET.PDF

        pdf = New JalroMex.NET.PDF(False, Licensekey)

        If Not pdf Is Nothing Then
            ChangePDF_hashFingerPrint = pdf.ChangePDF_hashFingerPrint(InputBytes, PDFPassword, Licensekey)
            pdf = Nothing
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Signs a PDF through JalroMex.NET.PDF after settling which certificate to use. It returns the
    ''' library's result and reports error text through LastErrorSTR.
    ''' </summary>
    Public Function SignPDF( _
    ByVal InputPDFPath As String, _
ByVal Licensekey As String, _
    Optional ByVal CertificateSerialNumber As String = "", _
    Optional ByVal SignatureHashtype As Integer = 2, _
    Optional ByVal SignReason As String = "I have seen this document", _
    Optional ByVal SignContact As String = "", _
    Optional ByVal SignLocation As String = "", _
    Optional ByVal OutputPDFPath As String = "", _
    Optional ByVal SignatureImagePath As String = "", _
    Optional ByVal SignatureLeft As Double = 0, _
    Optional ByVal SignatureTop As Double = 0, _
    Optional ByVal SignatureWidth As Double = 0, _
    Optional ByVal SignatureHeight As Double = 0, _
    Optional ByVal SignPage As Integer = 1, _
    Optional ByVal InputPDFPassword As String = "", _
    Optional ByVal DoOverWrite As Boolean = True, _
    Optional ByVal TSAURL As String = "", _
    Optional ByVal signatureLength As Integer = 30000, _
    Optional ByVal SizeIsPercent As Boolean = False, _
    Optional ByVal ForceSettingsGUI As Boolean = False, _
    Optional ByVal StopIfCertNotFound As Boolean = False, _
    Optional ByRef LastErrorSTR As String = "",
    Optional ByVal DoCAdES As Boolean = False,
    Optional ByVal IncludeCRL As Boolean = False,
    Optional ByVal PIN As String = "",
    Optional ByRef CertificateEmailAddress As String = "",
    Optional ByVal RenderText As String = "",
    Optional ByVal RenderOnImage As Boolean = False,
    Optional ByVal StichOnTopOfEachOther As Boolean = True,
    Optional ByRef Usedx509 As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing) As Boolean Implements iXML.SignPDF
        On Error Resume Next


        Dim LastErrorstr2 As String
        Dim pdf As JalroMex.NET.PDF
        Dim ReturnVal As Boolean = False
        Dim Message2Show As String = ""
        Dim CertNotFound As Boolean = False
        Dim x509 As System.Security.Cryptography.X509Certificates.X509Certificate2

        x509 = Nothing

        LastErrorstr2 = ""

        pdf = New JalroMex.NET.PDF(False, Licensekey)

        If Not CertificateSerialNumber Is Nothing Then
            If Not CertificateSerialNumber = "" Then
                ' Spaces and question marks are removed from the serial number, so a value given
                ' as "1a 2b 3c" is looked up as "1a2b3c".
                CertificateSerialNumber = Replace(Replace(CertificateSerialNumber, " ", ""), "?", "")
            End If
        End If


        If Not pdf Is Nothing Then

            If CertificateSerialNumber Is Nothing Then CertificateSerialNumber = ""

            ' With no serial given, the serial of a caller-supplied certificate is used instead.
            If CertificateSerialNumber = "" Then
                If Not (Usedx509 Is Nothing) Then
                    CertificateSerialNumber = Usedx509.SerialNumber
                End If
            End If

            CertificateSerialNumber = Trim(CertificateSerialNumber)

            ' A caller-supplied certificate wins over a store lookup and also replaces the serial
            ' number. Otherwise the store must yield a certificate with a private key for this
            ' serial.
            If CertificateSerialNumber <> "" Then
                If Not (Usedx509 Is Nothing) Then
                    x509 = Usedx509
                    CertificateSerialNumber = Usedx509.SerialNumber
                Else
                    x509 = Crypto.CertificateWithPrivateKey(CertificateSerialNumber)
                End If

                If x509 Is Nothing Then
                    CertNotFound = True
                    Message2Show = "Could not find certificate: " & CertificateSerialNumber & " in store or certificate does not have private key"
                End If
            End If

            ' Signing is skipped only when the caller asked to stop and the certificate was not
            ' found. Otherwise signing goes ahead, possibly with x509 still Nothing.
            If StopIfCertNotFound And CertNotFound Then
            Else

                If Not (Usedx509 Is Nothing) Then
                    x509 = Usedx509
                End If


                ' Signature lengths below 5000 are replaced by the 30000 default.
                If signatureLength < 5000 Then signatureLength = 30000
                ReturnVal = pdf.SignPDF(InputPDFPath, Licensekey, CertificateSerialNumber, SignatureHashtype, SignReason, SignContact, SignLocation, OutputPDFPath, SignatureImagePath, SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, SignPage, InputPDFPassword, DoOverWrite, TSAURL, signatureLength, SizeIsPercent, ForceSettingsGUI, StopIfCertNotFound, x509, LastErrorstr2, DoCAdES, IncludeCRL, PIN, CertificateEmailAddress, RenderText, RenderOnImage, StichOnTopOfEachOther, Usedx509)
            End If

            pdf = Nothing
        Else
            LastErrorstr2 = "Could not create JalroMex.NET.PDF"
        End If

        pdf = Nothing

        ' The certificate-not-found message takes precedence over any error text the library
        ' returned.
        If Trim(Message2Show) <> "" Then
            LastErrorstr2 = Message2Show
        End If

        LastErrorSTR = LastErrorstr2

        SignPDF = ReturnVal

        Err.Clear()

    End Function
#End Region

#Region "Attachments"

    ''' <summary>
    ''' Prepares attachment reading: it resets earlier state, checks the license, and on success
    ''' records the file path and creates a fresh pdf object. The file itself is not opened here;
    ''' AttachmentCount does that.
    ''' </summary>
    Public Function LoadPDF2Mem( _
    ByVal PDFFilePath As String, _
    Optional ByVal OwnwerPass As String = "", _
    Optional ByVal LicenseKey As String = "") As Boolean Implements iXML.LoadPDF2Mem
        On Error Resume Next

        LoadPDF2Mem = False


        LicenseKey = Trim(LicenseKey)
        ' A non-blank key becomes the shared LicenseString for later calls such as
        ' AttachmentCount.
        If LicenseKey <> "" Then
            LicenseString = LicenseKey
        End If

        CloseAll()

        ' CloseAll has just set pdf to Nothing, so the AndAlso guard avoids calling Licensed on it
        ' and the decision rests on Licensed(LicenseKey) or _licensed.
        If (pdf IsNot Nothing AndAlso pdf.Licensed(LicenseString)) Or Licensed(LicenseKey) Or _licensed Then
            If Not PDFFilePath Is Nothing Then
                If PDFFilePath <> "" Then
                    If System.IO.File.Exists(PDFFilePath) Then

                        If Not OwnwerPass Is Nothing Then

                            ' A blank password keeps any owner password stored by an earlier call.
                            If OwnwerPass <> "" Then
                                _OwnerPass = OwnwerPass
                            End If
                        End If

                        pdf = Nothing

                        pdf = New JalroMex.NET.PDF(False, "")

                        PDFFileName = PDFFilePath
                        LoadPDF2Mem = True
                    Else
                        Last_Error = "PDF Path does not exist"
                    End If
                Else
                    Last_Error = "PDF Path not specified"
                End If
            Else
                Last_Error = "PDF Path not specified"
            End If
        Else
            Last_Error = "Not Licensed"
        End If

        Err.Clear()
    End Function


    ''' <summary>
    ''' Clears the loaded path, the cached attachment list and the pdf object. ReDim to -1 leaves an
    ''' empty array rather than Nothing, so Length checks report 0.
    ''' </summary>
    Public Sub CloseAll() Implements iXML.CloseAll
        On Error Resume Next
        PDFFileName = ""
        ReDim PDFFileAttachments(-1)
        pdf = Nothing
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Extracts the attachments of the loaded PDF, or of InputPDF loaded first with empty password
    ''' and key, and caches them in PDFFileAttachments. AttachmentBytes, AttachmentName and
    ''' SaveAttachment index that cache from 0 to the returned count minus one. Each read of this
    ''' property extracts the attachments again.
    ''' </summary>
    Public Overloads ReadOnly Property AttachmentCount( _
    Optional ByVal InputPDF As String = "", _
    Optional ByVal OwnwerPass As String = "", _
    Optional ByVal LicenseKey As String = "") As Integer
        Get

            AttachmentCount = 0

            If InputPDF Is Nothing Then InputPDF = ""

            If Trim(InputPDF) <> "" Then
                LoadPDF2Mem(InputPDF, "", "")
            End If

            ' Nothing is counted when no file is loaded, for example when loading failed.
            If Trim(PDFFileName) <> "" Then
                If Not OwnwerPass Is Nothing Then
                    If OwnwerPass <> "" Then
                        _OwnerPass = OwnwerPass
                    End If
                End If

                If pdf.Licensed(LicenseString) Or Licensed(LicenseKey) Or _licensed Then
                    PDFFileAttachments = pdf.FileAttachments(PDFFileName, _OwnerPass, False, LicenseKey, True)

                    If PDFFileAttachments Is Nothing Then
                        AttachmentCount = 0
                    Else
                        AttachmentCount = PDFFileAttachments.Length()
                    End If
                Else
                    LastError = "Not Licensed"
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached bytes for the given index. It returns an empty array when the cache is
    ''' empty, the entry has no bytes or the index is out of range, since the resulting error is
    ''' resumed with temp still empty.
    ''' </summary>
    Public ReadOnly Property AttachmentBytes(ByVal Index As Integer) As Byte()
        Get
            On Error Resume Next

            Dim temp() As Byte
            temp = {}

            If Not PDFFileAttachments Is Nothing Then
                If PDFFileAttachments.Length > 0 Then
                    If Not PDFFileAttachments(Index).FileBytes Is Nothing Then
                        If PDFFileAttachments(Index).FileBytes.Length > 0 Then
                            temp = PDFFileAttachments(Index).FileBytes
                        End If
                    End If
                End If
            End If

            AttachmentBytes = temp

            Err.Clear()
            Exit Property
        End Get
    End Property


    ''' <summary>
    ''' Returns the cached file name at the index, or "" for an empty cache, a missing name or an
    ''' out-of-range index.
    ''' </summary>
    Public ReadOnly Property AttachmentName(ByVal Index As Integer) As String
        Get
            On Error Resume Next

            Dim temp As String
            temp = ""

            If Not PDFFileAttachments Is Nothing Then
                If PDFFileAttachments.Length > 0 Then
                    If Not PDFFileAttachments(Index).FileName Is Nothing Then
                        temp = PDFFileAttachments(Index).FileName
                    End If
                End If
            End If

            AttachmentName = temp

            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Writes one cached attachment to disk and returns True when the target file exists
    ''' afterwards; attachments with no bytes are never written.
    ''' </summary>
    Public Function SaveAttachment(ByVal TargetPath As String, ByVal Index As Integer, Optional ByVal DoOverWrite As Boolean = False) As Boolean Implements iXML.SaveAttachment
        On Error Resume Next
        SaveAttachment = False
        If Not PDFFileAttachments Is Nothing Then

            If PDFFileAttachments.Length > 0 Then


                If Not TargetPath Is Nothing Then
                    If TargetPath <> "" And AttachmentBytes(Index).Length > 0 Then

                        ' A trailing backslash means TargetPath is a folder. The attachment name
                        ' is appended, both paths are made absolute, and the write is refused
                        ' unless the result lies strictly inside that folder. For "C:\out\" and
                        ' the name "a.xml" the target is "C:\out\a.xml". A name of "..\a.xml"
                        ' resolves to "C:\a.xml" and is rejected, as is an empty name, which
                        ' leaves the path equal to the folder.
                        If Right(TargetPath, 1) = "\" Then
                            Dim InsideFolder As Boolean = False
                            Dim BaseFolder As String = System.IO.Path.GetFullPath(TargetPath)
                            TargetPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(BaseFolder, AttachmentName(Index)))
                            InsideFolder = TargetPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) And TargetPath.Length > BaseFolder.Length
                            If Not InsideFolder Then
                                Err.Clear()
                                Exit Function
                            End If
                        End If

                        ' Without DoOverWrite, an existing file ends the call with False.
                        If DoOverWrite Then
                            If System.IO.File.Exists(TargetPath) Then System.IO.File.Delete(TargetPath)
                        ElseIf System.IO.File.Exists(TargetPath) Then
                            Err.Clear()
                            Exit Function
                        End If

                        System.IO.File.WriteAllBytes(TargetPath, AttachmentBytes(Index))

                        SaveAttachment = System.IO.File.Exists(TargetPath)

                    End If
                End If
            End If
        End If

        Err.Clear()
    End Function

#End Region

End Class
End Namespace
