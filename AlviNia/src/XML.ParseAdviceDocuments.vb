' Copies values from XML nodes of a ZUGFeRD invoice into the shared ZUGFeRDData structure: the
' receiving-advice and despatch-advice references, the trade line items, and the monetary
' summation. Each lookup first tries the "ram:"-prefixed element name and falls back to the
' unprefixed name, so both prefixed and unprefixed documents are read. GetXMLValue returns the
' element text, and the caller then reads the value of the attribute named by the fourth argument
' from the fifth argument. Every parser runs under On Error Resume Next, so a failing step is
' skipped instead of aborting the parse, and each one clears Err before it returns.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography.Xml
Imports System.Web
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography.X509Certificates
Imports sw = System.Windows.Forms
Imports Microsoft.Xades
Imports System.Xml.Schema


Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements IDisposable
    Implements System.Runtime.Serialization.ISerializable

#Region "ZUGFeRD-data structure"
#End Region


    Private Sub Parse_ReceivingAdviceReferencedDocument(Node As System.Xml.XmlNode)
        ' Under Resume Next a runtime error skips only the failing statement, so the reference may
        ' end up partly filled rather than the whole parse failing.
        On Error Resume Next

        Dim Temp As String
        Dim Temp2 As String
        Dim act_value As String
        Dim Datestring As String

        Temp2 = "format"
        Temp = ""
        act_value = ""

        'Top-Level
        act_value = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", Temp2, Temp)
        ' The .Trim method cannot be called on Nothing, so a missing value is turned into ""
        ' before the blank check.
        If act_value Is Nothing Then act_value = ""
        If act_value.Trim = "" Then
            ' Fallback for documents that write the element without the "ram:" prefix.
            act_value = GetXMLValue("IssuerAssignedID", Node, "IssuerAssignedID", Temp2, Temp)
            If act_value Is Nothing Then act_value = ""
        End If
        ' A blank or missing ID is written as "" rather than left alone, so a value from an
        ' earlier parse into the same ZUGFeRDData never survives.
        If act_value.Trim <> "" Then
            ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID = act_value.Trim
        Else
            ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID = ""
        End If

        ' Temp is reset so a format attribute picked up during the ID lookup cannot be taken as
        ' the date format.
        Temp2 = "format"
        Temp = ""
        Datestring = GetXMLValue("ram:FormattedIssueDateTime", Node, "ram:FormattedIssueDateTime", Temp2, Temp)
        ' The VB Trim function returns "" for Nothing, so no separate Nothing guard is needed here
        ' as it is for act_value.
        If Trim(Datestring) = "" Then
            Datestring = GetXMLValue("FormattedIssueDateTime", Node, "FormattedIssueDateTime", Temp2, Temp)
        End If
        ' A VB string comparison treats Nothing as equal to "", so a missing date takes the Else
        ' branch. The date text is stored as returned, without trimming.
        If Datestring <> "" Then
            ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date = Datestring
            ' The format attribute is stored only together with a date. Without a date, both
            ' fields are cleared in the Else branch.
            If Temp Is Nothing Then Temp = ""
            If Temp <> "" Then
                ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_DateFormat = Temp
            Else
                ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_DateFormat = ""
            End If
        Else
            ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date = ""
            ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_DateFormat = ""
        End If

        Err.Clear()
    End Sub

    Private Sub Parse_DespatchAdviceReferencedDocument(Node As System.Xml.XmlNode)
        ' Same steps as the receiving-advice parser, writing into DespatchAdviceReferencedDocument
        ' instead. Blank or missing values are stored as "" so no earlier contents remain.
        On Error Resume Next

        Dim Temp As String
        Dim Temp2 As String
        Dim act_value As String
        Dim Datestring As String

        Temp2 = "format"
        Temp = ""
        act_value = ""

        'Top-Level
        act_value = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", Temp2, Temp)
        If act_value Is Nothing Then act_value = ""
        If act_value.Trim = "" Then
            act_value = GetXMLValue("IssuerAssignedID", Node, "IssuerAssignedID", Temp2, Temp)
            If act_value Is Nothing Then act_value = ""
        End If
        If act_value.Trim <> "" Then
            ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID = act_value.Trim
        Else
            ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID = ""
        End If

        Temp2 = "format"
        Temp = ""
        Datestring = GetXMLValue("ram:FormattedIssueDateTime", Node, "ram:FormattedIssueDateTime", Temp2, Temp)
        If Trim(Datestring) = "" Then
            Datestring = GetXMLValue("FormattedIssueDateTime", Node, "FormattedIssueDateTime", Temp2, Temp)
        End If
        If Datestring <> "" Then
            ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date = Datestring
            If Temp Is Nothing Then Temp = ""
            If Temp <> "" Then
                ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_DateFormat = Temp
            Else
                ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_DateFormat = ""
            End If
        Else
            ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date = ""
            ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_DateFormat = ""
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Sizes ZUGFeRDData.TradeItems to the node count and passes each node with its zero-based
    ''' index and the total count to the single-item parser. For example, three nodes give
    ''' TradeItems(0 To 2) and calls with i = 0, 1, 2, each with count 3.
    ''' </summary>
    Private Sub Parse_IncludedSupplyChainTradeLineItems(Node As System.Xml.XmlNodeList)
        On Error Resume Next
        Dim act_node As System.Xml.XmlNode
        Dim i As Integer = 0

        ' Clearing first means the Err.Number test below reflects only errors raised by the
        ' Node.Count checks.
        Err.Clear()
        If Node IsNot Nothing Then
            If Node.Count > 0 Then
                If Err.Number = 0 Then
                    ' ReDim without Preserve discards any items from an earlier parse. With an
                    ' empty list the array is not touched and the loop does nothing.
                    ReDim ZUGFeRDData.TradeItems(0 To Node.Count - 1)
                End If
            End If
            For Each act_node In Node
                ' The index only advances after each call, so it lines up with the array slot the
                ' ReDim above created for that node.
                Call Parse_IncludedSupplyChainTradeLineItem(act_node, i, Node.Count)
                i += 1
            Next
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads the nine totals in a fixed order, normalizes each to two decimals, and records its
    ''' currency. The currency starts as the invoice currency code. Any amount that carries its own
    ''' currencyID attribute sets the default for the amounts that follow. For example, with invoice
    ''' code "EUR", LineTotalAmount currencyID="USD", and ChargeTotalAmount without the attribute,
    ''' both totals get "USD". Reordering the blocks therefore changes which currency an amount
    ''' without the attribute inherits. Amounts that are absent leave their fields unchanged.
    ''' </summary>
    Private Sub Parse_SpecifiedTradeSettlementMonetarySummation(Node As System.Xml.XmlNode)
        On Error Resume Next

        Dim Temp2 As String
        Dim LineTotalAmount As String
        Dim ChargeTotalAmount As String
        Dim AllowanceTotalAmount As String
        Dim TaxBasisTotalAmount As String
        Dim TaxTotalAmount As String
        Dim DuePayableAmount As String
        Dim RoundingAmount As String
        Dim GrandTotalAmount As String
        Dim TotalPrepaidAmount As String
        Dim CurrencyID As String
        Dim TempCurrencyID As String

        Temp2 = "currencyID"
        TempCurrencyID = ""
        ' The invoice currency code must already be parsed for this fallback to apply. Otherwise
        ' it is whatever TradeSettlement holds at this point.
        CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        TempCurrencyID = ""

        LineTotalAmount = GetXMLValue("ram:LineTotalAmount", Node, "ram:LineTotalAmount", Temp2, TempCurrencyID)
        ' Only the first total gets an explicit Nothing guard. The later blocks rely on the Trim
        ' function, which treats Nothing as "".
        If LineTotalAmount Is Nothing Then LineTotalAmount = ""
        If Trim(LineTotalAmount) = "" Then
            LineTotalAmount = GetXMLValue("LineTotalAmount", Node, "LineTotalAmount", Temp2, TempCurrencyID)
        End If
        If Trim(LineTotalAmount) <> "" Then
            ' NormalizeAmount is given the string variable and its result is read back from that
            ' same variable, with 2 as the decimal count.
            NormalizeAmount(LineTotalAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount = LineTotalAmount
            ' An amount without its own currencyID takes the currency carried from the previous
            ' amount or the invoice.
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                ' Carrying the currency forward is what lets later amounts without the attribute
                ' inherit it.
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID = TempCurrencyID
            End If
        End If

        ' Reset before every amount so the attribute of the previous element is not mistaken for
        ' this one's.
        TempCurrencyID = ""
        ChargeTotalAmount = GetXMLValue("ram:ChargeTotalAmount", Node, "ram:ChargeTotalAmount", Temp2, TempCurrencyID)
        If Trim(ChargeTotalAmount) = "" Then
            ChargeTotalAmount = GetXMLValue("ChargeTotalAmount", Node, "ChargeTotalAmount", Temp2, TempCurrencyID)
        End If
        If Trim(ChargeTotalAmount) <> "" Then
            NormalizeAmount(ChargeTotalAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount = ChargeTotalAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        AllowanceTotalAmount = GetXMLValue("ram:AllowanceTotalAmount", Node, "ram:AllowanceTotalAmount", Temp2, TempCurrencyID)
        If Trim(AllowanceTotalAmount) = "" Then
            AllowanceTotalAmount = GetXMLValue("AllowanceTotalAmount", Node, "AllowanceTotalAmount", Temp2, TempCurrencyID)
        End If
        If Trim(AllowanceTotalAmount) <> "" Then
            NormalizeAmount(AllowanceTotalAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount = AllowanceTotalAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        TaxBasisTotalAmount = GetXMLValue("ram:TaxBasisTotalAmount", Node, "ram:TaxBasisTotalAmount", Temp2, TempCurrencyID)
        If Trim(TaxBasisTotalAmount) = "" Then
            TaxBasisTotalAmount = GetXMLValue("TaxBasisTotalAmount", Node, "TaxBasisTotalAmount", Temp2, TempCurrencyID)
        End If
        If Trim(TaxBasisTotalAmount) <> "" Then
            NormalizeAmount(TaxBasisTotalAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount = TaxBasisTotalAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        TaxTotalAmount = GetXMLValue("ram:TaxTotalAmount", Node, "ram:TaxTotalAmount", Temp2, TempCurrencyID)
        If Trim(TaxTotalAmount) = "" Then
            TaxTotalAmount = GetXMLValue("TaxTotalAmount", Node, "TaxTotalAmount", Temp2, TempCurrencyID)
        End If
        If Trim(TaxTotalAmount) <> "" Then
            NormalizeAmount(TaxTotalAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount = TaxTotalAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        ' GrandTotalAmount is read after the tax totals, so it inherits a currency set by any of
        ' the earlier amounts.
        GrandTotalAmount = GetXMLValue("ram:GrandTotalAmount", Node, "ram:GrandTotalAmount", Temp2, TempCurrencyID)
        If Trim(GrandTotalAmount) = "" Then
            GrandTotalAmount = GetXMLValue("GrandTotalAmount", Node, "GrandTotalAmount", Temp2, TempCurrencyID)
        End If
        If Trim(GrandTotalAmount) <> "" Then
            NormalizeAmount(GrandTotalAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount = GrandTotalAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        TotalPrepaidAmount = GetXMLValue("ram:TotalPrepaidAmount", Node, "ram:TotalPrepaidAmount", Temp2, TempCurrencyID)
        If Trim(TotalPrepaidAmount) = "" Then
            TotalPrepaidAmount = GetXMLValue("TotalPrepaidAmount", Node, "TotalPrepaidAmount", Temp2, TempCurrencyID)
        End If
        If Trim(TotalPrepaidAmount) <> "" Then
            NormalizeAmount(TotalPrepaidAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount = TotalPrepaidAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        ' DuePayableAmount comes after TotalPrepaidAmount here, so it inherits the prepaid
        ' amount's currency when it has none of its own.
        DuePayableAmount = GetXMLValue("ram:DuePayableAmount", Node, "ram:DuePayableAmount", Temp2, TempCurrencyID)
        If Trim(DuePayableAmount) = "" Then
            DuePayableAmount = GetXMLValue("DuePayableAmount", Node, "DuePayableAmount", Temp2, TempCurrencyID)
        End If
        If Trim(DuePayableAmount) <> "" Then
            NormalizeAmount(DuePayableAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount = DuePayableAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID = TempCurrencyID
            End If
        End If

        TempCurrencyID = ""
        ' RoundingAmount is read last, so its inherited currency is the last one seen among all
        ' the earlier totals.
        RoundingAmount = GetXMLValue("ram:RoundingAmount", Node, "ram:RoundingAmount", Temp2, TempCurrencyID)
        If Trim(RoundingAmount) = "" Then
            RoundingAmount = GetXMLValue("RoundingAmount", Node, "RoundingAmount", Temp2, TempCurrencyID)
        End If
        If Trim(RoundingAmount) <> "" Then
            NormalizeAmount(RoundingAmount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount = RoundingAmount
            If TempCurrencyID = "" Then TempCurrencyID = CurrencyID
            If TempCurrencyID <> "" Then
                CurrencyID = TempCurrencyID
                ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.CurrencyID = TempCurrencyID
            End If
        End If

        ' Clears any error suppressed during the lookups so the caller does not see a leftover Err
        ' state from this routine.
        Err.Clear()
    End Sub

End Class
End Namespace
