' Builds and reads the line items of a ZUGFeRD invoice held in ZUGFeRDData.TradeItems.
' AddProduct_Comfort_old1 creates an item through AddProduct_Basic, then fills blank currencies
' and unit codes from each other before it writes prices, allowance, tax, note and global ID into
' that item's slot. WriteItemTradeTax replaces one item's tax block and GetItemTradeTax reads it
' back; both ignore an index outside the array. Writing a tax reason, exemption code or calculated
' amount sets ZUGFeRD_Profile to extended as a side effect. Every method runs under On Error
' Resume Next and clears Err before it returns, so a failing step is skipped rather than reported.
Imports JalroMex_NET
Imports Microsoft.Xades
Imports System.Xml
Imports System.Xml.Schema
Imports LorbeLio
Imports System.Math
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates 'X509Certificate
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Security.Cryptography.Xml
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices


Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements System.Runtime.Serialization.ISerializable
    Implements IDisposable
#Region "ZUGFeRDData Variable"

#End Region

#Region "ZUGFeRD Functions"
#Region "Comfort"
#Region "Read"
#Region "AddProduct - old - depricated"
    ''' <summary>
    ''' Adds one item and returns its index in ZUGFeRDData.TradeItems. Amounts arrive as strings,
    ''' and commas in them are turned into dots before storing. A PositionID of -1 asks for
    ''' automatic numbering.
    ''' </summary>
    Private Function AddProduct_Comfort_old1(ByVal PositionID As Integer, ByVal Note As String, ByVal SellerAssignedID As String, ByVal BilledQuantity As String, ByVal QuantityUnit As String, ByVal ProductName As String, ByVal ProductDescription As String, ByVal GrossPrice As String, ByVal GrossPriceCurrency As String, ByVal BasisQuantity As String, ByVal BasisQuantityUnitCode As String, ByVal AllowanceChargeIndicator As Boolean, ByVal AllowanceAmount As String, ByVal AllowanceAmountCurrencyID As String, ByVal AllowanceReason As String, ByVal NetPrice As String, ByVal NetPriceCurrencyID As String, ByVal NetPriceBasisQuantity As String, ByVal NetPriceBasisQauntityUnit As String, ByVal TaxTypeCode As String, ByVal TAXCategoryCode As String, ByVal TAXPercent As String, ByVal TaxExemptionReason As String, ByVal TotalAmount As String, ByVal TotalAmountCurrencyID As String, Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDScheme As String = "") As Integer
#Region "ItemAdd"
        ' A failing statement is skipped and the next one runs, so the culture restore near the
        ' end is still reached after an error.
        On Error Resume Next
        Dim myItem As Integer = 0

        ' The thread culture is en-US for the rest of the method, so culture-dependent formatting
        ' in the helpers uses a dot as decimal separator. The caller's culture is kept in
        ' ActCulture and put back before returning.
        Dim myUSCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim ActCulture As System.Globalization.CultureInfo = Nothing
        ActCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = myUSCulture

        ' Prices and the allowance use 4 decimal places and the line total uses 2; the same places
        ' are used again when each value is written to the item.
        NormalizeAmount(NetPrice, 4, False)
        NormalizeAmount(GrossPrice, 4, False)
        NormalizeAmount(TotalAmount, 2, False)
        NormalizeAmount(AllowanceAmount, 4, False)
        If AllowanceReason Is Nothing = True Then AllowanceReason = ""
        ' With no reason given, an allowance made only of zeros, dots and commas, such as
        ' "0,0000", is blanked, so no allowance entry is written further down.
        If AllowanceReason.Trim = "" Then
            If AllowanceAmount.Replace("0", "").Replace(".", "").Replace(",", "") = "" Then AllowanceAmount = ""
        End If

        ' A blank quantity unit is taken from the net basis unit first, then from the gross basis
        ' unit, before AddProduct_Basic stores it on the item.
        If Microsoft.VisualBasic.Trim(QuantityUnit) = "" Then QuantityUnit = NetPriceBasisQauntityUnit
        If Microsoft.VisualBasic.Trim(QuantityUnit) = "" Then QuantityUnit = BasisQuantityUnitCode
        ' The item is created here, and myItem is its slot; every later write in this method
        ' targets that slot.
        myItem = AddProduct_Basic(BilledQuantity, QuantityUnit, ProductName, ProductDescription, "", "", "", "")

        ' For index 0 the line ID becomes 1, and for index 4 it becomes 5.
        If PositionID = -1 Then PositionID = myItem + 1

        ' Adding an item this way raises a basic profile to comfort; any other profile is left as
        ' it is.
        If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
        ZUGFeRDData.TradeItems(myItem).PositionNumber_LineID = PositionID
        ' The invoice currency is set only while it is blank, trying the gross, net and allowance
        ' currencies in that order, so the first item that carries a currency decides it.
        If Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Microsoft.VisualBasic.Trim(GrossPriceCurrency))
        If Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Microsoft.VisualBasic.Trim(NetPriceCurrencyID))
        If Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Microsoft.VisualBasic.Trim(AllowanceAmountCurrencyID))

        ' Each amount currency falls back to the others and then to the invoice currency. If only
        ' NetPriceCurrencyID "eur" is given, the invoice, gross, allowance and total currencies
        ' all become "EUR", and the net currency is upper-cased when it is written.
        If Microsoft.VisualBasic.Trim(GrossPriceCurrency) = "" Then GrossPriceCurrency = UCase(Microsoft.VisualBasic.Trim(NetPriceCurrencyID))
        If Microsoft.VisualBasic.Trim(GrossPriceCurrency) = "" Then GrossPriceCurrency = UCase(Microsoft.VisualBasic.Trim(AllowanceAmountCurrencyID))
        If Microsoft.VisualBasic.Trim(GrossPriceCurrency) = "" Then GrossPriceCurrency = UCase(Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        If Microsoft.VisualBasic.Trim(NetPriceCurrencyID) = "" Then NetPriceCurrencyID = UCase(Microsoft.VisualBasic.Trim(GrossPriceCurrency))
        If Microsoft.VisualBasic.Trim(NetPriceCurrencyID) = "" Then NetPriceCurrencyID = UCase(Microsoft.VisualBasic.Trim(AllowanceAmountCurrencyID))
        If Microsoft.VisualBasic.Trim(NetPriceCurrencyID) = "" Then NetPriceCurrencyID = UCase(Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        If Microsoft.VisualBasic.Trim(AllowanceAmountCurrencyID) = "" Then AllowanceAmountCurrencyID = UCase(Microsoft.VisualBasic.Trim(NetPriceCurrencyID))
        If Microsoft.VisualBasic.Trim(AllowanceAmountCurrencyID) = "" Then AllowanceAmountCurrencyID = UCase(Microsoft.VisualBasic.Trim(GrossPriceCurrency))
        If Microsoft.VisualBasic.Trim(AllowanceAmountCurrencyID) = "" Then AllowanceAmountCurrencyID = UCase(Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        If Microsoft.VisualBasic.Trim(TotalAmountCurrencyID) = "" Then TotalAmountCurrencyID = UCase(Microsoft.VisualBasic.Trim(NetPriceCurrencyID))
        If Microsoft.VisualBasic.Trim(TotalAmountCurrencyID) = "" Then TotalAmountCurrencyID = UCase(Microsoft.VisualBasic.Trim(GrossPriceCurrency))
        If Microsoft.VisualBasic.Trim(TotalAmountCurrencyID) = "" Then TotalAmountCurrencyID = UCase(Microsoft.VisualBasic.Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        ' Unit codes are copied as given, not upper-cased like the currencies. The quantity unit
        ' was filled before the item was stored.
        If Microsoft.VisualBasic.Trim(NetPriceBasisQauntityUnit) = "" Then NetPriceBasisQauntityUnit = QuantityUnit
        ' The net basis unit falls back to the quantity unit first, then to the gross basis unit.
        If Microsoft.VisualBasic.Trim(NetPriceBasisQauntityUnit) = "" Then NetPriceBasisQauntityUnit = BasisQuantityUnitCode

        ' The gross basis unit falls back to the net basis unit, then to the quantity unit.
        If Microsoft.VisualBasic.Trim(BasisQuantityUnitCode) = "" Then BasisQuantityUnitCode = NetPriceBasisQauntityUnit
        If Microsoft.VisualBasic.Trim(BasisQuantityUnitCode) = "" Then BasisQuantityUnitCode = QuantityUnit

        ' The line total is stored only when one is given, and its currency is never left as
        ' Nothing.
        If Microsoft.VisualBasic.Trim(TotalAmount) <> "" Then
            ZUGFeRDData.TradeItems(myItem).TradeSettlement.Monetary_Summation.LineTotalAmount.FormatedAmount = Replace(Microsoft.VisualBasic.Trim(TotalAmount), ",", ".")
            NormalizeAmount(ZUGFeRDData.TradeItems(myItem).TradeSettlement.Monetary_Summation.LineTotalAmount.FormatedAmount, 2, False)

            If Microsoft.VisualBasic.Trim(TotalAmountCurrencyID) <> "" Then ZUGFeRDData.TradeItems(myItem).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID = TotalAmountCurrencyID
            If ZUGFeRDData.TradeItems(myItem).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID Is Nothing = True Then ZUGFeRDData.TradeItems(myItem).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID = ""
        End If

        ' Null tax arguments become "" so the Trim calls below do not fail.
        If TaxTypeCode Is Nothing = True Then TaxTypeCode = ""
        If TAXCategoryCode Is Nothing = True Then TAXCategoryCode = ""
        If TAXPercent Is Nothing = True Then TAXPercent = ""
        If TaxExemptionReason Is Nothing = True Then TaxExemptionReason = ""

        ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.TypeCode = Microsoft.VisualBasic.Trim(TaxTypeCode)
        ' Only one percent field is set: ApplicablePercent under the ZUGFeRD standard, and
        ' RateApplicablePercent under any other standard.
        If Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.ApplicablePercent = Microsoft.VisualBasic.Trim(TAXPercent) Else ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.RateApplicablePercent = Microsoft.VisualBasic.Trim(TAXPercent)
        ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.CategoryCode = Microsoft.VisualBasic.Trim(TAXCategoryCode)
        ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.Reason = Microsoft.VisualBasic.Trim(TaxExemptionReason)

        ' A free-text exemption reason sets the profile to extended.
        If TaxExemptionReason.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended

        If TaxExemptionReason.Trim = "" Then
            ' Any rate made only of zeros, dots and commas counts as zero, and so does a blank
            ' rate. With category "AE" in any case and no code already present, the VATEX_EU_AE
            ' code is filled in.
            If TAXPercent.Replace("0", "").Replace(".", "").Replace(",", "").Trim = "" Then
                Dim myReasonCode As String = ""
                ' A code already on the item is kept, and a null code is first turned into "".
                If ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.ExemptionReasonCode Is Nothing = True Then ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.ExemptionReasonCode = ""
                If ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.ExemptionReasonCode.Trim = "" Then
                    If TAXCategoryCode.Trim.ToLower = "ae" Then myReasonCode = TaxExemptionReasonCodeStr(iXML.TaxExemptionReasonCodes.VATEX_EU_AE)
                    If myReasonCode.Trim <> "" Then ZUGFeRDData.TradeItems(myItem).TradeSettlement.TradeTax.ExemptionReasonCode = myReasonCode
                End If
            End If
        End If

        If SellerAssignedID <> "" Then ZUGFeRDData.TradeItems(myItem).TradeProduct.SellerAssignedID = SellerAssignedID
        ' Commas become dots, so "12,5" is stored as "12.5".
        NetPrice = NetPrice.Replace(",", ".")
        NetPriceBasisQuantity = NetPriceBasisQuantity.Replace(",", ".")

        If NetPrice <> "" Then
            ZUGFeRDData.TradeItems(myItem).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.FormatedAmount = Replace(Microsoft.VisualBasic.Trim(NetPrice), ",", ".")
            NormalizeAmount(ZUGFeRDData.TradeItems(myItem).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.FormatedAmount, 4, False)

            If NetPriceCurrencyID <> "" Then ZUGFeRDData.TradeItems(myItem).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID = UCase(Replace(Microsoft.VisualBasic.Trim(NetPriceCurrencyID), ",", "."))

            ' The basis quantity is stored even when it is blank, as long as a net price was
            ' given.
            ZUGFeRDData.TradeItems(myItem).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity = NetPriceBasisQuantity

            If NetPriceBasisQauntityUnit <> "" Then ZUGFeRDData.TradeItems(myItem).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode = NetPriceBasisQauntityUnit
        End If

        If Microsoft.VisualBasic.Trim(Note) <> "" Then
            ' Exactly one note with one content entry is kept, and a new note overwrites
            ' Note(0).Content(0).
            ReDim Preserve ZUGFeRDData.TradeItems(myItem).Note(0)
            ReDim Preserve ZUGFeRDData.TradeItems(myItem).Note(0).Content(0)
            ZUGFeRDData.TradeItems(myItem).Note(0).Content(0) = Note
        End If

        If GrossPrice <> "" Then
            ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.FormatedAmount = Microsoft.VisualBasic.Trim(Replace(GrossPrice, ",", "."))
            NormalizeAmount(ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.FormatedAmount, 4, False)

            If GrossPriceCurrency <> "" Then ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.CurrencyID = UCase(Microsoft.VisualBasic.Trim(Replace(GrossPriceCurrency, ",", ".")))
        End If

        If BasisQuantity <> "" Then
            BasisQuantity = BasisQuantity.Replace(",", ".")

            ' The gross basis quantity and the allowance share entry 0 of
            ' AppliedTradeAllowanceCharge; the array is created only when it is empty, so an
            ' existing entry is reused.
            If ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length < 1 Then ReDim Preserve ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0)
            ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.BasisQuantity = Microsoft.VisualBasic.Trim(Replace(BasisQuantity, ",", "."))

            If BasisQuantityUnitCode <> "" Then ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode = Microsoft.VisualBasic.Trim(Replace(BasisQuantityUnitCode, ",", "."))
        End If

        If AllowanceReason Is Nothing = True Then AllowanceReason = ""
        If AllowanceAmount Is Nothing = True Then AllowanceAmount = ""
        ' And binds tighter than Or, so an entry is written when the amount is neither blank nor
        ' "0", or when a reason is given. A reason alone therefore writes an entry even if its
        ' amount is blank.
        If Microsoft.VisualBasic.Trim(AllowanceAmount) <> "" And Microsoft.VisualBasic.Trim(AllowanceAmount) <> "0" Or AllowanceReason.Trim <> "" Then

            If ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length < 1 Then ReDim Preserve ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0)
            ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.FormatedAmount = Microsoft.VisualBasic.Trim(Replace(AllowanceAmount, ",", "."))
            NormalizeAmount(ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.FormatedAmount, 4, False)

            If AllowanceAmountCurrencyID <> "" Then ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.CurrencyID = UCase(Microsoft.VisualBasic.Trim(Replace(AllowanceAmountCurrencyID, ",", ".")))

            If AllowanceReason <> "" Then ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).Reason = AllowanceReason

            ' The indicator is stored as the text "true" or "false", not as a Boolean.
            If AllowanceChargeIndicator = True Then
                ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ChargeIndicator = "true"
            Else
                ZUGFeRDData.TradeItems(myItem).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ChargeIndicator = "false"
            End If

        End If

        If GlobalID Is Nothing = True Then GlobalID = ""
        If GlobalIDScheme Is Nothing = True Then GlobalIDScheme = ""
        ' The global ID is written only when both ID and scheme are present. The scheme is not
        ' trimmed here, so a scheme of " " still counts as present.
        If GlobalID.Trim <> "" And GlobalIDScheme <> "" Then
            ZUGFeRDData.TradeItems(myItem).TradeProduct.GlobalID.GlobalID = GlobalID
            ZUGFeRDData.TradeItems(myItem).TradeProduct.GlobalID.GlobalID_schemeID = GlobalIDScheme
        End If


        ' Restores the culture saved at the start.
        System.Threading.Thread.CurrentThread.CurrentCulture = ActCulture

        ' Errors skipped above are cleared so they do not reach the caller's Err object, and the
        ' index is returned even if later steps failed.
        Err.Clear()
        Return myItem
#End Region
    End Function

#End Region
#End Region
#Region "Write"

#Region "TradeTax"

    ''' <summary>
    ''' Replaces the whole tax block of one item, so any field that is not passed ends up blank.
    ''' ApplicablePercent is always left blank here; only RateApplicablePercent receives the rate.
    ''' </summary>
    Public Sub WriteItemTradeTax(ByVal ItemIndex As Integer, ByVal RateApplicablePercent As String, ByVal CategoryCode As String, Optional ByVal Reason As String = "", Optional ByVal ExemptionReasonCode As String = "", Optional ByVal CalculatedAmount As String = "", Optional ByVal TypeCode As String = "VAT") Implements iXML.WriteItemTradeTax
#Region "Tradetax"
        On Error Resume Next

        ' An index that is negative or at least the array length, or a missing or empty array,
        ' makes the call do nothing.
        If ItemIndex > -1 Then
            If ZUGFeRDData.TradeItems Is Nothing = False Then
                If ZUGFeRDData.TradeItems.Length > 0 Then
                    If ItemIndex < ZUGFeRDData.TradeItems.Length Then
                        ' All fields start as "" so none is stored as Nothing.
                        Dim myTradeTax As iXML.Trade_Tax
                        myTradeTax.ApplicablePercent = ""
                        myTradeTax.CalculatedAmount = ""
                        myTradeTax.CategoryCode = ""
                        myTradeTax.RateApplicablePercent = ""
                        myTradeTax.Reason = ""
                        myTradeTax.TypeCode = ""
                        myTradeTax.ExemptionReasonCode = ""

                        If RateApplicablePercent Is Nothing = True Then RateApplicablePercent = ""
                        If CategoryCode Is Nothing = True Then CategoryCode = ""
                        If TypeCode Is Nothing = True Then TypeCode = ""
                        If CalculatedAmount Is Nothing = True Then CalculatedAmount = ""
                        If Reason Is Nothing = True Then Reason = ""
                        If ExemptionReasonCode Is Nothing = True Then ExemptionReasonCode = ""

                        ' A blank or null TypeCode becomes "VAT", so a caller cannot store an
                        ' empty type.
                        If TypeCode = "" Then TypeCode = "VAT"

                        myTradeTax.RateApplicablePercent = RateApplicablePercent
                        myTradeTax.CategoryCode = CategoryCode
                        myTradeTax.TypeCode = TypeCode
                        myTradeTax.CalculatedAmount = CalculatedAmount
                        myTradeTax.Reason = Reason
                        myTradeTax.ExemptionReasonCode = ExemptionReasonCode

                        ' This is the same zero-rate rule as for new items. Category "ae" or "AE"
                        ' with rate "0.00" and no reason or code gets the VATEX_EU_AE code.
                        If Reason.Trim = "" Then
                            If RateApplicablePercent.Replace("0", "").Replace(".", "").Replace(",", "").Trim = "" Then
                                If ExemptionReasonCode.Trim = "" Then
                                    If CategoryCode.Trim.ToLower = "ae" Then
                                        ExemptionReasonCode = TaxExemptionReasonCodeStr(iXML.TaxExemptionReasonCodes.VATEX_EU_AE)
                                        myTradeTax.ExemptionReasonCode = ExemptionReasonCode
                                    End If
                                End If
                            End If
                        End If

                        ' Any reason, exemption code or calculated amount sets the profile to
                        ' extended. That includes a code filled in automatically above, so
                        ' category "AE" with rate "0" also sets extended.
                        If Reason.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                        If ExemptionReasonCode.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                        If CalculatedAmount.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended

                        ' The block is assigned in one step, replacing the previous tax data of
                        ' the item.
                        ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax = myTradeTax
                    End If
                End If
            End If
        End If


#End Region
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads an item's tax block into the ByRef arguments. Only RateApplicablePercent is returned
    ''' for the rate; ApplicablePercent is not read.
    ''' </summary>
    Public Sub GetItemTradeTax(ByVal ItemIndex As Integer, ByRef RateApplicablePercent As String, ByRef CategoryCode As String, Optional ByRef Reason As String = "", Optional ByRef ExemptionReasonCode As String = "", Optional ByRef CalculatedAmount As String = "", Optional ByRef TypeCode As String = "") Implements iXML.GetItemTradeTax
#Region "Bearing"
        On Error Resume Next

        ' For an invalid index or an empty array the arguments keep the values the caller passed,
        ' apart from the null handling below.
        If ItemIndex > -1 Then
            If ZUGFeRDData.TradeItems Is Nothing = False Then
                If ZUGFeRDData.TradeItems.Length > 0 Then
                    If ItemIndex < ZUGFeRDData.TradeItems.Length Then
                        RateApplicablePercent = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax.RateApplicablePercent
                        CalculatedAmount = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax.CalculatedAmount
                        CategoryCode = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax.CategoryCode
                        Reason = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax.Reason
                        TypeCode = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax.TypeCode
                        ExemptionReasonCode = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.TradeTax.ExemptionReasonCode
                    End If
                End If
            End If
        End If
        ' This runs outside the index checks, so the caller never gets Nothing back in any of the
        ' six arguments.
        If RateApplicablePercent Is Nothing = True Then RateApplicablePercent = ""
        If CategoryCode Is Nothing = True Then CategoryCode = ""
        If TypeCode Is Nothing = True Then TypeCode = ""
        If CalculatedAmount Is Nothing = True Then CalculatedAmount = ""
        If Reason Is Nothing = True Then Reason = ""
        If ExemptionReasonCode Is Nothing = True Then ExemptionReasonCode = ""
#End Region
        ' Clears any error skipped while reading, so the caller's Err object stays untouched.
        Err.Clear()
    End Sub

#End Region

#End Region
#End Region
#End Region

End Class
End Namespace
