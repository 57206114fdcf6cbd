' Reads settlement detail from a parsed trade invoice into the shared ZUGFeRDData.TradeSettlement
' structure: one trade allowance or charge, one logistics service charge, and the full list of
' payment means. Each single-node parser looks up every field first by its "ram:"-prefixed name,
' then by the bare name, and writes only non-empty results into the entry at index ID. The
' allowance and logistics parsers do not size the arrays they write into, so the caller must size
' them beforehand. The payment-means parser sizes its own array and then hands each node to a
' per-node parser together with its index. Amounts without a currency attribute take
' TradeSettlement.InvoiceCurrencyCode, so that code should be parsed before any of these methods
' run.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Microsoft.Xades
Imports System.Runtime.Serialization
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Runtime.InteropServices


Namespace AlviNia
Partial Public Class XML
    Implements iXML, ISerializable, IDisposable

    ''' <summary>
    ''' Parses the node OneSpecifiedTradeAllowanceCharge.
    ''' </summary>
    ''' <param name="Node">Specifies the node.</param>
    ''' <param name="ID">Specifies the index in XML_Document_Fields()</param>
    ''' <param name="Count">Specifies the index wihich will be processed.</param>
    Private Sub Parse_OneSpecifiedTradeAllowanceCharge(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        ' With On Error Resume Next, a failing step does not stop the method and the remaining
        ' fields are still tried. For example, an ID outside TradeAllowanceCharge makes each
        ' assignment fail without a message.
        On Error Resume Next

        Dim ActualAmount As String
        Dim ApplicablePercent As String

        ' "currencyID" is the attribute name handed to GetXMLValue, which returns that attribute's
        ' value in CurrencyID alongside the element text.
        Dim sCurrencyID As String = "currencyID"
        Dim CurrencyID As String
        Dim BasisAmount As String
        Dim CategoryCode As String
        ' Captured once at entry as the fallback currency for ActualAmount and BasisAmount when
        ' the element has no currencyID attribute.
        Dim InvoiceCurrency As String = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        CurrencyID = ""

        '''''''''''''''''' chargeindicator 
        Dim ChargeIndicator As String = GetXMLValue("udt:Indicator", Node, "ram:ChargeIndicator")
        ' Only a non-empty value overwrites the entry, so a field missing from the node keeps
        ' whatever the entry already held. The indicator is read from udt:Indicator inside
        ' ram:ChargeIndicator.
        If ChargeIndicator <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).ChargeIndicator = ChargeIndicator
        End If

        '''''''''''''''''' calc-percent
        Dim CalculationPercent As String = GetXMLValue("ram:CalculationPercent", Node, "ram:CalculationPercent")
        If CalculationPercent <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CalculationPercent = CalculationPercent
        End If


        '''''''''''''''''' TaxTypeCode
        Dim TypeCode As String = GetXMLValue("ram:TypeCode", Node, "ram:CategoryTradeTax")
        If TypeCode <> "" Then
            ' An empty CategoryTradeTax is grown to exactly one element. Every tax field below
            ' goes into element 0, so only one tax category is kept per allowance or charge.
            If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax.Length < 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0)
            End If
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0).TypeCode = TypeCode
        End If


        '''''''''''''''''' TaxReasonCode
        Dim ReasonCode As String = GetXMLValue("ram:ReasonCode", Node, "ram:ReasonCode")
        ' The unprefixed lookup is the fallback for documents whose elements carry no "ram:"
        ' prefix. The same two-step lookup is used for most of the fields that follow.
        If Trim(ReasonCode) = "" Then
            ReasonCode = GetXMLValue("ReasonCode", Node, "ReasonCode")
        End If
        ' A reason code of "0" counts as absent: it neither sets nor clears the stored ReasonCode.
        If ReasonCode.Trim = "0" Then
            ReasonCode = ""
        End If
        If ReasonCode <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).ReasonCode = ReasonCode
        End If

        '''''''''''''''''' SequenceNumeric
        Dim SequenceNumeric As String = GetXMLValue("ram:SequenceNumeric", Node, "ram:SequenceNumeric")
        If Trim(SequenceNumeric) = "" Then
            SequenceNumeric = GetXMLValue("SequenceNumeric", Node, "SequenceNumeric")
        End If
        If SequenceNumeric <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).SequenceNumeric = SequenceNumeric
        End If


        '''''''''''''''''' Reason
        Dim sReason As String = GetXMLValue("ram:Reason", Node, "ram:Reason")
        If Trim(sReason) = "" Then
            sReason = GetXMLValue("Reason", Node, "Reason")
        End If
        If sReason <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).Reason = sReason
        End If

        '''''''''''''''''' ActualAmount 
        CurrencyID = ""
        ' CurrencyID is cleared before each amount so that a currency read for one amount cannot
        ' carry over to the next.
        ActualAmount = GetXMLValue("ram:ActualAmount", Node, "ram:ActualAmount", sCurrencyID, CurrencyID)
        If Trim(ActualAmount) = "" Then
            ActualAmount = GetXMLValue("ActualAmount", Node, "ActualAmount", sCurrencyID, CurrencyID)
        End If

        If ActualAmount <> "" Then
            ' The amount is passed to NormalizeAmount with 2 and False before it is stored.
            NormalizeAmount(ActualAmount, 2, False)
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).ActualAmount.Amount = ActualAmount
            ' Example: <ram:ActualAmount>10</ram:ActualAmount> with no attribute and an invoice
            ' currency of EUR stores EUR. If the invoice currency is also empty, the stored
            ' CurrencyID is left unchanged.
            If CurrencyID = "" Then CurrencyID = InvoiceCurrency
            If CurrencyID <> "" Then
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).ActualAmount.CurrencyID = CurrencyID
            End If
        End If

        '''''''''''''''''' BasisAmount
        CurrencyID = ""
        ' Same steps as ActualAmount: a fresh currency, a normalized amount, and the invoice
        ' currency as fallback.
        BasisAmount = GetXMLValue("ram:BasisAmount", Node, "ram:BasisAmount", sCurrencyID, CurrencyID)
        If Trim(BasisAmount) = "" Then
            BasisAmount = GetXMLValue("BasisAmount", Node, "BasisAmount", sCurrencyID, CurrencyID)
        End If
        If BasisAmount <> "" Then
            NormalizeAmount(BasisAmount, 2, False)
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).BasisAmount.Amount = BasisAmount
            If CurrencyID = "" Then CurrencyID = InvoiceCurrency
            If CurrencyID <> "" Then
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).BasisAmount.CurrencyID = CurrencyID
            End If
        End If


        '''''''''''''''''' CategoryCode
        CategoryCode = GetXMLValue("ram:CategoryCode", Node, "ram:CategoryTradeTax")
        If Trim(CategoryCode) = "" Then
            CategoryCode = GetXMLValue("CategoryCode", Node, "CategoryTradeTax")
        End If
        If CategoryCode <> "" Then
            If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax.Length < 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0)
            End If
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0).CategoryCode = CategoryCode
        End If

        '''''''''''''''''' Percent (EXTENDED CONFORMANCE LEVEL ONLY)
        ApplicablePercent = GetXMLValue("ram:ApplicablePercent", Node, "ram:CategoryTradeTax")
        ' GetXMLValue can return Nothing here. Mapping it to "" keeps the string comparisons below
        ' well defined before the bare-name retry.
        If ApplicablePercent Is Nothing Then ApplicablePercent = ""
        If Trim(ApplicablePercent) = "" Then
            ApplicablePercent = GetXMLValue("ApplicablePercent", Node, "CategoryTradeTax")
        End If
        If ApplicablePercent Is Nothing Then ApplicablePercent = ""

        ' ApplicablePercent and RateApplicablePercent are one value: a document carrying both
        ' keeps RateApplicablePercent.
        If ApplicablePercent <> "" Then
            If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax.Length < 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0)
            End If
            ' Stored in the ApplicablePercent field. The rate read below goes into the separate
            ' RateApplicablePercent field of the same element, so a node carrying both fills both
            ' fields.
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0).ApplicablePercent = ApplicablePercent
        End If


        '''''''''''''''''' Percent (Extended Conformance Level >= 2.02)
        Err.Clear()


        ' The rate is read with the same steps: prefixed lookup, bare-name retry, and Nothing
        ' mapped to "" before and after the retry.
        Dim RateApplicablePercent As String = GetXMLValue("ram:RateApplicablePercent", Node, "ram:CategoryTradeTax")
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
        If Trim(RateApplicablePercent) = "" Then
            RateApplicablePercent = GetXMLValue("RateApplicablePercent", Node, "CategoryTradeTax")
        End If
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""

        If RateApplicablePercent <> "" Then
            If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax.Length < 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0)
            End If
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(ID).CategoryTradeTax(0).RateApplicablePercent = RateApplicablePercent
        End If


        ' Clearing Err on the way out keeps errors swallowed in this method from showing in
        ' Err.Number for code that checks it afterwards.
        Err.Clear()

    End Sub


    ''' <summary>
    ''' Parses the node oneSpecifiedLogisticsServiceCharge.
    ''' </summary>
    ''' <param name="Node">Specifies the node.</param>
    ''' <param name="ID">Specifies the index in XML_Document_Fields()</param>
    ''' <param name="Count">Specifies the index wihich will be processed.</param>
    Private Sub Parse_oneSpecifiedLogisticsServiceCharge(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        ' Follows the allowance parser step by step, but writes to LogisticsServiceCharge(ID) and
        ' to its AppliedTradeTax array. As there, any failing step is skipped and the next one is
        ' tried.
        On Error Resume Next

        Dim iApplicablePercent As String
        Dim AppliedAmount As String

        Dim sCurrencyID As String = "currencyID"
        Dim CurrencyID As String
        Dim CategoryCode As String
        Dim InvoiceCurrency As String = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        CurrencyID = ""

        Dim Description As String
        Dim TypeCode As String


        '''''''''''''''''' Description
        Description = GetXMLValue("ram:Description", Node, "ram:Description")
        If Trim(Description) = "" Then
            Description = GetXMLValue("Description", Node, "Description")
        End If
        If Description <> "" Then
            ' Only a non-empty description overwrites the stored one.
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).Description = Description
        End If

        '''''''''''''''''' TypeCode TaxTypeCode
        TypeCode = GetXMLValue("ram:TypeCode", Node, "ram:AppliedTradeTax")
        If Trim(TypeCode) = "" Then
            TypeCode = GetXMLValue("TypeCode", Node, "AppliedTradeTax")
        End If
        If TypeCode <> "" Then
            If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax.Length < 0 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0)
            End If
            ' Element 0 of AppliedTradeTax must already exist, because a Length test against 0 can
            ' never be true and so no element is created here. A write to a missing element is
            ' skipped under On Error Resume Next. The same holds for every tax field below.
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0).TypeCode = TypeCode
        End If


        '''''''''''''''''' AppliedAmount 
        CurrencyID = ""
        ' CurrencyID was reset just above, so only this element's currencyID attribute is picked
        ' up.
        AppliedAmount = GetXMLValue("ram:AppliedAmount", Node, "ram:AppliedAmount", sCurrencyID, CurrencyID)
        If Trim(AppliedAmount) = "" Then
            AppliedAmount = GetXMLValue("AppliedAmount", Node, "AppliedAmount", sCurrencyID, CurrencyID)
        End If
        If AppliedAmount <> "" Then
            NormalizeAmount(AppliedAmount, 2, False)
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedAmount.Amount = AppliedAmount
            ' With no currencyID attribute, the invoice currency captured at entry is used
            ' instead. If that is empty too, the stored currency is left unchanged.
            If CurrencyID = "" Then CurrencyID = InvoiceCurrency
            If CurrencyID <> "" Then
                ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedAmount.CurrencyID = CurrencyID
            End If
        End If

        '''''''''''''''''' CategoryCode
        CategoryCode = GetXMLValue("ram:CategoryCode", Node, "ram:AppliedTradeTax")
        If Trim(CategoryCode) = "" Then
            CategoryCode = GetXMLValue("CategoryCode", Node, "AppliedTradeTax")
        End If
        If CategoryCode <> "" Then
            If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax.Length < 0 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0)
            End If
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0).CategoryCode = CategoryCode
        End If

        '''''''''''''''''' Percent (EXTENDED CONFORMANCE LEVEL ONLY)
        iApplicablePercent = GetXMLValue("ram:ApplicablePercent", Node, "ram:AppliedTradeTax")
        ' Nothing is mapped to "" before and after the bare-name retry, the same as in the
        ' allowance parser.
        If iApplicablePercent Is Nothing Then iApplicablePercent = ""
        If Trim(iApplicablePercent) = "" Then
            iApplicablePercent = GetXMLValue("ApplicablePercent", Node, "AppliedTradeTax")
        End If
        If iApplicablePercent Is Nothing Then iApplicablePercent = ""

        If iApplicablePercent <> "" Then
            If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax.Length < 0 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0)
            End If
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0).ApplicablePercent = iApplicablePercent
        End If


        '''''''''''''''''' Percent (Extended Conformance Level >= 2.02)
        Err.Clear()

        ' The rate percent goes into RateApplicablePercent, apart from ApplicablePercent, and is
        ' read the same two-step way.
        Dim RateApplicablePercent As String = GetXMLValue("ram:RateApplicablePercent", Node, "ram:AppliedTradeTax")
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
        If Trim(RateApplicablePercent) = "" Then
            RateApplicablePercent = GetXMLValue("RateApplicablePercent", Node, "AppliedTradeTax")
        End If
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
        If RateApplicablePercent <> "" Then
            If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax.Length < 0 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0)
            End If
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(ID).AppliedTradeTax(0).RateApplicablePercent = RateApplicablePercent
        End If


        ' Err is cleared before returning so that Err.Number does not report errors that this
        ' method already swallowed.
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Parses the node SpecifiedTradeSettlementPaymentMeans.
    ''' </summary>
    ''' <param name="Nodelist">Specifies the nodelist.</param>
    Private Sub Parse_SpecifiedTradeSettlementPaymentMeans(ByVal Nodelist As XmlNodeList)
        ' Errors are swallowed here as in the single-node parsers. The Err.Clear calls around the
        ' loop keep a stale error number from blocking or escaping the sizing step.
        On Error Resume Next
        Dim finnode As Integer
        Dim srcNode As XmlNode = Nothing

        ''''''''''''''''''''''' SpecifiedTradeSettlementPaymentMeans WERT: TypeCode
        finnode = 0
        Err.Clear()
        ' A Nothing or empty node list leaves the existing PaymentMeans array as it was.
        If Not (Nodelist Is Nothing) Then
            If Nodelist.Count > 0 Then
                If Err.Number = 0 Then
                    ' ReDim without Preserve replaces the array and discards any earlier payment
                    ' means. Example: three nodes give PaymentMeans(2), with indices 0 to 2, one
                    ' for each node.
                    ReDim ZUGFeRDData.TradeSettlement.PaymentMeans(Nodelist.Count - 1)
                    finnode = 0
                    For Each srcNode In Nodelist
                        ' finnode is the target index and advances after each call, so the entries
                        ' follow document order. The list size is passed as the Count argument.
                        Parse_OneSpecifiedTradeSettlementPaymentMean(srcNode, finnode, Nodelist.Count)
                        finnode += 1
                    Next
                End If
            End If
        End If
        ' Leaves Err.Number at zero for the caller, whatever the per-node parsing swallowed.
        Err.Clear()

    End Sub


End Class
End Namespace
