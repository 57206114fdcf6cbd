Imports System.Xml

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

#Region "UBL"

    ''' <summary>
    ''' Copies the delivery party name and address under Node into the model's ship-to trade party.
    ''' A Nothing node is ignored.
    ''' </summary>
    Private Sub ParseDeliveryLocation(ByVal Node As System.Xml.XmlNode)

        ' Any failing statement is skipped and execution goes on with the next one, so a malformed
        ' or missing element leaves the affected fields empty instead of stopping the import.
        On Error Resume Next

        Dim lp As String = ""

        If Node Is Nothing = False Then

            Dim tDeliveryDate As String = GetUBLXMLValue("ActualDeliveryDate", Node, "ActualDeliveryDate")
            Dim tCustomerCompany As String = ""
            Dim tCustomerRef As String = ""
            Dim tCustomerPC As String = ""
            Dim ta10 As String = ""

            Dim tPartyName As String = GetUBLXMLValue("Name", Node, "PartyName")

            If tPartyName Is Nothing Then tPartyName = ""

            If tPartyName = "" Then
                tPartyName = GetUBLXMLValue("Name", Node, "Name")
            End If
            If tPartyName Is Nothing Then tPartyName = ""

            Dim enumerator As System.Collections.IEnumerator = Node.GetEnumerator()

            While enumerator.MoveNext()
                Dim nodeaa As Object = enumerator.Current
                If nodeaa Is Nothing = False Then
                    Dim tlocationtype As String = ""

                    ' Compares on the lower-cased local name: "cac:DeliveryLocation" gives
                    ' tlocationtype "cac" and lp "deliverylocation", so prefixed and unprefixed
                    ' elements both match.
                    lp = LCase(Trim(nodeaa.Name))

                    If InStr(lp, ":") > 0 Then
                        tlocationtype = Split(lp, ":")(0)
                        lp = Split(lp, ":")(1).ToLower
                    End If

                    Select Case lp

                        Case LCase("DeliveryLocation")

                            tCustomerCompany = GetUBLXMLValue("CityName", Node, "Address")
                            tCustomerPC = GetUBLXMLValue("PostalZone", Node, "Address")

                            tCustomerRef = GetUBLXMLValue("IdentificationCode", Node, "Country")
                            ta10 = GetUBLXMLValue("StreetName", Node, "Address")

                            If tPartyName = "" Then
                                tPartyName = GetUBLXMLValue("Name", Node, "Name")
                            End If
                            If tPartyName Is Nothing Then tPartyName = ""
                            If tPartyName = "" Then tPartyName = GetUBLXMLValue("PartyName", Node, "PartyName")
                            If tPartyName Is Nothing Then tPartyName = ""

                            ' Only the first DeliveryLocation child is used; any later ones are
                            ' ignored.
                            Exit While
                    End Select
                End If
            End While

            If tPartyName Is Nothing Then tPartyName = ""
            If ta10 Is Nothing Then ta10 = ""
            If tCustomerCompany Is Nothing Then tCustomerCompany = ""
            If tCustomerPC Is Nothing Then tCustomerPC = ""
            If tCustomerRef Is Nothing Then tCustomerRef = ""


            ' A ship-to party is written only if at least one of these fields holds text;
            ' otherwise the model gets no ship-to party at all.
            If tPartyName <> "" Or ta10 <> "" Or tCustomerCompany <> "" Or tCustomerPC <> "" Or tCustomerRef <> "" Then

                WriteShipToTradeParty(tPartyName, tCustomerPC, tCustomerCompany, ta10, "", tCustomerRef, "", "", "", "", "", "")

            End If

            If tDeliveryDate Is Nothing Then tDeliveryDate = ""

        End If


    End Sub

    ''' <summary>
    ''' Reads one UBL AllowanceCharge and adds it to the model as a trade allowance or charge.
    ''' Missing parts are passed on as empty strings.
    ''' </summary>
    Private Sub ParseUBLAllowanceCharge(ByVal Node As System.Xml.XmlNode)

        ' Errors are skipped statement by statement; the Err.Clear at the end keeps them from
        ' reaching the caller's Err state.
        On Error Resume Next

        Dim tacc As String = ""
        Dim tCurrencyID As String = "currencyID"
        Dim tchargeIndicator As Boolean = False

        If Node Is Nothing = False Then

            Dim ChargeIndicator As String = GetUBLXMLValue("ChargeIndicator", Node, "AllowanceCharge")

            If ChargeIndicator Is Nothing Then ChargeIndicator = ""
            ' Only the text "true" in any case, with surrounding spaces, marks a charge; anything
            ' else, including a missing value, is taken as an allowance.
            If ChargeIndicator.Trim.ToLower = "true" Then tchargeIndicator = True

            Dim reason_code As String = GetUBLXMLValue("AllowanceChargeReasonCode", Node, "AllowanceCharge")
            If reason_code Is Nothing Then reason_code = ""

            Dim reason As String = GetUBLXMLValue("AllowanceChargeReason", Node, "AllowanceCharge")
            If reason Is Nothing Then reason = ""

            Dim multiplyfactor As String = GetUBLXMLValue("MultiplierFactorNumeric", Node, "AllowanceCharge")
            If multiplyfactor Is Nothing Then multiplyfactor = ""

            Dim amount As String = ""
            ' tCurrencyID names the attribute whose text is read into amount alongside the element
            ' value.
            Dim proportion As String = GetUBLXMLValue("Amount", Node, "AllowanceCharge", tCurrencyID, amount)
            If proportion Is Nothing Then proportion = ""
            If amount Is Nothing Then amount = ""

            Dim tbaseamount As String = ""
            Dim tbasevalue As String = GetUBLXMLValue("BaseAmount", Node, "AllowanceCharge", tCurrencyID, tbaseamount)
            If tbasevalue Is Nothing Then tbasevalue = ""
            If tbaseamount Is Nothing Then tbaseamount = ""

            Dim tax_categorycode As String = GetUBLXMLValue("ID", Node, "TaxCategory")
            If tax_categorycode Is Nothing Then tax_categorycode = ""
            Dim tax_rate As String = GetUBLXMLValue("Percent", Node, "TaxCategory")
            If tax_rate Is Nothing Then tax_rate = ""
            Dim tax_type As String = GetUBLXMLValue("ID", Node, "TaxScheme")
            If tax_type Is Nothing Then tax_type = ""

            AddTradeAllowanceCharge(tchargeIndicator, tbasevalue, tbaseamount, proportion, amount, tax_type, tax_categorycode, tax_rate, "", "", "", "")

        End If

        Err.Clear()

    End Sub


    ''' <summary>
    ''' Reads one UBL InvoiceLine and adds it to the model as a product numbered ItemNumber, with
    ''' its buyer ID, billing period and order line reference where present.
    ''' </summary>
    Private Sub ParseUBLTradeItem(ByVal Node As System.Xml.XmlNode, ByVal ItemNumber As Integer)
        On Error Resume Next

        Dim tcc As String = ""
        Dim tastamount As String = ""

        If Node Is Nothing = False Then

            Dim ID As String = ""
            Dim BuyerAssignedID As String = ""
            Dim Name As String = ""
            Dim Description As String = ""
            Dim iProduct_ID_Count As Integer = 0

            ' The scan stops after two hits. Both ID and Item add to the count, so two ID elements
            ' also end it.
            For Each SubNode As System.Xml.XmlNode In Node.ChildNodes

                'the original ID is not needed, can always be found afterwards in sender system
                If SubNode.Name.ToLower = "cbc:ID".ToLower Or SubNode.Name.ToLower = "ID".ToLower Then
                    ID = GetUBLXMLValue("ID", SubNode, "InvoiceLine")
                    If ID Is Nothing Then ID = ""
                    iProduct_ID_Count = iProduct_ID_Count + 1
                End If

                If SubNode.Name.ToLower = "cac:Item".ToLower Or SubNode.Name.ToLower = "Item".ToLower Then

                    BuyerAssignedID = GetUBLXMLValue("ID", SubNode, "BuyersItemIdentification")
                    If BuyerAssignedID Is Nothing Then BuyerAssignedID = ""

                    ' Description and Name are looked up from the whole line node, not from
                    ' SubNode.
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

            Dim CustomerOrderReferencedDocument As String = GetUBLXMLValue("ID", Node, "SellersItemIdentification")
            If CustomerOrderReferencedDocument Is Nothing Then CustomerOrderReferencedDocument = ""

            Dim invoicequalifier_code As String = ""
            Dim invoicedQuantity As String = GetUBLXMLValue("InvoicedQuantity", Node, "InvoiceLine", "unitCode", invoicequalifier_code)

            If invoicedQuantity Is Nothing Then invoicedQuantity = ""
            If invoicequalifier_code Is Nothing Then invoicequalifier_code = ""

            Dim tlineamount As String = ""
            Dim tlineextension As String = GetUBLXMLValue("LineExtensionAmount", Node, "InvoiceLine", "currencyID", tlineamount)
            If tlineextension Is Nothing Then tlineextension = ""
            If tlineamount Is Nothing Then tlineamount = ""

            Dim billing_date_start As String = GetUBLXMLValue("StartDate", Node, "InvoicePeriod")
            Dim billing_date_end As String = GetUBLXMLValue("EndDate", Node, "InvoicePeriod")


            If billing_date_start Is Nothing Then billing_date_start = ""
            If billing_date_start <> "" Then
                ' An eight-character value is passed through unchanged as already in CII form; any
                ' other length is converted.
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

            Dim tx_categorycode As String = GetUBLXMLValue("ID", Node, "ClassifiedTaxCategory")
            If tx_categorycode Is Nothing Then tx_categorycode = ""
            Dim tx_type As String = GetUBLXMLValue("ID", Node, "TaxScheme")
            If tx_type Is Nothing Then tx_type = ""

            Dim tx_rate As String = GetUBLXMLValue("Percent", Node, "ClassifiedTaxCategory")
            If tx_rate Is Nothing Then tx_rate = ""

            Dim tunitprice As String = ""
            Dim tnetprice As String = GetUBLXMLValue("PriceAmount", Node, "Price", "currencyID", tunitprice)

            If tnetprice Is Nothing Then tnetprice = ""
            If tunitprice Is Nothing Then tunitprice = ""

            If tlineamount Is Nothing Then tlineamount = ""
            ' With no currency on LineExtensionAmount, the currency from the price is used
            ' instead.
            If tlineamount = "" Then tlineamount = tunitprice

            Dim alladvale_chargeindicator As String = ""
            Dim alladvale_chargeindicator_isactive As Boolean = False
            alladvale_chargeindicator = GetUBLXMLValue("ChargeIndicator", Node, "AllowanceCharge")
            If alladvale_chargeindicator Is Nothing Then alladvale_chargeindicator = ""
            If alladvale_chargeindicator.ToLower.Trim = "true" Then alladvale_chargeindicator_isactive = True
            ' The German "wahr" is accepted as true alongside "true".
            If alladvale_chargeindicator.ToLower.Trim = "wahr" Then alladvale_chargeindicator_isactive = True

            Dim alladvale_reason As String = ""
            alladvale_reason = GetUBLXMLValue("AllowanceChargeReason", Node, "AllowanceCharge")
            If alladvale_reason Is Nothing Then alladvale_reason = ""

            Dim alladvale_amount As String = ""
            Dim alladvale_amount_basicamount As String = ""
            alladvale_amount = GetUBLXMLValue("Amount", Node, "AllowanceCharge", "currencyID", alladvale_amount_basicamount)
            If alladvale_amount Is Nothing Then alladvale_amount = ""
            If alladvale_amount_basicamount Is Nothing Then alladvale_amount_basicamount = ""

            ' With no currency on the line allowance or charge amount, the line currency is used.
            If alladvale_amount_basicamount = "" Then alladvale_amount_basicamount = tlineamount

            Dim uciitem As Integer = AddProduct_Comfort(ItemNumber, Note, CustomerOrderReferencedDocument, invoicedQuantity, invoicequalifier_code,
                                                        Name, Description, "", tlineamount, "",
                                                        "", alladvale_chargeindicator_isactive, alladvale_amount, alladvale_amount_basicamount, alladvale_reason, tnetprice,
                                                        tlineamount, "", "",
                                                        tx_type, tx_categorycode, tx_rate,
                                                        "", tlineextension, tlineamount, "",
                                                        "")

            ' A buyer-assigned ID is written only when present.
            If BuyerAssignedID = "" Then
                'do nothing
            Else
                set_TradeProductBuyerAssignedID(uciitem, BuyerAssignedID)
            End If

            ' A billing period is written only when both dates are present, using format code
            ' "102".
            If billing_date_end.Trim <> "" And billing_date_start.Trim <> "" Then
                ItemWriteBillingPeriod(uciitem, billing_date_start, billing_date_end, "102")
            End If


            ' The order line reference is attached only when LineID holds more than spaces.
            If LineID.Trim <> "" Then
                Add_ReferencedDocument(iXML.WhichReferencedDocument.BuyerOrderReferencedDocument, uciitem, "", LineID, "", "")
            End If

        End If

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Reads one UBL TaxTotal. It adds the total tax amount, one trade tax entry per TaxSubtotal,
    ''' and the sum of the taxable amounts of subtotals with a non-zero percent.
    ''' </summary>
    Private Sub ParseUBLTAX(ByVal Node As System.Xml.XmlNode, ByVal taxpointdate As String)
        On Error Resume Next

        Dim ttaxrate As String = ""
        Dim ttaxamount As String = ""
        Dim ttaxbasis As Double = 0.00

        If taxpointdate Is Nothing Then taxpointdate = ""

        If Node Is Nothing = False Then

            Dim tCurrencyID As String = "currencyID"

            Dim totaltaxamount As String = ""
            Dim totaltax As String = GetUBLXMLValue("TaxAmount ", Node, "TaxTotal", tCurrencyID, totaltaxamount)
            If totaltaxamount Is Nothing Then totaltaxamount = ""
            If totaltax Is Nothing Then totaltax = ""

            If totaltax <> "" Then

                AddMonetarySummation(totaltax, iXML.SummationType.TaxTotalAmount, totaltaxamount)

                ' The invoice currency is taken from the tax total only if no currency was set
                ' before; an existing value is kept.
                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode.Trim = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = totaltaxamount.Trim

            End If

            For Each nodemm As System.Xml.XmlNode In Node.ChildNodes

                If nodemm.Name.ToLower = "cac:TaxSubtotal".ToLower Or nodemm.Name.ToLower = "TaxSubtotal".ToLower Then

                    Dim tCurrencyID_basis As String = "currencyID"

                    Dim tDocumentCurrencyCode_basis As String = ""
                    Dim ttaxbasis_str As String = GetUBLXMLValue("TaxableAmount", nodemm, "TaxSubtotal", tCurrencyID_basis, tDocumentCurrencyCode_basis)
                    If ttaxbasis_str Is Nothing Then ttaxbasis_str = ""
                    If tDocumentCurrencyCode_basis Is Nothing Then tDocumentCurrencyCode_basis = ""

                    ' ttaxrate keeps the last non-empty currency seen across all subtotals. It
                    ' fills in missing currencies below and is passed with the basis total.
                    If tDocumentCurrencyCode_basis.Trim <> "" Then ttaxrate = tDocumentCurrencyCode_basis.Trim

                    Dim tCurrencyID1 As String = "currencyID"
                    Dim ttaxamount_basis As String = ""
                    Dim ttaxamount_str As String = GetUBLXMLValue("TaxAmount", nodemm, "TaxSubtotal", tCurrencyID1, ttaxamount_basis)
                    If ttaxamount_basis Is Nothing Then ttaxamount_basis = ""
                    If ttaxamount_str Is Nothing Then ttaxamount_str = ""

                    ' A tax amount without its own currency takes the currency carried in
                    ' ttaxrate.
                    If ttaxamount_basis.Trim = "" Then ttaxamount_basis = ttaxrate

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
                        ' Removing zeros, dots and spaces leaves nothing for a zero rate such as
                        ' "0.00", so zero-rate subtotals are left out of the basis sum; "19.00"
                        ' leaves "19" and is counted.
                        If percent.Replace("0", "").Replace(".", "").Replace(" ", "") <> "" Then
                            Dim ttaxbasisamount As Double = PlainHelper.Str2Double(ttaxbasis_str.Trim, False)
                            If ttaxbasisamount <> 0.0 Then
                                ' Sums across subtotals. For example, 100 at 19 percent and 50 at
                                ' 7 percent give 150; a further 30 at 0 percent is not added.
                                ttaxbasis += ttaxbasisamount
                            End If
                        End If
                    End If

                    Dim timeofsupplycode As String = "102"

                    ' A time-of-supply format code is passed only together with a tax point date.
                    If taxpointdate.Trim = "" Then timeofsupplycode = ""

                    AddTradeTax(ttaxamount_str, ttaxamount_basis, ttaxbasis_str, ttaxamount_basis, taxscheme_id, categorycode, percent, exemptionreason, taxpointdate, timeofsupplycode, "", "")

                End If

            Next

        End If

        ' The basis total is added only when the summed value is non-zero, so a total where every
        ' subtotal was skipped adds no entry.
        If ttaxbasis <> 0.0 Then
            Dim ttaxbasis_sum As String = PlainHelper.Double2Str(ttaxbasis, 4)
            AddMonetarySummation(ttaxbasis_sum, iXML.SummationType.TaxBasisTotalAmount, ttaxrate)
        End If

    End Sub

#End Region

End Class
End Namespace
