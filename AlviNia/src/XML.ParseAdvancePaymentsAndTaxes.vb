' Reads the advance-payment and trade-tax parts of an invoice's XML into the shared
' ZUGFeRDData.TradeSettlement structure. Each list-level routine sizes its array from the node
' count and passes every node with its zero-based index to a per-node routine, which fills the
' array slot at that index. Every value is looked up first with the "ram:" prefix and then without
' it, so both prefixed and unprefixed documents are read. All routines run under On Error Resume
' Next and clear Err before returning, so a failing lookup or assignment is skipped instead of
' stopping the parse. The invoice currency must already be in InvoiceCurrencyCode, because amounts
' without their own currency take it from there.
Imports System.Xml
Imports System.Xml.Schema

Namespace AlviNia
Partial Public Class XML
    Implements iXML


    ''' <summary>
    ''' Fills SpecifiedAdvancePayment from the given nodes; a Nothing list changes nothing, and an
    ''' empty list leaves the existing array as it is.
    ''' </summary>
    Private Sub Parse_SpecifiedAdvancePayment(ByVal Node As XmlNodeList)
        On Error Resume Next

        Dim pos As Integer = 0
        Dim n As XmlNode

        Err.Clear()
        If Node Is Nothing = False Then
            If Node.Count > 0 Then
                ' Under On Error Resume Next, an error while evaluating the Count condition
                ' resumes at the first statement inside the If, so this check keeps the ReDim from
                ' running after a failed test.
                If Err.Number = 0 Then
                    ' ReDim without Preserve drops any earlier entries, so the array holds only
                    ' this document's payments; three nodes give slots 0 to 2.
                    ReDim ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(0 To Node.Count - 1)
                End If
            End If
            For Each n In Node
                ' pos matches the slot made by the ReDim, so the per-node routine writes into
                ' SpecifiedAdvancePayment(pos).
                Parse_OneSpecifiedAdvancePayment(n, pos, Node.Count)
                pos = pos + 1
            Next
        End If

        ' Clearing Err here means the caller sees no error left over from any skipped statement.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same pattern as the advance-payment list, but fills TradeTAX, one slot per tax node in
    ''' document order.
    ''' </summary>
    Private Sub Parse_ApplicableTradeTax(ByVal Node As XmlNodeList)
        On Error Resume Next

        Dim pos As Integer = 0
        Dim n As XmlNode

        Err.Clear()
        If Node Is Nothing = False Then
            If Node.Count > 0 Then
                ' Guards the ReDim against a failed Count evaluation, which Resume Next would
                ' otherwise step past into this block.
                If Err.Number = 0 Then
                    ReDim ZUGFeRDData.TradeSettlement.TradeTAX(0 To Node.Count - 1)
                End If
            End If
            For Each n In Node
                ' Each call fills TradeTAX(pos); the slots were just recreated, so fields a node
                ' does not supply keep their default values.
                Parse_OneApplicableTradeTax(n, pos, Node.Count)
                pos = pos + 1
            Next
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Fills SpecifiedAdvancePayment(ID) with paid amount, received date, included taxes and the
    ''' first referenced invoice; the slot at ID must already exist, or each assignment fails and is
    ''' skipped.
    ''' </summary>
    Private Sub Parse_OneSpecifiedAdvancePayment(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        On Error Resume Next

        Dim InvoiceCurrency As String
        Dim Amount As String
        Dim xTmp As XmlDocument = New XmlDocument()
        Dim nl As XmlNodeList = Nothing

        ' Read once so the paid amount and every included tax amount get the same currency.
        InvoiceCurrency = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode

        ' Loading the node's XML into a separate document limits the later GetElementsByTagName
        ' searches to this payment's own subtree rather than the whole invoice.
        xTmp.LoadXml(Node.OuterXml)

        Amount = GetXMLValue("ram:PaidAmount", Node, "ram:PaidAmount", "", "")
        If Amount Is Nothing Then Amount = ""
        ' Falls back to the unprefixed element name only when the prefixed lookup gave nothing or
        ' blanks.
        If Trim(Amount) = "" Then Amount = GetXMLValue("PaidAmount", Node, "PaidAmount", "", "")

        If Amount <> "" Then
            ' The amount text is stored as found; its currency comes from the invoice, not from
            ' any attribute on the element.
            ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).PaidAmount.f = Amount
            If InvoiceCurrency Is Nothing Then InvoiceCurrency = ""
            ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).PaidAmount.CurrencyID = InvoiceCurrency
        End If

        Dim sDateTimeFormat As String = "format"
        Dim sDocDateFormat As String = ""
        ' "format" is the attribute name asked for; its value comes back in sDocDateFormat and is
        ' stored as the date's format.
        Dim sReceivedDate As String = GetXMLValue("ram:DateTimeString", Node, "ram:FormattedReceivedDateTime", sDateTimeFormat, sDocDateFormat)
        If sReceivedDate Is Nothing Then sReceivedDate = ""
        If Trim(sReceivedDate) = "" Then sReceivedDate = GetXMLValue("DateTimeString", Node, "FormattedReceivedDateTime", sDateTimeFormat, sDocDateFormat)
        If sReceivedDate Is Nothing Then sReceivedDate = ""
        If sReceivedDate <> "" Then
            ' Without a format attribute the format is set to "102" in both the Nothing and the
            ' blank case.
            If sDocDateFormat Is Nothing Then sDocDateFormat = "102"
            If sDocDateFormat.Trim = "" Then sDocDateFormat = "102"
            ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).ReceivedDateTime = sReceivedDate
            ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).ReceivedDateTimeFormat = sDocDateFormat
        End If


        ' Zugriffspfad für IncludedTradeTax => ZUGFeRD 1.0
        nl = Nothing
        ' GetElementsByTagName matches the qualified tag name, so the prefixed and unprefixed
        ' spellings need two separate searches; an empty result is turned into Nothing to trigger
        ' the fallback.
        nl = xTmp.GetElementsByTagName("ram:IncludedTradeTax")
        If nl Is Nothing = False Then
            If nl.Count = 0 Then
                nl = Nothing
            End If
        End If

        If nl Is Nothing Then
            ' Zugriffspfad für IncludedTradeTax => eigenes Format
            nl = xTmp.GetElementsByTagName("IncludedTradeTax")
        End If

        Err.Clear()
        ' Under Resume Next a failing Count would step into the block, so Err.Number is checked
        ' before the array is resized.
        If nl.Count > 0 Then
            If Err.Number = 0 Then

                ' The tax array of this payment is sized to the number of tax nodes found; two
                ' nodes give slots 0 and 1.
                ReDim Preserve Me.ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(0 To nl.Count - 1)

                Dim p As Integer = 0
                For Each n As Object In nl
                    ' Steuersumme
                    Amount = GetXMLValue("ram:CalculatedAmount", CType(n, XmlNode), "ram:CalculatedAmount", "", "")
                    If Amount Is Nothing Then Amount = ""
                    If Trim(Amount) = "" Then Amount = GetXMLValue("CalculatedAmount", CType(n, XmlNode), "CalculatedAmount", "", "")
                    If Amount Is Nothing Then Amount = ""
                    ' Unlike the paid amount, the tax amount is stored even when empty, so every
                    ' tax slot gets all its fields written.
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).CalculatedAmount.f = Amount
                    ' Tax amounts of an advance payment share the invoice currency held in InvoiceCurrency.
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).CalculatedAmount.CurrencyID = InvoiceCurrency

                    ' Mehrwertsteuerkennung von Deutschland ("VAT")
                    Dim Type As String = GetXMLValue("ram:TypeCode", CType(n, XmlNode), "ram:TypeCode", "", "")
                    If Type Is Nothing Then Type = ""
                    If Trim(Type) = "" Then Type = GetXMLValue("TypeCode", CType(n, XmlNode), "TypeCode", "", "")
                    If Type Is Nothing Then Type = ""
                    ' Every field below follows the same pattern: prefixed lookup, unprefixed
                    ' fallback, Nothing mapped to "", then stored.
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).TypeCode = Type

                    ' Befreiungsgrund
                    Dim Reason As String = GetXMLValue("ram:ExemptionReason", CType(n, XmlNode), "ram:ExemptionReason", "", "")
                    If Reason Is Nothing Then Reason = ""
                    If Trim(Reason) = "" Then Reason = GetXMLValue("ExemptionReason", CType(n, XmlNode), "ExemptionReason", "", "")
                    If Reason Is Nothing Then Reason = ""
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).ExemptionReason = Reason

                    Dim CategoryCode As String = GetXMLValue("ram:CategoryCode", CType(n, XmlNode), "ram:CategoryCode", "", "")
                    If CategoryCode Is Nothing Then CategoryCode = ""
                    If Trim(CategoryCode) = "" Then CategoryCode = GetXMLValue("CategoryCode", CType(n, XmlNode), "CategoryCode", "", "")
                    If CategoryCode Is Nothing Then CategoryCode = ""
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).CategoryCode = CategoryCode

                    Dim ReasonCode As String = GetXMLValue("ram:ExemptionReasonCode", CType(n, XmlNode), "ram:ExemptionReasonCode", "", "")
                    If ReasonCode Is Nothing Then ReasonCode = ""
                    If Trim(ReasonCode) = "" Then ReasonCode = GetXMLValue("ExemptionReasonCode", CType(n, XmlNode), "ExemptionReasonCode", "", "")
                    If ReasonCode Is Nothing Then ReasonCode = ""
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).ExemptionReasonCode = ReasonCode

                    ' Steuersatz
                    Dim Rate As String
                    Rate = GetXMLValue("ram:RateApplicablePercent", CType(n, XmlNode), "ram:RateApplicablePercent", "", "")
                    If Rate Is Nothing Then Rate = ""
                    If Trim(Rate) = "" Then Rate = GetXMLValue("RateApplicablePercent", CType(n, XmlNode), "RateApplicablePercent", "", "")
                    If Rate Is Nothing Then Rate = ""
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).IncludedTradeTax(p).RateApplicablePercent = Rate

                    ' p advances once per tax node so each node lands in its own slot.
                    p = p + 1
                Next

            End If
        End If

        ' Zugriffspfad für InvoiceSpecifiedReferencedDocument => ZUGFeRD 1.0
        nl = Nothing
        ' Same two-step search as for the taxes, now for the referenced invoice document.
        nl = xTmp.GetElementsByTagName("ram:InvoiceSpecifiedReferencedDocument")
        If nl Is Nothing = False Then
            If nl.Count = 0 Then
                nl = Nothing
            End If
        End If

        If nl Is Nothing Then
            ' Zugriffspfad für InvoiceSpecifiedReferencedDocument => eigenes Format
            nl = xTmp.GetElementsByTagName("InvoiceSpecifiedReferencedDocument")
        End If

        Err.Clear()
        ' Guards the loop the same way: a failed Count under Resume Next must not enter it.
        If nl.Count > 0 Then
            If Err.Number = 0 Then

                ' IssuerAssignedID
                For Each n As Object In nl
                    Dim AssignedID As String = GetXMLValue("ram:IssuerAssignedID", CType(n, XmlNode), "ram:IssuerAssignedID", "", "")
                    If AssignedID Is Nothing Then AssignedID = ""
                    If Trim(AssignedID) = "" Then AssignedID = GetXMLValue("IssuerAssignedID", CType(n, XmlNode), "IssuerAssignedID", "", "")
                    If AssignedID Is Nothing Then AssignedID = ""
                    ' Only one referenced document is kept per payment, so each node would
                    ' overwrite this field; the Exit For below stops after the first.
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).InvoiceSpecifiedReferencedDocument.IssuerAssignedID = AssignedID

                    Dim Typ As String = GetXMLValue("ram:TypeCode", CType(n, XmlNode), "ram:TypeCode", "", "")
                    If Typ Is Nothing Then Typ = ""
                    If Trim(Typ) = "" Then Typ = GetXMLValue("TypeCode", CType(n, XmlNode), "TypeCode", "", "")
                    If Typ Is Nothing Then Typ = ""
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).InvoiceSpecifiedReferencedDocument.TypeCode = Typ

                    ' Rechnungsdatum
                    Dim sIssueDateTimeFormat As String = "format"
                    Dim sIssueDateFormat As String = ""
                    ' The issue date's format attribute value comes back in sIssueDateFormat, as
                    ' with the received date.
                    Dim sDocDate As String = GetXMLValue("ram:DateTimeString", CType(n, XmlNode), "ram:FormattedIssueDateTime", sIssueDateTimeFormat, sIssueDateFormat)
                    If sDocDate Is Nothing Then sDocDate = ""
                    If Trim(sDocDate) = "" Then sDocDate = GetXMLValue("DateTimeString", CType(n, XmlNode), "FormattedIssueDateTime", sIssueDateTimeFormat, sIssueDateFormat)
                    If sDocDate Is Nothing Then sDocDate = ""
                    If sDocDate <> "" Then
                        ' An issue date without a format gets "102", the same default as the
                        ' received date.
                        If sIssueDateFormat Is Nothing Then sIssueDateFormat = "102"
                        If sIssueDateFormat.Trim = "" Then sIssueDateFormat = "102"
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).InvoiceSpecifiedReferencedDocument.Document_Date = sDocDate
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(ID).InvoiceSpecifiedReferencedDocument.Document_DateFormat = sIssueDateFormat
                        ' Both branches leave the loop, so only the first referenced document is
                        ' read, whether or not it carries a date.
                        Exit For
                    Else
                        Exit For
                    End If

                Next

            End If
        End If

        ' Leaves Err cleared for the caller after any skipped statements.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Fills TradeTAX(ID) from one tax node; TypeCode, DueDateTypeCode, RateApplicablePercent and
    ''' TaxPointDate are written only when found, while the exemption fields, category and
    ''' ApplicablePercent are set to "" when absent.
    ''' </summary>
    Private Sub Parse_OneApplicableTradeTax(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        On Error Resume Next

        ' This is the attribute name asked for on each amount. The value that comes back in
        ' AmountCurrency is used as the currency.
        Dim CurrencyAttributeName As String = "currencyID"
        ' Fallback currency for any amount whose element has no currencyID attribute.
        Dim InvoiceCurrency As String = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        Dim AmountCurrency As String = ""
        Dim Amount As String

        Dim Percent As String

        Dim Type As String
        Dim Reason As String
        Dim CategoryCode As String
        Dim ReasonCode As String

        Dim Rate As String
        Dim DueDateTypeCode As String
        Dim TaxPointDate As String

        ' Steuerart
        Type = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode", "", "")
        If Type Is Nothing Then Type = ""
        If Trim(Type) = "" Then Type = GetXMLValue("TypeCode", Node, "TypeCode", "", "")
        ' VB string comparison treats Nothing as "", so a Nothing result from the fallback lookup
        ' also skips the assignment.
        If Type <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).TypeCode = Type
        End If

        ' Codelist: GlobalCodeList-DutyOrTaxOrFeeFunctionCode
        DueDateTypeCode = GetXMLValue("ram:DueDateTypeCode", Node, "ram:DueDateTypeCode", "", "")
        If DueDateTypeCode Is Nothing Then DueDateTypeCode = ""
        If Trim(DueDateTypeCode) = "" Then DueDateTypeCode = GetXMLValue("DueDateTypeCode", Node, "DueDateTypeCode", "", "")
        If DueDateTypeCode <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).DueDateTypeCode = DueDateTypeCode
        End If

        ' Steuerbefreiung 1
        Reason = GetXMLValue("ram:ExemptionReason", Node, "ram:ExemptionReason", "", "")
        If Reason Is Nothing Then Reason = ""
        If Trim(Reason) = "" Then Reason = GetXMLValue("ExemptionReason", Node, "ExemptionReason", "", "")
        If Reason <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).ExemptionReason = Reason
        Else
            ' Written as "" so the slot never keeps a reason from an earlier value.
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).ExemptionReason = ""
        End If

        ' Steuerbefreiung 2
        ReasonCode = GetXMLValue("ram:ExemptionReasonCode", Node, "ram:ExemptionReasonCode", "", "")
        If ReasonCode Is Nothing Then ReasonCode = ""
        If Trim(ReasonCode) = "" Then ReasonCode = GetXMLValue("ExemptionReasonCode", Node, "ExemptionReasonCode", "", "")

        If ReasonCode <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).ExemptionReasonCode = ReasonCode
        Else
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).ExemptionReasonCode = ""
        End If

        CategoryCode = GetXMLValue("ram:CategoryCode", Node, "ram:CategoryCode", "", "")
        If CategoryCode Is Nothing Then CategoryCode = ""
        If Trim(CategoryCode) = "" Then CategoryCode = GetXMLValue("CategoryCode", Node, "CategoryCode", "", "")
        If CategoryCode <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).CategoryCode = CategoryCode
        Else
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).CategoryCode = ""
        End If

        ' Steuerbetrag
        AmountCurrency = ""
        ' AmountCurrency is reset to "" before each amount, so a currency read for one amount
        ' cannot carry over to the next.
        Amount = GetXMLValue("ram:CalculatedAmount", Node, "ram:CalculatedAmount", CurrencyAttributeName, AmountCurrency)
        If Amount Is Nothing Then Amount = ""
        If Trim(Amount) = "" Then Amount = GetXMLValue("CalculatedAmount", Node, "CalculatedAmount", CurrencyAttributeName, AmountCurrency)
        If Amount <> "" Then
            ' The string handed to NormalizeAmount with 2 and False is the same variable stored
            ' next in f.
            NormalizeAmount(Amount, 2, False)
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).CalculatedAmount.f = Amount
            ' Example: CalculatedAmount without currencyID and invoice currency "EUR" stores
            ' "EUR"; if the invoice currency is Nothing, the comparison below treats it as "" and
            ' CurrencyID becomes "".
            If AmountCurrency = "" Then AmountCurrency = InvoiceCurrency
            If AmountCurrency <> "" Then
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).CalculatedAmount.CurrencyID = AmountCurrency
            Else
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).CalculatedAmount.CurrencyID = ""
            End If
        End If


        ' Basisbetrag
        AmountCurrency = ""
        ' BasisAmount follows the same steps as CalculatedAmount: prefixed then unprefixed lookup,
        ' normalisation, and attribute currency falling back to the invoice currency.
        Amount = GetXMLValue("ram:BasisAmount", Node, "ram:BasisAmount", CurrencyAttributeName, AmountCurrency)
        If Amount Is Nothing Then Amount = ""
        If Trim(Amount) = "" Then Amount = GetXMLValue("BasisAmount", Node, "BasisAmount", CurrencyAttributeName, AmountCurrency)
        If Amount <> "" Then
            NormalizeAmount(Amount, 2, False)
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).BasisAmount.f = Amount
            If AmountCurrency = "" Then AmountCurrency = InvoiceCurrency
            If AmountCurrency <> "" Then
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).BasisAmount.CurrencyID = AmountCurrency
            Else
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).BasisAmount.CurrencyID = ""
            End If
        End If

        ' Summe der Positionsbeträge
        AmountCurrency = ""
        ' Same handling for the sum of the line amounts.
        Amount = GetXMLValue("ram:LineTotalBasisAmount", Node, "ram:LineTotalBasisAmount", CurrencyAttributeName, AmountCurrency)
        If Amount Is Nothing Then Amount = ""
        If Trim(Amount) = "" Then Amount = GetXMLValue("LineTotalBasisAmount", Node, "LineTotalBasisAmount", CurrencyAttributeName, AmountCurrency)
        If Amount <> "" Then
            NormalizeAmount(Amount, 2, False)
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).LineTotalBasisAmount.f = Amount
            If AmountCurrency = "" Then AmountCurrency = InvoiceCurrency
            If AmountCurrency <> "" Then
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).LineTotalBasisAmount.CurrencyID = AmountCurrency
            Else
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).LineTotalBasisAmount.CurrencyID = ""
            End If
        End If

        ' Basisbetrag für Zu- und Abschläge
        AmountCurrency = ""
        ' Same handling for the allowance and charge basis.
        Amount = GetXMLValue("ram:AllowanceChargeBasisAmount", Node, "ram:AllowanceChargeBasisAmount", CurrencyAttributeName, AmountCurrency)
        If Amount Is Nothing Then Amount = ""
        If Trim(Amount) = "" Then Amount = GetXMLValue("AllowanceChargeBasisAmount", Node, "AllowanceChargeBasisAmount", CurrencyAttributeName, AmountCurrency)
        If Amount <> "" Then
            NormalizeAmount(Amount, 2, False)
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).AllowanceChargeBasisAmount.f = Amount
            If AmountCurrency = "" Then AmountCurrency = InvoiceCurrency
            If AmountCurrency <> "" Then
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).AllowanceChargeBasisAmount.CurrencyID = AmountCurrency
            Else
                ZUGFeRDData.TradeSettlement.TradeTAX(ID).AllowanceChargeBasisAmount.CurrencyID = ""
            End If
        End If


        ' Zugriffspfad A
        Percent = GetXMLValue("ram:ApplicablePercent", Node, "ram:ApplicablePercent", "", "")
        If Percent Is Nothing Then Percent = ""
        If Trim(Percent) = "" Then Percent = GetXMLValue("ApplicablePercent", Node, "ApplicablePercent", "", "")
        If Percent Is Nothing Then Percent = ""
        If Percent <> "" Then
            ' ApplicablePercent is cleared when missing, while RateApplicablePercent below keeps
            ' its earlier value when missing.
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).ApplicablePercent = Percent
        Else
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).ApplicablePercent = ""
        End If

        Rate = GetXMLValue("ram:RateApplicablePercent", Node, "ram:RateApplicablePercent", "", "")
        If Rate Is Nothing Then Rate = ""
        If Trim(Rate) = "" Then Rate = GetXMLValue("RateApplicablePercent", Node, "RateApplicablePercent", "", "")
        If Rate <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).RateApplicablePercent = Rate
        End If

        ' Fälligkeitsdatum
        ' Zugriffspfad 1
        TaxPointDate = ""
        Dim sDateTimeFormat As String = "format"
        Dim sDocDateFormat As String = ""

        If Trim(TaxPointDate) = "" Then
            ' Up to four lookups run in order, each only while the date is still blank: prefixed
            ' TaxPointDate, unprefixed TaxPointDate, prefixed IssueDateTime, then a plain
            ' DateString.
            TaxPointDate = GetXMLValue("ram:DateString", Node, "ram:TaxPointDate", sDateTimeFormat, sDocDateFormat)
        End If
        ' Zugriffspfad 1
        If Trim(TaxPointDate) = "" Then
            TaxPointDate = GetXMLValue("DateString", Node, "TaxPointDate", sDateTimeFormat, sDocDateFormat)
        End If

        ' Zugriffspfad 2
        If Trim(TaxPointDate) = "" Then
            TaxPointDate = GetXMLValue("ram:DateString", Node, "ram:IssueDateTime", sDateTimeFormat, sDocDateFormat)
        End If
        ' Zugriffspfad 2
        If Trim(TaxPointDate) = "" Then
            TaxPointDate = GetXMLValue("DateString", Node, "DateString", sDateTimeFormat, sDocDateFormat)
        End If

        ' Trim() accepts Nothing, but the .Trim method below would fail on it, so Nothing is
        ' mapped to "" first.
        If TaxPointDate Is Nothing Then TaxPointDate = ""
        If TaxPointDate.Trim <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).TaxPointDate = TaxPointDate
            ' No "102" default here: the format is stored exactly as the lookups returned it,
            ' possibly empty.
            ZUGFeRDData.TradeSettlement.TradeTAX(ID).TaxPointDateFormat = sDocDateFormat
        End If


        ' Clears any error left by a skipped statement so it does not reach the list routine or
        ' its caller.
        Err.Clear()
    End Sub

End Class
End Namespace
