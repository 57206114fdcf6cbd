' Maps the top-level child elements of a UBL invoice onto the ZUGFeRDData model held by this
' class. ParseUBLNodes walks the given node array once. It normalises each element name to
' lowercase without its namespace prefix and dispatches on that name. Simple header values are
' copied directly, and dates that are not already 8 characters long are converted. Tax totals,
' allowances, invoice lines, parties and delivery locations are handed to the ParseUBL helpers of
' the same class. Counters local to the call give notes, payment means and lines consecutive array
' positions, and nodes are handled strictly in array order, so a value captured from one element
' is only seen by elements that come after it.
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Microsoft.VisualBasic

Imports JalroMex.NET
Imports LorbeLio
Imports Microsoft.Xades

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace AlviNia
Partial Public Class XML
    Implements iXML


#Region "Protected functions to parse values"

    ''' <summary>
    ''' Fills ZUGFeRDData from an array of UBL nodes; Nothing entries in the array and a Nothing
    ''' array are both skipped without error. Each node is matched by its local name only, so any of
    ''' cbc:, cac: or no prefix reaches the same branch.
    ''' </summary>
    Private Sub ParseUBLNodes(ByVal Nodes() As XmlNode)
        ' Any runtime error inside the loop skips to the next statement, so one malformed element
        ' leaves its own fields partly filled and parsing continues with the remaining statements
        ' and nodes.
        On Error Resume Next

        Dim cilNode As XmlNode = Nothing
        Dim nodeName As String     'Lowercase-Name-Vergleich
        ' Zero-based position of the next InvoiceLine; it only grows when an InvoiceLine node is
        ' met, so the first line gets index 0.
        Dim lTradeItemIndex As Long 'Zähler der Produkte
        ' lNotesNode is both the next free slot in Document_Note and, after the loop, the number
        ' of notes stored.
        Dim lNotesNode, tmpLineID As Integer
        Dim lPaymentMeansNode, lPaymentTermsNode As Integer
        Dim tmpContentCode As String
        Dim udValue As String
        ' Filled only by a TaxPointDate node and read only by the TaxTotal branch, so it reaches
        ' ParseUBLTAX only when TaxPointDate precedes TaxTotal in the array; otherwise the empty
        ' string is passed.
        Dim tmpTaxDueDate As String = ""


        lPaymentMeansNode = 0
        lNotesNode = 0
        lPaymentTermsNode = 0
        lTradeItemIndex = 0
        ' LineIDCounter and LineIDs are class fields, not locals; resetting them here keeps
        ' line-ID state from a previous parse out of this one.
        LineIDCounter = 0
        LineIDs = New Collection

        ' The LegalMonetaryTotal branch calls Trim on this code, so it is forced to an empty
        ' string up front to keep that call from failing on Nothing.
        If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode Is Nothing Then
            ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = ""
        End If

        If Nodes Is Nothing = False Then
            For Each cilNode In Nodes
                If cilNode Is Nothing = False Then
                    Dim tmpValue As String
                    Dim tmpPrefix As String = ""

                    'Read the node name
                    nodeName = LCase(Trim(cilNode.Name))
                    ' A name such as "cbc:IssueDate" becomes "cbc:issuedate" after LCase, the part
                    ' before the colon is kept in tmpPrefix and "issuedate" is used for matching.
                    If InStr(nodeName, ":") > 0 Then
                        'Wenn ein Prefix besteht, Prefix entfernen
                        tmpPrefix = Split(nodeName, ":")(0)
                        nodeName = Split(nodeName, ":")(1).ToLower
                    End If

                    ' Each Case compares against LCase of a mixed-case literal, so the literals
                    ' can be written in UBL spelling while matching stays case-insensitive.
                    Select Case nodeName
                        ' Any non-empty CustomizationID marks the document as KOSIT/XRechnung; the
                        ' value itself is not stored.
                        Case LCase("customizationid")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                'Ist Kosit
                                isKOSIT = True
                                ZUGFeRDData.VersionProperties.IsKosit = True
                                ZUGFeRDData.VersionProperties.IsXRechnung = True
                            End If

                        ' ProfileID sets the same flags as CustomizationID and additionally stores
                        ' the value as the business process context parameter.
                        Case LCase("ProfileID")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                'Ist Kosit
                                isKOSIT = True
                                ZUGFeRDData.VersionProperties.IsKosit = True
                                ZUGFeRDData.VersionProperties.IsXRechnung = True
                                ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = tmpValue
                            End If


                        Case LCase("issuedate")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ' An 8-character value is taken as already in the compact form;
                                ' any other length, for example a 10-character hyphenated date,
                                ' goes through convertUBLdateToCII.
                                If tmpValue.Length <> 8 Then
                                    tmpValue = convertUBLdateToCII(tmpValue)
                                End If

                                ZUGFeRDData.HeaderExchangedDocument.Document_Date = tmpValue
                                ' Both the document and the complete date format are set to "102"
                                ' together with the converted date string.
                                ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = "102"
                                ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = "102"
                            End If

                        Case LCase("duedate")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                If tmpValue.Length <> 8 Then
                                    tmpValue = convertUBLdateToCII(tmpValue)
                                End If

                                ' DueDate becomes a payment term carrying only the due date and
                                ' its format; all other term fields are left empty.
                                AddTradePaymentTerms("", tmpValue, "102", "", "", "", "", "", "")
                            End If

                        Case LCase("taxpointdate")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                If tmpValue.Length <> 8 Then
                                    tmpValue = convertUBLdateToCII(tmpValue)
                                End If

                                ' Only stored here; see the tax due date variable above for when
                                ' it is used.
                                tmpTaxDueDate = tmpValue
                            End If

                        Case LCase("invoiceperiod")
                            ' StartDate and EndDate are read independently, so a period with only
                            ' one of the two still produces a billing period with the other left
                            ' empty.
                            Dim startDate = GetUBLXMLValue("StartDate", cilNode, nodeName, "", "")
                            Dim endDate = GetUBLXMLValue("EndDate", cilNode, nodeName, "", "")
                            If startDate Is Nothing Then startDate = ""
                            If endDate Is Nothing Then endDate = ""
                            ' The single-line nested If converts a date only when it is non-empty
                            ' and not already 8 characters long.
                            If startDate <> "" Then If startDate.Length <> 8 Then startDate = convertUBLdateToCII(startDate)
                            If endDate <> "" Then If endDate.Length <> 8 Then endDate = convertUBLdateToCII(endDate)
                            If startDate <> "" Or endDate <> "" Then
                                WriteBillingPeriod(startDate, endDate, "102")
                            End If

                        ' Only a top-level ID node reaches this branch; IDs nested in references,
                        ' parties or lines are read by their own branches or helpers and never
                        ' overwrite the document ID.
                        Case LCase("id")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ZUGFeRDData.HeaderExchangedDocument.Document_ID = tmpValue
                            End If

                        Case LCase("invoicetypecode")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ZUGFeRDData.HeaderExchangedDocument.Document_Type = tmpValue
                            End If


                        ' A note may start with a five-character code block framed by '#'. For
                        ' example, "#ABC#Text" yields ContentCode "ABC" and Content "Text".
                        Case LCase("note")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                tmpContentCode = ""
                                ' The length must exceed 5, so a note that is exactly "#ABC#" is
                                ' kept whole as content with an empty code.
                                If tmpValue.Length > 5 Then
                                    tmpContentCode = Left(tmpValue, 5)
                                    If tmpContentCode.StartsWith("#") And tmpContentCode.EndsWith("#") Then
                                        ' Every '#' inside the five-character block is removed and
                                        ' the rest trimmed. The content keeps everything after the
                                        ' fifth character, with any leading space intact.
                                        tmpContentCode = Replace(tmpContentCode, "#", "").Trim
                                        tmpValue = Right(tmpValue, tmpValue.Length - 5)
                                    Else
                                        tmpContentCode = ""
                                    End If
                                End If

                                'only add note if not empty
                                Array.Resize(ZUGFeRDData.HeaderExchangedDocument.Document_Note, lNotesNode + 1)
                                ZUGFeRDData.HeaderExchangedDocument.Document_Note(lNotesNode).Content = tmpValue
                                ZUGFeRDData.HeaderExchangedDocument.Document_Note(lNotesNode).ContentCode = tmpContentCode
                                lNotesNode = lNotesNode + 1
                            End If


                        Case LCase("originatordocumentreference")
                            ' Only the ID of the originator reference is used. It is written into
                            ' the contract referenced document with its date and format cleared,
                            ' replacing any earlier value there.
                            tmpValue = GetUBLXMLValue("ID", cilNode, "OriginatorDocumentReference", "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID = tmpValue
                                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date = ""
                                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat = ""
                            End If

                        Case LCase("AdditionalDocumentReference")
                            ' Receives the schemeID attribute of the reference ID from the next
                            ' call and is passed on as the reference code list.
                            Dim tmpRefereneCodeList = ""

                            Dim tmpID = GetUBLXMLValue("ID", cilNode, "AdditionalDocumentReference", "schemeID", tmpRefereneCodeList)
                            Dim tmpTypeCode = GetUBLXMLValue("DocumentTypeCode", cilNode, "AdditionalDocumentReference", "", "")
                            Dim tmpDescription = GetUBLXMLValue("DocumentDescription", cilNode, "AdditionalDocumentReference", "", "")
                            Dim tmpAttributeName As String = "mimeCode"
                            Dim IncludedBinaryObjectMimeCode As String = ""
                            ' The embedded object is read twice with different attribute names,
                            ' once for mimeCode and once for filename. The second call reassigns
                            ' IncludedBinaryObject with the same element content while filling the
                            ' filename.
                            Dim IncludedBinaryObject = GetUBLXMLValue("EmbeddedDocumentBinaryObject", cilNode, "Attachment", tmpAttributeName, IncludedBinaryObjectMimeCode)
                            tmpAttributeName = "filename"
                            Dim IncludedBinaryObjectFilename As String = ""
                            IncludedBinaryObject = GetUBLXMLValue("EmbeddedDocumentBinaryObject", cilNode, "Attachment", tmpAttributeName, IncludedBinaryObjectFilename)

                            If tmpID Is Nothing Then tmpID = ""
                            If tmpDescription Is Nothing Then tmpDescription = ""
                            If IncludedBinaryObjectMimeCode Is Nothing Then IncludedBinaryObjectMimeCode = ""
                            If IncludedBinaryObject Is Nothing Then IncludedBinaryObject = ""
                            If IncludedBinaryObjectFilename Is Nothing Then IncludedBinaryObjectFilename = ""
                            If tmpRefereneCodeList Is Nothing Then tmpRefereneCodeList = ""
                            If tmpTypeCode Is Nothing Then tmpTypeCode = ""

                            ' A missing or blank DocumentTypeCode defaults to "916" before the
                            ' reference is added.
                            If tmpTypeCode.Trim = "" Then tmpTypeCode = "916"

                            ' References without an ID are dropped entirely, even when they carry
                            ' an embedded attachment.
                            If tmpID <> "" Then
                                Call Add_AdditionalReferencedDocument(tmpID, "", tmpTypeCode, "", IncludedBinaryObject, IncludedBinaryObjectFilename, "", "", tmpRefereneCodeList, IncludedBinaryObjectMimeCode)
                            End If

                        Case LCase("ContractDocumentReference")
                            tmpValue = GetUBLXMLValue("ID", cilNode, "ContractDocumentReference", "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ' Goes through AddContractReferencedDocument with only the ID,
                                ' unlike the originator reference above, which writes the fields
                                ' directly.
                                Call AddContractReferencedDocument(tmpValue, "", "")
                            End If

                        Case LCase("documentcurrencycode")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ' An explicit DocumentCurrencyCode always wins. Currency
                                ' attributes in the totals only fill the code while it is still
                                ' blank.
                                ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpValue
                            End If
                        Case LCase("TaxCurrencyCode")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ZUGFeRDData.TradeSettlement.TAXCurrencyCode = tmpValue
                            End If

                        Case LCase("BuyerReference")
                            tmpValue = GetUBLXMLValue(nodeName, cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                ZUGFeRDData.Buyer.BuyerReference = tmpValue
                            End If

                        Case LCase("projectreference")
                            ' The project name argument is left empty; only the ID of
                            ' ProjectReference is taken.
                            tmpValue = GetUBLXMLValue("ID", cilNode, nodeName, "", "")
                            If tmpValue Is Nothing Then tmpValue = ""
                            If tmpValue <> "" Then
                                Call AddSpecifiedProcuringProject(tmpValue, "")

                            End If

                        Case LCase("OrderReference")
                            ' The buyer's order ID and the seller's SalesOrderID go to two
                            ' different fields of the same referenced document and are set
                            ' independently.
                            Dim tmpOrderReference = GetUBLXMLValue("ID", cilNode, nodeName, "", "")
                            Dim tmpSalesOrderID = GetUBLXMLValue("SalesOrderID", cilNode, nodeName, "", "")
                            If tmpOrderReference Is Nothing Then tmpOrderReference = ""
                            If tmpSalesOrderID Is Nothing Then tmpSalesOrderID = ""

                            If tmpOrderReference <> "" Then
                                ZUGFeRDData.Seller.OrderReferencedDocument.ID = tmpOrderReference
                            End If
                            If tmpSalesOrderID <> "" Then
                                ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = tmpSalesOrderID
                            End If

                        Case LCase("Delivery")
                            ' Only ActualDeliveryDate is read here; the delivery location in the
                            ' same node is handled by ParseDeliveryLocation below.
                            Dim tmpDeliveryDate = GetUBLXMLValue("ActualDeliveryDate", cilNode, nodeName, "", "")
                            If tmpDeliveryDate Is Nothing Then tmpDeliveryDate = ""
                            If tmpDeliveryDate <> "" Then
                                If tmpDeliveryDate.Length <> 8 Then
                                    tmpDeliveryDate = convertUBLdateToCII(tmpDeliveryDate)
                                End If
                                ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date = tmpDeliveryDate
                                ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat = "102"
                            End If

                            ' Called even when no delivery date was found, so a Delivery node with
                            ' only a location is still parsed.
                            Call ParseDeliveryLocation(cilNode)


                        Case LCase("PaymentTerms")
                            ' Only the Note text of PaymentTerms is used, written into the
                            ' Description of the slot at lPaymentTermsNode.
                            Dim tmpNote = GetUBLXMLValue("Note", cilNode, nodeName, "", "")
                            If tmpNote Is Nothing Then tmpNote = ""
                            If tmpNote <> "" Then
                                Array.Resize(ZUGFeRDData.TradeSettlement.TradePaymentTerms, lPaymentTermsNode + 1)
                                ZUGFeRDData.TradeSettlement.TradePaymentTerms(lPaymentTermsNode).Description = tmpNote
                            End If


                        Case LCase("LegalMonetaryTotal")
                            ' Each local starts at "0.00", and a Nothing result from the lookup is
                            ' replaced by "0.00" again. A missing element therefore still produces
                            ' a zero summation.
                            Dim docSum_LineTotalAmount As String = "0.00"
                            Dim docSum_GrandTotalAmount As String = "0.00"
                            Dim docSum_DuePayableAmount As String = "0.00"
                            Dim docSum_TaxBasisTotalAmount As String = "0.00"
                            Dim docSum_TaxTotalAmount As String = "0.00"
                            Dim docSum_RoundingAmount As String = "0.00"
                            Dim docSum_AllowanceTotalAmount As String = "0.00"
                            Dim docSum_ChargeTotalAmount As String = "0.00"
                            Dim docSum_PrepaidAmount As String = "0.00"
                            Dim tmpCI As String = "currencyID"
                            Dim tmpCV As String = ""

                            ' All summations are reset to zero first, so a LegalMonetaryTotal node
                            ' overwrites totals from any earlier node instead of mixing with them.
                            ' TaxBasisTotalAmount is not in this reset list.
                            AddMonetarySummation("0.00", iXML.SummationType.LineTotalAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.ChargeTotalAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.AllowanceTotalAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.TaxTotalAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.GrandTotalAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.TotalPrepaidAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.DuePayableAmount, "")
                            AddMonetarySummation("0.00", iXML.SummationType.RoundingAmount, "")

                            tmpCV = ""
                            ' tmpCV is cleared before each lookup and read afterwards as the
                            ' currencyID of that amount. A currency from one amount therefore
                            ' never leaks into the next.
                            docSum_LineTotalAmount = GetUBLXMLValue("LineExtensionAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_LineTotalAmount Is Nothing Then docSum_LineTotalAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_LineTotalAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_LineTotalAmount.Trim, iXML.SummationType.LineTotalAmount, tmpCV)
                                ' The first amount that carries a currencyID fills a still-blank
                                ' invoice currency; later ones leave it unchanged.
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            tmpCV = ""
                            docSum_TaxBasisTotalAmount = GetUBLXMLValue("TaxExclusiveAmount ", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_TaxBasisTotalAmount Is Nothing Then docSum_TaxBasisTotalAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_TaxBasisTotalAmount.Trim <> "" Then
                                ' The tax basis is only written when the stored value is blank or
                                ' made only of zeros and dots. A non-zero basis already present is
                                ' kept.
                                Dim tmpExistingVal = GetMonetarySummation(iXML.SummationType.TaxBasisTotalAmount)
                                If tmpExistingVal Is Nothing Then tmpExistingVal = ""

                                ' Stripping every '0' and '.' leaves an empty string exactly for
                                ' values like "", "0" or "0.00". For example, "100.50" leaves "15"
                                ' and counts as non-zero.
                                If tmpExistingVal.Trim.Replace("0", "").Replace(".", "").Trim = "" Then
                                    AddMonetarySummation(docSum_TaxBasisTotalAmount, iXML.SummationType.TaxBasisTotalAmount, tmpCV)
                                End If

                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            tmpCV = ""
                            docSum_GrandTotalAmount = GetUBLXMLValue("TaxInclusiveAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_GrandTotalAmount Is Nothing Then docSum_GrandTotalAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_GrandTotalAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_GrandTotalAmount, iXML.SummationType.GrandTotalAmount, tmpCV)
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            ' The tax total is never read from the XML here; it is derived from
                            ' the two totals above, and only when both are non-zero by the same
                            ' strip test.
                            If docSum_TaxBasisTotalAmount Is Nothing = False And docSum_GrandTotalAmount Is Nothing = False Then
                                If docSum_TaxBasisTotalAmount.Trim.Replace("0", "").Replace(".", "") <> "" And docSum_GrandTotalAmount.Trim.Replace("0", "").Replace(".", "") <> "" Then
                                    ' Example: TaxInclusiveAmount "119.00" and TaxExclusiveAmount
                                    ' "100.00" give 19, which is formatted with Double2Str using 4
                                    ' as its second argument.
                                    Dim tmpdocSum_TaxTotalAmount As Double = PlainHelper.Str2Double(docSum_GrandTotalAmount, False) - PlainHelper.Str2Double(docSum_TaxBasisTotalAmount, False)

                                    ' A zero or negative difference leaves the tax total at the
                                    ' "0.00" set by the reset above. The derived value uses the
                                    ' invoice currency as it stands at this point.
                                    If tmpdocSum_TaxTotalAmount > 0 Then
                                        docSum_TaxTotalAmount = PlainHelper.Double2Str(tmpdocSum_TaxTotalAmount, 4)
                                        If docSum_TaxTotalAmount.Trim <> "" Then
                                            AddMonetarySummation(docSum_TaxTotalAmount, iXML.SummationType.TaxTotalAmount, ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode)
                                        End If
                                    End If
                                End If
                            End If

                            tmpCV = ""
                            ' Allowance, charge, prepaid, rounding and payable totals each follow
                            ' the same pattern as LineExtensionAmount: read with their currencyID,
                            ' store, then fill a blank invoice currency.
                            docSum_AllowanceTotalAmount = GetUBLXMLValue("AllowanceTotalAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_AllowanceTotalAmount Is Nothing Then docSum_AllowanceTotalAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_AllowanceTotalAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_AllowanceTotalAmount, iXML.SummationType.AllowanceTotalAmount, tmpCV)
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            tmpCV = ""
                            docSum_ChargeTotalAmount = GetUBLXMLValue("ChargeTotalAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_ChargeTotalAmount Is Nothing Then docSum_ChargeTotalAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_ChargeTotalAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_ChargeTotalAmount, iXML.SummationType.ChargeTotalAmount, tmpCV)
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            tmpCV = ""
                            docSum_PrepaidAmount = GetUBLXMLValue("PrepaidAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_PrepaidAmount Is Nothing Then docSum_PrepaidAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_PrepaidAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_PrepaidAmount, iXML.SummationType.TotalPrepaidAmount, tmpCV)
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            tmpCV = ""
                            ' PayableRoundingAmount is stored as the rounding summation and
                            ' PayableAmount, below, as the due payable amount.
                            docSum_RoundingAmount = GetUBLXMLValue("PayableRoundingAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_RoundingAmount Is Nothing Then docSum_RoundingAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_RoundingAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_RoundingAmount, iXML.SummationType.RoundingAmount, tmpCV)
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                            tmpCV = ""
                            docSum_DuePayableAmount = GetUBLXMLValue("PayableAmount", cilNode, nodeName, tmpCI, tmpCV)
                            If docSum_DuePayableAmount Is Nothing Then docSum_DuePayableAmount = "0.00"
                            If tmpCV Is Nothing Then tmpCV = ""
                            If docSum_DuePayableAmount.Trim <> "" Then
                                AddMonetarySummation(docSum_DuePayableAmount, iXML.SummationType.DuePayableAmount, tmpCV)
                                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = tmpCV.Trim
                            End If

                        Case LCase("paymentmeans")
                            ' The mandate ID is read but not stored in this branch.
                            Dim PaymentMeansCode = GetUBLXMLValue("PaymentMeansCode", cilNode, nodeName, "", "")
                            Dim PaymentMandateID = GetUBLXMLValue("ID", cilNode, "PaymentMandate", "", "")
                            Dim PaymentID = GetUBLXMLValue("PaymentID", cilNode, nodeName, "", "")
                            If PaymentMeansCode Is Nothing Then PaymentMeansCode = ""
                            If PaymentMandateID Is Nothing Then PaymentMandateID = ""
                            If PaymentID Is Nothing Then PaymentID = ""

                            ' With several PaymentMeans nodes, each non-empty PaymentID overwrites
                            ' PaymentReference, so the last one in document order remains.
                            If PaymentID.Trim <> "" Then
                                PaymentReference = PaymentID.Trim
                            End If
                            ' Only direct children are examined. Each payee or payer account found
                            ' becomes its own PaymentMeans entry sharing this node's
                            ' PaymentMeansCode.
                            For Each PMNode As XmlNode In cilNode.ChildNodes
                                ' Names are compared in full after lowercasing, so only the
                                ' unprefixed and the cac-prefixed spellings match here, unlike the
                                ' prefix-stripping used for top-level nodes.
                                If PMNode.Name.ToLower = "cac:PayeeFinancialAccount".ToLower Or PMNode.Name.ToLower = "PayeeFinancialAccount".ToLower Then
                                    Dim tmpIBAN = GetUBLXMLValue("ID", PMNode, "PayeeFinancialAccount", "", "")

                                    ' The BIC is looked for first as the ID under
                                    ' FinancialInstitutionBranch; a value equal to the IBAN is
                                    ' treated as no BIC.
                                    Dim tmpBIC = GetUBLXMLValue("ID", PMNode, "FinancialInstitutionBranch", "", "")
                                    If tmpBIC Is Nothing Then tmpBIC = ""
                                    If tmpBIC Is Nothing Then tmpBIC = ""
                                    If tmpBIC.Trim = tmpIBAN Then tmpBIC = ""

                                    ' Fallback: the ID under FinancialInstitution is accepted only
                                    ' when its schemeID is "bic" in any letter case, and again
                                    ' only if it differs from the IBAN.
                                    If tmpBIC = "" Then
                                        Dim tmpsCheme = "schemeID"
                                        Dim tmpBIC_Scheme = ""
                                        Dim tmpBIC_Value = ""

                                        tmpBIC_Value = GetUBLXMLValue("ID", PMNode, "FinancialInstitution", tmpsCheme, tmpBIC_Scheme)
                                        If tmpBIC_Value Is Nothing Then tmpBIC_Value = ""
                                        If tmpsCheme Is Nothing Then tmpsCheme = ""
                                        If tmpBIC_Scheme Is Nothing Then tmpBIC_Scheme = ""

                                        If tmpBIC_Scheme.Trim.ToLower = "bic" Then
                                            tmpBIC = tmpBIC_Value

                                            If tmpBIC.Trim = tmpIBAN Then tmpBIC = ""
                                        End If
                                    End If


                                    Dim tmpContoBez = GetUBLXMLValue("Name", PMNode, "PayeeFinancialAccount", "", "")

                                    If tmpIBAN Is Nothing Then tmpIBAN = ""
                                    If tmpContoBez Is Nothing Then tmpContoBez = ""

                                    ' An account is recorded only when both its IBAN and the
                                    ' PaymentMeansCode are non-empty; otherwise no slot is added
                                    ' and the counter stays unchanged.
                                    If tmpIBAN.Trim <> "" And PaymentMeansCode.Trim <> "" Then
                                        Array.Resize(ZUGFeRDData.TradeSettlement.PaymentMeans, lPaymentMeansNode + 1)
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).TypeCode = PaymentMeansCode

                                        ' Payee accounts fill the creditor side; name and BIC are
                                        ' set only when non-empty.
                                        If tmpIBAN.Trim <> "" Then ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).CreditorFinancialAccount.IBANID = tmpIBAN
                                        If tmpContoBez.Trim <> "" Then ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).CreditorFinancialAccount.AccountName = tmpContoBez

                                        If tmpBIC.Trim <> "" Then ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).CreditorFinancialAccount.FinancialInstitution.BICID = tmpBIC
                                        lPaymentMeansNode = lPaymentMeansNode + 1
                                    End If
                                End If

                                ' Same lookup as for the payee account, but the result fills the
                                ' debtor side of the entry.
                                If PMNode.Name.ToLower = "cac:PayerFinancialAccount".ToLower Or PMNode.Name.ToLower = "PayerFinancialAccount".ToLower Then
                                    Dim tmpIBAN = GetUBLXMLValue("ID", PMNode, "PayerFinancialAccount", "", "")

                                    Dim tmpBIC = GetUBLXMLValue("ID", PMNode, "FinancialInstitutionBranch", "", "")
                                    If tmpBIC Is Nothing Then tmpBIC = ""
                                    If tmpBIC.Trim = tmpIBAN Then tmpBIC = ""

                                    If tmpBIC = "" Then
                                        Dim tmpsCheme = "schemeID"
                                        Dim tmpBIC_Scheme = ""
                                        Dim tmpBIC_Value = ""

                                        tmpBIC_Value = GetUBLXMLValue("ID", PMNode, "FinancialInstitution", tmpsCheme, tmpBIC_Scheme)
                                        If tmpBIC_Value Is Nothing Then tmpBIC_Value = ""
                                        If tmpsCheme Is Nothing Then tmpsCheme = ""
                                        If tmpBIC_Scheme Is Nothing Then tmpBIC_Scheme = ""

                                        If tmpBIC_Scheme.Trim.ToLower = "bic" Then
                                            tmpBIC = tmpBIC_Value

                                            If tmpBIC.Trim = tmpIBAN Then tmpBIC = ""
                                        End If
                                    End If


                                    Dim tmpContoBez = GetUBLXMLValue("Name", PMNode, "PayerFinancialAccount", "", "")

                                    If tmpIBAN Is Nothing Then tmpIBAN = ""
                                    If tmpContoBez Is Nothing Then tmpContoBez = ""

                                    ' Payer accounts share the same counter as payee accounts, so
                                    ' both kinds are interleaved in one PaymentMeans array in
                                    ' document order.
                                    If tmpIBAN.Trim <> "" And PaymentMeansCode.Trim <> "" Then
                                        Array.Resize(ZUGFeRDData.TradeSettlement.PaymentMeans, lPaymentMeansNode + 1)
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).TypeCode = PaymentMeansCode

                                        If tmpIBAN.Trim <> "" Then ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).DebtorFinancialAccount.IBANID = tmpIBAN
                                        If tmpContoBez.Trim <> "" Then ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).DebtorFinancialAccount.AccountName = tmpContoBez

                                        If tmpBIC.Trim <> "" Then ZUGFeRDData.TradeSettlement.PaymentMeans(lPaymentMeansNode).DebtorFinancialAccount.FinancialInstitution.BICID = tmpBIC
                                        lPaymentMeansNode = lPaymentMeansNode + 1
                                    End If
                                End If
                            Next

                        Case LCase("taxtotal")
                            ' Tax details are parsed by ParseUBLTAX together with the tax point
                            ' date collected so far.
                            ParseUBLTAX(cilNode, tmpTaxDueDate)

                        Case LCase("AllowanceCharge")
                            ' Document-level allowances and charges are handled entirely by
                            ' ParseUBLAllowanceCharge.
                            ParseUBLAllowanceCharge(cilNode)

                        Case LCase("InvoiceLine")
                            ' Each InvoiceLine gets the next zero-based index, so lines are
                            ' numbered in the order they appear in the array.
                            ParseUBLTradeItem(cilNode, CInt(lTradeItemIndex))
                            lTradeItemIndex = lTradeItemIndex + 1

                        Case LCase("AccountingSupplierParty")
                            ' The four party roles share one parser, distinguished only by the
                            ' ZUGFeRD_PartyType passed in.
                            Call ParseUBLParty(cilNode, ZUGFeRD_PartyType.Supplier)

                        Case LCase("AccountingCustomerParty")
                            Call ParseUBLParty(cilNode, ZUGFeRD_PartyType.Buyer)

                        Case LCase("TaxRepresentativeParty")
                            Call ParseUBLParty(cilNode, ZUGFeRD_PartyType.Tax_representative)

                        Case LCase("PayeeParty")
                            Call ParseUBLParty(cilNode, ZUGFeRD_PartyType.Payee)

                        ' Unrecognised elements are ignored; their name is only kept in udValue.
                        Case Else
                            udValue = ""
                            udValue = nodeName
                    End Select
                End If
            Next
        End If

        ' Clears any error left over from On Error Resume Next so the caller does not see a stale
        ' Err state.
        Err.Clear()
    End Sub


#End Region

End Class
End Namespace
