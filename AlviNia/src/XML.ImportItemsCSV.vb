Imports System.IO
Imports System.Collections.Generic
Imports Microsoft.VisualBasic

Imports AlviNia

Namespace AlviNia
Partial Public Class XML
    Implements IXML


#Region "Read From Comfort"

    ''' <summary>
    ''' Read the line items from the importer and add them to the XML file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddItems(ByRef importer As csvimporter)

        Dim defaultcurrency As String

        Dim can_be_added As Boolean
        Dim item_allowancecharge_reason As String
        Dim item_allowancecharge_basisamount As String
        Dim item_allowancecharge_amount As String
        Dim item_allowancecharge_percent As String
        Dim item_allowancecharge_currency As String
        Dim i As Integer
        Dim item_lineitem_total As String
        Dim item_buyerid As String
        Dim item_customerorderreferencenumber As String
        Dim item_customerorderreferenceduedate As String
        Dim item_note As String
        Dim item_grossprice As String
        Dim item_netprice As String
        Dim item_quantity As String
        Dim item_quantity_unit As String
        Dim item_basisquantity As String
        Dim item_basisquantity_unit As String
        Dim item_netbasisquantity As String
        Dim item_netbasisquantity_unit As String

        Dim item_lineitem_name As String
        Dim item_lineitem_description As String
        Dim item_tax_category As String
        Dim item_tax_percentage As String
        Dim item_tax_typecode As String
        Dim item_tax_exemptionrason As String

        Dim item_assigned_article_id As String

        Dim item_delivery_delivery_note_number As String
        Dim item_delivery_delivery_note_reference_date As String

        Dim item_contracreferenceddocument As String
        Dim item_contractreferenceddocumentdate As String

        Dim item_quotationreferenceddocument As String
        Dim item_quotationreferenceddocumentdate As String

        Dim blob_globalid As String
        Dim blob_globalidtype As String
        Try
            If importer Is Nothing = False Then
                defaultcurrency = importer.TotalsItem("currency")
                If defaultcurrency Is Nothing Then
                    defaultcurrency = ""
                End If
                If defaultcurrency.Trim = "" Then
                    defaultcurrency = "EUR"
                End If


                If importer.LineItemCount > 0 Then
                    For i = 1 To importer.LineItemCount
                        can_be_added = False

                        item_note = importer("ItemNote", i)
                        item_assigned_article_id = importer("AssignedID", i)
                        item_buyerid = importer("BuyerID", i)
                        item_quantity = importer("quantity", i)
                        item_quantity_unit = importer("unit", i)
                        item_basisquantity = importer("basisquantity", i)
                        item_basisquantity_unit = importer("basisunit", i)
                        item_netbasisquantity = importer("netbasisquantity", i)
                        item_netbasisquantity_unit = importer("netbasisunit", i)
                        item_lineitem_name = importer("productname", i)
                        item_lineitem_description = importer("description", i)

                        item_grossprice = importer("grossprice", i)
                        item_netprice = importer("netprice", i)

                        item_tax_typecode = importer("taxtypecode", i)
                        item_tax_category = importer("taxcategorycode", i)
                        item_tax_percentage = importer("taxpercent", i)
                        item_tax_exemptionrason = importer("taxexcemptionreason", i)

                        item_allowancecharge_amount = importer("allowanceamount", i)
                        item_allowancecharge_basisamount = importer("allowancebasisamount", i)
                        item_allowancecharge_percent = importer("allowancepercent", i)
                        item_allowancecharge_currency = importer("allowancecurrency", i)
                        item_allowancecharge_reason = importer("allowancereason", i)

                        item_lineitem_total = importer("totalamount", i)

                        item_delivery_delivery_note_number = importer("DeliveryNote", i)
                        item_delivery_delivery_note_reference_date = importer("DeliveryNoteDate", i)

                        blob_globalid = importer("GlobalID", i)
                        blob_globalidtype = importer("GlobalIDScheme", i)

                        item_customerorderreferencenumber = importer("itemorderdoc", i)
                        item_customerorderreferenceduedate = importer("itemorderdocdate", i)

                        item_contracreferenceddocument = importer("itemcontractdoc", i)
                        item_contractreferenceddocumentdate = importer("itemcontractdocdate", i)

                        item_quotationreferenceddocument = importer("itemquotationdoc", i)
                        item_quotationreferenceddocumentdate = importer("itemquotationdocdate", i)


                        If item_customerorderreferencenumber Is Nothing Then
                            item_customerorderreferencenumber = ""
                        End If

                        If item_customerorderreferenceduedate Is Nothing Then
                            item_customerorderreferenceduedate = ""
                        End If


                        If item_contracreferenceddocument Is Nothing Then
                            item_contracreferenceddocument = ""
                        End If

                        If item_contractreferenceddocumentdate Is Nothing Then
                            item_contractreferenceddocumentdate = ""
                        End If

                        If item_quotationreferenceddocument Is Nothing Then
                            item_quotationreferenceddocument = ""
                        End If

                        If item_quotationreferenceddocumentdate Is Nothing Then
                            item_quotationreferenceddocumentdate = ""
                        End If


                        If item_lineitem_description Is Nothing Then
                            item_lineitem_description = ""
                        End If

                        If item_note Is Nothing Then
                            item_note = ""
                        End If

                        If item_assigned_article_id Is Nothing Then
                            item_assigned_article_id = ""
                        End If

                        If item_buyerid Is Nothing Then
                            item_buyerid = ""
                        End If
                        If item_quantity Is Nothing Then
                            item_quantity = ""
                        End If
                        If item_quantity_unit Is Nothing Then
                            item_quantity_unit = ""
                        End If
                        If item_basisquantity Is Nothing Then
                            item_basisquantity = ""
                        End If
                        If item_basisquantity_unit Is Nothing Then
                            item_basisquantity_unit = ""
                        End If

                        If item_netbasisquantity Is Nothing Then
                            item_netbasisquantity = ""
                        End If
                        If item_netbasisquantity_unit Is Nothing Then
                            item_netbasisquantity_unit = ""
                        End If


                        If item_lineitem_name Is Nothing Then
                            item_lineitem_name = ""
                        End If
                        If item_grossprice Is Nothing Then
                            item_grossprice = ""
                        End If
                        If item_netprice Is Nothing Then
                            item_netprice = ""
                        End If
                        If item_tax_typecode Is Nothing Then
                            item_tax_typecode = ""
                        End If
                        If item_tax_category Is Nothing Then
                            item_tax_category = ""
                        End If
                        If item_tax_percentage Is Nothing Then
                            item_tax_percentage = ""
                        End If

                        If item_tax_exemptionrason Is Nothing Then
                            item_tax_exemptionrason = ""
                        End If

                        If item_allowancecharge_amount Is Nothing Then
                            item_allowancecharge_amount = ""
                        End If

                        If item_allowancecharge_basisamount Is Nothing Then
                            item_allowancecharge_basisamount = ""
                        End If

                        If item_allowancecharge_percent Is Nothing Then
                            item_allowancecharge_percent = ""
                        End If



                        If item_allowancecharge_currency Is Nothing Then
                            item_allowancecharge_currency = ""
                        End If

                        If item_allowancecharge_reason Is Nothing Then
                            item_allowancecharge_reason = ""
                        End If

                        If item_lineitem_total Is Nothing Then
                            item_lineitem_total = ""
                        End If

                        If blob_globalid Is Nothing Then
                            blob_globalid = ""
                        End If

                        If blob_globalidtype Is Nothing Then
                            blob_globalidtype = ""
                        End If

                        If item_lineitem_name Is Nothing Then
                            item_lineitem_name = ""
                        End If


                        ' If one element has data we must flag that othterwise the generator will ignore this item

                        If item_lineitem_name.Trim <> "" Then
                            can_be_added = True
                        End If

                        If item_lineitem_description.Trim <> "" Then
                            can_be_added = True
                        End If

                        If item_note.Trim <> "" Then
                            can_be_added = True
                        End If

                        If item_tax_category.Trim <> "" Then
                            can_be_added = True
                        End If


                        If item_tax_typecode.Trim <> "" Then
                            can_be_added = True
                        End If

                        If item_tax_percentage.Trim <> "" Then
                            can_be_added = True
                        End If


                        If item_buyerid.Trim <> "" Then
                            can_be_added = True
                        End If

                        If item_assigned_article_id.Trim <> "" Then
                            can_be_added = True
                        End If

                        If item_grossprice.Trim <> "" Then
                            NormalizeAmount(item_grossprice, 4, False)
                            ' we need to write the price always due to a bug in the adobe reader 
                            can_be_added = True
                        End If

                        If item_netprice.Trim <> "" Then
                            NormalizeAmount(item_netprice, 4, False)
                        End If

                        If item_tax_percentage.Trim <> "" Then
                            NormalizeAmount(item_tax_percentage, 2, False)
                            can_be_added = True
                        End If

                        If item_lineitem_total.Trim <> "" Then
                            NormalizeAmount(item_lineitem_total, 4, False)
                            can_be_added = True
                        End If


                        If can_be_added = True Then

                            Dim tmpnumber As Integer

                            tmpnumber = AddProduct_Comfort(i, _
                                                           item_note.Trim, _
                                                           item_assigned_article_id.Trim, _
                                                           item_quantity.Trim, _
                                                           item_quantity_unit.Trim, _
                                                           item_lineitem_name.Trim, _
                                                           item_lineitem_description.Trim, _
                                                           item_grossprice, _
                                                           defaultcurrency, _
                                                           item_basisquantity.Trim, item_basisquantity_unit, False, item_allowancecharge_amount, item_allowancecharge_currency, item_allowancecharge_reason, item_netprice.Trim, defaultcurrency, item_netbasisquantity, item_netbasisquantity_unit, item_tax_typecode, item_tax_category, item_tax_percentage, item_tax_exemptionrason, item_lineitem_total, defaultcurrency, blob_globalid, blob_globalidtype)


                            If tmpnumber > -1 Then
                                If item_allowancecharge_percent.Trim <> "" Then
                                    AddItemAllowancePercent(tmpnumber, item_allowancecharge_percent)
                                End If

                                If item_allowancecharge_basisamount.Trim <> "" Then
                                    AddItemAllowanceBasisAmount(tmpnumber, item_allowancecharge_basisamount)
                                End If

                                ItemBuyerID(tmpnumber) = item_buyerid

                            End If


                            If item_delivery_delivery_note_number Is Nothing = False Then
                                If item_delivery_delivery_note_number.Trim <> "" Then
                                    If item_delivery_delivery_note_reference_date Is Nothing Then
                                        item_delivery_delivery_note_reference_date = ""
                                    End If

                                    Dim deliverynotereferencedatestrcode As String

                                    deliverynotereferencedatestrcode = "102"

                                    If item_delivery_delivery_note_reference_date Is Nothing Then
                                        item_delivery_delivery_note_reference_date = ""
                                    End If

                                    If item_delivery_delivery_note_reference_date.Trim = "" Then
                                        item_delivery_delivery_note_reference_date = ""
                                        deliverynotereferencedatestrcode = ""
                                    End If

                                    AddDeliveryNote(item_delivery_delivery_note_number, item_delivery_delivery_note_reference_date, deliverynotereferencedatestrcode, i)
                                End If
                            End If

                            If item_customerorderreferencenumber.Trim <> "" Then
                                Dim itemorderdocdatestr As String

                                Dim itemorderdocdatetrcode As String

                                itemorderdocdatestr = item_customerorderreferenceduedate
                                itemorderdocdatetrcode = ""

                                If itemorderdocdatestr <> "" Then
                                    itemorderdocdatetrcode = "102"
                                End If

                                Add_ReferencedDocument(IXML.WhichReferencedDocument.BuyerOrderReferencedDocument, i - 1, item_customerorderreferencenumber.Trim, i, itemorderdocdatestr, itemorderdocdatetrcode)
                            End If


                            If item_contracreferenceddocument.Trim <> "" Then
                                Dim itemcontractdocdatestr As String

                                Dim itemcontractdocdatetrcode As String

                                itemcontractdocdatestr = item_contractreferenceddocumentdate
                                itemcontractdocdatetrcode = ""

                                If itemcontractdocdatestr <> "" Then
                                    itemcontractdocdatetrcode = "102"
                                End If

                                Add_ReferencedDocument(IXML.WhichReferencedDocument.ContractReferencedDocument, i - 1, item_contracreferenceddocument.Trim, i, itemcontractdocdatestr, itemcontractdocdatetrcode)
                            End If

                            If item_quotationreferenceddocument.Trim <> "" Then
                                Dim itemquotationdocdatestr As String

                                Dim itemquotationdocdatetrcode As String

                                itemquotationdocdatestr = item_quotationreferenceddocumentdate
                                itemquotationdocdatetrcode = ""

                                If itemquotationdocdatestr <> "" Then
                                    itemquotationdocdatetrcode = "102"
                                End If

                                Add_ReferencedDocument(IXML.WhichReferencedDocument.QuotationReferencedDocument, i - 1, item_quotationreferenceddocument.Trim, i, itemquotationdocdatestr, itemquotationdocdatetrcode)
                            End If
                        Else
                            Exit For
                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Read  Buyer/Seller item
    ''' </summary>
    ''' <param name="Value">the data value</param>
    ''' <param name="ValueName">the data value or field name</param>
    ''' <param name="Dict2Use">dictionary to use</param>
    ''' <remarks></remarks>
    Private Sub ReadBuyerSellerItem(ByRef Value As String, ByVal ValueName As String, ByRef Dict2Use As Dictionary(Of String, String))
        On Error Resume Next

        If Value Is Nothing Then
            Value = ""
        End If
        If ValueName Is Nothing Then
            ValueName = ""
        End If
        If ValueName <> "" Then
            Dict2Use.Add(ValueName.Trim, Value)
        End If

    End Sub

    ''' <summary>
    ''' Read Buyer OR Seller Data
    ''' </summary>
    ''' <param name="Dict2Use">ref to the data</param>
    ''' <remarks></remarks>
    Private Sub ReadBuyerSeller(ByRef Dict2Use As Dictionary(Of String, String), ByVal BuyerOrSeller As Boolean)
        On Error Resume Next
        Dim bankaccountname As String
        Dim bankname As String
        Dim bic As String
        Dim iban As String
        Dim ipm As Integer
        Dim tmpXPaymentMeans As IXML.PaymentMeans
        Dim tmpDirectDebitID As String

        Dim paymentdescription As String

        If BuyerOrSeller = True Then
            'buyer

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.GlobalID.Value, "globalid", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.GlobalID.Type, "globalidscheme", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.ID, "id", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.Name, "name", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.PersonName, "personname", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.Department, "department", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.AddressLine1, "street1", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.AddressLine2, "street2", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.AddressLine3, "street3", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.City, "city", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.Country, "country", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.CountrySubDivisionName, "state", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.PostCode, "postcode", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Buyer.Telephone, "phone", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.FAX, "fax", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Buyer.email, "email", Dict2Use)

            ReadBuyerSellerItem(Me.VATNumber(True), "vat", Dict2Use)
            ReadBuyerSellerItem(Me.TAXNumber(True), "tax", Dict2Use)

            ' nur erste verfügbare bankverbindung einfügen

            If Me.InvoicePaymentMeansCount > 0 Then
                For ipm = 0 To Me.InvoicePaymentMeansCount - 1
                    tmpXPaymentMeans = Me.InvoicePaymentMeans(ipm)
                    iban = Me.InvoicePaymentMeansIBAN(ipm, False)
                    If iban Is Nothing Then
                        iban = ""
                    End If
                    bic = Me.InvoicePaymentMeansBIC(ipm, False)
                    bankname = Me.InvoicePaymentMeansBankName(ipm, False)
                    bankaccountname = ZUGFeRDData.TradeSettlement.PaymentMeans(ipm).DebtorFinancialAccount.AccountName

                    tmpDirectDebitID = ZUGFeRDData.TradeSettlement.PaymentMeans(ipm).DirectDebitID

                    paymentdescription = ""
                    paymentdescription = ZUGFeRDData.TradeSettlement.PaymentMeans(ipm).Information(0)

                    If iban.Trim <> "" Then

                        ReadBuyerSellerItem(CInt(tmpXPaymentMeans.TypeCode), "paymentmeans", Dict2Use)

                        ReadBuyerSellerItem(bankaccountname, "accountname", Dict2Use)
                        ReadBuyerSellerItem(iban, "iban", Dict2Use)
                        ReadBuyerSellerItem(bic, "bic", Dict2Use)


                        ReadBuyerSellerItem(paymentdescription, "paymentdescription", Dict2Use)
                        ReadBuyerSellerItem(tmpDirectDebitID, "directdebitID", Dict2Use)

                        ReadBuyerSellerItem(bankname, "bankname", Dict2Use)
                        Exit For
                    Else
                        Err.Clear()
                    End If
                Next
            End If
        Else
            'seller


            ReadBuyerSellerItem(ZUGFeRDData.Seller.GlobalID.Value, "globalid", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.GlobalID.Type, "globalidscheme", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.ID, "id", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.Name, "name", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.PersonName, "personname", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.Department, "department", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.AddressLine1, "street1", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.AddressLine2, "street2", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.AddressLine3, "street3", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.City, "city", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.Country, "country", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.CountrySubDivisionName, "state", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.PostCode, "postcode", Dict2Use)

            ReadBuyerSellerItem(ZUGFeRDData.Seller.Telephone, "phone", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.FAX, "fax", Dict2Use)
            ReadBuyerSellerItem(ZUGFeRDData.Seller.email, "email", Dict2Use)

            ReadBuyerSellerItem(Me.VATNumber(False), "vat", Dict2Use)
            ReadBuyerSellerItem(Me.TAXNumber(False), "tax", Dict2Use)

            ' nur erste verfügbare bankverbindung einfügen

            If Me.InvoicePaymentMeansCount > 0 Then
                For ipm = 0 To Me.InvoicePaymentMeansCount - 1
                    tmpXPaymentMeans = Me.InvoicePaymentMeans(ipm)

                    paymentdescription = ""
                    paymentdescription = ZUGFeRDData.TradeSettlement.PaymentMeans(ipm).Information(0)

                    iban = Me.InvoicePaymentMeansIBAN(ipm, True)
                    If iban Is Nothing Then
                        iban = ""
                    End If
                    bic = Me.InvoicePaymentMeansBIC(ipm, True)
                    bankname = Me.InvoicePaymentMeansBankName(ipm, True)
                    bankaccountname = ZUGFeRDData.TradeSettlement.PaymentMeans(ipm).CreditorFinancialAccount.AccountName

                    If iban.Trim <> "" Then

                        ReadBuyerSellerItem(CInt(tmpXPaymentMeans.TypeCode), "paymentmeans", Dict2Use)

                        ReadBuyerSellerItem(bankaccountname, "accountname", Dict2Use)
                        ReadBuyerSellerItem(iban, "iban", Dict2Use)
                        ReadBuyerSellerItem(bic, "bic", Dict2Use)
                        ReadBuyerSellerItem(paymentdescription, "paymentdescription", Dict2Use)

                        ReadBuyerSellerItem(bankname, "bankname", Dict2Use)
                        Exit For
                    Else
                        Err.Clear()
                    End If
                Next
            End If
        End If

    End Sub

    Private Function replaceCRLF(ByVal Datastr As String) As String
        replaceCRLF = Datastr

        On Error Resume Next

        If Not Datastr Is Nothing Then
            If Datastr <> "" Then
                Datastr = System.Web.HttpUtility.HtmlEncode(Datastr)
                replaceCRLF = Datastr

                If Datastr.Contains(vbCrLf) Then
                    Datastr = Replace(Datastr, vbCrLf, "&#xD;&#xA;")
                    replaceCRLF = Datastr
                End If


                ' replace single LF
                If Datastr.Contains(vbLf) Then
                    Datastr = Replace(Datastr, vbLf, "&#xA;")
                    replaceCRLF = Datastr
                End If


                ' replace single CR
                If Datastr.Contains(vbCr) Then
                    Datastr = Replace(Datastr, vbCr, "&#xD;")
                    replaceCRLF = Datastr
                End If
            End If
        End If
        Err.Clear()
    End Function
    Private Function replaceCRLFrevert(ByVal Datastr As String) As String
        replaceCRLFrevert = Datastr

        On Error Resume Next

        If Not Datastr Is Nothing Then
            If Datastr <> "" Then
                Datastr = System.Web.HttpUtility.HtmlDecode(Datastr)


                If Datastr.Contains("&#xD;&#xA;") Then
                    Datastr = Replace(Datastr, "&#xD;&#xA;", vbCrLf)
                    replaceCRLFrevert = Datastr
                End If


                ' replace single LF
                If Datastr.Contains("&#xA;") Then
                    Datastr = Replace(Datastr, "&#xA;", vbLf)
                    replaceCRLFrevert = Datastr
                End If


                ' replace single CR
                If Datastr.Contains("&#xD;") Then
                    Datastr = Replace(Datastr, "&#xD;", vbCr)
                    replaceCRLFrevert = Datastr
                End If

            End If
        End If
        Err.Clear()
    End Function

#End Region



#Region "Security"

    Private Function EncodeLogin(ByVal Password As String) As String
        EncodeLogin = CRCMD5.MD5(Password)

    End Function

#End Region


End Class
End Namespace
