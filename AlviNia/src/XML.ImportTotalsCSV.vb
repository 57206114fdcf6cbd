' Copies invoice header data, tax entries, totals and allowance rows from a CSV importer into the
' ZUGFeRDData model, and gives indexed access to the buyer and seller IDs of trade items.
' AddTotals reads named keys through importer.TotalsItem, turns Nothing into an empty string, and
' passes the values to the class's Add*, Set* and Write* helpers or assigns them straight onto
' ZUGFeRDData.TradeSettlement. AddAllowances walks the numbered allowance rows through
' importer.AllowanceItem. Currency is resolved before the tax entries and totals are written,
' because both use it. Both routines catch every exception, so a failing step ends the import
' quietly and the caller is not told.
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography

Imports System.Security.Cryptography.Pkcs

Namespace AlviNia
Partial Public Class XML
    Implements AlviNia.iXML
    Implements System.Runtime.Serialization.ISerializable
    Implements IDisposable



#Region "Add Line Items to ZUGFeRDData"

    ''' <summary>
    ''' Handles each group the same way: read a key, replace Nothing with "", then pass the value on
    ''' only when its group's condition holds. Most values are read near the top but applied further
    ''' down, after the tax entries and payment terms, so the order of the Add calls follows this
    ''' method rather than the CSV column order.
    ''' </summary>
    Private Sub AddTotals(ByRef importer As csvimporter)

        Try

            ' With no importer, nothing is added and the model is left as it was.
            If Not importer Is Nothing Then

                Dim currency As String = ""
                Dim nettoline As String = ""
                Dim chargetotal As String = ""
                Dim allowancetotal As String = ""
                Dim taxbasistotalamount As String = ""
                Dim taxtotal As String = ""
                Dim duepayable As String = ""
                Dim grand As String = ""
                Dim roundingamount As String = ""
                Dim dueate As String = ""
                Dim prepaid As String = ""
                Dim taxamount As String = ""
                Dim account As String = ""
                Dim accounttypecode As String = ""
                Dim taxbasis2 As String = ""

                'Add Notes
                Dim invoicenote As String
                Dim noteno As Integer
                Dim invoicenotecode As String
                ' Reads InvoiceNote1, InvoiceNote2 and so on up to InvoiceNote100, and stops at
                ' the first blank note. For example, if notes 1 and 2 are filled and note 3 is
                ' blank, two notes are added and InvoiceNote4 is never read, even if it has text.
                ' A note code with no note text is ignored.
                For noteno = 1 To 100

                    invoicenote = ""
                    invoicenotecode = ""

                    invoicenote = importer.TotalsItem("InvoiceNote" & CStr(noteno))
                    If invoicenote Is Nothing Then invoicenote = ""
                    If invoicenote.Trim = "" Then Exit For

                    invoicenotecode = importer.TotalsItem("InvoiceNoteCode" & CStr(noteno))
                    If invoicenotecode Is Nothing Then invoicenotecode = ""

                    Me.Add_Invoice_Document_Note(invoicenote, invoicenotecode)
                    invoicenote = ""
                    invoicenotecode = ""

                Next

                ' Resolves the currency in a fixed order: the CSV value comes first, then the
                ' InvoiceCurrencyCode already on the object, then "EUR". Whichever wins is written
                ' back upper-cased, so a CSV value of "usd" makes the invoice currency "USD".
                currency = importer.TotalsItem("currency")
                If currency Is Nothing Then currency = ""
                If currency.Trim = "" Then
                    currency = Me.InvoiceCurrencyCode.Trim.ToUpper
                    If currency Is Nothing Then currency = ""
                End If
                If currency.Trim <> "" Then
                    Me.InvoiceCurrencyCode = currency.Trim.ToUpper
                End If
                If currency.Trim = "" Then
                    currency = "EUR"
                    Me.InvoiceCurrencyCode = currency.Trim.ToUpper
                End If
                Dim contractreferenceddocumentnumer As String = ""
                ' This is assigned even when it is empty, so a missing column clears any contract
                ' reference set before this call.
                contractreferenceddocumentnumer = importer.TotalsItem("ContractReferencedDocumentID")
                If contractreferenceddocumentnumer Is Nothing Then contractreferenceddocumentnumer = ""
                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID = contractreferenceddocumentnumer

                Dim buyerorderreferencedocumentid As String = ""
                buyerorderreferencedocumentid = importer.TotalsItem("BuyerOrderReferencedDocumentID")
                If buyerorderreferencedocumentid Is Nothing Then buyerorderreferencedocumentid = ""
                ' Added only when the value is non-empty. The buyer's order ID goes in with empty
                ' date and format arguments.
                If buyerorderreferencedocumentid <> "" Then
                    Me.AddBuyerAssignedID(buyerorderreferencedocumentid, "", "")
                End If

                Dim sellerorderreferencedocumentid As String = ""

                sellerorderreferencedocumentid = importer.TotalsItem("SellerOrderReferencedDocumentID")
                If sellerorderreferencedocumentid Is Nothing Then sellerorderreferencedocumentid = ""
                If sellerorderreferencedocumentid <> "" Then
                    Me.AddSellerAssignedID(sellerorderreferencedocumentid, "", "")
                End If

                Dim despatchadvicereferenceddocument As String = ""
                Dim despatchadvicereferenceddocumentdate As String = ""
                despatchadvicereferenceddocument = importer.TotalsItem("DespatchAdviceReferencedDocument")
                If despatchadvicereferenceddocument Is Nothing Then despatchadvicereferenceddocument = ""
                ' The despatch advice date is read only when a despatch advice ID exists. The
                ' format code "102" is passed even when the date itself is empty.
                If despatchadvicereferenceddocument <> "" Then
                    despatchadvicereferenceddocumentdate = importer.TotalsItem("DespatchAdviceReferencedDocumentDate")
                    If despatchadvicereferenceddocumentdate Is Nothing Then despatchadvicereferenceddocumentdate = ""
                    SetDespatchAdviceReferencedDocument(despatchadvicereferenceddocument, despatchadvicereferenceddocumentdate, "102")
                End If

                Dim additionalreferenceddocumentfilepath As String = ""
                Dim additionalreferenceddocumentfileid As String = ""
                Dim additionalreferenceddocumentfiletypecode As String = ""
                Dim additionalreferenceddocumentfilename As String = ""
                additionalreferenceddocumentfilepath = importer.TotalsItem("AdditionalReferencedDocumentFilePath")
                If additionalreferenceddocumentfilepath Is Nothing Then additionalreferenceddocumentfilepath = ""
                ' The attachment is added only when the path names a file that exists on disk. If
                ' the file is missing, the path is cleared and none of the other
                ' AdditionalReferencedDocumentFile* keys are read.
                If additionalreferenceddocumentfilepath.Trim <> "" Then
                    If Not File.Exists(additionalreferenceddocumentfilepath) Then additionalreferenceddocumentfilepath = ""
                    If additionalreferenceddocumentfilepath <> "" Then
                        additionalreferenceddocumentfileid = importer.TotalsItem("AdditionalReferencedDocumentFileID")
                        If additionalreferenceddocumentfileid Is Nothing Then additionalreferenceddocumentfileid = ""
                        additionalreferenceddocumentfiletypecode = importer.TotalsItem("AdditionalReferencedDocumentFileTypeCode")
                        If additionalreferenceddocumentfiletypecode Is Nothing Then additionalreferenceddocumentfiletypecode = ""
                        additionalreferenceddocumentfilename = importer.TotalsItem("AdditionalReferencedDocumentFileName")
                        If additionalreferenceddocumentfilename Is Nothing Then additionalreferenceddocumentfilename = ""
                        Dim additionalreferenceddocumentfileURIID As String = ""
                        additionalreferenceddocumentfileURIID = importer.TotalsItem("AdditionalReferencedDocumentFileURIID")
                        If additionalreferenceddocumentfileURIID Is Nothing Then additionalreferenceddocumentfileURIID = ""
                        Add_AdditionalReferencedFile(additionalreferenceddocumentfilepath, additionalreferenceddocumentfileid, additionalreferenceddocumentfileURIID, additionalreferenceddocumentfiletypecode, additionalreferenceddocumentfilename, "", "", "", "")
                    End If
                End If

                Dim additionalreferenceddocumentid As String = ""
                additionalreferenceddocumentid = importer.TotalsItem("AdditionalReferencedDocumentID")
                If additionalreferenceddocumentid Is Nothing Then additionalreferenceddocumentid = ""
                ' A document reference without a file needs only a non-blank ID, which is trimmed
                ' before use. The type code and reference type code may be empty.
                If additionalreferenceddocumentid.Trim <> "" Then
                    Dim additionalreferenceddocumenttypecode As String = ""
                    additionalreferenceddocumenttypecode = importer.TotalsItem("AdditionalReferencedDocumentTypeCode")
                    If additionalreferenceddocumenttypecode Is Nothing Then additionalreferenceddocumenttypecode = ""
                    Dim additionalreferenceddocumentreferencecypecode As String = ""
                    additionalreferenceddocumentreferencecypecode = importer.TotalsItem("AdditionalReferencedDocumentReferenceTypeCode")
                    If additionalreferenceddocumentreferencecypecode Is Nothing Then additionalreferenceddocumentreferencecypecode = ""
                    Add_AdditionalReferencedDocument(additionalreferenceddocumentid.Trim, "", additionalreferenceddocumenttypecode, "", "", "", "", "", additionalreferenceddocumentreferencecypecode, "")
                End If

                Dim vSpecifiedprocuringProjectID As String = ""
                vSpecifiedprocuringProjectID = importer.TotalsItem("SpecifiedProcuringProjectID")
                If vSpecifiedprocuringProjectID Is Nothing Then vSpecifiedprocuringProjectID = ""
                ' Project ID and name are assigned unconditionally, so missing columns overwrite
                ' earlier values with "".
                ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID = vSpecifiedprocuringProjectID
                Dim vSpecifiedProcuringProjectName As String = ""
                vSpecifiedProcuringProjectName = importer.TotalsItem("SpecifiedProcuringProjectName")
                If vSpecifiedProcuringProjectName Is Nothing Then vSpecifiedProcuringProjectName = ""
                ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name = vSpecifiedProcuringProjectName

                Dim precedinginvoicenumber As String = ""
                Dim precedinginvoicedate As String = ""
                precedinginvoicenumber = importer.TotalsItem("PrecedingInvoiceNumber")
                If precedinginvoicenumber Is Nothing Then precedinginvoicenumber = ""
                precedinginvoicedate = importer.TotalsItem("PrecedingInvoiceDate")
                If precedinginvoicedate Is Nothing Then precedinginvoicedate = ""
                Dim precedinginvoicedateformat As String = ""
                ' A date format is supplied only when a date is present. Either a number or a date
                ' on its own is enough to add the preceding-invoice reference.
                If precedinginvoicedate.Trim <> "" Then precedinginvoicedateformat = "102"
                If precedinginvoicenumber Is Nothing Then precedinginvoicenumber = ""
                If precedinginvoicedate Is Nothing Then precedinginvoicedate = ""

                If precedinginvoicenumber <> "" Or precedinginvoicedate <> "" Then
                    Me.AddInvoiceReferencedDocument(precedinginvoicenumber, "", precedinginvoicedate, precedinginvoicedateformat)
                End If

                Dim paymentreference As String = ""
                Dim deliverydate As String = ""
                Dim creditorreferenceid As String = ""
                Dim ReferencedDocument As String = ""
                Dim ReferencedDocumentDate As String = ""
                Dim billingperiodstart As String = ""
                Dim billingperiodend As String = ""
                Dim deliverynotedate As String
                Dim deliverynote As String

                ' These values are only collected here. Payment reference and creditor ID are
                ' applied at the end, and delivery note, referenced document, delivery date and
                ' billing period are applied after the payment terms.
                paymentreference = importer.TotalsItem("PaymentReference")
                If paymentreference Is Nothing Then paymentreference = ""

                deliverydate = importer.TotalsItem("DeliveryDate")
                If deliverydate Is Nothing Then deliverydate = ""

                creditorreferenceid = importer.TotalsItem("CreditorReferenceID")
                If creditorreferenceid Is Nothing Then creditorreferenceid = ""

                ReferencedDocument = importer.TotalsItem("InvoiceReferencedDocument")
                If ReferencedDocument Is Nothing Then ReferencedDocument = ""

                ReferencedDocumentDate = importer.TotalsItem("InvoiceReferencedDocumentDate")
                If ReferencedDocumentDate Is Nothing Then ReferencedDocumentDate = ""

                billingperiodstart = importer.TotalsItem("BillingPeriodStart")
                If billingperiodstart Is Nothing Then billingperiodstart = ""

                billingperiodend = importer.TotalsItem("BillingPeriodEnd")
                If billingperiodend Is Nothing Then billingperiodend = ""

                deliverynotedate = importer.TotalsItem("DeliveryNoteDate")
                If deliverynotedate Is Nothing Then deliverynotedate = ""

                deliverynote = importer.TotalsItem("DeliveryNote")
                If deliverynote Is Nothing Then deliverynote = ""

                Dim taxtytpecode As String = ""
                taxtytpecode = importer.TotalsItem("TAXTypeCode")
                If taxtytpecode Is Nothing Then taxtytpecode = ""

                Dim taxcategorycode As String = ""
                taxcategorycode = importer.TotalsItem("TAXCategoryCode")
                If taxcategorycode Is Nothing Then taxcategorycode = ""

                Dim exemptionreason As String = ""
                exemptionreason = importer.TotalsItem("TAXExemptionReason")
                If exemptionreason Is Nothing Then exemptionreason = ""

                Dim exemptionreasoncode As String = ""
                exemptionreasoncode = importer.TotalsItem("TAXExemptionReasonCode")
                If exemptionreasoncode Is Nothing Then exemptionreasoncode = ""

                Dim taxpercent As String = ""

                ' Blank tax fields default to "0". Because of these defaults the first clause of
                ' the test below always holds, so the deciding rule is that at least one of
                ' amount, basis or percent is not exactly "0". For example, percent "19" with no
                ' amounts adds an entry with amount "0" and basis "0". A row with only
                ' TAXCategoryCode set adds nothing, and "0.00" counts as a value because the
                ' comparison is on strings.
                taxamount = importer.TotalsItem("TAXCalculatedAmount")
                If taxamount Is Nothing Then taxamount = ""
                If taxamount.Trim = "" Then taxamount = "0"

                taxbasis2 = importer.TotalsItem("TAXBasisAmount")
                If taxbasis2 Is Nothing Then taxbasis2 = ""
                If taxbasis2.Trim = "" Then taxbasis2 = "0"

                taxpercent = importer.TotalsItem("TAXRateApplicablePercent")
                If taxpercent Is Nothing Then taxpercent = ""
                If taxpercent.Trim = "" Then taxpercent = "0"

                If (taxpercent <> "" Or taxbasis2 <> "" Or taxamount <> "") AndAlso (taxpercent <> "0" Or taxbasis2 <> "0" Or taxamount <> "0") Then
                    ' The same resolved currency is passed for both the tax amount and the basis
                    ' amount. Type and category codes are upper-cased.
                    Me.AddTradeTax(taxamount.Trim, currency, taxbasis2.Trim, currency, taxtytpecode.Trim.ToUpper, taxcategorycode.Trim.ToUpper, taxpercent.Trim, exemptionreason.Trim, "", "", "", exemptionreasoncode.Trim)
                End If

                'Weitere Steuersätze (1 bis 10) vorhanden?
                Dim tno As Integer
                Dim IstNoch10 As Boolean
                Dim taxamount1 As String
                Dim taxpercent1 As String
                Dim taxbasis0 As String
                Dim taxtypecode1 As String
                Dim taxcategorycode1 As String
                Dim exemptionreason1 As String
                Dim exemptionreasoncode1 As String

                ' Further tax entries use the suffixes 1 to 10, for example TAXCalculatedAmount1
                ' and TAXBasisAmount1. Unlike the unsuffixed entry, blank amounts here are passed
                ' as "" rather than "0".
                For tno = 1 To 10

                    IstNoch10 = False


                    taxamount1 = importer.TotalsItem("TAXCalculatedAmount" & CStr(tno))
                    taxpercent1 = importer.TotalsItem("TAXRateApplicablePercent" & CStr(tno))
                    taxbasis0 = importer.TotalsItem("TAXBasisAmount" & CStr(tno))
                    taxtypecode1 = importer.TotalsItem("TAXTypeCode" & CStr(tno))
                    taxcategorycode1 = importer.TotalsItem("TAXCategoryCode" & CStr(tno))
                    exemptionreason1 = importer.TotalsItem("TAXExemptionReason" & CStr(tno))
                    exemptionreasoncode1 = importer.TotalsItem("TAXExemptionReasonCode" & CStr(tno))

                    If taxpercent1 Is Nothing Then taxpercent1 = ""
                    If taxtypecode1 Is Nothing Then taxtypecode1 = ""
                    If taxcategorycode1 Is Nothing Then taxcategorycode1 = ""
                    If taxamount1 Is Nothing Then taxamount1 = ""
                    If taxbasis0 Is Nothing Then taxbasis0 = ""
                    If exemptionreason1 Is Nothing Then exemptionreason1 = ""
                    If exemptionreasoncode1 Is Nothing Then exemptionreasoncode1 = ""

                    ' A suffix counts as present when any one of percent, type code, category
                    ' code, amount, basis or exemption reason is non-blank. An exemption reason
                    ' code on its own does not count.
                    If taxpercent1.Trim <> "" Then IstNoch10 = True
                    If taxtypecode1.Trim <> "" Then IstNoch10 = True
                    If taxcategorycode1.Trim <> "" Then IstNoch10 = True
                    If taxamount1.Trim <> "" Then IstNoch10 = True
                    If taxbasis0.Trim <> "" Then IstNoch10 = True
                    If exemptionreason1.Trim <> "" Then IstNoch10 = True

                    If taxpercent1.Trim <> "" Then IstNoch10 = True

                    ' The first empty suffix ends the scan. If suffix 2 is empty, suffix 3 is
                    ' never read.
                    If Not IstNoch10 Then Exit For

                    Me.AddTradeTax(taxamount1.Trim, currency, taxbasis0.Trim, currency, taxtypecode1.Trim.ToUpper, taxcategorycode1.Trim.ToUpper, taxpercent1.Trim, exemptionreason1.Trim, "", "", "", exemptionreasoncode1.Trim)

                Next

                Dim directdebitmandateid As String = ""
                directdebitmandateid = importer.TotalsItem("DirectDebitMandateID")
                If directdebitmandateid Is Nothing Then directdebitmandateid = ""

                Dim paymentterms As String = ""
                paymentterms = importer.TotalsItem("PaymentTerms")
                If paymentterms Is Nothing Then paymentterms = ""
                ' Payment terms are trimmed, which also removes any trailing line break. The break
                ' is put back only when the text contains "#SKONTO#".
                If paymentterms.Trim <> "" Then

                    paymentterms = paymentterms.Trim

                    If paymentterms.Contains("#") AndAlso paymentterms.Contains("#") AndAlso paymentterms.Contains("#SKONTO#") Then

                        'Zeilenumbruch am Ende?
                        If Not paymentterms.EndsWith(vbCrLf) AndAlso Not paymentterms.EndsWith(vbCr) AndAlso Not paymentterms.EndsWith(vbLf) Then
                            If paymentterms.Contains(ControlChars.CrLf) Then
                                paymentterms = paymentterms & vbCrLf
                            ElseIf paymentterms.Contains(ControlChars.Cr) Then
                                paymentterms = paymentterms & vbCr
                            ElseIf paymentterms.Contains(ControlChars.Lf) Then
                                paymentterms = paymentterms & vbLf
                            Else
                                paymentterms = paymentterms & vbCrLf
                            End If
                        End If


                    End If


                End If

                dueate = importer.TotalsItem("DueDate")
                If dueate Is Nothing Then dueate = ""
                ' A due date of "today" (any letter case) becomes the current local date as
                ' yyyyMMdd. That date is also written back into the importer, so later reads of
                ' DueDate get the same date. Any other value is passed on unchanged.
                If dueate.Trim <> "" Then
                    If dueate.Trim.ToLower = "today" Then
                        dueate = Now.ToString("yyyyMMdd")
                        importer.TotalsItem("DueDate") = dueate
                    End If
                End If

                ' Payment terms are added on every run, even when terms, due date and mandate ID
                ' are all empty. The date format comes from TodayDate.
                Me.AddTradePaymentTerms(paymentterms, dueate, Me.TodayDate.Document_DateFormat, directdebitmandateid, "", "", "", "", "")

                account = importer.TotalsItem("AccountingAccount")
                If account Is Nothing Then account = ""

                accounttypecode = importer.TotalsItem("AccountingAccountTypeocde")
                If accounttypecode Is Nothing Then accounttypecode = ""

                ' This second read replaces the result of the first key, so only the
                ' AccountingAccountTypecode value reaches the accounting-account call.
                accounttypecode = importer.TotalsItem("AccountingAccountTypecode")
                If accounttypecode Is Nothing Then accounttypecode = ""

                ' An accounting account is added only when the account number is non-blank. Its
                ' type code may be empty.
                If account.Trim <> "" Then
                    Me.AddReceivableSpecifiedTradeAccountingAccount(account.Trim, accounttypecode.Trim)
                End If

                If Not deliverynote Is Nothing Then
                    If deliverynote.Trim <> "" Then

                        ' A delivery note with no date is added with both date and format set to
                        ' "". When a date is present, the format "102" goes with it.
                        If deliverynotedate Is Nothing Then deliverynotedate = ""
                        Dim deliverynotedateFormat As String = "102"
                        If deliverynotedate Is Nothing Then deliverynotedate = ""
                        If deliverynotedate.Trim = "" Then
                            deliverynotedate = ""
                            deliverynotedateFormat = ""
                        End If
                        Me.AddDeliveryNote(deliverynote, deliverynotedate, deliverynotedateFormat, "")
                    End If
                End If


                If ReferencedDocument Is Nothing Then ReferencedDocument = ""
                ' This path is separate from the PrecedingInvoice* keys, so one import can add two
                ' invoice references. Here the ID is required, and the format is set only when a
                ' date is present.
                If ReferencedDocument <> "" Then

                    Dim ReferencedDocumentDateFormat As String = ""
                    If ReferencedDocumentDate.Trim <> "" Then ReferencedDocumentDateFormat = "102"

                    Me.AddInvoiceReferencedDocument(ReferencedDocument, "", ReferencedDocumentDate, ReferencedDocumentDateFormat)


                End If

                If deliverydate Is Nothing Then deliverydate = ""
                ' The trimmed delivery date is stored with format "102" and replaces any
                ' ActualDeliveryDate set earlier.
                If deliverydate.Trim <> "" Then
                    Dim actualdelivery As iXML.DocumentDate
                    actualdelivery.Document_Date = deliverydate.Trim
                    actualdelivery.Document_DateFormat = "102"
                    Me.ActualDeliveryDate = actualdelivery

                End If

                If billingperiodstart Is Nothing Then billingperiodstart = ""
                If billingperiodend Is Nothing Then billingperiodend = ""

                ' The billing period is written only when both start and end are given. A single
                ' bound is dropped.
                If billingperiodstart.Trim <> "" And billingperiodend.Trim <> "" Then
                    Me.WriteBillingPeriod(billingperiodstart, billingperiodend, "102")
                End If

                ' All eight totals are always added, in this order, each in the currency resolved
                ' above. A missing total becomes "0.00", and NormalizeAmount is called with 2 and
                ' False before each value is handed to AddMonetarySummation.
                nettoline = importer.TotalsItem("LineTotalAmount")
                If nettoline Is Nothing Then nettoline = ""
                If nettoline.Trim = "" Then nettoline = "0.00"
                Me.NormalizeAmount(nettoline, 2, False)
                Me.AddMonetarySummation(nettoline, iXML.SummationType.LineTotalAmount, Me.InvoiceCurrencyCode)

                chargetotal = importer.TotalsItem("ChargeTotalAmount")
                If chargetotal Is Nothing Then chargetotal = ""
                If chargetotal.Trim = "" Then chargetotal = "0.00"
                Me.NormalizeAmount(chargetotal, 2, False)
                Me.AddMonetarySummation(chargetotal, iXML.SummationType.ChargeTotalAmount, Me.InvoiceCurrencyCode)

                allowancetotal = importer.TotalsItem("AllowanceTotalAmount")
                If allowancetotal Is Nothing Then allowancetotal = ""
                If allowancetotal.Trim = "" Then allowancetotal = "0.00"
                Me.NormalizeAmount(allowancetotal, 2, False)
                Me.AddMonetarySummation(allowancetotal, iXML.SummationType.AllowanceTotalAmount, Me.InvoiceCurrencyCode)

                taxbasistotalamount = importer.TotalsItem("TaxBasisTotalAmount")
                If taxbasistotalamount Is Nothing Then taxbasistotalamount = ""
                If taxbasistotalamount.Trim = "" Then taxbasistotalamount = "0.00"
                Me.NormalizeAmount(taxbasistotalamount, 2, False)
                Me.AddMonetarySummation(taxbasistotalamount, iXML.SummationType.TaxBasisTotalAmount, Me.InvoiceCurrencyCode)

                taxtotal = importer.TotalsItem("TaxTotalAmount")
                If taxtotal Is Nothing Then taxtotal = ""
                If taxtotal.Trim = "" Then taxtotal = "0.00"
                Me.NormalizeAmount(taxtotal, 2, False)
                Me.AddMonetarySummation(taxtotal, iXML.SummationType.TaxTotalAmount, Me.InvoiceCurrencyCode)

                roundingamount = importer.TotalsItem("RoundingAmount")
                If roundingamount Is Nothing Then roundingamount = ""
                If roundingamount.Trim = "" Then roundingamount = "0.00"
                Me.NormalizeAmount(roundingamount, 2, False)
                Me.AddMonetarySummation(roundingamount, iXML.SummationType.RoundingAmount, Me.InvoiceCurrencyCode)

                grand = importer.TotalsItem("GrandTotalAmount")
                If grand Is Nothing Then grand = ""
                If grand.Trim = "" Then grand = "0.00"
                Me.NormalizeAmount(grand, 2, False)
                Me.AddMonetarySummation(grand, iXML.SummationType.GrandTotalAmount, Me.InvoiceCurrencyCode)

                prepaid = importer.TotalsItem("TotalPrepaidAmount")
                If prepaid Is Nothing Then prepaid = ""
                If prepaid.Trim = "" Then prepaid = "0.00"
                Me.NormalizeAmount(prepaid, 2, False)
                Me.AddMonetarySummation(prepaid, iXML.SummationType.TotalPrepaidAmount, Me.InvoiceCurrencyCode)

                duepayable = importer.TotalsItem("DuePayableAmount")
                If duepayable Is Nothing Then duepayable = ""
                If duepayable.Trim = "" Then duepayable = "0.00"
                Me.NormalizeAmount(duepayable, 2, False)
                Me.AddMonetarySummation(duepayable, iXML.SummationType.DuePayableAmount, Me.InvoiceCurrencyCode)


                ' Unlike the contract reference and project fields, these two overwrite the model
                ' only when the CSV value is non-blank. They are stored trimmed.
                If Not paymentreference Is Nothing Then
                    If paymentreference.Trim <> "" Then
                        Me.ZUGFeRDData.TradeSettlement.PaymentReference = paymentreference.Trim
                    End If
                End If

                If Not creditorreferenceid Is Nothing Then
                    If creditorreferenceid.Trim <> "" Then
                        Me.ZUGFeRDData.TradeSettlement.CreditorReferenceID = creditorreferenceid.Trim
                    End If
                End If


            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Processes allowance rows 1 through AllowanceItemCount, so the importer's row index starts at
    ''' 1. An indicator of exactly "1" (after trimming) makes the row a charge. Anything else, such
    ''' as "true" or blank, makes it an allowance. When the count is zero or less, nothing is added.
    ''' </summary>
    Private Sub AddAllowances(ByRef importer As csvimporter)
        Try

            If Not importer Is Nothing Then
                If importer.AllowanceItemCount > 0 Then

                    Dim chargeindicator As String

                    Dim Allowanceno As Integer
                    For Allowanceno = 1 To importer.AllowanceItemCount


                        Dim isCharge As Boolean = False

                        Dim calculationpercent As String = importer.AllowanceItem("calculationpercent", Allowanceno)
                        chargeindicator = importer.AllowanceItem("chargeindicator", Allowanceno)

                        Dim basisamount As String = importer.AllowanceItem("basisamount", Allowanceno)

                        Dim actualamount As String = importer.AllowanceItem("actualamount", Allowanceno)

                        Dim reason As String = importer.AllowanceItem("reason", Allowanceno)
                        Dim taxtypecode As String = importer.AllowanceItem("taxtypecode", Allowanceno)
                        Dim taxcategorycode As String = importer.AllowanceItem("taxcategorycode", Allowanceno)
                        Dim taxpercent As String = importer.AllowanceItem("taxpercent", Allowanceno)

                        If chargeindicator Is Nothing Then chargeindicator = ""
                        If calculationpercent Is Nothing Then calculationpercent = ""
                        If basisamount Is Nothing Then basisamount = ""
                        If actualamount Is Nothing Then actualamount = ""
                        If reason Is Nothing Then reason = ""

                        If taxtypecode Is Nothing Then taxtypecode = ""
                        If taxcategorycode Is Nothing Then taxcategorycode = ""
                        If taxpercent Is Nothing Then taxpercent = ""

                        If chargeindicator.Trim = "1" Then
                            isCharge = True
                        Else
                            chargeindicator = "0"
                            isCharge = False
                        End If

                        ' A row is added only when it has a non-blank reason. Rows without a
                        ' reason are skipped, even if they carry amounts. All text fields are
                        ' trimmed before AddTradeAllowanceCharge is called.
                        If reason.Trim <> "" Then
                            Me.AddTradeAllowanceCharge(isCharge, basisamount.Trim, "", actualamount.Trim, "", taxtypecode.Trim, taxcategorycode.Trim, taxpercent.Trim, reason.Trim, calculationpercent.Trim, "", "")
                        End If


                    Next


                End If
            End If

        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "Property BuyerID / SellerID"

    ''' <summary>
    ''' The index is zero-based into ZUGFeRDData.TradeItems. A negative index or an index past the
    ''' end returns "". Reading the property can write to the model, because a stored Nothing is
    ''' replaced with "" before the trimmed value is returned.
    ''' </summary>
    Public Property ItemBuyerID(ByVal ItemNo As Integer) As String
        Get
            On Error Resume Next
            If ItemNo >= 0 Then

                If Me.ZUGFeRDData.TradeItems.Length > ItemNo Then
                    If Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.BuyerAssignedID Is Nothing Then Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.BuyerAssignedID = ""
                    Err.Clear()
                    Return Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.BuyerAssignedID.Trim
                Else
                    Return ""
                End If


            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            ' The setter does no bounds check. Under On Error Resume Next, an index out of range
            ' or a missing TradeItems array skips the assignment without raising an error. The
            ' value is stored untrimmed, with Nothing turned into "".
            On Error Resume Next
            If value Is Nothing Then value = ""
            Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.BuyerAssignedID = value
        End Set
    End Property


    ''' <summary>
    ''' Works the same way as ItemBuyerID but for SellerAssignedID. Reading returns the trimmed ID,
    ''' or "" for an index out of range, and replaces a stored Nothing with "".
    ''' </summary>
    Public Property ItemSellerID(ByVal ItemNo As Integer) As String
        Get
            On Error Resume Next
            If ItemNo >= 0 Then
                If Me.ZUGFeRDData.TradeItems.Length > ItemNo Then
                    If Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.SellerAssignedID Is Nothing Then Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.SellerAssignedID = ""
                    Err.Clear()
                    Return Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.SellerAssignedID.Trim
                Else
                    Return ""
                End If

            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            ' As in the buyer setter, an out-of-range index makes the assignment fail silently,
            ' and Nothing is stored as "".
            On Error Resume Next
            If value Is Nothing Then value = ""
            Me.ZUGFeRDData.TradeItems(ItemNo).TradeProduct.SellerAssignedID = value
        End Set
    End Property

#End Region

End Class
End Namespace
