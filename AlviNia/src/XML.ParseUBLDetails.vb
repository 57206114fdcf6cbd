' Reads parts of a UBL invoice (delivery location, allowance or charge, invoice line and tax
' total) and copies their values into the object's own invoice model. Each method fetches values
' with GetUBLXMLValue, keyed by an element name and the name of its enclosing element, and
' optionally reads an attribute such as currencyID or unitCode. It turns any Nothing result into
' an empty string and passes the values to writer methods such as WriteShipToTradeParty,
' AddTradeAllowanceCharge, AddProduct_Comfort, AddTradeTax and AddMonetarySummation. Every method
' runs under On Error Resume Next, so a failing statement is skipped and parsing continues with
' the next one.
Imports System.Xml

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

#Region "UBL"

    ''' <summary>
    ''' Writes a ship-to party from a node that may contain a DeliveryLocation child. The party name
    ''' is looked up before the child loop, so it can still be written when no DeliveryLocation
    ''' child exists, while street, city, postal zone and country are read only after one is found.
    ''' Those address lookups search Node, not the matched child.
    ''' </summary>
    Private Sub ParseDeliveryLocation(ByVal Node As System.Xml.XmlNode)

        On Error Resume Next

        Dim lp As String = ""

        If Node Is Nothing = False Then

            Dim tDeliveryDate As String = GetUBLXMLValue("ActualDeliveryDate", Node, "ActualDeliveryDate")
            Dim tCityName As String = ""
            Dim tCountryCode As String = ""
            Dim tPostalZone As String = ""
            Dim tStreetName As String = ""

            ' The name is tried under PartyName first, then as a Name element inside Name; if both
            ' are missing it stays "".
            Dim tPartyName As String = GetUBLXMLValue("Name", Node, "PartyName")

            If tPartyName Is Nothing Then tPartyName = ""

            If tPartyName = "" Then
                tPartyName = GetUBLXMLValue("Name", Node, "Name")
            End If
            If tPartyName Is Nothing Then tPartyName = ""

            ' Uses a raw enumerator with late-bound Object items, so .Name on each child is
            ' resolved at run time.
            Dim enumerator As System.Collections.IEnumerator = Node.GetEnumerator()

            While enumerator.MoveNext()
                Dim nodeaa As Object = enumerator.Current
                If nodeaa Is Nothing = False Then
                    Dim tlocationtype As String = ""

                    ' The child name is lower-cased and any namespace prefix is split off. For
                    ' example, "cac:DeliveryLocation" gives tlocationtype "cac" and lp
                    ' "deliverylocation"; an unprefixed name is compared as it is.
                    lp = LCase(Trim(nodeaa.Name))

                    If InStr(lp, ":") > 0 Then
                        tlocationtype = Split(lp, ":")(0)
                        lp = Split(lp, ":")(1).ToLower
                    End If

                    Select Case lp

                        ' LCase is applied to the constant so that it matches the lower-cased lp.
                        Case LCase("DeliveryLocation")

                            tCityName = GetUBLXMLValue("CityName", Node, "Address")
                            tPostalZone = GetUBLXMLValue("PostalZone", Node, "Address")

                            tCountryCode = GetUBLXMLValue("IdentificationCode", Node, "Country")
                            tStreetName = GetUBLXMLValue("StreetName", Node, "Address")

                            ' If the earlier lookups found no name, try Name inside Name again,
                            ' then PartyName inside PartyName as a last fallback.
                            If tPartyName = "" Then
                                tPartyName = GetUBLXMLValue("Name", Node, "Name")
                            End If
                            If tPartyName Is Nothing Then tPartyName = ""
                            If tPartyName = "" Then tPartyName = GetUBLXMLValue("PartyName", Node, "PartyName")
                            If tPartyName Is Nothing Then tPartyName = ""

                            ' Stops after the first DeliveryLocation, so any later ones are
                            ' ignored.
                            Exit While
                    End Select
                End If
            End While

            If tPartyName Is Nothing Then tPartyName = ""
            If tStreetName Is Nothing Then tStreetName = ""
            If tCityName Is Nothing Then tCityName = ""
            If tPostalZone Is Nothing Then tPostalZone = ""
            If tCountryCode Is Nothing Then tCountryCode = ""


            ' The party is written when at least one field has text. For example, a location that
            ' carries only the country code "DE" still produces a ship-to party with an empty name
            ' and address. The remaining writer parameters are passed empty.
            If tPartyName <> "" Or tStreetName <> "" Or tCityName <> "" Or tPostalZone <> "" Or tCountryCode <> "" Then

                WriteShipToTradeParty(tPartyName, tPostalZone, tCityName, tStreetName, "", tCountryCode, "", "", "", "", "", "")

            End If

            If tDeliveryDate Is Nothing Then tDeliveryDate = ""

        End If


    End Sub

    ''' <summary>
    ''' Converts one AllowanceCharge element into a trade allowance or charge.
    ''' </summary>
    Private Sub ParseUBLAllowanceCharge(ByVal Node As System.Xml.XmlNode)

        On Error Resume Next

        Dim tacc As String = ""
        Dim tCurrencyID As String = "currencyID"
        Dim tchargeIndicator As Boolean = False

        If Node Is Nothing = False Then

            Dim ChargeIndicator As String = GetUBLXMLValue("ChargeIndicator", Node, "AllowanceCharge")

            If ChargeIndicator Is Nothing Then ChargeIndicator = ""
            ' Only text that reads "true" after trimming and lower-casing marks a charge. For
            ' example, " TRUE " gives True, while "1", "false" or a missing value leave it as an
            ' allowance (False).
            If ChargeIndicator.Trim.ToLower = "true" Then tchargeIndicator = True

            Dim reason_code As String = GetUBLXMLValue("AllowanceChargeReasonCode", Node, "AllowanceCharge")
            If reason_code Is Nothing Then reason_code = ""

            Dim reason As String = GetUBLXMLValue("AllowanceChargeReason", Node, "AllowanceCharge")
            If reason Is Nothing Then reason = ""

            Dim multiplyfactor As String = GetUBLXMLValue("MultiplierFactorNumeric", Node, "AllowanceCharge")
            If multiplyfactor Is Nothing Then multiplyfactor = ""

            Dim amountCurrencyID As String = ""
            ' tCurrencyID names the attribute whose text is read into amountCurrencyID alongside the element
            ' value.
            Dim amountValue As String = GetUBLXMLValue("Amount", Node, "AllowanceCharge", tCurrencyID, amountCurrencyID)
            If amountValue Is Nothing Then amountValue = ""
            If amountCurrencyID Is Nothing Then amountCurrencyID = ""

            Dim baseAmountCurrencyID As String = ""
            ' The base amount and its currencyID attribute are read the same way as Amount, and
            ' both are empty when the element is absent.
            Dim baseAmountValue As String = GetUBLXMLValue("BaseAmount", Node, "AllowanceCharge", tCurrencyID, baseAmountCurrencyID)
            If baseAmountValue Is Nothing Then baseAmountValue = ""
            If baseAmountCurrencyID Is Nothing Then baseAmountCurrencyID = ""

            ' The tax category ID and percent are found under TaxCategory, and the scheme ID under
            ' TaxScheme.
            Dim tax_categorycode As String = GetUBLXMLValue("ID", Node, "TaxCategory")
            If tax_categorycode Is Nothing Then tax_categorycode = ""
            Dim tax_rate As String = GetUBLXMLValue("Percent", Node, "TaxCategory")
            If tax_rate Is Nothing Then tax_rate = ""
            Dim tax_type As String = GetUBLXMLValue("ID", Node, "TaxScheme")
            If tax_type Is Nothing Then tax_type = ""

            ' Argument order: the indicator, the base amount and its currency, the amount and its
            ' currency, then the tax scheme, category and rate. The last four arguments are empty.
            AddTradeAllowanceCharge(tchargeIndicator, baseAmountValue, baseAmountCurrencyID, amountValue, amountCurrencyID, tax_type, tax_categorycode, tax_rate, "", "", "", "")

        End If

        ' Clears the Err object so that an error swallowed here is not still set when control
        ' returns to the caller.
        Err.Clear()

    End Sub


    ''' <summary>
    ''' Maps one invoice line to a product through AddProduct_Comfort, then uses the returned index
    ''' to attach the buyer item ID, the billing period and the order line reference. ItemNumber is
    ''' passed through unchanged.
    ''' </summary>
    Private Sub ParseUBLTradeItem(ByVal Node As System.Xml.XmlNode, ByVal ItemNumber As Integer)
        On Error Resume Next


        If Node Is Nothing = False Then

            Dim ID As String = ""
            Dim BuyerAssignedID As String = ""
            Dim Name As String = ""
            Dim Description As String = ""
            ' Counts direct ID and Item children. The loop ends once two are counted. For example,
            ' with children cbc:ID, cbc:Note and cac:Item, it stops at cac:Item.
            Dim iProduct_ID_Count As Integer = 0

            For Each SubNode As System.Xml.XmlNode In Node.ChildNodes

                'the original ID is not needed, can always be found afterwards in sender system
                If SubNode.Name.ToLower = "cbc:ID".ToLower Or SubNode.Name.ToLower = "ID".ToLower Then
                    ID = GetUBLXMLValue("ID", SubNode, "InvoiceLine")
                    If ID Is Nothing Then ID = ""
                    iProduct_ID_Count = iProduct_ID_Count + 1
                End If

                If SubNode.Name.ToLower = "cac:Item".ToLower Or SubNode.Name.ToLower = "Item".ToLower Then

                    ' The buyer ID is read from the matched Item child, but Description and Name
                    ' are looked up under Item from the whole line node.
                    BuyerAssignedID = GetUBLXMLValue("ID", SubNode, "BuyersItemIdentification")
                    If BuyerAssignedID Is Nothing Then BuyerAssignedID = ""

                    Description = GetUBLXMLValue("Description", Node, "Item")
                    If Description Is Nothing Then Description = ""

                    Name = GetUBLXMLValue("Name", Node, "Item")
                    If Name Is Nothing Then Name = ""

                    iProduct_ID_Count = iProduct_ID_Count + 1
                End If

                If iProduct_ID_Count >= 2 Then Exit For
            Next

            Dim LineID As String = GetUBLXMLValue("LineID", Node, "OrderLineReference")
            If LineID Is Nothing Then LineID = ""
            Dim Note As String = GetUBLXMLValue("Note", Node, "InvoiceLine")
            If Note Is Nothing Then Note = ""

            Dim SellerAssignedIDValue As String = GetUBLXMLValue("ID", Node, "SellersItemIdentification")
            If SellerAssignedIDValue Is Nothing Then SellerAssignedIDValue = ""

            Dim quantityUnitCode As String = ""
            ' quantityUnitCode receives the unitCode attribute of InvoicedQuantity.
            Dim invoicedQuantity As String = GetUBLXMLValue("InvoicedQuantity", Node, "InvoiceLine", "unitCode", quantityUnitCode)

            If invoicedQuantity Is Nothing Then invoicedQuantity = ""
            If quantityUnitCode Is Nothing Then quantityUnitCode = ""

            Dim lineCurrencyID As String = ""
            Dim tlineextension As String = GetUBLXMLValue("LineExtensionAmount", Node, "InvoiceLine", "currencyID", lineCurrencyID)
            If tlineextension Is Nothing Then tlineextension = ""
            If lineCurrencyID Is Nothing Then lineCurrencyID = ""

            Dim billing_date_start As String = GetUBLXMLValue("StartDate", Node, "InvoicePeriod")
            Dim billing_date_end As String = GetUBLXMLValue("EndDate", Node, "InvoicePeriod")


            If billing_date_start Is Nothing Then billing_date_start = ""
            ' A non-empty date that is not 8 characters long goes through convertUBLdateToCII. A
            ' 10-character hyphenated date is converted, while an 8-character value is kept as it
            ' is.
            If billing_date_start <> "" Then
                If billing_date_start.Length <> 8 Then
                    billing_date_start = convertUBLdateToCII(billing_date_start)
                End If
            End If

            If billing_date_end Is Nothing Then billing_date_end = ""
            If billing_date_end <> "" Then
                If billing_date_end.Length <> 8 Then
                    billing_date_end = convertUBLdateToCII(billing_date_end)
                End If
            End If

            ' The line's tax category and percent come from ClassifiedTaxCategory, and the scheme
            ' from the first TaxScheme the lookup finds under the line.
            Dim tx_categorycode As String = GetUBLXMLValue("ID", Node, "ClassifiedTaxCategory")
            If tx_categorycode Is Nothing Then tx_categorycode = ""
            Dim tx_type As String = GetUBLXMLValue("ID", Node, "TaxScheme")
            If tx_type Is Nothing Then tx_type = ""

            Dim tx_rate As String = GetUBLXMLValue("Percent", Node, "ClassifiedTaxCategory")
            If tx_rate Is Nothing Then tx_rate = ""

            Dim priceCurrencyID As String = ""
            Dim tnetprice As String = GetUBLXMLValue("PriceAmount", Node, "Price", "currencyID", priceCurrencyID)

            If tnetprice Is Nothing Then tnetprice = ""
            If priceCurrencyID Is Nothing Then priceCurrencyID = ""

            If lineCurrencyID Is Nothing Then lineCurrencyID = ""
            ' The line currency falls back to the price currency. For example, if
            ' LineExtensionAmount has no currencyID but PriceAmount has currencyID="EUR", then EUR
            ' is used for the line, the price and the line total.
            If lineCurrencyID = "" Then lineCurrencyID = priceCurrencyID

            Dim alladvale_chargeindicator As String = ""
            Dim alladvale_chargeindicator_isactive As Boolean = False
            alladvale_chargeindicator = GetUBLXMLValue("ChargeIndicator", Node, "AllowanceCharge")
            If alladvale_chargeindicator Is Nothing Then alladvale_chargeindicator = ""
            ' Both "true" and "wahr" (any case, trimmed) mark the line-level AllowanceCharge as a
            ' charge; any other value leaves it as an allowance.
            If alladvale_chargeindicator.ToLower.Trim = "true" Then alladvale_chargeindicator_isactive = True
            If alladvale_chargeindicator.ToLower.Trim = "wahr" Then alladvale_chargeindicator_isactive = True

            Dim alladvale_reason As String = ""
            alladvale_reason = GetUBLXMLValue("AllowanceChargeReason", Node, "AllowanceCharge")
            If alladvale_reason Is Nothing Then alladvale_reason = ""

            Dim alladvale_amount As String = ""
            Dim alladvale_currencyID As String = ""
            alladvale_amount = GetUBLXMLValue("Amount", Node, "AllowanceCharge", "currencyID", alladvale_currencyID)
            If alladvale_amount Is Nothing Then alladvale_amount = ""
            If alladvale_currencyID Is Nothing Then alladvale_currencyID = ""

            ' An allowance amount without its own currency takes the line currency, which may
            ' itself have come from the price.
            If alladvale_currencyID = "" Then alladvale_currencyID = lineCurrencyID

            ' The same lineCurrencyID is passed for the net price and the line extension amount.
            ' The returned itemIndex is the handle for the calls that follow.
            Dim itemIndex As Integer = AddProduct_Comfort(ItemNumber, Note, SellerAssignedIDValue, invoicedQuantity, quantityUnitCode,
                                                        Name, Description, "", lineCurrencyID, "",
                                                        "", alladvale_chargeindicator_isactive, alladvale_amount, alladvale_currencyID, alladvale_reason, tnetprice,
                                                        lineCurrencyID, "", "",
                                                        tx_type, tx_categorycode, tx_rate,
                                                        "", tlineextension, lineCurrencyID, "",
                                                        "")

            ' The buyer-assigned ID is set only when the Item child supplied one.
            If BuyerAssignedID = "" Then
                'do nothing
            Else
                set_TradeProductBuyerAssignedID(itemIndex, BuyerAssignedID)
            End If

            ' A billing period is written only when both start and end are non-blank, with "102"
            ' passed as the date format code.
            If billing_date_end.Trim <> "" And billing_date_start.Trim <> "" Then
                ItemWriteBillingPeriod(itemIndex, billing_date_start, billing_date_end, "102")
            End If


            ' An OrderLineReference LineID is attached as a buyer order referenced document for
            ' this item, passed in the second string position.
            If LineID.Trim <> "" Then
                Add_ReferencedDocument(iXML.WhichReferencedDocument.BuyerOrderReferencedDocument, itemIndex, "", LineID, "", "")
            End If

        End If

        ' Clears any error swallowed by On Error Resume Next before returning.
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Handles one TaxTotal node. It records the total tax amount, fills the invoice currency if it
    ''' is still blank, and calls AddTradeTax once for each direct TaxSubtotal child. It also sums
    ''' the taxable amounts of subtotals with a non-zero rate into a single tax basis total.
    ''' </summary>
    Private Sub ParseUBLTAX(ByVal Node As System.Xml.XmlNode, ByVal taxpointdate As String)
        On Error Resume Next

        Dim taxCurrencyID As String = ""
        ' The running sum of taxable amounts across the subtotals. It is written only after the
        ' loop.
        Dim ttaxbasis As Double = 0.00

        ' An empty tax point date later also clears the time-of-supply code.
        If taxpointdate Is Nothing Then taxpointdate = ""

        If Node Is Nothing = False Then

            Dim tCurrencyID As String = "currencyID"

            Dim totalTaxCurrencyID As String = ""
            Dim totaltax As String = GetUBLXMLValue("TaxAmount ", Node, "TaxTotal", tCurrencyID, totalTaxCurrencyID)
            If totalTaxCurrencyID Is Nothing Then totalTaxCurrencyID = ""
            If totaltax Is Nothing Then totaltax = ""

            If totaltax <> "" Then

                ' The tax total is recorded with its currency. The invoice currency code is taken
                ' from it only when no currency has been set yet.
                AddMonetarySummation(totaltax, iXML.SummationType.TaxTotalAmount, totalTaxCurrencyID)

                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = totalTaxCurrencyID.Trim

            End If

            For Each nodemm As System.Xml.XmlNode In Node.ChildNodes

                ' Only direct children named TaxSubtotal, with or without a prefix, are processed.
                If nodemm.Name.ToLower = "cac:TaxSubtotal".ToLower Or nodemm.Name.ToLower = "TaxSubtotal".ToLower Then

                    Dim tCurrencyID_basis As String = "currencyID"

                    Dim tDocumentCurrencyCode_basis As String = ""
                    Dim ttaxbasis_str As String = GetUBLXMLValue("TaxableAmount", nodemm, "TaxSubtotal", tCurrencyID_basis, tDocumentCurrencyCode_basis)
                    If ttaxbasis_str Is Nothing Then ttaxbasis_str = ""
                    If tDocumentCurrencyCode_basis Is Nothing Then tDocumentCurrencyCode_basis = ""

                    ' taxCurrencyID keeps the last non-empty currency seen across all subtotals. It
                    ' fills in missing currencies below and is passed with the basis total.
                    If tDocumentCurrencyCode_basis.Trim <> "" Then taxCurrencyID = tDocumentCurrencyCode_basis.Trim

                    Dim tCurrencyID1 As String = "currencyID"
                    Dim taxAmountCurrencyID As String = ""
                    Dim ttaxamount_str As String = GetUBLXMLValue("TaxAmount", nodemm, "TaxSubtotal", tCurrencyID1, taxAmountCurrencyID)
                    If taxAmountCurrencyID Is Nothing Then taxAmountCurrencyID = ""
                    If ttaxamount_str Is Nothing Then ttaxamount_str = ""

                    ' A tax amount without its own currency takes the currency carried in
                    ' taxCurrencyID.
                    If taxAmountCurrencyID.Trim = "" Then taxAmountCurrencyID = taxCurrencyID

                    Dim categorycode As String = GetUBLXMLValue("ID", nodemm, "TaxCategory")
                    If categorycode Is Nothing Then categorycode = ""

                    Dim percent As String = GetUBLXMLValue("Percent", nodemm, "TaxCategory")
                    If percent Is Nothing Then percent = ""

                    Dim taxscheme_id As String = GetUBLXMLValue("ID", nodemm, "TaxScheme")
                    If taxscheme_id Is Nothing Then taxscheme_id = ""

                    Dim exemptionreason As String = GetUBLXMLValue("TaxExemptionReason", nodemm, "TaxCategory")
                    If exemptionreason Is Nothing Then exemptionreason = ""

                    Dim exemptionreasoncode As String = GetUBLXMLValue("TaxExemptionReasonCode", nodemm, "TaxCategory")
                    If exemptionreasoncode Is Nothing Then exemptionreasoncode = ""

                    If ttaxbasis_str.Trim <> "" Then
                        ' A rate counts as zero when it is empty after removing all zeros, dots
                        ' and spaces. "0", "0.00" and "" are therefore skipped, while "19.00"
                        ' leaves "19" and is kept. For example, subtotals of 100 at 19 and 50 at 0
                        ' add 100 to ttaxbasis.
                        If percent.Replace("0", "").Replace(".", "").Replace(" ", "") <> "" Then
                            Dim ttaxbasisamount As Double = PlainHelper.Str2Double(ttaxbasis_str.Trim, False)
                            If ttaxbasisamount <> 0.0 Then
                                ttaxbasis += ttaxbasisamount
                            End If
                        End If
                    End If

                    Dim timeofsupplycode As String = "102"

                    ' The code "102" goes with the tax point date and is dropped when no date was
                    ' given.
                    If taxpointdate.Trim = "" Then timeofsupplycode = ""

                    ' Both the tax amount and the basis are passed with the tax amount's currency,
                    ' which already falls back to the last known subtotal currency.
                    AddTradeTax(ttaxamount_str, taxAmountCurrencyID, ttaxbasis_str, taxAmountCurrencyID, taxscheme_id, categorycode, percent, exemptionreason, taxpointdate, timeofsupplycode, "", "")

                End If

            Next

        End If

        ' The basis total is added only when the sum is non-zero. It is formatted by Double2Str
        ' with argument 4 and uses the last non-empty subtotal currency, which may be empty.
        If ttaxbasis <> 0.0 Then
            Dim ttaxbasis_sum As String = PlainHelper.Double2Str(ttaxbasis, 4)
            AddMonetarySummation(ttaxbasis_sum, iXML.SummationType.TaxBasisTotalAmount, taxCurrencyID)
        End If

    End Sub

#End Region

End Class
End Namespace
