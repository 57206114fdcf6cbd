' Builds parts of a ZUGFeRD invoice XML and manages the date, reference-document and code values
' behind them, reading and writing the ZUGFeRDData object this partial class works on. Setters
' normalise missing input: blank dates become today as yyyyMMdd and blank formats become 102.
' Getters turn Nothing into defaults, so later XML building sees strings. MakeDocumentDate takes
' its format code from DateFormat, and VAT categories map to letter codes and back through two
' Select Case tables that are not exact inverses. Two PDF helpers delegate to the imported PDF
' library after resolving a licence key from the LicenseString field and PlainHelper, and most
' members run under On Error Resume Next, so failures show up as empty or default results.
Option Strict Off
Option Explicit On

Imports JalroMex.NET
Imports System.Xml
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Microsoft.Xades
Imports System.math
Imports System.Runtime.InteropServices
Imports LorbeLio

Namespace AlviNia
Partial Public Class XML
    Implements iXML

    ''' <summary>
    ''' Builds the line-level AssociatedDocumentLineDocument element for one trade item: a LineID
    ''' child when the position number is nonblank, then, unless the profile is basic, one
    ''' IncludedNote per note that has nonblank content, subject code or content code. It returns
    ''' Nothing when the position number is blank and the first note has no nonblank first content
    ''' line, so callers must test the result before appending it.
    ''' </summary>
    Public ReadOnly Property AssociatedDocumentLineDocument(ByVal xmlDoc As XmlDocument, ByVal TradeItem As iXML.TradeItem) As XmlElement
        Get
            On Error Resume Next
            Dim xmlElement As XmlElement = Nothing
            Dim AllowNote As Boolean = False
            Dim LineIDElement As XmlElement = Nothing
            Dim NoteElement As XmlElement = Nothing
            Dim ItemNote As iXML.TradeItemNote = Nothing
            Dim ContentElement As XmlElement = Nothing
            Dim ContentCodeElement As XmlElement = Nothing
            Dim SubjectCodeElement As XmlElement = Nothing

            ' A nonblank position number alone is enough to create the element, even for the basic
            ' profile where no notes follow.
            If Trim(TradeItem.PositionNumber_LineID) <> "" Then AllowNote = True
            Err.Clear()
            If TradeItem.Note IsNot Nothing Then
                If TradeItem.Note.Length > 0 Then
                    ' A first note whose Content array is Nothing jumps straight to the decision,
                    ' leaving AllowNote as the position number set it.
                    If TradeItem.Note(0).Content Is Nothing Then
                        GoTo nextstep
                    End If
                    ' Cleared right before the risky index so the check below sees only an error
                    ' raised by reading Content(0).
                    Err.Clear()
                    ' An empty Content array makes Content(0) raise an error; under Resume Next
                    ' execution continues inside this If, so the Err.Number test is what keeps an
                    ' empty array from enabling the element.
                    If TradeItem.Note(0).Content(0) <> "" Then
                        If Err.Number = 0 Then
                            AllowNote = True
                        End If
                    End If
                End If
            End If

nextstep:

            If AllowNote = True Then

                xmlElement = xmlDoc.CreateElement(PrefixRAM, "AssociatedDocumentLineDocument", PrefixRAMURI)


                ' Clearing here makes the Err.Number test in the note block reflect only errors
                ' raised from this point on, including an out-of-range Content(0) in the condition
                ' just above that test.
                Err.Clear()

                If Trim(TradeItem.PositionNumber_LineID) <> "" Then
                    LineIDElement = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                    LineIDElement.InnerText = Trim(TradeItem.PositionNumber_LineID)
                    If LineIDElement.InnerXml <> "" Then
                        xmlElement.AppendChild(LineIDElement)
                    End If
                End If

                ' Notes are left out entirely for the basic profile; the LineID above is written
                ' for every profile.
                If Not ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                    If TradeItem.Note IsNot Nothing Then

                        If TradeItem.Note.Length > 0 Then

                            ' Only the first note decides whether the loop runs at all. If its
                            ' Content array is empty, the index raises an error and Resume Next
                            ' drops into the block, where the Err.Number test then skips all
                            ' notes.
                            If Trim(TradeItem.Note(0).Content(0)) <> "" Or Trim(TradeItem.Note(0).SubjectCode) <> "" Or Trim(TradeItem.Note(0).ContentCode) <> "" Then
                                If Err.Number = 0 Then

                                    ' Each qualifying note yields its own IncludedNote; a note
                                    ' that is blank in all three fields is skipped rather than
                                    ' written as an empty element.
                                    For Each ItemNote In TradeItem.Note
                                        If Trim(ItemNote.Content(0)) <> "" Or Trim(ItemNote.SubjectCode) <> "" Or Trim(ItemNote.ContentCode) <> "" Then
                                            NoteElement = xmlDoc.CreateElement(PrefixRAM, "IncludedNote", PrefixRAMURI)


                                            ' ContentCode is written only for the extended profile
                                            ' and is placed before the Content lines, so child
                                            ' order is ContentCode, Content lines, SubjectCode.
                                            If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.extended Then
                                                'content code
                                                If Trim(ItemNote.ContentCode) <> "" Then
                                                    ContentCodeElement = xmlDoc.CreateElement(PrefixRAM, "ContentCode", PrefixRAMURI)
                                                    ContentCodeElement.InnerText = Trim(ItemNote.ContentCode)
                                                    NoteElement.AppendChild(ContentCodeElement)
                                                End If
                                            End If

                                            If Trim(ItemNote.Content(0)) <> "" Then
                                                Dim ContentLine As String

                                                'die Note kann aus mehreren Zeilen bestehen
                                                For Each ContentLine In ItemNote.Content
                                                    If Trim(ContentLine) <> "" Then
                                                        ContentElement = xmlDoc.CreateElement(PrefixRAM, "Content", PrefixRAMURI)
                                                        ContentElement.InnerText = Trim(ContentLine)
                                                        NoteElement.AppendChild(ContentElement)
                                                    End If
                                                Next
                                            End If

                                            If Not ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                                                'subject code
                                                If Trim(ItemNote.SubjectCode) <> "" Then
                                                    SubjectCodeElement = xmlDoc.CreateElement(PrefixRAM, "SubjectCode", PrefixRAMURI)
                                                    SubjectCodeElement.InnerText = Trim(ItemNote.SubjectCode)
                                                    NoteElement.AppendChild(SubjectCodeElement)
                                                End If
                                            End If
                                            xmlElement.AppendChild(NoteElement)
                                        End If
                                    Next


                                End If
                            End If
                        End If
                    End If
                End If

            End If

            ' Clears any error swallowed above so it is not left behind in Err after the property
            ' returns.
            Err.Clear()


            Return xmlElement
        End Get
    End Property

    ''' <summary>
    ''' Picks the date format code for a date string by its trimmed length: 102 for eight characters
    ''' and 610 for six. A blank string counts as today and so yields 102. Any other length falls
    ''' back to the requested format if that is 102 or 610, else 102. For example, a ten-character
    ''' string requested as 610 returns 610, while a six-character one requested as 102 still
    ''' returns 610.
    ''' </summary>
    Public ReadOnly Property DateFormat(ByVal DateSTR As String, Optional ByVal DateFormatSTR As String = "102") As String
        Get
            On Error Resume Next
            Dim systemDate As DateTime = Now
            Dim AktuelleDatum As String = systemDate.ToString("yyyyMMdd")
            Dim AktuelleDatum_Format As String = DateFormatSTR

            AktuelleDatum_Format = Trim(DateFormatSTR)

            ' Only 102 and 610 survive as the fallback; anything else, including a blank request,
            ' becomes 102.
            If AktuelleDatum_Format <> "102" And AktuelleDatum_Format <> "610" Then
                AktuelleDatum_Format = "102"
            End If

            DateSTR = Trim(DateSTR)

            If Trim(DateSTR) = "" Then DateSTR = AktuelleDatum

            ' Today's string is itself eight characters, so this branch gives the same answer the
            ' length test would.
            If Trim(DateSTR) = Trim(AktuelleDatum) Then

                AktuelleDatum_Format = "102"

            Else

                If Len(DateSTR) = 6 Then
                    AktuelleDatum_Format = "610"
                ElseIf Len(DateSTR) = 8 Then
                    AktuelleDatum_Format = "102"
                End If
            End If


            Return AktuelleDatum_Format
        End Get
    End Property

    ''' <summary>
    ''' Returns today's local date as yyyyMMdd with format 102, filling the property's implicit
    ''' return variable before returning it.
    ''' </summary>
    Public ReadOnly Property TodayDate() As iXML.DocumentDate
        Get
            Dim systemDate As DateTime = Now
            Dim AktuelleDatum As String = systemDate.ToString("yyyyMMdd")

            TodayDate.Document_Date = AktuelleDatum
            TodayDate.Document_DateFormat = "102"

            Return TodayDate

        End Get
    End Property
    ''' <summary>
    ''' Gives the same eight-digit local date as TodayDate, but as a bare string through the
    ''' implicit return variable.
    ''' </summary>
    Public ReadOnly Property TodayDateSTR() As String
        Get
            Dim systemDate As DateTime = Now
            Dim AktuelleDatum As String = systemDate.ToString("yyyyMMdd")

            TodayDateSTR = AktuelleDatum

        End Get
    End Property
    ''' <summary>
    ''' Returns the stored despatch advice ID and hands back its date and format through the ByRef
    ''' parameters, each changed from Nothing to an empty string. Unlike GetActualDeliveryDate, a
    ''' missing format stays empty rather than becoming 102.
    ''' </summary>
    Public Function getDespatchAdviceReferencedDocument(Optional ByRef FormattedIssueDateTime As String = "", Optional ByRef Format As String = "") As String Implements iXML.getDespatchAdviceReferencedDocument
        On Error Resume Next
        Dim Result As String = ""

        FormattedIssueDateTime = ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date

        If FormattedIssueDateTime Is Nothing Then FormattedIssueDateTime = ""

        Format = ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_DateFormat
        If Format Is Nothing Then Format = ""

        Result = ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID

        If Result Is Nothing Then Result = ""

        Err.Clear()


        Return Result
    End Function


    ''' <summary>
    ''' Stores a despatch advice reference only when the ID is nonblank. The date and its format are
    ''' written together, and only when the date is nonblank, so a call with an ID and no date keeps
    ''' any earlier date and format. A blank format becomes 102, and the ID and date are stored
    ''' untrimmed.
    ''' </summary>
    Public Sub SetDespatchAdviceReferencedDocument(ByVal IssuerAssignedID As String, Optional ByVal FormattedIssueDateTime As String = "", Optional ByVal Format As String = "") Implements iXML.SetDespatchAdviceReferencedDocument
        On Error Resume Next
        If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        If FormattedIssueDateTime Is Nothing Then FormattedIssueDateTime = ""
        If Format Is Nothing Then Format = "102"

        If Format.Trim = "" Then Format = "102"

        If Not IssuerAssignedID.Trim = "" Then
            ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID = IssuerAssignedID

            If Not FormattedIssueDateTime.Trim = "" Then
                ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date = FormattedIssueDateTime
                ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_DateFormat = Format
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same pattern as the despatch advice getter, reading the receiving advice reference instead.
    ''' </summary>
    Public Function getReceivingAdviceReferencedDocument(Optional ByRef FormattedIssueDateTime As String = "", Optional ByRef Format As String = "") As String Implements iXML.getReceivingAdviceReferencedDocument
        On Error Resume Next
        Dim Result As String = ""

        FormattedIssueDateTime = ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date

        If FormattedIssueDateTime Is Nothing Then FormattedIssueDateTime = ""

        Format = ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_DateFormat
        If Format Is Nothing Then Format = ""

        Result = ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID

        If Result Is Nothing Then Result = ""

        Err.Clear()


        Return Result
    End Function


    ''' <summary>
    ''' Same pattern as the despatch advice getter, reading the delivery note reference.
    ''' </summary>
    Public Function getDeliveryNoteReferencedDocument(Optional ByRef FormattedIssueDateTime As String = "", Optional ByRef Format As String = "") As String Implements iXML.getDeliveryNoteReferencedDocument
        On Error Resume Next
        Dim Result As String = ""

        FormattedIssueDateTime = ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date

        If FormattedIssueDateTime Is Nothing Then FormattedIssueDateTime = ""

        Format = ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat
        If Format Is Nothing Then Format = ""

        Result = ZUGFeRDData.SupplyChain.DeliveryNote.IssuerAssignedID

        If Result Is Nothing Then Result = ""

        Err.Clear()


        Return Result
    End Function


    ''' <summary>
    ''' Same rules as SetDespatchAdviceReferencedDocument, writing the receiving advice reference.
    ''' </summary>
    Public Sub SetReceivingAdviceReferencedDocument(ByVal IssuerAssignedID As String, Optional ByVal FormattedIssueDateTime As String = "", Optional ByVal Format As String = "") Implements iXML.SetReceivingAdviceReferencedDocument
        On Error Resume Next
        If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        If FormattedIssueDateTime Is Nothing Then FormattedIssueDateTime = ""
        If Format Is Nothing Then Format = "102"

        If Format.Trim = "" Then Format = "102"

        If Not IssuerAssignedID.Trim = "" Then
            ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID = IssuerAssignedID

            If Not FormattedIssueDateTime.Trim = "" Then
                ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date = FormattedIssueDateTime
                ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_DateFormat = Format
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Unlike the reference setters, this never skips the write: a Nothing or blank date becomes
    ''' today's yyyyMMdd. The format defaults to 102 but is otherwise stored without checking that
    ''' it matches the date's length.
    ''' </summary>
    Public Sub SetActualDeliveryDate(ByVal OccurrenceDateTime As String, Optional ByVal Format As String = "102") Implements iXML.SetActualDeliveryDate
        On Error Resume Next
        ' Nothing is handled on its own because calling the Trim method on it in the next check
        ' would raise an error.
        If OccurrenceDateTime Is Nothing Then
            Dim systemDate As DateTime = Now
            OccurrenceDateTime = systemDate.ToString("yyyyMMdd")
        End If

        If OccurrenceDateTime.Trim = "" Then
            Dim systemDate As DateTime = Now
            OccurrenceDateTime = systemDate.ToString("yyyyMMdd")
        End If


        If Format Is Nothing Then Format = "102"
        If Format.Trim = "" Then Format = "102"
        ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date = OccurrenceDateTime
        ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat = Format
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Reads back the actual delivery date. The date is passed on as stored, possibly Nothing,
    ''' while a missing or blank format is reported as 102.
    ''' </summary>
    Public Sub GetActualDeliveryDate(ByRef OccurrenceDateTime As String, Optional ByRef Format As String = "102") Implements iXML.GetActualDeliveryDate
        On Error Resume Next
        OccurrenceDateTime = ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date
        Format = ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat
        If Format Is Nothing Then Format = "102"
        If Format.Trim = "" Then Format = "102"
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same defaulting as SetActualDeliveryDate, writing the header's complete date and its format.
    ''' </summary>
    Public Sub SetCompleteDate(ByVal CompleteDateTime As String, Optional ByVal Format As String = "102") Implements iXML.SetCompleteDate
        On Error Resume Next
        If CompleteDateTime Is Nothing Then
            Dim systemDate As DateTime = Now
            CompleteDateTime = systemDate.ToString("yyyyMMdd")
        End If

        If CompleteDateTime.Trim = "" Then
            Dim systemDate As DateTime = Now
            CompleteDateTime = systemDate.ToString("yyyyMMdd")
        End If

        If Format Is Nothing Then Format = "102"
        If Format.Trim = "" Then Format = "102"
        ZUGFeRDData.HeaderExchangedDocument.Complete_Date = CompleteDateTime
        ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = Format
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Counterpart of SetCompleteDate, with the same 102 default for a missing format; the date
    ''' itself may come back as Nothing.
    ''' </summary>
    Public Sub GetCompleteDate(ByRef CompleteDateTime As String, Optional ByRef Format As String = "102") Implements iXML.GetCompleteDate
        On Error Resume Next
        CompleteDateTime = ZUGFeRDData.HeaderExchangedDocument.Complete_Date
        Format = ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat
        If Format Is Nothing Then Format = "102"
        If Format.Trim = "" Then Format = "102"
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Wraps a date string in a DocumentDate, using today for blank input and taking the format
    ''' from DateFormat, so an eight-character date gets 102 and a six-character one gets 610. The
    ''' date is stored untrimmed even though the format is judged on the trimmed value.
    ''' </summary>
    Public ReadOnly Property MakeDocumentDate(ByVal DateStr As String) As iXML.DocumentDate
        Get
            Dim systemDate As DateTime = Now
            Dim AktuelleDatum As String = systemDate.ToString("yyyyMMdd")


            ' The Visual Basic Trim function returns an empty string for Nothing, so Nothing input
            ' also becomes today.
            If Trim(DateStr) = "" Then
                DateStr = AktuelleDatum
            End If

            MakeDocumentDate.Document_Date = DateStr
            MakeDocumentDate.Document_DateFormat = DateFormat(DateStr, "102")
        End Get
    End Property

    ''' <summary>
    ''' CStr on an enum gives its underlying numeric value as text, so the Payment_Means member
    ''' values themselves are the codes returned.
    ''' </summary>
    Public ReadOnly Property PaymentMeansCode(ByVal PaymentMeansType As iXML.Payment_Means) As String
        Get
            On Error Resume Next
            Return CStr(PaymentMeansType)
        End Get
    End Property

    Public ReadOnly Property VatCategoryCode(ByVal VatType As iXML.VAT_Category) As String
        Get
            On Error Resume Next
            ' Preset so that any value not listed below falls back to the standard-rate code S.
            VatCategoryCode = "S"

            Select Case VatType
                ' Several categories share a code: TravelAgentVAT, WorksOfArt,
                ' CollectorsItemAndAntique and SecondHandGoods all become E, and ExportOutsideEU
                ' becomes G like FreeExportItem.
                Case iXML.VAT_Category.ExemptFromTax
                    VatCategoryCode = "E"
                Case iXML.VAT_Category.IntraCommunitySupply
                    VatCategoryCode = "IC"
                Case iXML.VAT_Category.OutsideScopeOfTax
                    VatCategoryCode = "O"
                Case iXML.VAT_Category.StandardRate
                    VatCategoryCode = "S"
                Case iXML.VAT_Category.VATReverseCharge
                    VatCategoryCode = "AE"
                Case iXML.VAT_Category.ZeroRatedGoods
                    VatCategoryCode = "Z"

                Case iXML.VAT_Category.VATExempt
                    VatCategoryCode = "K"
                Case iXML.VAT_Category.FreeExportItem
                    VatCategoryCode = "G"
                Case iXML.VAT_Category.CanaryIslands
                    VatCategoryCode = "L"
                Case iXML.VAT_Category.CeutaMelilla
                    VatCategoryCode = "M"
                Case iXML.VAT_Category.TravelAgentVAT
                    VatCategoryCode = "E"
                Case iXML.VAT_Category.ExportOutsideEU
                    VatCategoryCode = "G"
                Case iXML.VAT_Category.WorksOfArt
                    VatCategoryCode = "E"
                Case iXML.VAT_Category.CollectorsItemAndAntique
                    VatCategoryCode = "E"
                Case iXML.VAT_Category.SecondHandGoods
                    VatCategoryCode = "E"
                Case iXML.VAT_Category.TransferredVATItaly
                    VatCategoryCode = "B"
                Case Else
                    VatCategoryCode = "S"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Maps a category code back to a VAT_Category. Shared codes can map to only one member, so the
    ''' round trip loses detail: WorksOfArt gives E, which comes back as ExemptFromTax. Matching is
    ''' exact and case-sensitive under the default binary comparison, so lower-case, padded or
    ''' unknown codes and Nothing all yield StandardRate.
    ''' </summary>
    Public Function GetVatTypeByCategoryCode(ByVal code As String) As iXML.VAT_Category Implements iXML.GetVatTypeByCategoryCode
        Dim Result As iXML.VAT_Category

        Select Case code
            Case "E"
                Result = iXML.VAT_Category.ExemptFromTax
            Case "IC"
                Result = iXML.VAT_Category.IntraCommunitySupply
            Case "O"
                Result = iXML.VAT_Category.OutsideScopeOfTax
            Case "S"
                Result = iXML.VAT_Category.StandardRate
            Case "AE"
                Result = iXML.VAT_Category.VATReverseCharge
            Case "Z"
                Result = iXML.VAT_Category.ZeroRatedGoods
            Case "K"
                Result = iXML.VAT_Category.VATExempt
            Case "G"
                Result = iXML.VAT_Category.FreeExportItem
            Case "L"
                Result = iXML.VAT_Category.CanaryIslands
            Case "M"
                Result = iXML.VAT_Category.CeutaMelilla
            Case "B"
                Result = iXML.VAT_Category.TransferredVATItaly
            Case Else
                Result = iXML.VAT_Category.StandardRate
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Renders plain text to a PDF file through the library's PDF object and returns its success
    ''' flag. A blank LicenseString field is first filled from PlainHelper.DotNetLicenseKey, so this
    ''' call changes that field for later calls. When the licence check fails, the method returns
    ''' False and records License Problem only if Last_Error is empty, keeping any earlier message.
    ''' </summary>
    Public Function Ascii2PDF(ByVal AsciiText As String, Optional ByVal OutputFile As String = "", Optional ByVal Font_name As String = "", Optional ByVal Font_Size As Double = 0, Optional ByVal Line_Distance As Double = 0, Optional ByVal LetterHeadPath As String = "", Optional ByVal LetterheadOnFirstPageOnly As Boolean = False) As Boolean Implements iXML.Ascii2PDF
        On Error Resume Next
        Dim setPDF As JalroMex.NET.PDF = Nothing
        setPDF = New JalroMex.NET.PDF(False, "")

        If Trim(LicenseString) = "" Then LicenseString = PlainHelper.DotNetLicenseKey

        If setPDF.Licensed(LicenseString) Then

            Ascii2PDF = setPDF.Ascii2PDF(AsciiText, OutputFile, Font_name, Font_Size, Line_Distance, LetterHeadPath, LetterheadOnFirstPageOnly)

        Else
            Ascii2PDF = False
            If Last_Error = "" Then
                Last_Error = "License Problem"
            End If
        End If

        setPDF = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Lists the files embedded in a PDF as iXML.PDFAttachment values, copying bytes and names by
    ''' index from the library's File_Attachment array. When the licence check fails or the
    ''' attachment read fails, it returns an empty array rather than Nothing.
    ''' </summary>
    Public ReadOnly Property PDFAttachments(ByVal InputPDFPath As String, Optional ByVal OwnwerPass As String = "", Optional ByVal Licensekey As String = "") As iXML.PDFAttachment()
        Get
            On Error Resume Next
            Dim i As Integer
            Dim Result() As iXML.PDFAttachment = {}
            Dim FileAttachments() As JalroMex.NET.PDF.File_Attachment = {}
            i = 0
            Dim Me_FileAttachments() As iXML.PDFAttachment = {}

            ' Sets the implicit return value to the empty array before any work is done.
            PDFAttachments = Result

            'lizenz setzen

            If Trim(Licensekey) = "" Then Licensekey = LicenseString
            ' The key comes from the argument first, then the LicenseString field, then
            ' PlainHelper.DotNetLicenseKey.
            If Trim(Licensekey) = "" Then Licensekey = PlainHelper.DotNetLicenseKey

            ' A licence check runs only while _licensed is false; a key that passes is copied into
            ' both LicenseString and PlainHelper.DotNetLicenseKey for later calls.
            If Not _licensed Then

                If Not Licensekey = "" Then
                    If Licensed(Licensekey) Then
                        LicenseString = Licensekey
                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If

            End If

            ' Even without a passing check, a nonblank key fills whichever of the two key stores
            ' is still blank.
            If Trim(PlainHelper.DotNetLicenseKey) = "" And Not Licensekey = "" Then
                PlainHelper.DotNetLicenseKey = Licensekey
            End If


            If Trim(LicenseString) = "" And Not Licensekey = "" Then
                LicenseString = Licensekey
            End If

            ' The gate reads the _licensed field, not the value returned by the Licensed call
            ' above.
            If _licensed Then
                FileAttachments = Me.FileAttachments(InputPDFPath, OwnwerPass, False, Licensekey)
                ' Clearing after the call discards any error from reading the attachments. The
                ' Err.Number test below then catches only an error from reading Length, which
                ' under Resume Next would otherwise fall into the If block.
                Err.Clear()
                If Not FileAttachments.Length = 0 Then

                    If Err.Number = 0 Then

                        ' Grows the empty array to exactly one slot per attachment; both arrays
                        ' start at index 0, so index i matches in the copy loop.
                        ReDim Preserve Me_FileAttachments(FileAttachments.Length - 1)

                        For i = LBound(FileAttachments) To UBound(FileAttachments)
                            Me_FileAttachments(i).FileBytes = FileAttachments(i).FileBytes
                            Me_FileAttachments(i).FileName = FileAttachments(i).FileName
                        Next

                        Result = Me_FileAttachments
                    End If
                End If
            Else
                If Last_Error = "" Then
                    Last_Error = "License Problem"
                End If
            End If


            Err.Clear()


            ' Result still holds the empty array unless the copy above completed, so failures
            ' return no entries rather than partial ones.
            Return Result
        End Get
    End Property

End Class
End Namespace
