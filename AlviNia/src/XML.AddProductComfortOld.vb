' Appends one invoice line item to the ZUGFeRD data held by this class and fills it from plain
' string inputs. The thread culture is switched to en-US, quantities and amounts are checked and
' normalized, and AddProduct_Basic creates the entry whose index every later write uses. Missing
' currencies and units are then filled from one another and from the invoice currency before line
' total, tax, net and gross price, allowance or charge, note and global ID are written. The call
' may raise the document context parameter from basic to comfort and ZUGFeRD_Profile to extended;
' it restores the culture and returns the item's index.
Imports System.Xml
Imports System.Globalization

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

    ''' <summary>
    ''' Add a product to the list of trade items
    ''' </summary>
    ''' <param name="PositionID">Positionnummer des Produktes</param>
    ''' <param name="Note">Bemerkung zur Position</param>
    ''' <param name="SellerAssignedID">Eindeutiger Verkäuferbezug (Artikelnummer)</param>
    ''' <param name="BilledQuantity">Anzeige- und Abrechnungsmenge der Warenposition</param>
    ''' <param name="QuantityUnit">Mengeneinheit der Anzeige- und Abrechnungsmenge</param>
    ''' <param name="ProductName">Bezeichnung des Produkts</param>
    ''' <param name="ProductDescription">Beschreibung des Produktes</param>
    ''' <param name="GrossPrice">Bruttopreis ohne Mehrwertsteuer vor Abzug des Positionsrabatts</param>
    ''' <param name="GrossPriceCurrency">Währungsschlüssel für Bruttopreis</param>
    ''' <param name="BasisQuantity">Preisbasismenge uns Brutto</param>
    ''' <param name="BasisQuantityUnitCode">Mengeneinheit der Preisbasismenge brutto</param>
    ''' <param name="AllowanceChargeIndicator">Abschlag/Zuschlag</param>
    ''' <param name="AllowanceAmount">Berechneter Rabatt für die Position</param>
    ''' <param name="AllowanceAmountCurrencyID">Währungsschlüssel für den Abzugsbetrages</param>
    ''' <param name="AllowanceReason">optional: Grund bzw. Bedeutung des Abzugs bzw. Zuschlagsbetrags</param>
    ''' <param name="NetPrice">Nettopreis nach Abzug des Positionsrabatts ohne Mehrwertsteuer</param>
    ''' <param name="NetPriceCurrencyID">Währungsschlüssel für Nettopreis</param>
    ''' <param name="NetPriceBasisQuantity">Preisbasismenge netto</param>
    ''' <param name="NetPriceBasisQauntityUnit">Mengeneinheit der Preisbasismenge netto</param>
    ''' <param name="TaxTypeCode">Code für die Mehrwertsteuerart (siehe Anlage 5: VAT)</param>
    ''' <param name="TAXCategoryCode">Code für die Kategorisierung der Mehrwertsteuer</param>
    ''' <param name="TAXPercent">Mehrwertsteuersatz</param>
    ''' <param name="TaxExemptionReason">Grund für Steuerbefreiung (erforderlich, wenn als Mehrwertsteuersatz 0 % angegeben wurde)</param>
    ''' <param name="TotalAmount">Gesamtbetrag netto (=Nettopreis multipliziert mit Menge) abzüglich Abzug bzw. Zuschlagsbetrag brutto</param>
    ''' <param name="TotalAmountCurrencyID">Währungsschlüssel für den Gesamtbetrag</param>
    Private Function AddProduct_Comfort_old(ByVal PositionID As String, _
                               ByVal Note As String, _
                               ByVal SellerAssignedID As String, _
                               ByVal BilledQuantity As String, _
                               ByVal QuantityUnit As String, _
                               ByVal ProductName As String, _
                               ByVal ProductDescription As String, _
                               ByVal GrossPrice As String, _
                               ByVal GrossPriceCurrency As String, _
                               ByVal BasisQuantity As String, _
                               ByVal BasisQuantityUnitCode As String, _
                               ByVal AllowanceChargeIndicator As Boolean, _
                               ByVal AllowanceAmount As String, _
                               ByVal AllowanceAmountCurrencyID As String, _
                               ByVal AllowanceReason As String, _
                               ByVal NetPrice As String, _
                               ByVal NetPriceCurrencyID As String, _
                               ByVal NetPriceBasisQuantity As String, _
                               ByVal NetPriceBasisQauntityUnit As String, _
                               ByVal TaxTypeCode As String, _
                               ByVal TAXCategoryCode As String, _
                               ByVal TAXPercent As String, _
                               ByVal TaxExemptionReason As String, _
                               ByVal TotalAmount As String, _
                               ByVal TotalAmountCurrencyID As String, _
                               Optional ByVal GlobalID As String = "", _
                               Optional ByVal GlobalIDScheme As String = "") As Integer
        ' Any failing statement is skipped and execution goes on with the next one, so the culture
        ' restore and the return at the end still run; index stays 0 unless AddProduct_Basic
        ' assigns it.
        On Error Resume Next
        Dim index As Integer = 0

        ' The thread culture is set to en-US for the whole call, so culture-dependent formatting
        ' or parsing done by the helpers below follows en-US rules; OldCInfo keeps the caller's
        ' culture for the restore before returning.
        Dim CInfo As CultureInfo
        CInfo = CultureInfo.GetCultureInfo("en-US")
        Dim OldCInfo As CultureInfo = Nothing
        OldCInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = CInfo

        ' Each quantity is turned from Nothing into "" so the Trim calls work, and only non-blank
        ' quantities are passed to Check18Digits.
        If BilledQuantity Is Nothing Then BilledQuantity = ""
        If BilledQuantity.Trim <> "" Then Check18Digits(BilledQuantity)
        If BasisQuantity Is Nothing Then BasisQuantity = ""
        If BasisQuantity.Trim <> "" Then Check18Digits(BasisQuantity)
        If NetPriceBasisQuantity Is Nothing Then NetPriceBasisQuantity = ""
        If NetPriceBasisQuantity.Trim <> "" Then Check18Digits(NetPriceBasisQuantity)
        ' Prices and the allowance are normalized with 4 decimals and the line total with 2,
        ' matching the precisions used again when they are stored further down.
        NormalizeAmount(NetPrice, 4, False)
        NormalizeAmount(GrossPrice, 4, False)
        NormalizeAmount(TotalAmount, 2, False)
        NormalizeAmount(AllowanceAmount, 4, False)

        ' With no reason given, an allowance made only of zeros, dots and commas is treated as
        ' absent: "0,00" loses every character and becomes "", while "10.00" leaves "1" and is
        ' kept. This keeps a zero allowance from opening the allowance block below.
        If AllowanceReason Is Nothing Then AllowanceReason = ""
        If AllowanceReason.Trim = "" Then
            If AllowanceAmount.Replace("0", "").Replace(".", "").Replace(",", "") = "" Then AllowanceAmount = ""
        End If

        ' AddProduct_Basic appends the item and returns its index, and every later write goes to
        ' that entry. A blank quantity unit is taken from the net basis unit first, then from the
        ' gross basis unit, before the item is stored.
        If Trim(QuantityUnit) = "" Then QuantityUnit = NetPriceBasisQauntityUnit
        If Trim(QuantityUnit) = "" Then QuantityUnit = BasisQuantityUnitCode
        index = Me.AddProduct_Basic(BilledQuantity, QuantityUnit, ProductName, ProductDescription, "", "", "", "")

        ' Only a basic profile is raised to comfort; any other profile already set is left
        ' unchanged.
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort

        ZUGFeRDData.TradeItems(index).PositionNumber_LineID = PositionID.Trim
        ' The invoice currency is set only while still blank, taking the first non-blank of gross,
        ' net and allowance currency, trimmed and uppercased; with gross "" and net " eur" it
        ' becomes "EUR".
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Trim(GrossPriceCurrency))
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Trim(NetPriceCurrencyID))
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Trim(AllowanceAmountCurrencyID))
        ' Each item currency is filled from the others and finally from the invoice currency.
        ' Gross is filled before net, so net can take a value gross just received; with only the
        ' allowance currency "chf" given, gross becomes "CHF" and net then copies gross.
        If Trim(GrossPriceCurrency) = "" Then GrossPriceCurrency = UCase(Trim(NetPriceCurrencyID))
        If Trim(GrossPriceCurrency) = "" Then GrossPriceCurrency = UCase(Trim(AllowanceAmountCurrencyID))
        If Trim(GrossPriceCurrency) = "" Then GrossPriceCurrency = UCase(Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))
        If Trim(NetPriceCurrencyID) = "" Then NetPriceCurrencyID = UCase(Trim(GrossPriceCurrency))
        If Trim(NetPriceCurrencyID) = "" Then NetPriceCurrencyID = UCase(Trim(AllowanceAmountCurrencyID))
        If Trim(NetPriceCurrencyID) = "" Then NetPriceCurrencyID = UCase(Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))
        If Trim(AllowanceAmountCurrencyID) = "" Then AllowanceAmountCurrencyID = UCase(Trim(NetPriceCurrencyID))
        If Trim(AllowanceAmountCurrencyID) = "" Then AllowanceAmountCurrencyID = UCase(Trim(GrossPriceCurrency))
        If Trim(AllowanceAmountCurrencyID) = "" Then AllowanceAmountCurrencyID = UCase(Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        ' The line total currency follows net, then gross, then the invoice currency, all of which
        ' may already have been filled above.
        If Trim(TotalAmountCurrencyID) = "" Then TotalAmountCurrencyID = UCase(Trim(NetPriceCurrencyID))
        If Trim(TotalAmountCurrencyID) = "" Then TotalAmountCurrencyID = UCase(Trim(GrossPriceCurrency))
        If Trim(TotalAmountCurrencyID) = "" Then TotalAmountCurrencyID = UCase(Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        ' The basis units fill each other in a fixed order, after the quantity unit was filled
        ' above: the net basis unit from the quantity unit first, then from the gross basis unit.
        If Trim(NetPriceBasisQauntityUnit) = "" Then NetPriceBasisQauntityUnit = QuantityUnit
        If Trim(NetPriceBasisQauntityUnit) = "" Then NetPriceBasisQauntityUnit = BasisQuantityUnitCode
        ' The gross basis unit is filled after the net basis unit, so it takes that possibly
        ' filled value first and the quantity unit only as a last resort.
        If Trim(BasisQuantityUnitCode) = "" Then BasisQuantityUnitCode = NetPriceBasisQauntityUnit
        If Trim(BasisQuantityUnitCode) = "" Then BasisQuantityUnitCode = QuantityUnit


        ' The line total is stored only when given, with commas turned into dots and normalized to
        ' 2 decimals; the currency is copied only when non-blank.
        If Trim(TotalAmount) <> "" Then
            ZUGFeRDData.TradeItems(index).TradeSettlement.Monetary_Summation.LineTotalAmount.f = Replace(Trim(TotalAmount), ",", ".")
            NormalizeAmount(ZUGFeRDData.TradeItems(index).TradeSettlement.Monetary_Summation.LineTotalAmount.f, 2, False)
            If (Trim(TotalAmountCurrencyID) <> "") Then
                ZUGFeRDData.TradeItems(index).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID = TotalAmountCurrencyID
            End If
            ' A currency left as Nothing becomes "", so a stored line total always has a string
            ' currency.
            If ZUGFeRDData.TradeItems(index).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID Is Nothing Then ZUGFeRDData.TradeItems(index).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID = ""
        End If

        ' The tax inputs become "" when Nothing so Trim and .Trim below work; blank values are
        ' still written to the item's tax fields.
        If TaxTypeCode Is Nothing Then TaxTypeCode = ""
        If TAXCategoryCode Is Nothing Then TAXCategoryCode = ""
        If TAXPercent Is Nothing Then TAXPercent = ""
        If TaxExemptionReason Is Nothing Then TaxExemptionReason = ""
        ZUGFeRDData.TradeItems(index).TradeSettlement.TradeTax.TypeCode = Trim(TaxTypeCode)
        ' The rate goes to ApplicablePercent for the ZUGFeRD standard and to RateApplicablePercent
        ' for any other standard, so only one of the two fields is set per item.
        If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
            ZUGFeRDData.TradeItems(index).TradeSettlement.TradeTax.ApplicablePercent = Trim(TAXPercent)
        Else
            ZUGFeRDData.TradeItems(index).TradeSettlement.TradeTax.RateApplicablePercent = Trim(TAXPercent)
        End If

        ZUGFeRDData.TradeItems(index).TradeSettlement.TradeTax.CategoryCode = Trim(TAXCategoryCode)
        ZUGFeRDData.TradeItems(index).TradeSettlement.TradeTax.Reason = Trim(TaxExemptionReason)
        ' A non-blank exemption reason sets ZUGFeRD_Profile to extended for the whole document,
        ' not only for this item.
        If TaxExemptionReason.Trim <> "" Then
            If ZUGFeRD_Profile <> iXML.ZUGFeRDProfile.extended Then
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
        End If

        ' In VB a Nothing string equals "", so an ID that is Nothing or empty leaves the product's
        ' seller ID untouched.
        If SellerAssignedID <> "" Then ZUGFeRDData.TradeItems(index).TradeProduct.SellerAssignedID = SellerAssignedID

        ' Commas become dots before the emptiness test, so "12,5" is handled as "12.5" from here
        ' on.
        NetPrice = NetPrice.Replace(",", ".")
        NetPriceBasisQuantity = NetPriceBasisQuantity.Replace(",", ".")

        ' Inside this block the net basis quantity is always written, even when blank, while
        ' currency and unit are written only when non-blank; without a net price none of them are
        ' stored.
        If NetPrice <> "" Then
            ZUGFeRDData.TradeItems(index).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f = Replace(Trim(NetPrice), ",", ".")
            NormalizeAmount(ZUGFeRDData.TradeItems(index).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f, 4, False)
            If (NetPriceCurrencyID <> "") Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID = UCase(Replace(Trim(NetPriceCurrencyID), ",", "."))
            End If
            ZUGFeRDData.TradeItems(index).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity = NetPriceBasisQuantity
            If (NetPriceBasisQauntityUnit <> "") Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode = NetPriceBasisQauntityUnit
            End If
        End If
        ' The note array is resized to a single entry holding a single content string, so a note
        ' replaces any note already stored at position 0.
        If Trim(Note) <> "" Then
            ReDim Preserve ZUGFeRDData.TradeItems(index).Note(0)
            ReDim Preserve ZUGFeRDData.TradeItems(index).Note(0).Content(0)
            ZUGFeRDData.TradeItems(index).Note(0).Content(0) = Note
        End If

        ' The gross price is stored the same way as the net price, with 4 decimals and an
        ' uppercased currency, but only when given.
        If GrossPrice <> "" Then
            ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f = Trim(Replace(GrossPrice, ",", "."))
            NormalizeAmount(ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f, 4, False)
            If (GrossPriceCurrency <> "") Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.CurrencyID = UCase(Trim(Replace(GrossPriceCurrency, ",", ".")))
            End If
        End If

        ' The gross basis quantity is kept in the first AppliedTradeAllowanceCharge entry, which
        ' is created here when the array is empty, so later allowance data shares that entry.
        If BasisQuantity <> "" Then
            BasisQuantity = BasisQuantity.Replace(",", ".")
            If ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length < 1 Then
                ReDim Preserve ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0)
            End If
            ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.BasisQuantity = Trim(Replace(BasisQuantity, ",", "."))
            If (BasisQuantityUnitCode <> "") Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode = Trim(Replace(BasisQuantityUnitCode, ",", "."))
            End If
        End If

        ' The block is entered for a non-blank amount other than "0" or for any reason; with
        ' amount "" and a reason, an empty amount is still written. VB And and Or evaluate both
        ' sides.
        If ((Trim(AllowanceAmount) <> "") And (Trim(AllowanceAmount) <> "0")) Or (AllowanceReason.Trim <> "") Then
            ' The same first entry used for the gross basis quantity is reused here or created if
            ' still absent, so quantity and allowance end up in one AppliedTradeAllowanceCharge.
            If ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length < 1 Then
                ReDim Preserve ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0)
            End If
            ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.f = Trim(Replace(AllowanceAmount, ",", "."))
            NormalizeAmount(ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.f, 4, False)

            If (AllowanceAmountCurrencyID <> "") Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.CurrencyID = UCase(Trim(Replace(AllowanceAmountCurrencyID, ",", ".")))
            End If

            ' A reason is stored as given, untrimmed, and raises ZUGFeRD_Profile to extended, just
            ' as a tax exemption reason does.
            If AllowanceReason Is Nothing Then AllowanceReason = ""
            If AllowanceReason.Trim <> "" Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).Reason = AllowanceReason
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If

            ' ChargeIndicator is True for a charge and False for an allowance, following the flag
            ' passed in.
            If AllowanceChargeIndicator = True Then
                ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ChargeIndicator = CType("true", Boolean)
            Else
                ZUGFeRDData.TradeItems(index).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ChargeIndicator = CType("false", Boolean)
            End If

        End If

        ' The global ID is stored only when both ID and scheme are given; the ID is tested trimmed
        ' and the scheme untrimmed, and both are stored exactly as passed.
        If GlobalID Is Nothing Then GlobalID = ""
        If GlobalIDScheme Is Nothing Then GlobalIDScheme = ""
        If GlobalID.Trim <> "" And GlobalIDScheme <> "" Then
            ZUGFeRDData.TradeItems(index).TradeProduct.GlobalID.GlobalID = GlobalID
            ZUGFeRDData.TradeItems(index).TradeProduct.GlobalID.GlobalID_schemeID = GlobalIDScheme
        End If

        ' The caller's culture is restored whether or not any earlier statement failed, because
        ' errors were resumed past.
        System.Threading.Thread.CurrentThread.CurrentCulture = OldCInfo

        ' Err is cleared so an error skipped above does not remain visible to the caller, and the
        ' index of the new trade item is returned.
        Err.Clear()
        Return index
    End Function


End Class
End Namespace
