' Builds the invoice model in the shared ZUGFeRDData field, edits it in place, and keeps its
' version and profile flags in step. CreateInvoice fills a new header (date, date format, ID,
' type, name, language, note, currency) and then replaces ZUGFeRDData with it, so it must run
' before the note, characteristic and payment-means helpers, whose changes to the old data would
' otherwise be lost. The isKOSIT and ZUGfeRDStandard accessors share is_KOSIT, ZUGFeRD_Version and
' VersionProperties. Setting or even reading them can change flags and raise a basic guideline
' profile to comfort. SetXMLAttributeValues then picks the namespace prefixes and context string
' for the chosen version. Most members swallow errors and fall back to defaults instead of
' throwing.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports System.Web

Imports Microsoft



Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements ISerializable
    Implements IDisposable

#Region "PDF und XML PDFA_Creator und Profile"

#Region "Funktion CreateInvoice"


    ''' <summary>
    ''' Returns True when the header returned by CreateInvoice has a non-Nothing Document_Date. Any
    ''' exception is swallowed and leaves the result False. All arguments pass unchanged to
    ''' CreateInvoice, which also replaces ZUGFeRDData.
    ''' </summary>
    Public Function CreateNewInvoice(ByVal InvoiceID As String, Optional ByVal InvoiceNote As String = "", Optional ByVal InvoiceDate As String = "", Optional ByVal InvoiceDateFormat As String = "", Optional ByVal InvoiceName_FreeText As String = "", Optional ByVal InvoiceLanguageID_2Letter_ISO As String = "", Optional ByVal CurrencyID As String = "") As Boolean Implements iXML.CreateNewInvoice
        Dim Successful As Boolean = False
        Try

            Dim MyXInvoiceData As iXML.ZUGFeRD = CreateInvoice(InvoiceID, InvoiceNote, InvoiceDate, InvoiceDateFormat, InvoiceName_FreeText, InvoiceLanguageID_2Letter_ISO, CurrencyID)
            If Not MyXInvoiceData.HeaderExchangedDocument.Document_Date Is Nothing Then
                Successful = True
            End If

        Catch ex As Exception

        End Try
        Return Successful

    End Function

    ''' <summary>
    ''' Create a new invoice
    ''' </summary>
    ''' <param name="InvoiceID">INVOICE_ID</param>
    ''' <param name="InvoiceNote">all other non structured information like date or pay period start... in freetext</param>
    ''' <param name="InvoiceDate">YYYYMMDD</param>
    ''' <param name="InvoiceDateFormat">102: Date_DateFormat yyyyMMdd
    ''' 616: Date_DateFormat yyyyWww</param>
    ''' <param name="InvoiceName_FreeText"></param>
    ''' <param name="InvoiceLanguageID_2Letter_ISO">ISO_639 both Upper and lower case accepted</param>
    ''' <param name="CurrencyID">ISO_4217 3 letters, both Upper and lower case accepted, changed to Upper Case</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateInvoice(ByVal InvoiceID As String, Optional ByVal InvoiceNote As String = "", Optional ByVal InvoiceDate As String = "", Optional ByVal InvoiceDateFormat As String = "", Optional ByVal InvoiceName_FreeText As String = "", Optional ByVal InvoiceLanguageID_2Letter_ISO As String = "", Optional ByVal CurrencyID As String = "") As iXML.ZUGFeRD Implements iXML.CreateInvoice
        ' With Resume Next, a failing statement is skipped and the following assignments still
        ' run, so a partly filled header can still be stored and returned.
        On Error Resume Next

        Dim XTempData As New iXML.ZUGFeRD
        Dim InvoiceNoteList(0) As iXML.DocumentNote

        ' A blank date is replaced by today's date as yyyyMMdd. The format is forced to 102 so
        ' that the two stay consistent, overriding any format code the caller passed.
        If InvoiceDate = "" Then
            InvoiceDate = Now.ToString("yyyyMMdd")
            InvoiceDateFormat = "102"
        End If

        ' Spaces are removed anywhere in the code, not only at the ends, so " e ur " becomes
        ' "EUR". A blank result keeps the new object's default currency.
        CurrencyID = Trim(UCase(Replace(CurrencyID, " ", "")))
        If CurrencyID <> "" Then
            XTempData.TradeSettlement.InvoiceCurrencyCode = CurrencyID
        End If

        If Trim(XTempData.SupplyChain.ActualDeliveryDate.Document_Date) = "" Then
        End If

        If InvoiceDate Is Nothing Then InvoiceDate = ""
        ' Only the format can still be Nothing here, when a caller passes Nothing together with a
        ' real date. A Nothing date already matched the blank test above, because VB compares
        ' Nothing equal to "".
        If InvoiceDateFormat Is Nothing Then InvoiceDateFormat = ""
        XTempData.HeaderExchangedDocument.Document_Date = Trim(InvoiceDate)
        ' The stored format is whatever get_DateFormat derives from the trimmed date and the
        ' requested code.
        XTempData.HeaderExchangedDocument.Document_DateFormat = Trim(get_DateFormat(Trim(InvoiceDate), Trim(InvoiceDateFormat)))
        ' The invoice ID is used both as the document ID and as the payment reference.
        XTempData.TradeSettlement.PaymentReference = InvoiceID
        XTempData.HeaderExchangedDocument.Document_ID = InvoiceID
        XTempData.HeaderExchangedDocument.Document_Type = iXML.DocumentType.Invoice
        XTempData.HeaderExchangedDocument.Document_Name = InvoiceName_FreeText
        If InvoiceLanguageID_2Letter_ISO Is Nothing Then InvoiceLanguageID_2Letter_ISO = ""
        XTempData.HeaderExchangedDocument.Document_Language = InvoiceLanguageID_2Letter_ISO
        If XTempData.HeaderExchangedDocument.Document_Language Is Nothing Then XTempData.HeaderExchangedDocument.Document_Language = ""

        ' Trim turns Nothing into "", so a missing or blank note leaves Document_Note untouched. A
        ' real note becomes a one-element list with empty content and subject codes.
        If Trim(InvoiceNote) <> "" Then
            InvoiceNoteList(0).Content = InvoiceNote
            InvoiceNoteList(0).ContentCode = ""
            InvoiceNoteList(0).SubjectCode = ""
            XTempData.HeaderExchangedDocument.Document_Note = InvoiceNoteList
        End If

        ' The new object replaces the shared data. Items, parties and notes collected earlier
        ' through ZUGFeRDData are no longer reachable from it.
        ZUGFeRDData = XTempData

        CreateInvoice = XTempData
        ' Clears any error recorded under Resume Next so it does not show up in the caller's Err
        ' object.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Appends one note instead of replacing the list, unlike SetIncludedNote. Blank content is
    ''' ignored. Content and subject code are trimmed, and ContentCode is always stored empty.
    ''' </summary>
    Public Sub Add_Invoice_Document_Note(ByVal Content As String, ByVal SubjectCode As String) Implements iXML.Add_Invoice_Document_Note
        If Content Is Nothing Then Content = ""
        If SubjectCode Is Nothing Then SubjectCode = ""

        Try
            If Content.Trim <> "" Then
                Dim index As Integer = 0
                If ZUGFeRDData.HeaderExchangedDocument.Document_Note Is Nothing Then
                    ' ReDim Preserve on a Nothing array creates a one-element array, so the first
                    ' note goes to index 0.
                    ReDim Preserve ZUGFeRDData.HeaderExchangedDocument.Document_Note(0)
                    index = 0
                Else
                    ' Grows the array by one. For example, with 2 notes the upper bound becomes 2,
                    ' the length becomes 3, and the new note is written at index 2.
                    ReDim Preserve ZUGFeRDData.HeaderExchangedDocument.Document_Note(ZUGFeRDData.HeaderExchangedDocument.Document_Note.Length)
                    index = ZUGFeRDData.HeaderExchangedDocument.Document_Note.Length - 1
                End If
                ZUGFeRDData.HeaderExchangedDocument.Document_Note(index).Content = Content.Trim
                ZUGFeRDData.HeaderExchangedDocument.Document_Note(index).ContentCode = ""
                ZUGFeRDData.HeaderExchangedDocument.Document_Note(index).SubjectCode = SubjectCode.Trim
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "ApplicableProductCharacteristics"

    ''' <summary>
    ''' Returns 0 when there are no trade items, the index is past the end, or the product has no
    ''' characteristics. A negative index throws inside the Try and also yields 0.
    ''' </summary>
    ReadOnly Property ApplicableProductCharacteristicsCount(ByVal ProductIndex As Integer) As Integer 'Description, Value, TypeCode, ValueMeasure, ValueMeasureUnitCode 
        Get
            Dim counter As Integer = 0
            Try

                If ZUGFeRDData.TradeItems IsNot Nothing Then
                    If ProductIndex < ZUGFeRDData.TradeItems.Length Then
                        If ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics IsNot Nothing Then
                            counter = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics.Length
                        End If
                    End If
                End If
            Catch ex As Exception
                counter = 0
            End Try
            Return counter
        End Get

    End Property

    ''' <summary>
    ''' Fills the ByRef arguments from one characteristic, turning Nothing into "". When either
    ''' index is out of range the arguments keep the values the caller passed in, so callers should
    ''' check ApplicableProductCharacteristicsCount first.
    ''' </summary>
    Public Sub getApplicableProductCharacteristics(ByVal ProductIndex As Integer, ByVal CharacteristicsIndex As Integer, ByRef Description As String, ByRef Value As String, Optional ByRef TypeCode As String = "", Optional ByRef ValueMeasure As String = "", Optional ByRef ValueMeasureUnitCode As String = "") Implements iXML.getApplicableProductCharacteristics
        Try
            If ZUGFeRDData.TradeItems IsNot Nothing Then
                If ProductIndex < ZUGFeRDData.TradeItems.Length Then
                    If ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics IsNot Nothing Then
                        If CharacteristicsIndex < ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics.Length Then
                            Description = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(CharacteristicsIndex).Description
                            If Description Is Nothing Then Description = ""
                            Value = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(CharacteristicsIndex).CharacteristicsValue
                            If Value Is Nothing Then Value = ""

                            TypeCode = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(CharacteristicsIndex).TypeCode
                            If TypeCode Is Nothing Then TypeCode = ""
                            ValueMeasure = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(CharacteristicsIndex).ValueMeasure
                            If ValueMeasure Is Nothing Then ValueMeasure = ""
                            ValueMeasureUnitCode = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(CharacteristicsIndex).ValueMeasureUnitCode
                            If ValueMeasureUnitCode Is Nothing Then ValueMeasureUnitCode = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends one characteristic to the given trade item and returns the new count, which is the
    ''' 1-based position of the entry. It returns 0 when the product index is invalid or an
    ''' exception occurs. For example, a product with 3 characteristics grows to 4, the entry is
    ''' written at index 3, and 4 is returned.
    ''' </summary>
    Public Function addApplicableProductCharacteristics(ByVal ProductIndex As Integer, ByVal Description As String, ByVal Value As String, Optional ByVal TypeCode As String = "", Optional ByVal ValueMeasure As String = "", Optional ByVal ValueMeasureUnitCode As String = "") As Integer Implements iXML.addApplicableProductCharacteristics
        Dim counter As Integer = 0
        Dim resultCounter As Integer = 0
        Try
            If ZUGFeRDData.TradeItems IsNot Nothing Then
                If ProductIndex < ZUGFeRDData.TradeItems.Length Then

                    If ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics Is Nothing Then
                        ' A product without characteristics gets a one-element array, so the new
                        ' entry lands at index 0.
                        ReDim Preserve ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(0)
                    Else
                        ReDim Preserve ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics.Length)
                    End If

                    counter = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics.Length - 1
                    resultCounter = ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics.Length

                    ' Nothing arguments are stored as "", so the getter and later XML output never
                    ' see Nothing here.
                    If Description Is Nothing Then Description = ""
                    ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(counter).Description = Description
                    If Value Is Nothing Then Value = ""
                    ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(counter).CharacteristicsValue = Value

                    If TypeCode Is Nothing Then TypeCode = ""
                    ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(counter).TypeCode = TypeCode
                    If ValueMeasure Is Nothing Then ValueMeasure = ""
                    ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(counter).ValueMeasure = ValueMeasure
                    If ValueMeasureUnitCode Is Nothing Then ValueMeasureUnitCode = ""
                    ZUGFeRDData.TradeItems(ProductIndex).TradeProduct.ApplicableProductCharacteristics(counter).ValueMeasureUnitCode = ValueMeasureUnitCode

                End If
            End If
        Catch ex As Exception

        End Try

        Return resultCounter
    End Function

#End Region

#Region "SetIncludedNote"
    ''' <summary>
    ''' Replaces the whole note list with a single note. Other notes, including ones added by
    ''' Add_Invoice_Document_Note, are dropped. When the content is blank, the first existing note's
    ''' content is reused, so ["A","B"] becomes just "A" and that note's codes are reset.
    ''' </summary>
    Public Sub SetIncludedNote(ByVal Content As String, Optional ByVal SubjectCode As String = "", Optional ByVal ContentCode As String = "") Implements iXML.SetIncludedNote
        'ram:IncludedNote
        'https://www.factur-x.org/profile.html#Extended

        ' "urn:ferd:CrossIndustryDocument:invoice:1p0"
        ' "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"
        Dim NoteList(0) As iXML.DocumentNote

        ' Starts every field of the single note as "" so that unset codes are written as empty
        ' strings, not Nothing.
        NoteList(0).Content = ""
        NoteList(0).ContentCode = ""
        NoteList(0).SubjectCode = ""

        If Content Is Nothing Then Content = ""
        If SubjectCode Is Nothing Then SubjectCode = ""
        If ContentCode Is Nothing Then ContentCode = ""

        If Content.Trim = "" Then
            Try
                ' If there is no note list, or its first note has no content, the exception is
                ' caught and Content becomes "", which leaves the existing notes untouched.
                Content = ZUGFeRDData.HeaderExchangedDocument.Document_Note(0).Content.Trim
                If Content Is Nothing Then Content = ""
            Catch ex As Exception
                Content = ""
            End Try
        End If

        If Content.Trim <> "" Then

            NoteList(0).Content = Content
            ' Subject and content codes are copied only when non-blank, so whitespace-only codes
            ' stay "".
            If SubjectCode.Trim <> "" Then
                NoteList(0).SubjectCode = SubjectCode
            End If
            If ContentCode.Trim <> "" Then
                NoteList(0).ContentCode = ContentCode
            End If

            ZUGFeRDData.HeaderExchangedDocument.Document_Note = NoteList

            ' A content code switches the profile to extended. Once switched, clearing the code in
            ' a later call does not switch it back.
            If ContentCode.Trim <> "" Then
                If Not ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended Then
                    ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                End If
            End If
        End If

    End Sub
#End Region

#End Region

#Region "ZUGFeRDData"

#Region "Property isKOSIT"
    ''' <summary>
    ''' The getter has side effects as well. While is_KOSIT is set, each read forces ZUGfeRDStandard
    ''' to xInvoice, sets both VersionProperties flags and raises a basic profile to comfort.
    ''' Otherwise it clears only IsKosit.
    ''' </summary>
    Public Property isKOSIT() As Boolean
        Get
            On Error Resume Next

            If is_KOSIT Then
                ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                ZUGFeRDData.VersionProperties.IsXRechnung = True
                ZUGFeRDData.VersionProperties.IsKosit = True
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                    ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                End If
            Else
                ZUGFeRDData.VersionProperties.IsKosit = False
            End If
            Return is_KOSIT
        End Get
        Set(value As Boolean)

            On Error Resume Next
            ' is_KOSIT must be set before ZUGfeRDStandard is assigned, because that setter calls
            ' SetXMLAttributeValues, which reads is_KOSIT to choose the KOSIT context string.
            is_KOSIT = value
            If value Then
                ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                ZUGFeRDData.VersionProperties.IsXRechnung = True
                ZUGFeRDData.VersionProperties.IsKosit = True
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                    ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                End If
            Else
                ' Turning KOSIT off clears both flags but keeps the current ZUGfeRDStandard, so
                ' the prefixes stay at 2p0 if they were set that way.
                ZUGFeRDData.VersionProperties.IsKosit = False
                ZUGFeRDData.VersionProperties.IsXRechnung = False
            End If
            is_KOSIT = value
            Err.Clear()

        End Set
    End Property
#End Region


#End Region

    ''' <summary>
    ''' Each read reapplies SetXMLAttributeValues for the stored version, refreshing prefixes and
    ''' the context string. It also resets the flags: the ZUGFeRD version clears both KOSIT and
    ''' XRechnung, while any other value marks the invoice as XRechnung and raises a basic profile
    ''' to comfort.
    ''' </summary>
    Public Property ZUGfeRDStandard() As iXML.ZUGFeRDVersion
        Get
            On Error Resume Next

            SetXMLAttributeValues(ZUGFeRD_Version)

            If ZUGFeRD_Version = iXML.ZUGFeRDVersion.ZUGFeRD Then
                is_KOSIT = False
                ZUGFeRDData.VersionProperties.IsKosit = False
                ZUGFeRDData.VersionProperties.IsXRechnung = False
            Else
                ZUGFeRDData.VersionProperties.IsXRechnung = True
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                    ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                End If
            End If

            Return ZUGFeRD_Version
        End Get
        Set(value As iXML.ZUGFeRDVersion)
            On Error Resume Next

            ' The flags are updated before the version is stored and SetXMLAttributeValues runs,
            ' so is_KOSIT is already False when ZUGFeRD is chosen. Any value other than ZUGFeRD
            ' takes the XRechnung branch.
            If value = iXML.ZUGFeRDVersion.ZUGFeRD Then
                is_KOSIT = False
                ZUGFeRDData.VersionProperties.IsKosit = False
                ZUGFeRDData.VersionProperties.IsXRechnung = False
            Else
                ZUGFeRDData.VersionProperties.IsXRechnung = True
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                    ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                End If
            End If

            ZUGFeRD_Version = value
            SetXMLAttributeValues(value)
            Err.Clear()

        End Set
    End Property


#Region "ZUGFeRD_Version"


#End Region


#Region "SetXMLAttributeValues"
    ''' <summary>
    ''' Only xInvoice selects the "2p0" prefix set. Every other version gets "1p0" and the ferd
    ''' context string.
    ''' </summary>
    Private Sub SetXMLAttributeValues(ByVal zugversion As iXML.ZUGFeRDVersion)
        On Error Resume Next

        If zugversion = iXML.ZUGFeRDVersion.xInvoice Then
            Version = "2p0"
            PrefixURI = PrefixURI2
            Prefixxs = Prefixxs2
            PrefixxsURI = PrefixxsURI2
            PrefixRAMURI = PrefixRAMURI2
            PrefixUDTURI = PrefixUDTURI2

            ' Either flag being set makes both of them True, so is_KOSIT and
            ' VersionProperties.IsKosit are synchronised in both directions here.
            If is_KOSIT Or ZUGFeRDData.VersionProperties.IsKosit Then
                ZUGFeRDData.VersionProperties.IsKosit = True
                is_KOSIT = True
                SpecifiedDocumentContextParameterSTR = "urn:cen.eu:en16931:2017#compliant#urn:xoev-de:kosit:"
            Else
                ZUGFeRDData.VersionProperties.IsKosit = False
                is_KOSIT = False
                ' An extended profile gets the "conformant" string and every other profile the
                ' "compliant" one. The non-KOSIT path also clears the business process parameter.
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.extended Then
                    SpecifiedDocumentContextParameterSTR = "urn:cen.eu:en16931:2017#conformant#urn:factur-x.eu:"
                Else
                    SpecifiedDocumentContextParameterSTR = "urn:cen.eu:en16931:2017#compliant#urn:factur-x.eu:"
                End If
                ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = ""
            End If


        Else
            Version = "1p0"
            PrefixURI = PrefixURI1
            Prefixxs = Prefixxs1
            PrefixxsURI = PrefixxsURI1
            PrefixRAMURI = PrefixRAMURI1
            PrefixUDTURI = PrefixUDTURI1
            SpecifiedDocumentContextParameterSTR = "urn:ferd:CrossIndustryDocument:invoice:"
        End If

        ' A forced parameter overrides the computed string only when it contains a colon, so a
        ' blank or colon-free value is ignored.
        If forecedGuidelineSpecifiedDocumentContextParameter IsNot Nothing Then
            If forecedGuidelineSpecifiedDocumentContextParameter.Contains(":") Then
                SpecifiedDocumentContextParameterSTR = forecedGuidelineSpecifiedDocumentContextParameter
            End If
        End If

        Err.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' Rewrites the ByRef string in place. A non-blank value with a colon has "2p0" turned into
    ''' "1p0", and then the factur-x comfort suffixes are cut off. For example,
    ''' "urn:cen.eu:en16931:2017#compliant#urn:factur-x.eu:2p0:comfort" ends up as
    ''' "urn:cen.eu:en16931:2017".
    ''' </summary>
    Private Sub set_SpecifiedDocumentContextParameterSTR_Version(ByRef data As String)
        On Error Resume Next

        If data IsNot Nothing Then
            If Not data.Trim = "" Then
                If data.Contains(":") Then
                    data = data.Replace("2p0", "1p0")
                End If
            End If
        End If
        ' For a Nothing value these Replace calls throw, Resume Next skips them, and data stays
        ' Nothing.
        data = data.Replace("#compliant#urn:factur-x.eu:1p0:comfort", "")
        data = data.Replace("#conformant#urn:factur-x.eu:1p0:comfort", "")
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Makes sure the invoice has at least one payment-means entry by adding a NotDefined one with
    ''' empty values when the count is below 1. Errors while counting or adding are swallowed.
    ''' </summary>
    Private Sub FixPaymentMeans()
        Try
            Dim count As Integer = InvoicePaymentMeansCount
            If count < 1 Then
                AddPaymentMeans(iXML.Payment_Means.NotDefined, "", "", "", "", "", "", "", False, "", "")
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
