' Reads the settlement block of one trade line item from an invoice XML node and copies its values
' into ZUGFeRDData.TradeItems(ID): tax codes and rates, the line total and its currency, a billing
' period, allowances and charges, referenced documents and receivable accounting accounts. Each
' value is looked up through GetXMLValue, first by its "ram:"-prefixed name and then by bare
' names, so prefixed and unprefixed documents fill the same fields. Repeated elements are found by
' searching a private copy of the node, which keeps each search inside this item. Finding an
' exemption reason or code also switches the shared ZUGFeRD_Profile to extended and clears
' isKOSIT. Runtime errors are suppressed throughout, and the error state is cleared on exit.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Xml
Imports System


Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Microsoft.Xades

Imports System.Drawing.Imaging

Namespace AlviNia
Partial Public Class XML
    Implements iXML


    ''' <summary>
    ''' ID picks the entry of ZUGFeRDData.TradeItems that receives every value read here, so that
    ''' item must exist before the call. Count is accepted but never read in this method.
    ''' </summary>
    Private Sub Parse_SpecifiedSupplyChainTradeSettlement(Node As XmlNode, Optional ID As Integer = 0, Optional Count As Integer = 0)

        ' With Resume Next, a failing statement is skipped and parsing carries on with the next
        ' one. This covers cases such as an ID beyond the bounds of TradeItems or XML that cannot
        ' be loaded, and it can leave an item partly filled instead of raising an exception.
        On Error Resume Next

        ' Passed as the attribute name to every line-total lookup, so whichever container supplies
        ' the amount also supplies its currencyID.
        Dim CurrencyAttributeName As String = "currencyID"
        ' Starts empty. If it is still empty once the amount has been found, the invoice-level
        ' currency is used instead further down.
        Dim LineTotalCurrency As String = ""

        ' Each tax field is first looked up as the prefixed element under a prefixed
        ' ram:ApplicableTradeTax parent. The blocks further down retry with bare names only when
        ' this first attempt yields nothing usable.
        Dim TypeCode As String = GetXMLValue("ram:TypeCode", Node, "ram:ApplicableTradeTax")
        Dim CategoryCode As String = GetXMLValue("ram:CategoryCode", Node, "ram:ApplicableTradeTax")
        Dim ApplicablePercent As String = GetXMLValue("ram:ApplicablePercent", Node, "ram:ApplicableTradeTax")
        Dim RateApplicablePercent As String = GetXMLValue("ram:RateApplicablePercent", Node, "ram:RateApplicablePercent")
        Dim ExemptionReason As String = GetXMLValue("ram:ExemptionReason", Node, "ram:ApplicableTradeTax")
        Dim ExemptionReasonCode As String = GetXMLValue("ram:ExemptionReasonCode", Node, "ram:ApplicableTradeTax")

        ' CurrencyAttributeName names the attribute to read. LineTotalCurrency is read back after the lookups
        ' as that attribute's value on the amount element found.
        Dim LineTotalAmount As String = GetXMLValue("ram:LineTotalAmount", Node, "ram:SpecifiedTradeSettlementMonetarySummation", CurrencyAttributeName, LineTotalCurrency)

        ' Null results become empty strings here so that the Trim checks below never operate on
        ' Nothing.
        If TypeCode Is Nothing Then TypeCode = ""
        If CategoryCode Is Nothing Then CategoryCode = ""
        If ApplicablePercent Is Nothing Then ApplicablePercent = ""
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
        If ExemptionReason Is Nothing Then ExemptionReason = ""
        If ExemptionReasonCode Is Nothing Then ExemptionReasonCode = ""
        If LineTotalAmount Is Nothing Then LineTotalAmount = ""

        ' The same pattern repeats for each field. A blank or whitespace-only prefixed result
        ' triggers one retry with the bare element and parent names, and a Nothing from the retry
        ' is again turned into "". The value that is finally stored is not trimmed.
        If TypeCode Is Nothing Then TypeCode = ""
        If Trim(TypeCode) = "" Then
            TypeCode = GetXMLValue("TypeCode", Node, "ApplicableTradeTax")
        End If
        If TypeCode Is Nothing Then TypeCode = ""

        If CategoryCode Is Nothing Then CategoryCode = ""
        If Trim(CategoryCode) = "" Then
            CategoryCode = GetXMLValue("CategoryCode", Node, "ApplicableTradeTax")
        End If
        If CategoryCode Is Nothing Then CategoryCode = ""

        If ApplicablePercent Is Nothing Then ApplicablePercent = ""
        If Trim(ApplicablePercent) = "" Then
            ApplicablePercent = GetXMLValue("ApplicablePercent", Node, "ApplicableTradeTax")
        End If
        If ApplicablePercent Is Nothing Then ApplicablePercent = ""

        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
        If Trim(RateApplicablePercent) = "" Then
            RateApplicablePercent = GetXMLValue("RateApplicablePercent", Node, "ApplicableTradeTax")
        End If
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""

        If ExemptionReason Is Nothing Then ExemptionReason = ""
        If Trim(ExemptionReason) = "" Then
            ExemptionReason = GetXMLValue("ExemptionReason", Node, "ApplicableTradeTax")
        End If
        If ExemptionReason Is Nothing Then ExemptionReason = ""

        If ExemptionReasonCode Is Nothing Then ExemptionReasonCode = ""
        If Trim(ExemptionReasonCode) = "" Then
            ExemptionReasonCode = GetXMLValue("ExemptionReasonCode", Node, "ApplicableTradeTax")
        End If
        If ExemptionReasonCode Is Nothing Then ExemptionReasonCode = ""

        ' The line total is tried in up to four places, in order: prefixed, then bare, under
        ' SpecifiedTradeSettlementMonetarySummation, then bare under the Line and Header variants
        ' of that container. The first non-blank result ends the chain. Every attempt writes into
        ' the same LineTotalCurrency variable.
        If LineTotalAmount Is Nothing Then LineTotalAmount = ""
        If Trim(LineTotalAmount) = "" Then
            LineTotalAmount = GetXMLValue("LineTotalAmount", Node, "SpecifiedTradeSettlementMonetarySummation", CurrencyAttributeName, LineTotalCurrency)
        End If
        If LineTotalAmount Is Nothing Then LineTotalAmount = ""

        If LineTotalAmount Is Nothing Then LineTotalAmount = ""
        If Trim(LineTotalAmount) = "" Then
            LineTotalAmount = GetXMLValue("LineTotalAmount", Node, "SpecifiedTradeSettlementLineMonetarySummation", CurrencyAttributeName, LineTotalCurrency)
        End If
        If LineTotalAmount Is Nothing Then LineTotalAmount = ""

        If LineTotalAmount Is Nothing Then LineTotalAmount = ""
        If Trim(LineTotalAmount) = "" Then
            LineTotalAmount = GetXMLValue("LineTotalAmount", Node, "SpecifiedTradeSettlementHeaderMonetarySummation", CurrencyAttributeName, LineTotalCurrency)
        End If
        If LineTotalAmount Is Nothing Then LineTotalAmount = ""


        ' A non-blank exemption reason forces ZUGFeRD_Profile to extended and clears isKOSIT. If
        ' the profile is already extended, both assignments are skipped, so isKOSIT keeps its
        ' current value.
        If Not ExemptionReason.Trim() = "" Then
            'We've got ExemptionReason, therefore profile is extended
            If ZUGFeRD_Profile <> iXML.ZUGFeRDProfile.extended Then
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                isKOSIT = False
            End If
            ZUGFeRDData.TradeItems(ID).TradeSettlement.TradeTax.Reason = ExemptionReason
        End If

        ' This is the same profile switch, triggered by the code instead of the reason. The code
        ' is stored before the switch and the reason after it, which does not change the outcome.
        If Not ExemptionReasonCode.Trim() = "" Then
            ZUGFeRDData.TradeItems(ID).TradeSettlement.TradeTax.ExemptionReasonCode = ExemptionReasonCode
            'We've got ExemptionReasonCode, therefore profile is at least extended
            If ZUGFeRD_Profile <> iXML.ZUGFeRDProfile.extended Then
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                isKOSIT = False
            End If
        End If

        ' Only non-empty values are written. A tax field missing from this node therefore keeps
        ' whatever value the item already held instead of being blanked.
        If TypeCode <> "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.TradeTax.TypeCode = TypeCode
        If CategoryCode <> "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.TradeTax.CategoryCode = CategoryCode
        If ApplicablePercent <> "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.TradeTax.ApplicablePercent = ApplicablePercent
        If RateApplicablePercent <> "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.TradeTax.RateApplicablePercent = RateApplicablePercent

        ' Example: a LineTotalAmount of "100.5" with no currencyID attribute and an invoice
        ' currency of "EUR". The amount is passed to NormalizeAmount with 2 and False, then
        ' stored, and CurrencyID becomes "EUR". If the invoice currency is empty too, CurrencyID
        ' is left unchanged.
        If LineTotalAmount <> "" Then
            NormalizeAmount(LineTotalAmount, 2, False)
            ZUGFeRDData.TradeItems(ID).TradeSettlement.Monetary_Summation.LineTotalAmount.Amount = LineTotalAmount
            If LineTotalCurrency = "" Then
                LineTotalCurrency = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
            End If
            If LineTotalCurrency <> "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID = LineTotalCurrency
        End If

        ' Loading the node's OuterXml into a separate document makes every GetElementsByTagName
        ' call below search only this item's subtree, at any depth, instead of the whole invoice.
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(Node.OuterXml)

        ' GetElementsByTagName matches the qualified name, so "ram:BillingSpecifiedPeriod" finds
        ' only prefixed elements. The bare name is tried only when the prefixed search finds none,
        ' and every list below uses the same two-step search.
        Dim BillingSpecifiedPeriods As XmlNodeList = xmlDoc.GetElementsByTagName("ram:BillingSpecifiedPeriod")

        If BillingSpecifiedPeriods Is Nothing Or BillingSpecifiedPeriods.Count = 0 Then
            BillingSpecifiedPeriods = xmlDoc.GetElementsByTagName("BillingSpecifiedPeriod")
        End If

        ' The period list only decides whether any dates are read. The dates themselves are
        ' fetched from Node by their own element names, not from the period element that was
        ' found.
        If Not BillingSpecifiedPeriods Is Nothing Then
            If BillingSpecifiedPeriods.Count > 0 Then

                Dim StartDateString As String
                Dim EndDateString As String

                ' StartFormat holds the attribute name "format" and serves both the start and the
                ' end lookups. StartDateFormat and EndDateFormat receive that attribute's value
                ' from whichever lookup matched.
                Dim StartFormat As String = "format"
                Dim EndDateFormat As String = ""
                Dim StartDateFormat As String = ""

                ' The start date is tried with the udt prefix, then the qdt prefix, then bare
                ' names. The end-date block below follows the same order.
                StartDateString = GetXMLValue("udt:DateTimeString", Node, "ram:StartDateTime", StartFormat, StartDateFormat)
                If StartDateString Is Nothing Then StartDateString = ""

                If StartDateString.Trim() = "" Then
                    StartDateString = GetXMLValue("qdt:DateTimeString", Node, "ram:StartDateTime", StartFormat, StartDateFormat)
                End If

                If StartDateString Is Nothing Then StartDateString = ""

                If StartDateString.Trim() = "" Then
                    StartDateString = GetXMLValue("DateTimeString", Node, "StartDateTime", StartFormat, StartDateFormat)
                End If

                If StartDateString Is Nothing Then StartDateString = ""

                EndDateString = GetXMLValue("udt:DateTimeString", Node, "ram:EndDateTime", StartFormat, EndDateFormat)
                If EndDateString Is Nothing Then EndDateString = ""

                If EndDateString.Trim() = "" Then
                    EndDateString = GetXMLValue("qdt:DateTimeString", Node, "ram:EndDateTime", StartFormat, EndDateFormat)
                End If

                If EndDateString Is Nothing Then EndDateString = ""

                If EndDateString.Trim() = "" Then
                    EndDateString = GetXMLValue("DateTimeString", Node, "EndDateTime", StartFormat, EndDateFormat)
                End If

                If EndDateString Is Nothing Then EndDateString = ""


                ' A date is stored trimmed, and only when it is present. Its format is stored only
                ' if the format attribute was non-blank, so an existing format on the item
                ' survives a date that arrives without one.
                If StartDateString.Trim <> "" Then
                    ZUGFeRDData.TradeItems(ID).BillingSpecifiedPeriod.StartDateTime.Document_Date = StartDateString.Trim()

                    If StartDateFormat Is Nothing Then StartDateFormat = ""
                    If StartDateFormat.Trim <> "" Then
                        ZUGFeRDData.TradeItems(ID).BillingSpecifiedPeriod.StartDateTime.Document_DateFormat = StartDateFormat.Trim()
                    End If
                End If

                If EndDateString.Trim <> "" Then
                    ZUGFeRDData.TradeItems(ID).BillingSpecifiedPeriod.EndDateTime.Document_Date = EndDateString.Trim()

                    If EndDateFormat Is Nothing Then EndDateFormat = ""
                    If EndDateFormat.Trim <> "" Then
                        ZUGFeRDData.TradeItems(ID).BillingSpecifiedPeriod.EndDateTime.Document_DateFormat = EndDateFormat.Trim()
                    End If
                End If

            End If

        End If

        ' Each allowance or charge element found in the item can add one new entry to the item's
        ' AppliedTradeAllowanceCharge array.
        Dim SpecifiedTradeAllowanceCharges As XmlNodeList = xmlDoc.GetElementsByTagName("ram:SpecifiedTradeAllowanceCharge")

        If SpecifiedTradeAllowanceCharges Is Nothing Or SpecifiedTradeAllowanceCharges.Count = 0 Then
            SpecifiedTradeAllowanceCharges = xmlDoc.GetElementsByTagName("SpecifiedTradeAllowanceCharge")
        End If

        If Not SpecifiedTradeAllowanceCharges Is Nothing Then

            If SpecifiedTradeAllowanceCharges.Count > 0 Then

                Dim i As Integer
                Dim ChargeIndicator As String
                Dim idxTradeAllowanceCharge As Integer

                Dim aSpecifiedTradeAllowanceCharge As XmlNode
                ' For each element, up to three lookups find the indicator: ram:Indicator under
                ' ram:ChargeIndicator, then the bare pair, then a bare Indicator under an
                ' Indicator parent. An element whose indicator stays blank is skipped and adds no
                ' entry.
                For i = 0 To SpecifiedTradeAllowanceCharges.Count - 1

                    aSpecifiedTradeAllowanceCharge = SpecifiedTradeAllowanceCharges(i)

                    ChargeIndicator = GetXMLValue("ram:Indicator", aSpecifiedTradeAllowanceCharge, "ram:ChargeIndicator")
                    If ChargeIndicator Is Nothing Then ChargeIndicator = ""
                    If ChargeIndicator = "" Then
                        ChargeIndicator = GetXMLValue("Indicator", aSpecifiedTradeAllowanceCharge, "ChargeIndicator")
                        If ChargeIndicator Is Nothing Then ChargeIndicator = ""
                    End If
                    If ChargeIndicator = "" Then
                        ChargeIndicator = GetXMLValue("Indicator", aSpecifiedTradeAllowanceCharge, "Indicator")
                        If ChargeIndicator Is Nothing Then ChargeIndicator = ""
                    End If

                    If Not ChargeIndicator.Trim() = "" Then

                        ' A Nothing array is first sized to zero so that its Length can be read.
                        ' The next resize then appends one slot and keeps the existing entries, so
                        ' repeated calls for the same item add to what is already there. Example:
                        ' an item holding one charge, parsed with a node containing two valid
                        ' elements, ends with three entries.
                        If ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge Is Nothing Then
                            Array.Resize(ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge, 0)
                        End If

                        idxTradeAllowanceCharge = 0
                        Array.Resize(ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge, ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge.Length + 1)
                        idxTradeAllowanceCharge = ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge.Length - 1

                        ' Only "true", ignoring case and surrounding spaces, yields True. Any
                        ' other non-empty indicator, such as "false" or "1", yields False.
                        If ChargeIndicator.Trim().ToLower() = "true" Then
                            ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).ChargeIndicator = True
                        Else
                            ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).ChargeIndicator = False
                        End If

                        ' Each detail is looked up as a prefixed child under a prefixed parent,
                        ' then by bare names, and written to the new entry only when non-blank.
                        ' The amounts are stored as the raw strings, without the NormalizeAmount
                        ' step used for the line total.
                        Dim CalculationPercent As String = GetXMLValue("ram:CalculationPercent", aSpecifiedTradeAllowanceCharge, "ram:SpecifiedTradeAllowanceCharge")
                        If CalculationPercent Is Nothing Then CalculationPercent = ""
                        If CalculationPercent = "" Then
                            CalculationPercent = GetXMLValue("CalculationPercent", aSpecifiedTradeAllowanceCharge, "SpecifiedTradeAllowanceCharge")
                            If CalculationPercent Is Nothing Then CalculationPercent = ""
                        End If
                        If Not CalculationPercent.Trim() = "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).CalculationPercent = CalculationPercent

                        Dim BasisAmount As String = GetXMLValue("ram:BasisAmount", aSpecifiedTradeAllowanceCharge, "ram:SpecifiedTradeAllowanceCharge")
                        If BasisAmount Is Nothing Then BasisAmount = ""
                        If BasisAmount = "" Then
                            BasisAmount = GetXMLValue("BasisAmount", aSpecifiedTradeAllowanceCharge, "SpecifiedTradeAllowanceCharge")
                            If BasisAmount Is Nothing Then BasisAmount = ""
                        End If
                        If Not BasisAmount.Trim() = "" Then
                            ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).BasisAmount.Amount = BasisAmount
                        End If

                        Dim ActualAmount As String = GetXMLValue("ram:ActualAmount", aSpecifiedTradeAllowanceCharge, "ram:SpecifiedTradeAllowanceCharge")
                        If ActualAmount Is Nothing Then ActualAmount = ""
                        If ActualAmount = "" Then
                            ActualAmount = GetXMLValue("ActualAmount", aSpecifiedTradeAllowanceCharge, "SpecifiedTradeAllowanceCharge")
                            If ActualAmount Is Nothing Then ActualAmount = ""
                        End If
                        If Not ActualAmount.Trim() = "" Then
                            ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).ActualAmount.Amount = ActualAmount
                        End If

                        Dim ReasonCode As String = GetXMLValue("ram:ReasonCode", aSpecifiedTradeAllowanceCharge, "ram:SpecifiedTradeAllowanceCharge")
                        If ReasonCode Is Nothing Then ReasonCode = ""
                        If ReasonCode = "" Then
                            ReasonCode = GetXMLValue("ReasonCode", aSpecifiedTradeAllowanceCharge, "SpecifiedTradeAllowanceCharge")
                            If ReasonCode Is Nothing Then ReasonCode = ""
                        End If
                        If Not ReasonCode.Trim() = "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).ReasonCode = ReasonCode

                        Dim Reason As String = GetXMLValue("ram:Reason", aSpecifiedTradeAllowanceCharge, "ram:SpecifiedTradeAllowanceCharge")
                        If Reason Is Nothing Then Reason = ""
                        If Reason = "" Then
                            Reason = GetXMLValue("Reason", aSpecifiedTradeAllowanceCharge, "SpecifiedTradeAllowanceCharge")
                            If Reason Is Nothing Then Reason = ""
                        End If
                        If Not Reason.Trim() = "" Then ZUGFeRDData.TradeItems(ID).TradeSettlement.AppliedTradeAllowanceCharge(idxTradeAllowanceCharge).Reason = Reason

                    End If
                Next
            End If
        End If

        ' Only the first InvoiceReferencedDocument found is read, and any further ones are
        ' ignored.
        Dim InvoiceReferencedDocumentsList As XmlNodeList = xmlDoc.GetElementsByTagName("ram:InvoiceReferencedDocument")

        If InvoiceReferencedDocumentsList Is Nothing Or InvoiceReferencedDocumentsList.Count = 0 Then
            InvoiceReferencedDocumentsList = xmlDoc.GetElementsByTagName("InvoiceReferencedDocument")
        End If

        If Not InvoiceReferencedDocumentsList Is Nothing Then
            If InvoiceReferencedDocumentsList.Count > 0 Then
                Dim InvoiceReferencedDocuments As XmlNode = InvoiceReferencedDocumentsList(0)

                Dim IssuerAssignedID As String = GetXMLValue("ram:IssuerAssignedID", InvoiceReferencedDocuments, "ram:InvoiceReferencedDocument")
                If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
                If IssuerAssignedID = "" Then
                    IssuerAssignedID = GetXMLValue("IssuerAssignedID", InvoiceReferencedDocuments, "InvoiceReferencedDocument")
                    If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
                End If
                ' Unlike the tax fields, the referenced-document fields are assigned even when
                ' empty. A document element without an ID therefore clears an ID stored earlier.
                ZUGFeRDData.TradeItems(ID).TradeSettlement.InvoiceReferencedDocument.IssuerAssignedID = IssuerAssignedID


                Dim TypeCode2 As String = GetXMLValue("ram:TypeCode", InvoiceReferencedDocuments, "ram:InvoiceReferencedDocument")
                If TypeCode2 Is Nothing Then TypeCode2 = ""
                If TypeCode2 = "" Then
                    TypeCode2 = GetXMLValue("TypeCode", Node, "InvoiceReferencedDocument")
                    If TypeCode2 Is Nothing Then TypeCode2 = ""
                End If
                ZUGFeRDData.TradeItems(ID).TradeSettlement.InvoiceReferencedDocument.TypeCode = TypeCode2


                Dim Document_DateFormat As String = ""
                ' The issue date is tried with the qdt, udt and ram prefixes, then with bare
                ' names. Each attempt captures the "format" attribute into Document_DateFormat.
                Dim Document_Date As String = GetXMLValue("qdt:DateTimeString", InvoiceReferencedDocuments, "ram:FormattedIssueDateTime", "format", Document_DateFormat)

                If Document_Date Is Nothing Then Document_Date = ""
                If Document_Date = "" Then
                    Document_Date = GetXMLValue("udt:DateTimeString", InvoiceReferencedDocuments, "ram:FormattedIssueDateTime", "format", Document_DateFormat)
                    If Document_Date Is Nothing Then Document_Date = ""
                End If

                If Document_Date = "" Then
                    Document_Date = GetXMLValue("ram:DateTimeString", InvoiceReferencedDocuments, "ram:FormattedIssueDateTime", "format", Document_DateFormat)
                    If Document_Date Is Nothing Then Document_Date = ""
                End If

                If Document_Date = "" Then
                    Document_Date = GetXMLValue("DateTimeString", InvoiceReferencedDocuments, "FormattedIssueDateTime", "format", Document_DateFormat)
                    If Document_Date Is Nothing Then Document_Date = ""
                End If

                If Document_DateFormat Is Nothing Then Document_DateFormat = ""

                ZUGFeRDData.TradeItems(ID).TradeSettlement.InvoiceReferencedDocument.Document_Date = Document_Date
                ZUGFeRDData.TradeItems(ID).TradeSettlement.InvoiceReferencedDocument.Document_DateFormat = Document_DateFormat

                ' ReferenceTypeCode is always set to empty for the invoice reference, because no
                ' element is read for it.
                ZUGFeRDData.TradeItems(ID).TradeSettlement.InvoiceReferencedDocument.ReferenceTypeCode = ""

            End If
        End If

        ' Unlike the allowance list, this array is resized to exactly the number of elements
        ' found, so the latest call decides its length. Earlier entries within that length are
        ' kept and then overwritten field by field.
        Dim AdditionalReferencedDocuments As XmlNodeList = xmlDoc.GetElementsByTagName("ram:AdditionalReferencedDocument")

        If AdditionalReferencedDocuments Is Nothing Or AdditionalReferencedDocuments.Count = 0 Then
            AdditionalReferencedDocuments = xmlDoc.GetElementsByTagName("AdditionalReferencedDocument")
        End If

        If Not AdditionalReferencedDocuments Is Nothing Then
            If AdditionalReferencedDocuments.Count > 0 Then

                Array.Resize(ZUGFeRDData.TradeItems(ID).TradeSettlement.AdditionalReferencedDocuments, AdditionalReferencedDocuments.Count)

                For i As Integer = 0 To AdditionalReferencedDocuments.Count - 1

                    Dim aAdditionalReferencedDocument As XmlNode = AdditionalReferencedDocuments(i)

                    Dim IssuerAssignedID As String = GetXMLValue("ram:IssuerAssignedID", aAdditionalReferencedDocument, "ram:AdditionalReferencedDocument")
                    If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
                    If IssuerAssignedID = "" Then
                        IssuerAssignedID = GetXMLValue("IssuerAssignedID", aAdditionalReferencedDocument, "AdditionalReferencedDocument")
                        If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
                    End If

                    ' IssuerAssignedID, TypeCode and ReferenceTypeCode are each written even when
                    ' empty, with the prefixed lookup tried before the bare one.
                    ZUGFeRDData.TradeItems(ID).TradeSettlement.AdditionalReferencedDocuments(i).IssuerAssignedID = IssuerAssignedID

                    Dim TypeCode2 As String = GetXMLValue("ram:TypeCode", aAdditionalReferencedDocument, "ram:AdditionalReferencedDocument")
                    If TypeCode2 Is Nothing Then TypeCode2 = ""
                    If TypeCode2 = "" Then
                        TypeCode2 = GetXMLValue("TypeCode", aAdditionalReferencedDocument, "AdditionalReferencedDocument")
                        If TypeCode2 Is Nothing Then TypeCode2 = ""
                    End If
                    ZUGFeRDData.TradeItems(ID).TradeSettlement.AdditionalReferencedDocuments(i).TypeCode = TypeCode2

                    Dim ReferenceTypeCode As String = GetXMLValue("ram:ReferenceTypeCode", aAdditionalReferencedDocument, "ram:AdditionalReferencedDocument")
                    If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
                    If ReferenceTypeCode = "" Then
                        ReferenceTypeCode = GetXMLValue("ReferenceTypeCode", aAdditionalReferencedDocument, "AdditionalReferencedDocument")
                        If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
                    End If
                    ZUGFeRDData.TradeItems(ID).TradeSettlement.AdditionalReferencedDocuments(i).ReferenceTypeCode = ReferenceTypeCode

                    ' The date fields of additional documents are blanked, because no date is read
                    ' for them here.
                    ZUGFeRDData.TradeItems(ID).TradeSettlement.AdditionalReferencedDocuments(i).Document_Date = ""
                    ZUGFeRDData.TradeItems(ID).TradeSettlement.AdditionalReferencedDocuments(i).Document_DateFormat = ""

                Next
            End If
        End If

        ' Accounts follow the same pattern as the additional documents. The array is sized to the
        ' number of elements found, and entry i is filled from element i with its ID and TypeCode,
        ' each looked up prefixed first and then bare.
        Dim ReceivableSpecifiedTradeAccountingAccounts As XmlNodeList = xmlDoc.GetElementsByTagName("ram:ReceivableSpecifiedTradeAccountingAccount")

        If ReceivableSpecifiedTradeAccountingAccounts Is Nothing Or ReceivableSpecifiedTradeAccountingAccounts.Count = 0 Then
            ReceivableSpecifiedTradeAccountingAccounts = xmlDoc.GetElementsByTagName("ReceivableSpecifiedTradeAccountingAccount")
        End If

        If Not ReceivableSpecifiedTradeAccountingAccounts Is Nothing Then
            If ReceivableSpecifiedTradeAccountingAccounts.Count > 0 Then

                ' Resizing to the found count keeps any earlier entries up to that length. Entries
                ' beyond it from a previous call are dropped.
                Array.Resize(ZUGFeRDData.TradeItems(ID).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount, ReceivableSpecifiedTradeAccountingAccounts.Count)

                For i As Integer = 0 To ReceivableSpecifiedTradeAccountingAccounts.Count - 1

                    Dim aReceivableSpecifiedTradeAccountingAccount As XmlNode = ReceivableSpecifiedTradeAccountingAccounts(i)

                    Dim ReceivableSpecifiedTradeAccountingAccounts_ID As String = GetXMLValue("ram:ID", aReceivableSpecifiedTradeAccountingAccount, "ram:ReceivableSpecifiedTradeAccountingAccount")
                    If ReceivableSpecifiedTradeAccountingAccounts_ID Is Nothing Then ReceivableSpecifiedTradeAccountingAccounts_ID = ""
                    If ReceivableSpecifiedTradeAccountingAccounts_ID = "" Then
                        ReceivableSpecifiedTradeAccountingAccounts_ID = GetXMLValue("ID", aReceivableSpecifiedTradeAccountingAccount, "ReceivableSpecifiedTradeAccountingAccount")
                        If ReceivableSpecifiedTradeAccountingAccounts_ID Is Nothing Then ReceivableSpecifiedTradeAccountingAccounts_ID = ""
                    End If

                    ZUGFeRDData.TradeItems(ID).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount(i).ID = ReceivableSpecifiedTradeAccountingAccounts_ID

                    Dim ReceivableSpecifiedTradeAccountingAccounts_TypeCode As String = GetXMLValue("ram:TypeCode", aReceivableSpecifiedTradeAccountingAccount, "ram:ReceivableSpecifiedTradeAccountingAccount")
                    If ReceivableSpecifiedTradeAccountingAccounts_TypeCode Is Nothing Then ReceivableSpecifiedTradeAccountingAccounts_TypeCode = ""
                    If ReceivableSpecifiedTradeAccountingAccounts_TypeCode = "" Then
                        ReceivableSpecifiedTradeAccountingAccounts_TypeCode = GetXMLValue("TypeCode", aReceivableSpecifiedTradeAccountingAccount, "ReceivableSpecifiedTradeAccountingAccount")
                        If ReceivableSpecifiedTradeAccountingAccounts_TypeCode Is Nothing Then ReceivableSpecifiedTradeAccountingAccounts_TypeCode = ""
                    End If
                    ZUGFeRDData.TradeItems(ID).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount(i).TypeCode = ReceivableSpecifiedTradeAccountingAccounts_TypeCode

                Next

            End If

        End If

        ' Clearing Err means that an error swallowed by Resume Next is not seen by a caller that
        ' checks Err after this call returns.
        Err.Clear()

    End Sub


End Class
End Namespace
