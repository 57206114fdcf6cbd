' Reads the quantity, allowance and charge values of one invoice line item out of an XML node and
' stores them on the matching entry of ZUGFeRDData.TradeItems, chosen by ID. Each value is looked
' up with GetXMLValue, first under its "ram:" prefixed name and then, if that gives a blank
' result, under the bare name. Values are written only when non-empty, so missing elements leave
' existing fields as they were. Both routines run under On Error Resume Next, so a failing lookup,
' conversion or out-of-range index skips only that statement.
Imports System.Xml

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable

    ''' <summary>
    ''' Fills the billed and package quantities and their unit codes on
    ''' TradeItems(ID).TradeDelivery. The optional Count parameter is not read here.
    ''' </summary>
    Private Sub Parse_SpecifiedSupplyChainTradeDelivery(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        ' Any runtime error, such as an ID outside TradeItems, skips only the failing statement.
        ' The rest of the routine still runs.
        On Error Resume Next

        Dim xmlUnitCode As String = "unitCode"
        Dim BilledUnitCode As String = ""

        Dim BilledQuantityText As String
        Dim PackageQuantityText As String

        Dim PackageUnitCode As String = ""
        ' Each call also passes a variable for the unitCode attribute. That variable stays ""
        ' unless the call fills it.
        BilledQuantityText = GetXMLValue("ram:BilledQuantity", Node, "ram:BilledQuantity", xmlUnitCode, BilledUnitCode)
        PackageQuantityText = GetXMLValue("ram:PackageQuantity", Node, "ram:PackageQuantity", xmlUnitCode, PackageUnitCode)
        ' Fallback for nodes whose elements carry no "ram:" prefix.
        If Trim(BilledQuantityText) = "" Then
            BilledQuantityText = GetXMLValue("BilledQuantity", Node, "BilledQuantity", xmlUnitCode, BilledUnitCode)
        End If
        If Trim(PackageQuantityText) = "" Then
            PackageQuantityText = GetXMLValue("PackageQuantity", Node, "PackageQuantity", xmlUnitCode, PackageUnitCode)
        End If

        If BilledQuantityText <> "" Then
            ' Only the billed quantity gets a decimal comma turned into a point, so "2,5" is
            ' stored as "2.5". The package quantity below is stored as read.
            BilledQuantityText = BilledQuantityText.Replace(",", ".")
            ZUGFeRDData.TradeItems(ID).TradeDelivery.BilledQuantity.BasisQuantity = BilledQuantityText
            ' The unit code may come back as Nothing. Setting it to "" lets the comparison below
            ' treat it as absent.
            If BilledUnitCode Is Nothing Then
                BilledUnitCode = ""
            End If
            If Not BilledUnitCode = "" Then
                ZUGFeRDData.TradeItems(ID).TradeDelivery.BilledQuantity.UnitCode = BilledUnitCode
            End If
        End If

        If PackageQuantityText <> "" Then
            ZUGFeRDData.TradeItems(ID).TradeDelivery.PackageQuantity.BasisQuantity = PackageQuantityText
            If PackageUnitCode Is Nothing Then
                PackageUnitCode = ""
            End If
            If Not PackageUnitCode = "" Then
                ZUGFeRDData.TradeItems(ID).TradeDelivery.PackageQuantity.UnitCode = PackageUnitCode
            End If
        End If

        ' Resets the Err object so an error skipped above is not seen later by the caller.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Fills allowance or charge number lcount on the gross price of item ID: indicator, reason,
    ''' reason code, percent, actual amount, basis amount and basis quantity. Every lookup uses the
    ''' same prefixed-then-bare pattern.
    ''' </summary>
    Private Sub Parse_AppliedTradeAllowanceCharge(ByVal Node As XmlNode, ByVal ID As Integer, Optional ByVal lcount As Integer = 0, Optional ByVal Count As Integer = 0)
        On Error Resume Next
        Dim xmlAttrName As String = ""
        Dim xmlAttrValue As String = ""

        Dim xmlCurrencyID As String = ""

        Dim Amount As String = ""
        Dim ActualAmountText As String = ""
        Dim tmp As String = ""

        ' These three text fields are cleared first because later steps only assign them when a
        ' value is found. Without this, text left from an earlier parse into the same slot would
        ' stay.
        ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).Reason = ""
        ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).ReasonCode = ""
        ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).CalculationPercent = ""

        ' xmlAttrName is "" here, so no attribute is read for the text fields.
        tmp = GetXMLValue("udt:Indicator", Node, "ram:ChargeIndicator", xmlAttrName, xmlAttrValue)
        If tmp Is Nothing Then
            tmp = ""
        End If
        If Trim(tmp) = "" Then
            tmp = GetXMLValue("Indicator", Node, "ChargeIndicator", xmlAttrName, xmlAttrValue)
        End If
        If Not tmp = ""
            ' A string such as "true" or "false" becomes a Boolean. If the conversion fails, the
            ' error is skipped and ChargeIndicator keeps its previous value. An empty result sets
            ' it to False.
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).ChargeIndicator = CType(tmp, Boolean)
        Else
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).ChargeIndicator = False

        End If
        tmp = GetXMLValue("ram:Reason", Node, "ram:AppliedTradeAllowanceCharge", xmlAttrName, xmlAttrValue)
        If tmp Is Nothing Then
            tmp = ""
        End If
        If Trim(tmp) = "" Then
            tmp = GetXMLValue("Reason", Node, "AppliedTradeAllowanceCharge", xmlAttrName, xmlAttrValue)
        End If
        If tmp Is Nothing Then
            tmp = ""
        End If
        If Not Trim(tmp) = "" Then
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).Reason = tmp
        End If
        tmp = GetXMLValue("ram:CalculationPercent", Node, "ram:CalculationPercent", xmlAttrName, xmlAttrValue)
        If tmp Is Nothing Then
            tmp = ""
        End If
        If Trim(tmp) = "" Then
            tmp = GetXMLValue("CalculationPercent", Node, "AppliedTradeAllowanceCharge", xmlAttrName, xmlAttrValue)
        End If
        If tmp Is Nothing Then
            tmp = ""
        End If
        If Not Trim(tmp) = "" Then
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).CalculationPercent = tmp
        End If

        ' Kept in its own variable tmp2. The result is checked for Nothing and blanks just like
        ' the fields above.
        Dim tmp2 As String = GetXMLValue("ram:ReasonCode", Node, "ram:CalculationPercent", xmlAttrName, xmlAttrValue)
        If tmp2 Is Nothing Then
            tmp2 = ""
        End If
        If Trim(tmp2) = "" Then
            tmp2 = GetXMLValue("ReasonCode", Node, "AppliedTradeAllowanceCharge", xmlAttrName, xmlAttrValue)
        End If
        If tmp2 Is Nothing Then
            tmp2 = ""
        End If
        If Not Trim(tmp2) = "" Then
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).ReasonCode = tmp2
        End If
        '###########################################################################################################################################
        xmlCurrencyID = ""
        ' From here on, the attribute name is "currencyID", so the lookup also returns the
        ' currency of the amount.
        xmlAttrName = "currencyID"
        ActualAmountText = GetXMLValue("ram:ActualAmount", Node, "ram:AppliedTradeAllowanceCharge", xmlAttrName, xmlCurrencyID)

        If ActualAmountText Is Nothing Then
            ActualAmountText = ""
        End If
        If Trim(ActualAmountText) = "" Then
            ActualAmountText = GetXMLValue("ActualAmount", Node, "AppliedTradeAllowanceCharge", xmlAttrName, xmlCurrencyID)
        End If
        If ActualAmountText Is Nothing Then
            ActualAmountText = ""
        End If
        If Not ActualAmountText = "" Then

            ' The text is passed through NormalizeAmount with 4, while BasisAmount below uses 2.
            ' The stored value is whatever ActualAmountText holds after that call.
            NormalizeAmount(ActualAmountText, 4, False)
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).ActualAmount.f = ActualAmountText
            ' If the element has no currencyID attribute, the invoice currency from
            ' TradeSettlement is used. The currency stays unset only when both are empty.
            If xmlCurrencyID = "" Then
                xmlCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
            End If
            If Not xmlCurrencyID = "" Then
                ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).ActualAmount.CurrencyID = xmlCurrencyID
            End If
        End If
        '###############################################################################################################################################

        xmlCurrencyID = ""
        xmlAttrName = "currencyID"
        Amount = GetXMLValue("ram:BasisAmount", Node, "ram:AppliedTradeAllowanceCharge", xmlAttrName, xmlCurrencyID)
        If Amount Is Nothing Then
            Amount = ""
        End If
        If Trim(Amount) = "" Then
            Amount = GetXMLValue("BasisAmount", Node, "AppliedTradeAllowanceCharge", xmlAttrName, xmlCurrencyID)
        End If
        If Amount Is Nothing Then
            Amount = ""
        End If
        If Not Amount = "" Then
            ' Same handling as ActualAmount, including the invoice-currency fallback, but with 2
            ' passed to NormalizeAmount.
            NormalizeAmount(Amount, 2, False)
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).BasisAmount.f = Amount
            If xmlCurrencyID = "" Then
                xmlCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
            End If
            If Not xmlCurrencyID = "" Then
                ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).BasisAmount.CurrencyID = xmlCurrencyID
            End If
        End If

        xmlCurrencyID = ""
        ' xmlCurrencyID is reused to receive the unitCode attribute of BasisQuantity. No
        ' invoice-level fallback applies to it.
        xmlAttrName = "unitCode"
        tmp = GetXMLValue("ram:BasisQuantity", Node, "ram:GrossPriceProductTradePrice", xmlAttrName, xmlCurrencyID)
        If tmp Is Nothing Then
            tmp = ""
        End If
        If Trim(tmp) = "" Then
            tmp = GetXMLValue("BasisQuantity", Node, "GrossPriceProductTradePrice", xmlAttrName, xmlCurrencyID)
        End If
        ' Unlike the other text fields, tmp is not checked for Nothing here. A Nothing result
        ' compares equal to "" in VB, so it is also skipped.
        If Not tmp = "" Then
            ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).BasisQuantity.BasisQuantity = tmp
            If Not xmlCurrencyID = "" Then
                ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(lcount).BasisQuantity.UnitCode = xmlCurrencyID
            End If
        End If
        ' Clears any error skipped during this routine before it returns.
        Err.Clear()
    End Sub

End Class
End Namespace
