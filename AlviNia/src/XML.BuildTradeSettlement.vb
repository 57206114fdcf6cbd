' Builds the trade-settlement part of a ZUGFeRD-style invoice as a single XmlElement from the
' settlement data held in ZUGFeRDData. One read-only property walks that data section by section
' and appends each section to one root element: references and currency, invoicee and payee,
' payment means, taxes, billing period, allowances and charges, logistics charges, payment terms,
' totals, referenced invoices, accounting accounts and advance payments. The order of these
' appends fixes the child order in the output. Profile, version and standard switches decide which
' elements appear and under which names. Amounts, formats and empty strings are written back into
' ZUGFeRDData while the elements are built.
Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

    ''' <summary>
    ''' Returns a new settlement element created through xmlDoc, or Nothing when InvoiceCurrencyCode
    ''' is blank, because only that branch creates the root that every later section appends to. The
    ''' element is created but not inserted, so the caller has to append it into the same xmlDoc; an
    ''' XmlDocument refuses nodes that belong to another document. Reading the property has side
    ''' effects: it replaces Nothing strings with "" and rewrites amounts, currencies and date
    ''' formats inside ZUGFeRDData. A second read can therefore start from data that differs from
    ''' the first.
    ''' </summary>
    Private ReadOnly Property ApplicableSupplyChainTradeSettlement(ByVal xmlDoc As System.Xml.XmlDocument) As System.Xml.XmlElement
    Get

        ' With Resume Next, a statement that raises an error is skipped and execution goes on with
        ' the next statement. A missing array, a Nothing string passed to a String method or an
        ' append onto Nothing therefore never aborts the build; it only drops the value or element
        ' involved. The Err.Clear and Err.Number pairs below depend on this to notice a failed
        ' Length read. When the root stays Nothing, every later AppendChild onto it fails quietly
        ' in the same way.
        On Error Resume Next
        ' Root settlement element. It stays Nothing unless InvoiceCurrencyCode is non-blank, and
        ' in that case the property as a whole returns Nothing.
        Dim xmlInvoice_X As System.Xml.XmlElement = Nothing
        Dim xmlInvoice_X_CreditorReferenceID As System.Xml.XmlElement
        Dim xmlInvoice_X_PaymentReference As System.Xml.XmlElement = Nothing
        Dim xmlInvoice_X_InvoiceCurrencyCode As System.Xml.XmlElement = Nothing
        ' Number of payment-means entries. It is 0 both for an empty array and for a failed Length
        ' read, and 0 means no payment means are written.
        Dim intPaymentMeans As Integer
        ' Decides, for each payment-means entry, whether the payer's debtor account or the payee's
        ' creditor account fills the account and institution elements. It is recomputed at the top
        ' of every loop pass, so one entry never inherits another entry's choice.
        Dim UseDebtorAccount As Boolean
        Dim strNote As String
        Dim xmlNotes As System.Xml.XmlElement
        Dim intPaymentMeansCount As Integer

        xmlInvoice_X_CreditorReferenceID = Nothing
        intPaymentMeans = 0
        UseDebtorAccount = False
        strNote = ""

        Dim xmlApplicableTradeTax As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_CalculatedAmount As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_BasisAmount As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_TypeCode As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_ExemptionReason As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_ExemptionReasonCode As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_CategoryCode As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_RateApplicablePercent As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_ApplicablePercent As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_LineTotalBasisAmount As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_AllowanceChargeBasisAmount As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_TaxPointDate As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_TaxPointDateDT As System.Xml.XmlElement
        Dim xmlApplicableTradeTax_DueDateTypeCode As System.Xml.XmlElement
        Dim structApplicableTradeTax As iXML.TradeTax

        Dim xmlTradeSettlementMonetarySummation As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationLineTotalAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationTaxBasisTotalAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationTaxTotalAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationChargeTotalAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationAllowanceTotalAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationTotalPrepaidAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationDuePayableAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationGrandTotalAmount As System.Xml.XmlElement
        Dim xmlTradeSettlementMonetarySummationRoundingAmount As System.Xml.XmlElement

        structApplicableTradeTax = New iXML.TradeTax
        xmlTradeSettlementMonetarySummation = Nothing
        intPaymentMeansCount = 0
        xmlTradeSettlementMonetarySummationLineTotalAmount = Nothing
        xmlTradeSettlementMonetarySummationChargeTotalAmount = Nothing
        xmlTradeSettlementMonetarySummationAllowanceTotalAmount = Nothing
        xmlTradeSettlementMonetarySummationTaxBasisTotalAmount = Nothing
        xmlTradeSettlementMonetarySummationTaxTotalAmount = Nothing
        xmlTradeSettlementMonetarySummationGrandTotalAmount = Nothing
        xmlTradeSettlementMonetarySummationTotalPrepaidAmount = Nothing
        xmlTradeSettlementMonetarySummationDuePayableAmount = Nothing
        xmlTradeSettlementMonetarySummationRoundingAmount = Nothing

        Dim xmlPayment_TypeCode As System.Xml.XmlElement
        Dim xmlPayment As System.Xml.XmlElement
        Dim xmlPayment_DirectDebitID As System.Xml.XmlElement
        Dim xmlPayment_HouseBank As System.Xml.XmlElement
        Dim xmlPayment_HouseBank_Bank As System.Xml.XmlElement
        Dim xmlPayment_IBANID As System.Xml.XmlElement
        Dim xmlPayment_ProprietaryID As System.Xml.XmlElement
        Dim xmlPayment_BICID As System.Xml.XmlElement
        Dim xmlPayment_GermanBankleitzahlID As System.Xml.XmlElement
        Dim xmlPayment_Name As System.Xml.XmlElement
        Dim xmlPayment_AccountName As System.Xml.XmlElement
        Dim xmlApplicableTradeSettlementFinancialCard As System.Xml.XmlElement
        Dim xmlApplicableTradeSettlementFinancialCardID As System.Xml.XmlElement
        Dim xmlApplicableTradeSettlementFinancialCard_CardholderName As System.Xml.XmlElement

        Dim xmlTradeAllowanceCharge As System.Xml.XmlElement

        Dim xmlTradeAllowanceCharge_ChargeIndicator As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_SequenceNumeric As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_CalculationPercent As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_BasisAmount As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_ActualAmount As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_ReasonCode As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_Reason As System.Xml.XmlElement
        Dim xmlTradeAllowanceCharge_BasisQuantity As System.Xml.XmlElement

        Dim xmlAllowanceChargeTradeTax As System.Xml.XmlElement
        Dim xmlAllowanceChargeTradeTax_CategoryCode As System.Xml.XmlElement
        Dim xmlAllowanceChargeTradeTax_TypeCode As System.Xml.XmlElement
        Dim xmlAllowanceChargeTradeTax_ApplicablePercent As System.Xml.XmlElement
        Dim xmlAllowanceChargeTradeTax_RateApplicablePercent As System.Xml.XmlElement

        Dim xmlLogisticsServiceCharge As System.Xml.XmlElement
        Dim xmlLogisticsServiceCharge_Description As System.Xml.XmlElement
        Dim xmlLogisticsServiceCharge_AppliedAmount As System.Xml.XmlElement

        Dim xmlAppliedTradeTax As System.Xml.XmlElement
        Dim xmlAppliedTradeTax_CategoryCode As System.Xml.XmlElement
        Dim xmlAppliedTradeTax_TypeCode As System.Xml.XmlElement
        Dim xmlAppliedTradeTax_ApplicablePercent As System.Xml.XmlElement
        Dim xmlAppliedTradeTax_RateApplicablePercent As System.Xml.XmlElement

        Dim xmlTradePaymentTerms As System.Xml.XmlElement
        Dim xmlTradePaymentTerms_Description As System.Xml.XmlElement
        Dim xmlTradePaymentTerms_DueDateDateTime As System.Xml.XmlElement
        Dim xmlTradePaymentTerms_DueDateDateTime_part As System.Xml.XmlElement
        Dim xmlTradePaymentTerms_DirectDebitMandateID As System.Xml.XmlElement

        Dim xmlApplicableTradePaymentDiscountTerms As System.Xml.XmlElement
        Dim xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure As System.Xml.XmlElement
        Dim xmlApplicableTradePaymentDiscountTermsBasisDateTime As System.Xml.XmlElement
        Dim xmlApplicableTradePaymentDiscountTermsBasisDateTime_part As System.Xml.XmlElement
        ' The first flag records that at least one discount child was built. The second records
        ' that at least one child was actually attached to the discount wrapper, and the wrapper
        ' is added to the payment terms only then.
        Dim bolApplicableTradePaymentDiscountTerms As Boolean
        Dim bolApplicableTradePaymentDiscountTermsAdd As Boolean
        Dim xmlApplicableTradePaymentDiscountTermsCalculationPercent As System.Xml.XmlElement
        Dim xmlApplicableTradePaymentDiscountTermsActualDiscountAmount As System.Xml.XmlElement
        Dim xmlApplicableTradePaymentDiscountTermsBasisAmount As System.Xml.XmlElement
        Dim xmlPartialPaymentAmount As System.Xml.XmlElement

        Dim xmlInvoiceReferencedDocument As System.Xml.XmlElement
        Dim xmlInvoiceReferencedDocumentIssuerAssignedID As System.Xml.XmlElement
        Dim xmlInvoiceReferencedDocumentFormattedIssueDateTime As System.Xml.XmlElement
        Dim xmlInvoiceReferencedDocumentTypeCode As System.Xml.XmlElement
        Dim xmlInvoiceReferencedDocumentFormattedIssueDateTimeDT As System.Xml.XmlElement

        ' Count of receivable accounting accounts, held as Long. It is forced back to 0 when
        ' reading the array's Length raises an error, which skips that whole section.
        Dim lngReceivableSpecifiedTradeAccountingAccountCount As Long

        Dim xmlReceivableSpecifiedTradeAccountingAccount As System.Xml.XmlElement
        Dim xmlReceivableSpecifiedTradeAccountingAccountID As System.Xml.XmlElement
        Dim xmlReceivableSpecifiedTradeAccountingAccountTypeCode As System.Xml.XmlElement

        Dim xmlSpecifiedAdvancePayment As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_PaidAmount As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_ReceivedDateTime As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_ReceivedDateTimeDT As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_IncludedTradeTax As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_IncludedTradeTax_CalculatedAmount As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_IncludedTradeTax_TypeCode As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_IncludedTradeTax_ExemptionReason As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_IncludedTradeTax_CategoryCode As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_IncludedTradeTax_RateApplicablePercent As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_InvoiceReferencedDocument As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_IssuerAssignedID As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_TypeCode As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_Date As System.Xml.XmlElement
        Dim xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_DateDT As System.Xml.XmlElement

        ' Everything from here through the payment means runs only when the currency code is
        ' non-blank. A Nothing string passed to Trim compares as empty, so a missing code also
        ' skips the block and leaves the root as Nothing.
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) <> "" Then

            ' The version switch only renames the root. The xInvoice version uses
            ' ApplicableHeaderTradeSettlement and every other value uses
            ' ApplicableSupplyChainTradeSettlement. The same switch later renames the monetary
            ' summation element. All settlement elements are created in the namespace given by
            ' PrefixRAM and PrefixRAMURI.
            If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                xmlInvoice_X = xmlDoc.CreateElement(PrefixRAM, "ApplicableHeaderTradeSettlement", PrefixRAMURI)

            Else
                xmlInvoice_X = xmlDoc.CreateElement(PrefixRAM, "ApplicableSupplyChainTradeSettlement", PrefixRAMURI)

            End If

            ' CreditorReferenceID, PaymentReference and InvoiceCurrencyCode are appended first and
            ' in this order. Each one appears only when its trimmed text is non-blank, and the
            ' text written is the trimmed value.
            If Trim(ZUGFeRDData.TradeSettlement.CreditorReferenceID) <> "" Then
                xmlInvoice_X_CreditorReferenceID = xmlDoc.CreateElement(PrefixRAM, "CreditorReferenceID", PrefixRAMURI)

                xmlInvoice_X_CreditorReferenceID.InnerText = Trim(ZUGFeRDData.TradeSettlement.CreditorReferenceID)
                xmlInvoice_X.AppendChild(xmlInvoice_X_CreditorReferenceID)
            End If

            If Trim(ZUGFeRDData.TradeSettlement.PaymentReference) <> "" Then
                xmlInvoice_X_PaymentReference = xmlDoc.CreateElement(PrefixRAM, "PaymentReference", PrefixRAMURI)

                xmlInvoice_X_PaymentReference.InnerText = Trim(ZUGFeRDData.TradeSettlement.PaymentReference)
                xmlInvoice_X.AppendChild(xmlInvoice_X_PaymentReference)
            End If

            ' This repeats the test of the enclosing block, so once inside that block the currency
            ' element is always written.
            If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) <> "" Then
                xmlInvoice_X_InvoiceCurrencyCode = xmlDoc.CreateElement(PrefixRAM, "InvoiceCurrencyCode", PrefixRAMURI)

                xmlInvoice_X_InvoiceCurrencyCode.InnerText = Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode)
                xmlInvoice_X.AppendChild(xmlInvoice_X_InvoiceCurrencyCode)
            End If


            'Invoicee
            If ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Name Is Nothing Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Name = ""
            ' Name and ID are set to "" in ZUGFeRDData itself when they are Nothing, so the test
            ' below and the InvoiceeTradeParty builder both receive strings. The party is added
            ' when any of Name, GlobalID.Value or ID is non-empty; each x = "" = False reads as (x
            ' = "") = False, which is x <> "". GlobalID.Value is not replaced, but VB string
            ' equality treats Nothing as "", so a Nothing value counts as empty. Example: Name ""
            ' and ID "C1" add the party.
            If ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.ID Is Nothing Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.ID = ""
            If ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Name = "" = False Or ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.GlobalID.Value = "" = False Or ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.ID = "" = False Then
                xmlInvoice_X.AppendChild(InvoiceeTradeParty(xmlDoc))
            End If
            '/Invoicee


            'Payee
            If ZUGFeRDData.TradeSettlement.PayeeTradeParty.Name Is Nothing Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.Name = ""
            ' The payee follows the invoicee rule. The element built by PayeeTradeParty comes
            ' after the invoicee and is added only when Name, GlobalID.Value or ID is non-empty,
            ' so a settlement with neither party filled gets neither element.
            If ZUGFeRDData.TradeSettlement.PayeeTradeParty.ID Is Nothing Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.ID = ""
            If ZUGFeRDData.TradeSettlement.PayeeTradeParty.Name = "" = False Or ZUGFeRDData.TradeSettlement.PayeeTradeParty.GlobalID.Value = "" = False Or ZUGFeRDData.TradeSettlement.PayeeTradeParty.ID = "" = False Then
                xmlInvoice_X.AppendChild(PayeeTradeParty(xmlDoc))

            End If
            'Payee

            Err.Clear()
            ' Payment means are read only when the array exists. Err is cleared first, so a failed
            ' Length read sets Err.Number, which forces the count to 0 and skips every entry.
            If ZUGFeRDData.TradeSettlement.PaymentMeans Is Nothing = False Then
                intPaymentMeans = ZUGFeRDData.TradeSettlement.PaymentMeans.Length

                If Err.Number <> 0 Then intPaymentMeans = 0
                ' Each entry yields exactly one SpecifiedTradeSettlementPaymentMeans, appended to
                ' the root in array order, even when none of its children are written.
                If intPaymentMeans > 0 Then
                    intPaymentMeansCount = 0
                    Dim xx_Payment_means0 As iXML.PaymentMeans
                    For Each xx_Payment_means0 In ZUGFeRDData.TradeSettlement.PaymentMeans

                        ' The account side is chosen in four cases, checked in order. If the
                        ' debtor has an IBANID or ProprietaryID and the creditor has neither, the
                        ' debtor is used. If the debtor has neither, the creditor is used. If the
                        ' debtor has one and TypeCode is DirectDebit, the debtor is used.
                        ' Otherwise the creditor is used. Example: debtor IBANID "A", creditor
                        ' IBANID "B" and TypeCode DirectDebit select the debtor; any other
                        ' TypeCode selects the creditor. A Nothing field passed to Trim compares
                        ' as empty, so these tests work before the Nothing replacements below.
                        If (Trim(xx_Payment_means0.DebtorFinancialAccount.IBANID) <> "" Or Trim(xx_Payment_means0.DebtorFinancialAccount.ProprietaryID) <> "") _
                            And (Trim(xx_Payment_means0.CreditorFinancialAccount.IBANID) = "" And Trim(xx_Payment_means0.CreditorFinancialAccount.ProprietaryID) = "") Then
                            UseDebtorAccount = True

                        ElseIf Trim(xx_Payment_means0.DebtorFinancialAccount.IBANID) = "" And Trim(xx_Payment_means0.DebtorFinancialAccount.ProprietaryID) = "" Then
                            UseDebtorAccount = False

                        ElseIf (Trim(xx_Payment_means0.DebtorFinancialAccount.IBANID) <> "" Or Trim(xx_Payment_means0.DebtorFinancialAccount.ProprietaryID) <> "") _
                            And xx_Payment_means0.TypeCode = iXML.Payment_Means.DirectDebit Then
                            UseDebtorAccount = True

                        Else
                            UseDebtorAccount = False

                        End If

                        ' The card variables are reset so that a card from an earlier entry can
                        ' never be attached to this one. They stay Nothing unless the card test
                        ' below succeeds.
                        xmlApplicableTradeSettlementFinancialCard = Nothing
                        xmlApplicableTradeSettlementFinancialCardID = Nothing
                        xmlApplicableTradeSettlementFinancialCard_CardholderName = Nothing

                        ' All candidate children are created fresh for every entry. AppendChild
                        ' moves a node that already has a parent, so reusing nodes would pull them
                        ' out of the previous payment means. Elements whose text stays blank are
                        ' never appended.
                        xmlPayment_DirectDebitID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                        xmlPayment = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradeSettlementPaymentMeans", PrefixRAMURI)
                        xmlPayment_TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                        xmlPayment_IBANID = xmlDoc.CreateElement(PrefixRAM, "IBANID", PrefixRAMURI)
                        xmlPayment_ProprietaryID = xmlDoc.CreateElement(PrefixRAM, "ProprietaryID", PrefixRAMURI)
                        xmlPayment_BICID = xmlDoc.CreateElement(PrefixRAM, "BICID", PrefixRAMURI)
                        xmlPayment_GermanBankleitzahlID = xmlDoc.CreateElement(PrefixRAM, "GermanBankleitzahlID", PrefixRAMURI)
                        xmlPayment_Name = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                        xmlPayment_AccountName = xmlDoc.CreateElement(PrefixRAM, "AccountName", PrefixRAMURI)

                        'ApplicableTradeSettlementFinancialCard
                        If xx_Payment_means0.SettlementFinancialCard.CardholderName Is Nothing = False And xx_Payment_means0.SettlementFinancialCard.ID Is Nothing = False Then
                            ' CardholderName and ID must both be non-blank. The outer test checks
                            ' them for Nothing first, because the Trim method, unlike the Trim
                            ' function, fails on Nothing. Both values are written untrimmed, ID
                            ' first. The finished card is attached later, after the type code,
                            ' information lines and debit ID but before the account elements.
                            If xx_Payment_means0.SettlementFinancialCard.CardholderName.Trim <> "" And xx_Payment_means0.SettlementFinancialCard.ID.Trim <> "" Then

                                xmlApplicableTradeSettlementFinancialCard = xmlDoc.CreateElement(PrefixRAM, "ApplicableTradeSettlementFinancialCard", PrefixRAMURI)
                                xmlApplicableTradeSettlementFinancialCardID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                                xmlApplicableTradeSettlementFinancialCard_CardholderName = xmlDoc.CreateElement(PrefixRAM, "CardholderName", PrefixRAMURI)
                                xmlApplicableTradeSettlementFinancialCardID.InnerText = xx_Payment_means0.SettlementFinancialCard.ID
                                xmlApplicableTradeSettlementFinancialCard_CardholderName.InnerText = xx_Payment_means0.SettlementFinancialCard.CardholderName

                                xmlApplicableTradeSettlementFinancialCard.AppendChild(xmlApplicableTradeSettlementFinancialCardID)
                                xmlApplicableTradeSettlementFinancialCard.AppendChild(xmlApplicableTradeSettlementFinancialCard_CardholderName)

                            End If
                        End If
                        'ApplicableTradeSettlementFinancialCard
                        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter <> iXML.ZUGFeRDProfile.basic And xx_Payment_means0.TypeCode >= iXML.Payment_Means.OTHER Then
                            If Trim(xx_Payment_means0.TypeCode) <> "" Then
                                xmlPayment_TypeCode.InnerText = Trim(xx_Payment_means0.TypeCode)
                                xmlPayment.AppendChild(xmlPayment_TypeCode)
                            End If

                            ' A Nothing Information array jumps straight to the account part,
                            ' which skips the Length read that would otherwise raise an error.
                            If xx_Payment_means0.Information Is Nothing Then GoTo ErgPayment_Free_Text

                            ' Err is cleared so that the Err.Number test below reflects only the
                            ' Length read. If that read failed, no Information lines are written.
                            Err.Clear()

                            If xx_Payment_means0.Information.Length > 0 Then


                                If Err.Number = 0 Then

                                    ' Each non-empty note becomes its own Information element in
                                    ' array order. Empty strings are dropped, while a string of
                                    ' spaces is kept untrimmed. Example: "Pay now", "", "Ref 4"
                                    ' give two Information elements.
                                    For Each strNote In xx_Payment_means0.Information
                                        If strNote <> "" Then

                                            xmlNotes = xmlDoc.CreateElement(PrefixRAM, "Information", PrefixRAMURI)
                                            xmlNotes.InnerText = strNote
                                            xmlPayment.AppendChild(xmlNotes)

                                        End If
                                    Next

                                End If
                            End If
                        End If
ErgPayment_Free_Text:
                        ' From here on the Nothing-to-"" replacements matter, because the String
                        ' method Trim used below fails on Nothing. The empty strings are written
                        ' back into the entry.
                        If xx_Payment_means0.DebtorFinancialAccount.IBANID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.IBANID = ""
                        If xx_Payment_means0.DebtorFinancialAccount.ProprietaryID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.ProprietaryID = ""

                        If xx_Payment_means0.DirectDebitAgencyID Is Nothing Then xx_Payment_means0.DirectDebitAgencyID = ""
                        If xx_Payment_means0.DirectDebitID Is Nothing Then xx_Payment_means0.DirectDebitID = ""

                        'Lastschrift
                        If Trim(xx_Payment_means0.DirectDebitID) <> "" And xx_Payment_means0.DirectDebitAgencyID.Trim <> "" Then
                            xmlPayment_DirectDebitID.InnerText = xx_Payment_means0.DirectDebitID
                            If xx_Payment_means0.DirectDebitAgencyID.Trim <> "" Then
                                xmlPayment_DirectDebitID.SetAttribute("schemeAgencyID", Trim(xx_Payment_means0.DirectDebitAgencyID))
                            End If
                            xmlPayment.AppendChild(xmlPayment_DirectDebitID)
                        End If
                        '/Lastschrift

                        If xx_Payment_means0.DebtorFinancialAccount.IBANID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.IBANID = ""
                        If xx_Payment_means0.DebtorFinancialAccount.ProprietaryID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.ProprietaryID = ""
                        If xx_Payment_means0.CreditorFinancialAccount.IBANID Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.IBANID = ""
                        If xx_Payment_means0.CreditorFinancialAccount.ProprietaryID Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.ProprietaryID = ""

                        ' Account and institution elements are considered only when at least one
                        ' of the four identifiers is non-blank: debtor or creditor IBANID or
                        ' ProprietaryID. The chosen side can still be blank. Example: debtor
                        ' IBANID empty and creditor IBANID set leave UseDebtorAccount False, so
                        ' the creditor values are used.
                        If Trim(xx_Payment_means0.DebtorFinancialAccount.IBANID) <> "" Or Trim(xx_Payment_means0.DebtorFinancialAccount.ProprietaryID) <> "" Or
                            Trim(xx_Payment_means0.CreditorFinancialAccount.IBANID) <> "" Or Trim(xx_Payment_means0.CreditorFinancialAccount.ProprietaryID) <> "" Then

                            ' Debtor side: the payer's account and institution wrappers are used,
                            ' filled from DebtorFinancialAccount. Each source field becomes ""
                            ' when Nothing before it is copied, so every prepared element receives
                            ' some text, possibly empty.
                            If UseDebtorAccount = True Then

                                xmlPayment_HouseBank = xmlDoc.CreateElement(PrefixRAM, "PayerPartyDebtorFinancialAccount", PrefixRAMURI)
                                xmlPayment_HouseBank_Bank = xmlDoc.CreateElement(PrefixRAM, "PayerSpecifiedDebtorFinancialInstitution", PrefixRAMURI)

                                If xx_Payment_means0.DebtorFinancialAccount.IBANID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.IBANID = ""

                                xmlPayment_IBANID.InnerText = xx_Payment_means0.DebtorFinancialAccount.IBANID
                                If xx_Payment_means0.DebtorFinancialAccount.ProprietaryID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.ProprietaryID = ""
                                xmlPayment_ProprietaryID.InnerText = xx_Payment_means0.DebtorFinancialAccount.ProprietaryID

                                If xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.BICID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.BICID = ""
                                xmlPayment_BICID.InnerText = xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.BICID

                                If xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = ""
                                xmlPayment_GermanBankleitzahlID.InnerText = xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID

                                If xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.Name Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.Name = ""
                                xmlPayment_Name.InnerText = xx_Payment_means0.DebtorFinancialAccount.FinancialInstitution.Name

                                If xx_Payment_means0.DebtorFinancialAccount.AccountName Is Nothing Then xx_Payment_means0.DebtorFinancialAccount.AccountName = ""
                                xmlPayment_AccountName.InnerText = xx_Payment_means0.DebtorFinancialAccount.AccountName


                            Else
                                ' Creditor side: the same six values come from
                                ' CreditorFinancialAccount and go into the payee's account and
                                ' institution wrappers. The element layout is the same as in the
                                ' debtor branch.
                                xmlPayment_HouseBank = xmlDoc.CreateElement(PrefixRAM, "PayeePartyCreditorFinancialAccount", PrefixRAMURI)
                                xmlPayment_HouseBank_Bank = xmlDoc.CreateElement(PrefixRAM, "PayeeSpecifiedCreditorFinancialInstitution", PrefixRAMURI)

                                If xx_Payment_means0.CreditorFinancialAccount.IBANID Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.IBANID = ""
                                xmlPayment_IBANID.InnerText = xx_Payment_means0.CreditorFinancialAccount.IBANID
                                If xx_Payment_means0.CreditorFinancialAccount.ProprietaryID Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.ProprietaryID = ""
                                xmlPayment_ProprietaryID.InnerText = xx_Payment_means0.CreditorFinancialAccount.ProprietaryID

                                If xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.BICID Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.BICID = ""
                                xmlPayment_BICID.InnerText = xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.BICID

                                If xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = ""
                                xmlPayment_GermanBankleitzahlID.InnerText = xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID

                                If xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.Name Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.Name = ""
                                xmlPayment_Name.InnerText = xx_Payment_means0.CreditorFinancialAccount.FinancialInstitution.Name

                                If xx_Payment_means0.CreditorFinancialAccount.AccountName Is Nothing Then xx_Payment_means0.CreditorFinancialAccount.AccountName = ""
                                xmlPayment_AccountName.InnerText = xx_Payment_means0.CreditorFinancialAccount.AccountName

                            End If

                            ' bolFINANZIARIO marks that the account wrapper received a child, and
                            ' bolHOUSE that the institution wrapper received one. Each wrapper is
                            ' appended only when its flag is set, so no empty account or
                            ' institution element is written.
                            Dim bolFINANZIARIO As Boolean = False
                            Dim bolHOUSE As Boolean = False

                            ' Account children are appended in the order IBANID, AccountName,
                            ' ProprietaryID. Each is added only when its trimmed text is
                            ' non-blank, but the text written is the untrimmed value.
                            If Trim(xmlPayment_IBANID.InnerText) <> "" Then

                                xmlPayment_HouseBank.AppendChild(xmlPayment_IBANID)
                                bolFINANZIARIO = True
                            End If

                            If Trim(xmlPayment_AccountName.InnerText) <> "" Then

                                xmlPayment_HouseBank.AppendChild(xmlPayment_AccountName)
                                bolFINANZIARIO = True
                            End If

                            If Trim(xmlPayment_ProprietaryID.InnerText) <> "" Then

                                xmlPayment_HouseBank.AppendChild(xmlPayment_ProprietaryID)
                                bolFINANZIARIO = True
                            End If

                            'Temporär kein Muss: von Fall zu Fall prüfen
                            If Trim(xmlPayment_BICID.InnerText) <> "" Then
                                xmlPayment_HouseBank_Bank.AppendChild(xmlPayment_BICID)
                                bolHOUSE = True
                            End If
                            ' Institution children follow in the order BICID,
                            ' GermanBankleitzahlID, Name, under the same non-blank rule.
                            If Trim(xmlPayment_GermanBankleitzahlID.InnerText) <> "" Then
                                xmlPayment_HouseBank_Bank.AppendChild(xmlPayment_GermanBankleitzahlID)
                                bolHOUSE = True
                            End If

                            If Trim(xmlPayment_Name.InnerText) <> "" Then
                                xmlPayment_HouseBank_Bank.AppendChild(xmlPayment_Name)
                                bolHOUSE = True
                            End If

                            ' The card is attached before the account and institution wrappers.
                            ' Within one payment means the order is therefore TypeCode,
                            ' Information lines, ID, card, account, institution.
                            If xmlApplicableTradeSettlementFinancialCard Is Nothing = False Then
                                xmlPayment.AppendChild(xmlApplicableTradeSettlementFinancialCard)
                            End If

                            ' Example: the creditor is chosen with IBANID "X" and Name "Y" and
                            ' everything else empty. The result is
                            ' PayeePartyCreditorFinancialAccount holding IBANID, followed by
                            ' PayeeSpecifiedCreditorFinancialInstitution holding Name.
                            If bolFINANZIARIO = True Then xmlPayment.AppendChild(xmlPayment_HouseBank)
                            If bolHOUSE = True Then xmlPayment.AppendChild(xmlPayment_HouseBank_Bank)

                        Else
                            ' When neither side has an identifier, only the card can be attached.
                            ' The account and institution elements are left out even if a BIC or a
                            ' bank name is filled.
                            If xmlApplicableTradeSettlementFinancialCard Is Nothing = False Then
                                xmlPayment.AppendChild(xmlApplicableTradeSettlementFinancialCard)
                            End If

                        End If
                        ' The payment-means element is attached after its children are complete.
                        ' If nothing qualified, for example under the basic profile with no
                        ' accounts, card or debit ID, it is still appended, empty.
                        xmlInvoice_X.AppendChild(xmlPayment)

                        intPaymentMeansCount = intPaymentMeansCount + 1

                    Next

                End If
            End If
        End If

        'TradeTax
        If ZUGFeRDData.TradeSettlement.TradeTAX Is Nothing = False Then

            ' The tax block and everything after it run whether or not the root was created; with
            ' a blank currency code, each append onto the root fails and is skipped under Resume
            ' Next. Err is cleared so the Err.Number test inside can detect a failed Length read.
            Err.Clear()

            If ZUGFeRDData.TradeSettlement.TradeTAX.Length > 0 Then


                If Err.Number = 0 Then
                    Dim tmpTradeTAX0 As iXML.TradeTax
                    ' Each TradeTAX entry gives one ApplicableTradeTax, in array order, appended
                    ' even when none of its fields are filled. Child order: CalculatedAmount,
                    ' TypeCode, ExemptionReason, LineTotalBasisAmount, AllowanceChargeBasisAmount,
                    ' BasisAmount. Outside the basic profile, CategoryCode and ExemptionReasonCode
                    ' follow. Then come TaxPointDate, DueDateTypeCode and one rate element.
                    For Each tmpTradeTAX0 In ZUGFeRDData.TradeSettlement.TradeTAX
                        ' The per-entry element variables are reset so that nothing built for the
                        ' previous tax entry can be appended to this one.
                        xmlApplicableTradeTax_CalculatedAmount = Nothing
                        xmlApplicableTradeTax_TypeCode = Nothing
                        xmlApplicableTradeTax_ExemptionReason = Nothing
                        xmlApplicableTradeTax_ExemptionReasonCode = Nothing
                        xmlApplicableTradeTax_BasisAmount = Nothing
                        xmlApplicableTradeTax_LineTotalBasisAmount = Nothing
                        xmlApplicableTradeTax_AllowanceChargeBasisAmount = Nothing
                        xmlApplicableTradeTax_CategoryCode = Nothing
                        xmlApplicableTradeTax_ApplicablePercent = Nothing
                        xmlApplicableTradeTax_RateApplicablePercent = Nothing
                        xmlApplicableTradeTax_TaxPointDateDT = Nothing
                        xmlApplicableTradeTax_DueDateTypeCode = Nothing
                        xmlApplicableTradeTax = xmlDoc.CreateElement(PrefixRAM, "ApplicableTradeTax", PrefixRAMURI)

                        ' Nothing strings in the entry are replaced by "" before the String
                        ' methods and comparisons below use them.
                        If tmpTradeTAX0.ExemptionReason Is Nothing Then tmpTradeTAX0.ExemptionReason = ""

                        If tmpTradeTAX0.CalculatedAmount.CurrencyID Is Nothing Then tmpTradeTAX0.CalculatedAmount.CurrencyID = ""
                        ' A currency of "0.00" is treated as no currency and cleared, so the
                        ' invoice-currency fallback below takes over.
                        If Trim(tmpTradeTAX0.CalculatedAmount.CurrencyID) = "0.00" Then tmpTradeTAX0.CalculatedAmount.CurrencyID = ""
                        If tmpTradeTAX0.CalculatedAmount.Amount Is Nothing Then tmpTradeTAX0.CalculatedAmount.Amount = ""
                        ' Amount handling, repeated for each amount below. The text goes through
                        ' NormalizeAmount, then every comma becomes a point, so a value such as
                        ' 19,00 reads 19.00. When the standard switch is ZUGFeRD, a blank
                        ' CurrencyID falls back to InvoiceCurrencyCode and goes into the
                        ' currencyID attribute. For every other standard no currencyID attribute
                        ' is written.
                        If Trim(tmpTradeTAX0.CalculatedAmount.Amount) <> "" Then
                            NormalizeAmount(tmpTradeTAX0.CalculatedAmount.Amount, 4, True)
                            tmpTradeTAX0.CalculatedAmount.Amount = tmpTradeTAX0.CalculatedAmount.Amount.Replace(",", ".")
                            xmlApplicableTradeTax_CalculatedAmount = xmlDoc.CreateElement(PrefixRAM, "CalculatedAmount", PrefixRAMURI)
                            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                If Trim(tmpTradeTAX0.CalculatedAmount.CurrencyID) = "" Then tmpTradeTAX0.CalculatedAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                                If Trim(tmpTradeTAX0.CalculatedAmount.CurrencyID) = "" Then
                                Else
                                    If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then xmlApplicableTradeTax_CalculatedAmount.SetAttribute("currencyID", Trim(tmpTradeTAX0.CalculatedAmount.CurrencyID))

                                End If

                            End If

                            xmlApplicableTradeTax_CalculatedAmount.InnerText = Trim(tmpTradeTAX0.CalculatedAmount.Amount).Replace(",", ".")
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_CalculatedAmount)
                        End If

                        ' TypeCode is written trimmed and only when non-blank.
                        If tmpTradeTAX0.TypeCode Is Nothing Then tmpTradeTAX0.TypeCode = ""
                        If Trim(tmpTradeTAX0.TypeCode) <> "" Then
                            xmlApplicableTradeTax_TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                            xmlApplicableTradeTax_TypeCode.InnerText = Trim(tmpTradeTAX0.TypeCode)
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_TypeCode)

                        End If

                        ' ExemptionReason is tested untrimmed but written trimmed, so a value made
                        ' only of spaces produces an empty ExemptionReason element.
                        If tmpTradeTAX0.ExemptionReason Is Nothing Then tmpTradeTAX0.ExemptionReason = ""
                        If tmpTradeTAX0.ExemptionReason <> "" Then
                            xmlApplicableTradeTax_ExemptionReason = xmlDoc.CreateElement(PrefixRAM, "ExemptionReason", PrefixRAMURI)
                            xmlApplicableTradeTax_ExemptionReason.InnerText = Trim(tmpTradeTAX0.ExemptionReason)
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_ExemptionReason)
                        End If

                        ' LineTotalBasisAmount follows the CalculatedAmount pattern:
                        ' NormalizeAmount with the same arguments, commas to points, and the
                        ' currency fallback and attribute only for the ZUGFeRD standard.
                        If tmpTradeTAX0.LineTotalBasisAmount.Amount Is Nothing Then tmpTradeTAX0.LineTotalBasisAmount.Amount = ""

                        If Trim(tmpTradeTAX0.LineTotalBasisAmount.Amount) <> "" Then
                            NormalizeAmount(tmpTradeTAX0.LineTotalBasisAmount.Amount, 4, True)

                            tmpTradeTAX0.LineTotalBasisAmount.Amount = tmpTradeTAX0.LineTotalBasisAmount.Amount.Replace(",", ".")
                            xmlApplicableTradeTax_LineTotalBasisAmount = xmlDoc.CreateElement(PrefixRAM, "LineTotalBasisAmount", PrefixRAMURI)
                            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                If Trim(tmpTradeTAX0.LineTotalBasisAmount.CurrencyID) = "" Then tmpTradeTAX0.LineTotalBasisAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                                If Trim(tmpTradeTAX0.LineTotalBasisAmount.CurrencyID) = "" Then
                                Else
                                    If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then xmlApplicableTradeTax_LineTotalBasisAmount.SetAttribute("currencyID", Trim(tmpTradeTAX0.LineTotalBasisAmount.CurrencyID))
                                End If
                            End If
                            xmlApplicableTradeTax_LineTotalBasisAmount.InnerText = Trim(tmpTradeTAX0.LineTotalBasisAmount.Amount).Replace(",", ".")
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_LineTotalBasisAmount)
                        End If

                        If tmpTradeTAX0.AllowanceChargeBasisAmount.Amount Is Nothing Then tmpTradeTAX0.AllowanceChargeBasisAmount.Amount = ""
                        If Trim(tmpTradeTAX0.AllowanceChargeBasisAmount.Amount) <> "" Then
                            NormalizeAmount(tmpTradeTAX0.AllowanceChargeBasisAmount.Amount, 4, True)

                            tmpTradeTAX0.AllowanceChargeBasisAmount.Amount = tmpTradeTAX0.AllowanceChargeBasisAmount.Amount.Replace(",", ".")
                            xmlApplicableTradeTax_AllowanceChargeBasisAmount = xmlDoc.CreateElement(PrefixRAM, "AllowanceChargeBasisAmount", PrefixRAMURI)
                            ' For AllowanceChargeBasisAmount, the invoice currency is copied into
                            ' the entry whatever the standard, but the attribute is still set only
                            ' for ZUGFeRD. The output therefore matches the other amounts.
                            If Trim(tmpTradeTAX0.AllowanceChargeBasisAmount.CurrencyID) = "" Then tmpTradeTAX0.AllowanceChargeBasisAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                            If Trim(tmpTradeTAX0.AllowanceChargeBasisAmount.CurrencyID) <> "" Then
                                If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then xmlApplicableTradeTax_AllowanceChargeBasisAmount.SetAttribute("currencyID", Trim(tmpTradeTAX0.AllowanceChargeBasisAmount.CurrencyID))

                            End If

                            xmlApplicableTradeTax_AllowanceChargeBasisAmount.InnerText = Trim(tmpTradeTAX0.AllowanceChargeBasisAmount.Amount).Replace(",", ".")

                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_AllowanceChargeBasisAmount)


                        End If

                        ' BasisAmount is the last amount in the tax element. Its CurrencyID is
                        ' made non-Nothing first and is then handled like
                        ' AllowanceChargeBasisAmount.
                        If tmpTradeTAX0.BasisAmount.Amount Is Nothing Then tmpTradeTAX0.BasisAmount.Amount = ""
                        If Trim(tmpTradeTAX0.BasisAmount.Amount) <> "" Then
                            NormalizeAmount(tmpTradeTAX0.BasisAmount.Amount, 4, True)
                            tmpTradeTAX0.BasisAmount.Amount = tmpTradeTAX0.BasisAmount.Amount.Replace(",", ".")
                            xmlApplicableTradeTax_BasisAmount = xmlDoc.CreateElement(PrefixRAM, "BasisAmount", PrefixRAMURI)
                            If tmpTradeTAX0.BasisAmount.CurrencyID Is Nothing Then tmpTradeTAX0.BasisAmount.CurrencyID = ""
                            If Trim(tmpTradeTAX0.BasisAmount.CurrencyID) = "" Then tmpTradeTAX0.BasisAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                            If Trim(tmpTradeTAX0.BasisAmount.CurrencyID) <> "" Then
                                If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then xmlApplicableTradeTax_BasisAmount.SetAttribute("currencyID", Trim(tmpTradeTAX0.BasisAmount.CurrencyID))
                            End If
                            xmlApplicableTradeTax_BasisAmount.InnerText = Trim(tmpTradeTAX0.BasisAmount.Amount).Replace(",", ".")
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_BasisAmount)

                        End If

                        ' CategoryCode and ExemptionReasonCode are left out entirely for the basic
                        ' profile. ExemptionReasonCode, like ExemptionReason, is tested untrimmed
                        ' and written trimmed. It comes after CategoryCode, even though
                        ' ExemptionReason was written much earlier in the element.
                        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter <> iXML.ZUGFeRDProfile.basic Then
                            If tmpTradeTAX0.CategoryCode Is Nothing Then tmpTradeTAX0.CategoryCode = ""
                            If Trim(tmpTradeTAX0.CategoryCode) <> "" Then
                                xmlApplicableTradeTax_CategoryCode = xmlDoc.CreateElement(PrefixRAM, "CategoryCode", PrefixRAMURI)
                                xmlApplicableTradeTax_CategoryCode.InnerText = Trim(tmpTradeTAX0.CategoryCode)
                                xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_CategoryCode)
                            End If
                            If tmpTradeTAX0.ExemptionReasonCode Is Nothing Then tmpTradeTAX0.ExemptionReasonCode = ""
                            If tmpTradeTAX0.ExemptionReasonCode <> "" Then
                                xmlApplicableTradeTax_ExemptionReasonCode = xmlDoc.CreateElement(PrefixRAM, "ExemptionReasonCode", PrefixRAMURI)
                                xmlApplicableTradeTax_ExemptionReasonCode.InnerText = Trim(tmpTradeTAX0.ExemptionReasonCode)
                                xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_ExemptionReasonCode)

                            End If

                        End If

                        ' A Nothing TaxPointDate becomes "", so a tax entry without a date gets no
                        ' TaxPointDate element.
                        If tmpTradeTAX0.TaxPointDate Is Nothing Then tmpTradeTAX0.TaxPointDate = ""

                        If Trim(tmpTradeTAX0.TaxPointDate) <> "" Then

                            ' The tax point date is the only date written as a udt DateString; the
                            ' billing, due and discount dates use udt DateTimeString. The format
                            ' attribute is set only when a format was given or could be derived,
                            ' and the date text is trimmed.
                            xmlApplicableTradeTax_TaxPointDate = xmlDoc.CreateElement(PrefixRAM, "TaxPointDate", PrefixRAMURI)
                            xmlApplicableTradeTax_TaxPointDateDT = xmlDoc.CreateElement(PrefixUDT, "DateString", PrefixUDTURI)

                            ' When no TaxPointDateFormat is given, it is derived from the tax point
                            ' date itself by calling DateFormat with "102" as the second argument.
                            If Trim(tmpTradeTAX0.TaxPointDateFormat) = "" Then tmpTradeTAX0.TaxPointDateFormat = DateFormat(tmpTradeTAX0.TaxPointDate, "102")
                            If Trim(tmpTradeTAX0.TaxPointDateFormat) <> "" Then xmlApplicableTradeTax_TaxPointDateDT.SetAttribute("format", Trim(tmpTradeTAX0.TaxPointDateFormat))
                            xmlApplicableTradeTax_TaxPointDateDT.InnerText = Trim(tmpTradeTAX0.TaxPointDate)
                            xmlApplicableTradeTax_TaxPointDate.AppendChild(xmlApplicableTradeTax_TaxPointDateDT)
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_TaxPointDate)

                        End If
                        ' DueDateTypeCode is written trimmed, after the tax point date, when
                        ' non-blank.
                        If tmpTradeTAX0.DueDateTypeCode Is Nothing Then tmpTradeTAX0.DueDateTypeCode = ""
                        If Trim(tmpTradeTAX0.DueDateTypeCode) <> "" Then
                            xmlApplicableTradeTax_DueDateTypeCode = xmlDoc.CreateElement(PrefixRAM, "DueDateTypeCode", PrefixRAMURI)
                            xmlApplicableTradeTax_DueDateTypeCode.InnerText = Trim(tmpTradeTAX0.DueDateTypeCode)
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_DueDateTypeCode)

                        End If

                        ' Only the rate field that matches the standard switch is read, and the
                        ' other one is ignored. Example: with a non-ZUGFeRD standard,
                        ' ApplicablePercent "19" and an empty RateApplicablePercent, no rate
                        ' element is written.
                        If tmpTradeTAX0.ApplicablePercent Is Nothing Then tmpTradeTAX0.ApplicablePercent = ""
                        If tmpTradeTAX0.RateApplicablePercent Is Nothing Then tmpTradeTAX0.RateApplicablePercent = ""

                        ' The rate is one value under both names: ZUGFeRD 1.0 writes it as ApplicablePercent, the later versions as RateApplicablePercent.
                        If Trim(tmpTradeTAX0.RateApplicablePercent) <> "" AndAlso ZUGfeRDStandard <> iXML.ZUGFeRDVersion.ZUGFeRD Then
                            ' Rates are normalized with 2 and False instead of the 4 and True used
                            ' for tax amounts. Unlike the amounts, no comma replacement follows
                            ' here.
                            NormalizeAmount(tmpTradeTAX0.RateApplicablePercent, 2, False)
                            xmlApplicableTradeTax_RateApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "RateApplicablePercent", PrefixRAMURI)
                            xmlApplicableTradeTax_RateApplicablePercent.InnerText = Trim(tmpTradeTAX0.RateApplicablePercent)
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_RateApplicablePercent)
                        End If

                        If Trim(tmpTradeTAX0.ApplicablePercent) <> "" AndAlso ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                            NormalizeAmount(tmpTradeTAX0.ApplicablePercent, 2, False)
                            xmlApplicableTradeTax_ApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "ApplicablePercent", PrefixRAMURI)
                            xmlApplicableTradeTax_ApplicablePercent.InnerText = Trim(tmpTradeTAX0.ApplicablePercent)
                            xmlApplicableTradeTax.AppendChild(xmlApplicableTradeTax_ApplicablePercent)
                        End If

                        ' The finished tax element goes onto the root, and Err is cleared so that
                        ' an error in one entry cannot make a later Err.Number test misfire.
                        xmlInvoice_X.AppendChild(xmlApplicableTradeTax)
                        Err.Clear()
                    Next
                End If

            End If
        End If

        ' Clearing Err here keeps an error from the tax block from reaching the Err.Number checks
        ' of the later sections.
        Err.Clear()


        'BillingSpecifiedPeriod
        If ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date Is Nothing = False And ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date Is Nothing = False Then
            If ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date <> "" And ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date <> "" Then
                Dim xmlBillingSpecifiedPeriod As System.Xml.XmlElement
                Dim xmlBillingSpecifiedPeriodStartDT As System.Xml.XmlElement
                Dim xmlBillingSpecifiedPeriodEndDT As System.Xml.XmlElement
                Dim xmlBillingSpecifiedPeriodStart As System.Xml.XmlElement
                Dim xmlBillingSpecifiedPeriodEnd As System.Xml.XmlElement
                ' Both dates use udt DateTimeString inside StartDateTime and EndDateTime, and the
                ' start is appended before the end.
                xmlBillingSpecifiedPeriod = xmlDoc.CreateElement(PrefixRAM, "BillingSpecifiedPeriod", PrefixRAMURI)
                xmlBillingSpecifiedPeriodStartDT = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)
                xmlBillingSpecifiedPeriodEndDT = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)

                xmlBillingSpecifiedPeriodStart = xmlDoc.CreateElement(PrefixRAM, "StartDateTime", PrefixRAMURI)
                xmlBillingSpecifiedPeriodEnd = xmlDoc.CreateElement(PrefixRAM, "EndDateTime", PrefixRAMURI)
                xmlBillingSpecifiedPeriodStartDT.SetAttribute("format", Trim(ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_DateFormat))
                xmlBillingSpecifiedPeriodStartDT.InnerText = Trim(ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date)
                xmlBillingSpecifiedPeriodStart.AppendChild(xmlBillingSpecifiedPeriodStartDT)
                xmlBillingSpecifiedPeriod.AppendChild(xmlBillingSpecifiedPeriodStart)
                xmlBillingSpecifiedPeriodEndDT.SetAttribute("format", Trim(ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_DateFormat))
                xmlBillingSpecifiedPeriodEndDT.InnerText = Trim(ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date)
                xmlBillingSpecifiedPeriodEnd.AppendChild(xmlBillingSpecifiedPeriodEndDT)
                xmlBillingSpecifiedPeriod.AppendChild(xmlBillingSpecifiedPeriodEnd)
                xmlInvoice_X.AppendChild((xmlBillingSpecifiedPeriod))

            End If
        End If


        'TradeAllowanceCharge
        Err.Clear()


        ' Allowances and charges are skipped for the basic profile and when the array is Nothing.
        ' If reading Length fails, the Err.Number test inside stops the loop from running.
        If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge Is Nothing = False Then
            If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length > 0 And ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter <> iXML.ZUGFeRDProfile.basic Then
                If Err.Number = 0 Then
                    Dim tmpTradeAllowanceCharge As iXML.TradeAllowanceCharge
                    ' Each entry gives one SpecifiedTradeAllowanceCharge, with children in the
                    ' order ChargeIndicator, SequenceNumeric, BasisQuantity, CalculationPercent,
                    ' BasisAmount, ActualAmount, ReasonCode, Reason, then its CategoryTradeTax
                    ' elements.
                    For Each tmpTradeAllowanceCharge In ZUGFeRDData.TradeSettlement.TradeAllowanceCharge

                        xmlTradeAllowanceCharge = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradeAllowanceCharge", PrefixRAMURI)
                        xmlTradeAllowanceCharge_ChargeIndicator = xmlDoc.CreateElement(PrefixRAM, "ChargeIndicator", PrefixRAMURI)
                        Dim xmlTradeAllowanceCharge_ChargeIndicator_part As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixUDT, "Indicator", PrefixUDTURI)
                        ' ChargeIndicator is always written and lower-cased, so a value whose text
                        ' is True or TRUE becomes true. A blank value still produces an empty
                        ' Indicator.
                        xmlTradeAllowanceCharge_ChargeIndicator_part.InnerText = LCase(Trim(tmpTradeAllowanceCharge.ChargeIndicator))
                        xmlTradeAllowanceCharge_ChargeIndicator.AppendChild(xmlTradeAllowanceCharge_ChargeIndicator_part)
                        xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_ChargeIndicator)

                        If Trim(tmpTradeAllowanceCharge.SequenceNumeric) <> "" Then
                            xmlTradeAllowanceCharge_SequenceNumeric = xmlDoc.CreateElement(PrefixRAM, "SequenceNumeric", PrefixRAMURI)
                            xmlTradeAllowanceCharge_SequenceNumeric.InnerText = Trim(tmpTradeAllowanceCharge.SequenceNumeric)
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_SequenceNumeric)
                        End If

                        ' BasisQuantity gets its commas turned into points and an optional
                        ' unitCode. Unlike the amounts, it does not go through NormalizeAmount.
                        If Trim(tmpTradeAllowanceCharge.BasisQuantity.BasisQuantity) <> "" Then
                            xmlTradeAllowanceCharge_BasisQuantity = xmlDoc.CreateElement(PrefixRAM, "BasisQuantity", PrefixRAMURI)
                            If Trim(tmpTradeAllowanceCharge.BasisQuantity.UnitCode) <> "" Then
                                xmlTradeAllowanceCharge_BasisQuantity.SetAttribute("unitCode", Trim(tmpTradeAllowanceCharge.BasisQuantity.UnitCode))
                            End If

                            xmlTradeAllowanceCharge_BasisQuantity.InnerText = Trim(tmpTradeAllowanceCharge.BasisQuantity.BasisQuantity.Replace(",", "."))
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_BasisQuantity)
                        End If

                        ' CalculationPercent is written trimmed, exactly as given, without
                        ' normalization or comma replacement.
                        If Trim(tmpTradeAllowanceCharge.CalculationPercent) <> "" Then
                            xmlTradeAllowanceCharge_CalculationPercent = xmlDoc.CreateElement(PrefixRAM, "CalculationPercent", PrefixRAMURI)
                            xmlTradeAllowanceCharge_CalculationPercent.InnerText = Trim(tmpTradeAllowanceCharge.CalculationPercent)
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_CalculationPercent)
                        End If

                        ' The allowance BasisAmount uses NormalizeAmount with 2 and False. For
                        ' ZUGFeRD it falls back to the invoice currency, like the tax amounts.
                        If Trim(tmpTradeAllowanceCharge.BasisAmount.Amount) <> "" Then

                            NormalizeAmount(tmpTradeAllowanceCharge.BasisAmount.Amount, 2, False)


                            tmpTradeAllowanceCharge.BasisAmount.Amount = tmpTradeAllowanceCharge.BasisAmount.Amount.Replace(",", ".")

                            xmlTradeAllowanceCharge_BasisAmount = xmlDoc.CreateElement(PrefixRAM, "BasisAmount", PrefixRAMURI)
                            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                If Trim(tmpTradeAllowanceCharge.BasisAmount.CurrencyID) = "" Then tmpTradeAllowanceCharge.BasisAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                                If Trim(tmpTradeAllowanceCharge.BasisAmount.CurrencyID) = "" Then
                                Else
                                    xmlTradeAllowanceCharge_BasisAmount.SetAttribute("currencyID", Trim(tmpTradeAllowanceCharge.BasisAmount.CurrencyID))
                                End If
                            End If

                            xmlTradeAllowanceCharge_BasisAmount.InnerText = Trim(tmpTradeAllowanceCharge.BasisAmount.Amount.Replace(",", "."))
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_BasisAmount)

                        End If

                        ' ActualAmount has no invoice-currency fallback. For ZUGFeRD, the
                        ' currencyID attribute appears only when the entry brings its own
                        ' CurrencyID.
                        If Trim(tmpTradeAllowanceCharge.ActualAmount.Amount) <> "" Then

                            NormalizeAmount(tmpTradeAllowanceCharge.ActualAmount.Amount, 2, False)

                            tmpTradeAllowanceCharge.ActualAmount.Amount = tmpTradeAllowanceCharge.ActualAmount.Amount.Replace(",", ".")

                            xmlTradeAllowanceCharge_ActualAmount = xmlDoc.CreateElement(PrefixRAM, "ActualAmount", PrefixRAMURI)
                            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                If Trim(tmpTradeAllowanceCharge.ActualAmount.CurrencyID) <> "" Then
                                    xmlTradeAllowanceCharge_ActualAmount.SetAttribute("currencyID", Trim(tmpTradeAllowanceCharge.ActualAmount.CurrencyID))
                                End If
                            End If
                            xmlTradeAllowanceCharge_ActualAmount.InnerText = Trim(tmpTradeAllowanceCharge.ActualAmount.Amount.Replace(",", "."))
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_ActualAmount)

                        End If
                        ' A ReasonCode of "0" counts as no code: it is cleared and no ReasonCode
                        ' element is written. Any other non-blank code is written trimmed.
                        If tmpTradeAllowanceCharge.ReasonCode Is Nothing Then tmpTradeAllowanceCharge.ReasonCode = ""
                        If tmpTradeAllowanceCharge.ReasonCode.Trim = "0" Then tmpTradeAllowanceCharge.ReasonCode = ""
                        If Trim(tmpTradeAllowanceCharge.ReasonCode) <> "" Then
                            xmlTradeAllowanceCharge_ReasonCode = xmlDoc.CreateElement(PrefixRAM, "ReasonCode", PrefixRAMURI)
                            xmlTradeAllowanceCharge_ReasonCode.InnerText = Trim(tmpTradeAllowanceCharge.ReasonCode)
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_ReasonCode)
                        End If

                        If Trim(tmpTradeAllowanceCharge.Reason) <> "" Then
                            xmlTradeAllowanceCharge_Reason = xmlDoc.CreateElement(PrefixRAM, "Reason", PrefixRAMURI)
                            xmlTradeAllowanceCharge_Reason.InnerText = Trim(tmpTradeAllowanceCharge.Reason)
                            xmlTradeAllowanceCharge.AppendChild(xmlTradeAllowanceCharge_Reason)
                        End If

                        ' Err is cleared so that, if CategoryTradeTax is Nothing and its Length
                        ' read fails, the Err.Number test catches it and no tax is attached. The
                        ' profile test repeats the one on the outer block.
                        Err.Clear()
                        If tmpTradeAllowanceCharge.CategoryTradeTax.Length > 0 And ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter <> iXML.ZUGFeRDProfile.basic Then
                            If Err.Number = 0 Then

                                'CategoryTradeTax0
                                Dim tmpCategoryTradeTax0 As iXML.Trade_Tax
                                For Each tmpCategoryTradeTax0 In tmpTradeAllowanceCharge.CategoryTradeTax
                                    ' A category tax is written only when ApplicablePercent or
                                    ' RateApplicablePercent is non-blank, since (x = "") = False
                                    ' means x is not empty. Each qualifying entry gives one
                                    ' CategoryTradeTax with TypeCode, CategoryCode and at most one
                                    ' rate.
                                    If (Trim(tmpCategoryTradeTax0.ApplicablePercent) = "" = False Or Trim(tmpCategoryTradeTax0.RateApplicablePercent) = "" = False) Then

                                        xmlAllowanceChargeTradeTax = xmlDoc.CreateElement(PrefixRAM, "CategoryTradeTax", PrefixRAMURI)

                                        If Trim(tmpCategoryTradeTax0.TypeCode) <> "" Then
                                            xmlAllowanceChargeTradeTax_TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                                            xmlAllowanceChargeTradeTax_TypeCode.InnerText = Trim(tmpCategoryTradeTax0.TypeCode)
                                            xmlAllowanceChargeTradeTax.AppendChild(xmlAllowanceChargeTradeTax_TypeCode)

                                        End If

                                        If Trim(tmpCategoryTradeTax0.CategoryCode) <> "" Then
                                            xmlAllowanceChargeTradeTax_CategoryCode = xmlDoc.CreateElement(PrefixRAM, "CategoryCode", PrefixRAMURI)
                                            xmlAllowanceChargeTradeTax_CategoryCode.InnerText = Trim(tmpCategoryTradeTax0.CategoryCode)
                                            xmlAllowanceChargeTradeTax.AppendChild(xmlAllowanceChargeTradeTax_CategoryCode)

                                        End If

                                        'according the Italian requirements : O Code is absolutely forbidden
                                        If tmpCategoryTradeTax0.CategoryCode.ToLower <> "o" Then
                                            ' For category O, in either letter case, no rate is
                                            ' written, but TypeCode and CategoryCode still are.
                                            ' Otherwise, as with the header taxes, ZUGFeRD writes
                                            ' ApplicablePercent and every other standard writes
                                            ' RateApplicablePercent. Each rate is normalized with
                                            ' 2 and False, and its commas are turned into points.
                                            If Trim(tmpCategoryTradeTax0.ApplicablePercent) <> "" AndAlso ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                                NormalizeAmount(tmpCategoryTradeTax0.ApplicablePercent, 2, False)
                                                xmlAllowanceChargeTradeTax_ApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "ApplicablePercent", PrefixRAMURI)
                                                xmlAllowanceChargeTradeTax_ApplicablePercent.InnerText = Trim(tmpCategoryTradeTax0.ApplicablePercent.Replace(",", "."))
                                                xmlAllowanceChargeTradeTax.AppendChild(xmlAllowanceChargeTradeTax_ApplicablePercent)
                                            End If

                                            If Trim(tmpCategoryTradeTax0.RateApplicablePercent) <> "" AndAlso ZUGfeRDStandard <> iXML.ZUGFeRDVersion.ZUGFeRD Then
                                                NormalizeAmount(tmpCategoryTradeTax0.RateApplicablePercent, 2, False)
                                                xmlAllowanceChargeTradeTax_RateApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "RateApplicablePercent", PrefixRAMURI)
                                                xmlAllowanceChargeTradeTax_RateApplicablePercent.InnerText = Trim(tmpCategoryTradeTax0.RateApplicablePercent.Replace(",", "."))
                                                xmlAllowanceChargeTradeTax.AppendChild(xmlAllowanceChargeTradeTax_RateApplicablePercent)
                                            End If

                                        End If

                                        xmlTradeAllowanceCharge.AppendChild(xmlAllowanceChargeTradeTax)


                                    End If
                                Next

                            End If
                        End If

                        Err.Clear()
                        ' The allowance element is appended after its taxes. Err is cleared first
                        ' so that a failure in the tax loop does not leak into the next entry.
                        xmlInvoice_X.AppendChild(xmlTradeAllowanceCharge)

                    Next
                End If
            End If
        End If

        'TradeAllowanceCharge

        'LogisticsServiceCharge
        Err.Clear()

        ' The GoTo chain skips every logistics charge when the array is Nothing or empty, when the
        ' profile is basic, or when an error is pending.
        If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge Is Nothing Then GoTo TradeLogistic0
        If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge.Length = 0 Then GoTo TradeLogistic0
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then GoTo TradeLogistic0
        If Err.Number <> 0 Then GoTo TradeLogistic0

        Dim tmpLogisticsServiceCharge As iXML.LogisticsServiceCharge
        ' Each entry yields one SpecifiedLogisticsServiceCharge with Description, then
        ' AppliedAmount, then its AppliedTradeTax elements. It is appended to the root even when
        ' empty.
        For Each tmpLogisticsServiceCharge In ZUGFeRDData.TradeSettlement.LogisticsServiceCharge

            xmlLogisticsServiceCharge_Description = Nothing
            xmlLogisticsServiceCharge_AppliedAmount = Nothing
            xmlLogisticsServiceCharge = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLogisticsServiceCharge", PrefixRAMURI)
            If Trim(tmpLogisticsServiceCharge.Description) <> "" Then
                xmlLogisticsServiceCharge_Description = xmlDoc.CreateElement(PrefixRAM, "Description", PrefixRAMURI)
                xmlLogisticsServiceCharge_Description.InnerText = Trim(tmpLogisticsServiceCharge.Description)
                xmlLogisticsServiceCharge.AppendChild(xmlLogisticsServiceCharge_Description)
            End If
            ' AppliedAmount uses NormalizeAmount with 2 and False, and its commas become points.
            ' For ZUGFeRD, a blank CurrencyID falls back to InvoiceCurrencyCode.
            If Trim(tmpLogisticsServiceCharge.AppliedAmount.Amount) <> "" Then
                NormalizeAmount(tmpLogisticsServiceCharge.AppliedAmount.Amount, 2, False)
                tmpLogisticsServiceCharge.AppliedAmount.Amount = tmpLogisticsServiceCharge.AppliedAmount.Amount.Replace(",", ".")
                xmlLogisticsServiceCharge_AppliedAmount = xmlDoc.CreateElement(PrefixRAM, "AppliedAmount", PrefixRAMURI)
                If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                    If Trim(tmpLogisticsServiceCharge.AppliedAmount.CurrencyID) = "" Then tmpLogisticsServiceCharge.AppliedAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                    If Trim(tmpLogisticsServiceCharge.AppliedAmount.CurrencyID) <> "" Then xmlLogisticsServiceCharge_AppliedAmount.SetAttribute("currencyID", Trim(tmpLogisticsServiceCharge.AppliedAmount.CurrencyID))
                End If
                xmlLogisticsServiceCharge_AppliedAmount.InnerText = Trim(tmpLogisticsServiceCharge.AppliedAmount.Amount.Replace(",", "."))
                xmlLogisticsServiceCharge.AppendChild(xmlLogisticsServiceCharge_AppliedAmount)

            End If

            ' Err is cleared so that the Err.Number test below reflects only the Length read of
            ' AppliedTradeTax. Each of the three jumps skips the taxes but still appends the
            ' charge.
            Err.Clear()


            'AppliedTradeTax

            If tmpLogisticsServiceCharge.AppliedTradeTax Is Nothing Then GoTo ExitTradeTax
            If tmpLogisticsServiceCharge.AppliedTradeTax.Length > 0 = False Then GoTo ExitTradeTax
            If Err.Number <> 0 Then GoTo ExitTradeTax
            ' The first tax entry has its Nothing fields set to "" directly in the array. The loop
            ' below repeats this for each entry as the loop reads it.
            If tmpLogisticsServiceCharge.AppliedTradeTax(0).ApplicablePercent Is Nothing Then tmpLogisticsServiceCharge.AppliedTradeTax(0).ApplicablePercent = ""
            If tmpLogisticsServiceCharge.AppliedTradeTax(0).RateApplicablePercent Is Nothing Then tmpLogisticsServiceCharge.AppliedTradeTax(0).RateApplicablePercent = ""
            If tmpLogisticsServiceCharge.AppliedTradeTax(0).CalculatedAmount Is Nothing Then tmpLogisticsServiceCharge.AppliedTradeTax(0).CalculatedAmount = ""
            If tmpLogisticsServiceCharge.AppliedTradeTax(0).CategoryCode Is Nothing Then tmpLogisticsServiceCharge.AppliedTradeTax(0).CategoryCode = ""
            If tmpLogisticsServiceCharge.AppliedTradeTax(0).Reason Is Nothing Then tmpLogisticsServiceCharge.AppliedTradeTax(0).Reason = ""

            'AppliedTradeTax0
            Dim tmpAppliedTradeTax0 As iXML.Trade_Tax
            For Each tmpAppliedTradeTax0 In tmpLogisticsServiceCharge.AppliedTradeTax
                If tmpAppliedTradeTax0.ApplicablePercent Is Nothing Then tmpAppliedTradeTax0.ApplicablePercent = ""
                If tmpAppliedTradeTax0.RateApplicablePercent Is Nothing Then tmpAppliedTradeTax0.RateApplicablePercent = ""
                If tmpAppliedTradeTax0.CalculatedAmount Is Nothing Then tmpAppliedTradeTax0.CalculatedAmount = ""
                If tmpAppliedTradeTax0.CategoryCode Is Nothing Then tmpAppliedTradeTax0.CategoryCode = ""
                If tmpAppliedTradeTax0.Reason Is Nothing Then tmpAppliedTradeTax0.Reason = ""

                ' A logistics tax is written only when one of the two percent fields is non-blank
                ' and is neither "0" nor "0.00". Example: ApplicablePercent "0.00" with
                ' RateApplicablePercent "" skips the entry, while "7" with "" writes it. The test
                ' compares text, so "0,00" or "0.0" are not treated as zero.
                If (Trim(tmpAppliedTradeTax0.ApplicablePercent) <> "" And Trim(tmpAppliedTradeTax0.ApplicablePercent) <> "0" And Trim(tmpAppliedTradeTax0.ApplicablePercent) <> "0.00") Or (Trim(tmpAppliedTradeTax0.RateApplicablePercent) <> "" And Trim(tmpAppliedTradeTax0.RateApplicablePercent) <> "0" And Trim(tmpAppliedTradeTax0.RateApplicablePercent) <> "0.00") Then
                    xmlAppliedTradeTax_TypeCode = Nothing
                    xmlAppliedTradeTax_CategoryCode = Nothing
                    xmlAppliedTradeTax_ApplicablePercent = Nothing
                    xmlAppliedTradeTax_RateApplicablePercent = Nothing
                    xmlAppliedTradeTax = Nothing
                    xmlAppliedTradeTax = xmlDoc.CreateElement(PrefixRAM, "AppliedTradeTax", PrefixRAMURI)

                    If Trim(tmpAppliedTradeTax0.TypeCode) <> "" Then
                        xmlAppliedTradeTax_TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                        xmlAppliedTradeTax_TypeCode.InnerText = Trim(tmpAppliedTradeTax0.TypeCode)
                        xmlAppliedTradeTax.AppendChild(xmlAppliedTradeTax_TypeCode)

                    End If

                    If Trim(tmpAppliedTradeTax0.CategoryCode) <> "" Then
                        xmlAppliedTradeTax_CategoryCode = xmlDoc.CreateElement(PrefixRAM, "CategoryCode", PrefixRAMURI)
                        xmlAppliedTradeTax_CategoryCode.InnerText = Trim(tmpAppliedTradeTax0.CategoryCode)
                        xmlAppliedTradeTax.AppendChild(xmlAppliedTradeTax_CategoryCode)

                    End If

                    'according the Italian requirements : O Code is absolutely forbidden
                    If tmpAppliedTradeTax0.CategoryCode.ToLower <> "o" Then
                        ' As with allowance taxes, category O gets no rate. Otherwise the standard
                        ' switch picks ApplicablePercent for ZUGFeRD and RateApplicablePercent for
                        ' every other standard, each normalized and with commas turned into
                        ' points.
                        If Trim(tmpAppliedTradeTax0.ApplicablePercent) <> "" AndAlso ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                            NormalizeAmount(tmpAppliedTradeTax0.ApplicablePercent, 2, False)
                            xmlAppliedTradeTax_ApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "ApplicablePercent", PrefixRAMURI)
                            xmlAppliedTradeTax_ApplicablePercent.InnerText = Trim(tmpAppliedTradeTax0.ApplicablePercent.Replace(",", "."))
                            xmlAppliedTradeTax.AppendChild(xmlAppliedTradeTax_ApplicablePercent)
                        End If

                        If Trim(tmpAppliedTradeTax0.RateApplicablePercent) <> "" AndAlso ZUGfeRDStandard <> iXML.ZUGFeRDVersion.ZUGFeRD Then
                            NormalizeAmount(tmpAppliedTradeTax0.RateApplicablePercent, 2, False)
                            xmlAppliedTradeTax_RateApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "RateApplicablePercent", PrefixRAMURI)
                            xmlAppliedTradeTax_RateApplicablePercent.InnerText = Trim(tmpAppliedTradeTax0.RateApplicablePercent.Replace(",", "."))
                            xmlAppliedTradeTax.AppendChild(xmlAppliedTradeTax_RateApplicablePercent)
                        End If
                    End If

                    xmlLogisticsServiceCharge.AppendChild(xmlAppliedTradeTax)

                End If

            Next
            '/AppliedTradeTax0

            'AppliedTradeTax
ExitTradeTax:


            'LogisticsServiceCharge
            xmlInvoice_X.AppendChild(xmlLogisticsServiceCharge)
        Next

TradeLogistic0:

        'TradePaymentTerms
        Err.Clear()
        ' The GoTo chain skips all payment terms when the array is Nothing or empty, for the basic
        ' profile, or when an error is pending.
        If ZUGFeRDData.TradeSettlement.TradePaymentTerms Is Nothing Then GoTo TradePaymentTerms00
        If ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length > 0 = False Then GoTo TradePaymentTerms00
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then GoTo TradePaymentTerms00
        If Err.Number <> 0 Then GoTo TradePaymentTerms00
        Dim tmpTradePaymentTerms0 As iXML.TradePaymentTerms
        For Each tmpTradePaymentTerms0 In ZUGFeRDData.TradeSettlement.TradePaymentTerms
            ' An entry is written only when it has a non-blank Description or DueDate, since x <>
            ' "" = True is simply x <> "". Entries that carry only a mandate ID, partial payments
            ' or discount data are dropped.
            If Trim(tmpTradePaymentTerms0.Description) <> "" = True Or Trim(tmpTradePaymentTerms0.DueDate.Document_Date) <> "" = True Then

                ' The per-entry element variables are reset here. The remaining discount variables
                ' are reset inside the discount branch.
                xmlTradePaymentTerms_Description = Nothing
                xmlTradePaymentTerms_DirectDebitMandateID = Nothing
                xmlTradePaymentTerms_DueDateDateTime = Nothing
                xmlTradePaymentTerms_DueDateDateTime_part = Nothing
                xmlApplicableTradePaymentDiscountTermsCalculationPercent = Nothing
                xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure = Nothing
                xmlTradePaymentTerms = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradePaymentTerms", PrefixRAMURI)
                If Trim(tmpTradePaymentTerms0.Description) <> "" Then
                    xmlTradePaymentTerms_Description = xmlDoc.CreateElement(PrefixRAM, "Description", PrefixRAMURI)

                    Dim strDescriptionTerms As String = ""


                    ' Without "#", the trimmed description is written. With "#", the text is kept
                    ' untrimmed. If that text contains no line break, either raw or as
                    ' "&#xD"/"&#xA" text, and its trimmed form starts or ends with "#", then the
                    ' trimmed text followed by CR LF is written instead. Example: " #A#B# "
                    ' becomes "#A#B#" plus CR LF, while "x #A# y" is kept as is.
                    If tmpTradePaymentTerms0.Description.Contains("#") = False Then
                        strDescriptionTerms = Trim(tmpTradePaymentTerms0.Description)
                        ' VB's Trim removes spaces only, so a trailing CR or LF survives the trim
                        ' and stays in the written description.
                        If strDescriptionTerms.EndsWith(vbLf) = True Or strDescriptionTerms.EndsWith(vbCr) = True Then
                            GoTo NoTradeTerms0
                        End If
                    Else

                        strDescriptionTerms = tmpTradePaymentTerms0.Description
                        If strDescriptionTerms.Contains(vbLf) = False And strDescriptionTerms.Contains(vbCr) = False And _
                            strDescriptionTerms.ToLower.Contains("&#xD".ToLower) = False And strDescriptionTerms.ToLower.Contains("&#xA".ToLower) = False Then
                            If (Trim(strDescriptionTerms).StartsWith("#") = True Or Trim(strDescriptionTerms).EndsWith("#") = True) Then
                                If (Trim(strDescriptionTerms).EndsWith(vbLf) = True Or Trim(strDescriptionTerms).EndsWith(vbCr) = True) Then
                                    GoTo NoTradeTerms0
                                End If
                                strDescriptionTerms = Trim(tmpTradePaymentTerms0.Description) & vbCrLf
                            End If
                        End If
                    End If
NoTradeTerms0:

                    ' The text goes in as InnerText, so characters such as & and < are escaped
                    ' when the XML is written. An "&#xD" or "&#xA" inside the text is therefore
                    ' written literally and not as a line break.
                    xmlTradePaymentTerms_Description.InnerText = strDescriptionTerms


                    xmlTradePaymentTerms.AppendChild(xmlTradePaymentTerms_Description)
                End If

                ' The due date becomes a udt DateTimeString inside DueDateDateTime, with a format
                ' attribute only when a format is given.
                If Trim(tmpTradePaymentTerms0.DueDate.Document_Date) <> "" Then
                    xmlTradePaymentTerms_DueDateDateTime_part = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)
                    xmlTradePaymentTerms_DueDateDateTime = xmlDoc.CreateElement(PrefixRAM, "DueDateDateTime", PrefixRAMURI)
                    If Trim(tmpTradePaymentTerms0.DueDate.Document_DateFormat) <> "" Then xmlTradePaymentTerms_DueDateDateTime_part.SetAttribute("format", Trim(tmpTradePaymentTerms0.DueDate.Document_DateFormat))
                    xmlTradePaymentTerms_DueDateDateTime_part.InnerText = Trim(tmpTradePaymentTerms0.DueDate.Document_Date)
                    xmlTradePaymentTerms_DueDateDateTime.AppendChild(xmlTradePaymentTerms_DueDateDateTime_part)
                    xmlTradePaymentTerms.AppendChild(xmlTradePaymentTerms_DueDateDateTime)
                End If

                ' The direct-debit mandate ID follows the due date and is written trimmed when
                ' non-blank.
                If Trim(tmpTradePaymentTerms0.DirectDebitMandateID) <> "" Then
                    xmlTradePaymentTerms_DirectDebitMandateID = xmlDoc.CreateElement(PrefixRAM, "DirectDebitMandateID", PrefixRAMURI)

                    xmlTradePaymentTerms_DirectDebitMandateID.InnerText = Trim(tmpTradePaymentTerms0.DirectDebitMandateID)
                    xmlTradePaymentTerms.AppendChild(xmlTradePaymentTerms_DirectDebitMandateID)
                End If
                ' Partial payment amounts are written only for the extended profile, one
                ' PartialPaymentAmount per array entry. Their text only has commas replaced, with
                ' no trimming and no NormalizeAmount. The currencyID comes only from the entry
                ' itself, and only for the ZUGFeRD standard.
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.extended Then
                    If tmpTradePaymentTerms0.PartialPaymentAmount Is Nothing = False Then
                        ' Err is cleared so that a failed Length read is caught by the Err.Number
                        ' test below, and then no amounts are written.
                        Err.Clear()
                        If tmpTradePaymentTerms0.PartialPaymentAmount.Length > 0 Then

                            If Err.Number = 0 Then

                                Dim tmpPartialPaymentAmount As iXML.Amount
                                For Each tmpPartialPaymentAmount In tmpTradePaymentTerms0.PartialPaymentAmount
                                    xmlPartialPaymentAmount = Nothing
                                    xmlPartialPaymentAmount = xmlDoc.CreateElement(PrefixRAM, "PartialPaymentAmount", PrefixRAMURI)

                                    If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                        If Trim(tmpPartialPaymentAmount.CurrencyID) <> "" Then
                                            xmlPartialPaymentAmount.SetAttribute("currencyID", Trim(tmpPartialPaymentAmount.CurrencyID))
                                        End If
                                    End If

                                    xmlPartialPaymentAmount.InnerText = tmpPartialPaymentAmount.Amount.Replace(",", ".")
                                    xmlTradePaymentTerms.AppendChild(xmlPartialPaymentAmount)


                                Next

                            End If
                        End If

                    End If
                End If

                ' The four discount strings are set to "" when Nothing. A discount block is
                ' considered only if CalculationPercent, UnitCode, BasisPeriod or BasisAmount is
                ' non-blank. A BasisDateTime or an ActualDiscountAmount on its own does not start
                ' one.
                If tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisAmount Is Nothing = True Then tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisAmount = ""
                If tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisPeriod Is Nothing = True Then tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisPeriod = ""
                If tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.UnitCode Is Nothing = True Then tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.UnitCode = ""
                If tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.CalculationPercent Is Nothing = True Then tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.CalculationPercent = ""

                ' Example: only UnitCode is set. That passes this test but builds no child, so the
                ' flag stays False and no discount element is written.
                If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.CalculationPercent) <> "" Or Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.UnitCode) <> "" Or Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisPeriod) <> "" Or Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisAmount) <> "" Then
                    bolApplicableTradePaymentDiscountTerms = False
                    xmlApplicableTradePaymentDiscountTermsBasisDateTime = Nothing
                    xmlApplicableTradePaymentDiscountTermsBasisDateTime_part = Nothing
                    xmlApplicableTradePaymentDiscountTermsActualDiscountAmount = Nothing
                    xmlApplicableTradePaymentDiscountTermsBasisAmount = Nothing

                    ' Each child that is built sets bolApplicableTradePaymentDiscountTerms. The
                    ' basis date is a udt DateTimeString inside BasisDateTime, with a format
                    ' attribute only when a format is given.
                    If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_Date) <> "" Then

                        xmlApplicableTradePaymentDiscountTermsBasisDateTime_part = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)
                        xmlApplicableTradePaymentDiscountTermsBasisDateTime = xmlDoc.CreateElement(PrefixRAM, "BasisDateTime", PrefixRAMURI)
                        If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_DateFormat) <> "" Then
                            xmlApplicableTradePaymentDiscountTermsBasisDateTime_part.SetAttribute("format", Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_DateFormat))
                        End If
                        bolApplicableTradePaymentDiscountTerms = True
                        xmlApplicableTradePaymentDiscountTermsBasisDateTime_part.InnerText = Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_Date)
                        xmlApplicableTradePaymentDiscountTermsBasisDateTime.AppendChild(xmlApplicableTradePaymentDiscountTermsBasisDateTime_part)
                    End If

                    If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.CalculationPercent) <> "" Then
                        xmlApplicableTradePaymentDiscountTermsCalculationPercent = xmlDoc.CreateElement(PrefixRAM, "CalculationPercent", PrefixRAMURI)
                        xmlApplicableTradePaymentDiscountTermsCalculationPercent.InnerText = Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.CalculationPercent)
                        bolApplicableTradePaymentDiscountTerms = True
                    End If

                    ' ActualDiscountAmount and BasisAmount are trimmed and have their commas
                    ' turned into points, but they do not go through NormalizeAmount.
                    ' CalculationPercent is written trimmed, exactly as given.
                    If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.ActualDiscountAmount) <> "" Then
                        xmlApplicableTradePaymentDiscountTermsActualDiscountAmount = xmlDoc.CreateElement(PrefixRAM, "ActualDiscountAmount", PrefixRAMURI)

                        xmlApplicableTradePaymentDiscountTermsActualDiscountAmount.InnerText = Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.ActualDiscountAmount).Replace(",", ".")
                        bolApplicableTradePaymentDiscountTerms = True
                    End If

                    If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisAmount) <> "" Then
                        xmlApplicableTradePaymentDiscountTermsBasisAmount = xmlDoc.CreateElement(PrefixRAM, "BasisAmount", PrefixRAMURI)

                        xmlApplicableTradePaymentDiscountTermsBasisAmount.InnerText = Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisAmount).Replace(",", ".")
                        bolApplicableTradePaymentDiscountTerms = True
                    End If

                    If Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisPeriod) <> "" Then
                        xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure = xmlDoc.CreateElement(PrefixRAM, "BasisPeriodMeasure", PrefixRAMURI)

                        xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure.InnerText = Trim(tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.BasisPeriod)
                        bolApplicableTradePaymentDiscountTerms = True
                        ' unitCode is added only together with a BasisPeriod, and it is
                        ' upper-cased, so "abc" becomes "ABC".
                        If Trim((tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.UnitCode)) <> "" Then
                            xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure.SetAttribute("unitCode", Trim((tmpTradePaymentTerms0.ApplicableTradePaymentDiscountTerms.UnitCode).ToUpper))
                        End If
                    End If

                    ' Children are attached in the order BasisDateTime, BasisPeriodMeasure,
                    ' BasisAmount, CalculationPercent, ActualDiscountAmount, which differs from
                    ' the order in which they were built. The wrapper joins the payment terms only
                    ' if at least one child was attached.
                    If bolApplicableTradePaymentDiscountTerms = True Then

                        bolApplicableTradePaymentDiscountTermsAdd = False
                        xmlApplicableTradePaymentDiscountTerms = xmlDoc.CreateElement(PrefixRAM, "ApplicableTradePaymentDiscountTerms", PrefixRAMURI)
                        If xmlApplicableTradePaymentDiscountTerms Is Nothing = False Then

                            If xmlApplicableTradePaymentDiscountTermsBasisDateTime Is Nothing = False Then xmlApplicableTradePaymentDiscountTerms.AppendChild(xmlApplicableTradePaymentDiscountTermsBasisDateTime) : bolApplicableTradePaymentDiscountTermsAdd = True
                            If xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure Is Nothing = False Then xmlApplicableTradePaymentDiscountTerms.AppendChild(xmlApplicableTradePaymentDiscountTermsBasisPeriodMeasure) : bolApplicableTradePaymentDiscountTermsAdd = True
                            If xmlApplicableTradePaymentDiscountTermsBasisAmount Is Nothing = False Then xmlApplicableTradePaymentDiscountTerms.AppendChild(xmlApplicableTradePaymentDiscountTermsBasisAmount) : bolApplicableTradePaymentDiscountTermsAdd = True
                            If xmlApplicableTradePaymentDiscountTermsCalculationPercent Is Nothing = False Then xmlApplicableTradePaymentDiscountTerms.AppendChild(xmlApplicableTradePaymentDiscountTermsCalculationPercent) : bolApplicableTradePaymentDiscountTermsAdd = True
                            If xmlApplicableTradePaymentDiscountTermsActualDiscountAmount Is Nothing = False Then xmlApplicableTradePaymentDiscountTerms.AppendChild(xmlApplicableTradePaymentDiscountTermsActualDiscountAmount) : bolApplicableTradePaymentDiscountTermsAdd = True
                            If bolApplicableTradePaymentDiscountTermsAdd = True Then
                                xmlTradePaymentTerms.AppendChild(xmlApplicableTradePaymentDiscountTerms)
                            End If
                        End If
                    End If

                End If
                ' The payment-terms element goes onto the root after all its children, so the
                ' terms appear in array order.
                xmlInvoice_X.AppendChild(xmlTradePaymentTerms)
            End If

        Next

TradePaymentTerms00:

        'TradePaymentTerms

        'TradeSettlementMonetarySummation
        If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
            ' The summation element is always created and placed after the payment terms, even
            ' when every total is blank. Its name follows the same version switch as the root.
            xmlTradeSettlementMonetarySummation = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradeSettlementHeaderMonetarySummation", PrefixRAMURI)
        Else
            xmlTradeSettlementMonetarySummation = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradeSettlementMonetarySummation", PrefixRAMURI)
        End If

        'LineTotalAmount
        If ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount Is Nothing Then ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount = ""
        ' Every total goes through the same steps: AddDoubleAfterdigits, then NormalizeAmount with
        ' 2 and False, then commas to points. The result is written back into
        ' ZUGFeRDData.TradeSettlement.MonetarySummation, so after this property runs the stored
        ' data holds the written form. For ZUGFeRD, a blank CurrencyID is replaced in ZUGFeRDData
        ' by InvoiceCurrencyCode and written as currencyID.
        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount) <> "" Then


            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount, 2, False)

            ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationLineTotalAmount = xmlDoc.CreateElement(PrefixRAM, "LineTotalAmount", PrefixRAMURI)
            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then

                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationLineTotalAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID))
                End If
            End If
            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationLineTotalAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount).Replace(",", ".")
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationLineTotalAmount)
        End If
        'ChargeTotalAmount
        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount) <> "" Then

            ' Only LineTotalAmount has its Nothing replaced first. For the other totals, a Nothing
            ' Amount passed to Trim compares as empty, so that total is simply left out.
            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationChargeTotalAmount = xmlDoc.CreateElement(PrefixRAM, "ChargeTotalAmount", PrefixRAMURI)

            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then

                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationChargeTotalAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.CurrencyID))
                End If
            End If
            xmlTradeSettlementMonetarySummationChargeTotalAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.Amount.Replace(",", "."))
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationChargeTotalAmount)

        End If
        'AllowanceTotalAmount

        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount) <> "" Then

            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationAllowanceTotalAmount = xmlDoc.CreateElement(PrefixRAM, "AllowanceTotalAmount", PrefixRAMURI)
            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationAllowanceTotalAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.CurrencyID))
                End If

            End If
            xmlTradeSettlementMonetarySummationAllowanceTotalAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.Amount.Replace(",", "."))
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationAllowanceTotalAmount)

        End If
        'TaxBasisTotalAmount

        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount) <> "" Then

            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationTaxBasisTotalAmount = xmlDoc.CreateElement(PrefixRAM, "TaxBasisTotalAmount", PrefixRAMURI)
            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationTaxBasisTotalAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.CurrencyID))
                End If
            End If
            xmlTradeSettlementMonetarySummationTaxBasisTotalAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.Amount.Replace(",", "."))

            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationTaxBasisTotalAmount)
        End If
        'TaxTotalAmount

        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount) <> "" Then
            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationTaxTotalAmount = xmlDoc.CreateElement(PrefixRAM, "TaxTotalAmount", PrefixRAMURI)
            ' TaxTotalAmount is the one total whose currency step is not limited to the ZUGFeRD
            ' standard. The invoice-currency fallback and the currencyID attribute apply for every
            ' standard.
            If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
            If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID) = "" Then
            Else
                xmlTradeSettlementMonetarySummationTaxTotalAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID))
            End If
            xmlTradeSettlementMonetarySummationTaxTotalAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.Amount.Replace(",", "."))
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationTaxTotalAmount)
        End If

        'RoundingAmount
        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount) <> "" Then

            ' The totals appear in the order LineTotal, ChargeTotal, AllowanceTotal,
            ' TaxBasisTotal, TaxTotal, Rounding, GrandTotal, TotalPrepaid, DuePayable, so
            ' RoundingAmount sits between TaxTotalAmount and GrandTotalAmount.
            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount.Replace(",", ".")

            xmlTradeSettlementMonetarySummationRoundingAmount = xmlDoc.CreateElement(PrefixRAM, "RoundingAmount", PrefixRAMURI)
            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then

                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationRoundingAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.CurrencyID))
                End If
            End If
            xmlTradeSettlementMonetarySummationRoundingAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.Amount.Replace(",", "."))

            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationRoundingAmount)
        End If

        'GrandTotalAmount
        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount) <> "" Then


            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationGrandTotalAmount = xmlDoc.CreateElement(PrefixRAM, "GrandTotalAmount", PrefixRAMURI)
            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationGrandTotalAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID))
                End If
            End If
            xmlTradeSettlementMonetarySummationGrandTotalAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount.Replace(",", "."))
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationGrandTotalAmount)

        End If
        'TotalPrepaidAmount
        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount) <> "" Then
            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationTotalPrepaidAmount = xmlDoc.CreateElement(PrefixRAM, "TotalPrepaidAmount", PrefixRAMURI)
            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationTotalPrepaidAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.CurrencyID))
                End If
            End If
            xmlTradeSettlementMonetarySummationTotalPrepaidAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.Amount.Replace(",", "."))
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationTotalPrepaidAmount)

        End If
        'DuePayableAmount

        If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount) <> "" Then
            AddDoubleAfterdigits(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount)

            NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount, 2, False)
            ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount = ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount.Replace(",", ".")
            xmlTradeSettlementMonetarySummationDuePayableAmount = xmlDoc.CreateElement(PrefixRAM, "DuePayableAmount", PrefixRAMURI)

            If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID) = "" Then ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID) = "" Then
                Else
                    xmlTradeSettlementMonetarySummationDuePayableAmount.SetAttribute("currencyID", Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID))
                End If

            End If
            xmlTradeSettlementMonetarySummationDuePayableAmount.InnerText = Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.Amount.Replace(",", "."))
            xmlTradeSettlementMonetarySummation.AppendChild(xmlTradeSettlementMonetarySummationDuePayableAmount)
        End If
        ' The summation is appended even when it has no children, so whenever the root exists the
        ' result carries one summation element.
        xmlInvoice_X.AppendChild(xmlTradeSettlementMonetarySummation)
        'TradeSettlementMonetarySummation
        'InvoiceReferencedDocument
        If ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument Is Nothing = False Then
            ' Each referenced invoice with a non-blank ID becomes one InvoiceReferencedDocument,
            ' holding the trimmed IssuerAssignedID, an optional TypeCode and an optional issue
            ' date. Entries whose ID is Nothing or blank are skipped.
            If ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument.Length > 0 Then
                Dim tmpInvoiceReferencedDocument As iXML.ReferencedDocument

                For Each tmpInvoiceReferencedDocument In ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument
                    If tmpInvoiceReferencedDocument.ID Is Nothing = False Then
                        If tmpInvoiceReferencedDocument.ID.Trim <> "" Then
                            xmlInvoiceReferencedDocument = Nothing
                            xmlInvoiceReferencedDocumentIssuerAssignedID = Nothing
                            xmlInvoiceReferencedDocumentTypeCode = Nothing
                            xmlInvoiceReferencedDocumentFormattedIssueDateTime = Nothing
                            xmlInvoiceReferencedDocumentFormattedIssueDateTimeDT = Nothing
                            xmlInvoiceReferencedDocument = xmlDoc.CreateElement(PrefixRAM, "InvoiceReferencedDocument", PrefixRAMURI)
                            xmlInvoiceReferencedDocumentIssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                            xmlInvoiceReferencedDocumentIssuerAssignedID.InnerText = tmpInvoiceReferencedDocument.ID.Trim
                            xmlInvoiceReferencedDocument.AppendChild(xmlInvoiceReferencedDocumentIssuerAssignedID)

                            If tmpInvoiceReferencedDocument.TypeCode Is Nothing = False Then
                                If tmpInvoiceReferencedDocument.TypeCode.Trim <> "" Then
                                    xmlInvoiceReferencedDocumentTypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                                    xmlInvoiceReferencedDocumentTypeCode.InnerText = tmpInvoiceReferencedDocument.TypeCode.Trim
                                    xmlInvoiceReferencedDocument.AppendChild(xmlInvoiceReferencedDocumentTypeCode)
                                End If
                            End If

                            If tmpInvoiceReferencedDocument.IssueDateTime Is Nothing = False Then
                                If tmpInvoiceReferencedDocument.IssueDateTime.Trim <> "" Then
                                    ' A Nothing or blank IssueDateTimeFormat is replaced by "102"
                                    ' in the entry, so an issue date always gets a format
                                    ' attribute.
                                    If tmpInvoiceReferencedDocument.IssueDateTimeFormat Is Nothing Then tmpInvoiceReferencedDocument.IssueDateTimeFormat = "102"
                                    If tmpInvoiceReferencedDocument.IssueDateTimeFormat.Trim = "" Then tmpInvoiceReferencedDocument.IssueDateTimeFormat = "102"

                                    xmlInvoiceReferencedDocumentFormattedIssueDateTime = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                                    ' This date uses a qdt DateTimeString whose namespace URI is
                                    ' written out literally, not taken from a URI field as for ram
                                    ' and udt.
                                    xmlInvoiceReferencedDocumentFormattedIssueDateTimeDT = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                                    xmlInvoiceReferencedDocumentFormattedIssueDateTimeDT.InnerText = tmpInvoiceReferencedDocument.IssueDateTime.Trim

                                    xmlInvoiceReferencedDocumentFormattedIssueDateTimeDT.SetAttribute("format", Trim(tmpInvoiceReferencedDocument.IssueDateTimeFormat.Trim))

                                    xmlInvoiceReferencedDocumentFormattedIssueDateTime.AppendChild(xmlInvoiceReferencedDocumentFormattedIssueDateTimeDT)

                                    xmlInvoiceReferencedDocument.AppendChild(xmlInvoiceReferencedDocumentFormattedIssueDateTime)
                                End If

                            End If
                            xmlInvoice_X.AppendChild(xmlInvoiceReferencedDocument)

                        End If

                    End If
                Next
            End If
        End If

        'ReceivableSpecifiedTradeAccountingAccount
        lngReceivableSpecifiedTradeAccountingAccountCount = 0
        ' Receivable accounts are read from ReceivedSpecifiedTradeAccountingAccount. A failed
        ' Length read resets Err and sets the count to 0, so the loop is skipped.
        If ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount Is Nothing = False Then

            Err.Clear()
            lngReceivableSpecifiedTradeAccountingAccountCount = ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount.Length
            If Err.Number <> 0 Then
                Err.Clear()
                lngReceivableSpecifiedTradeAccountingAccountCount = 0
            End If

            If lngReceivableSpecifiedTradeAccountingAccountCount > 0 Then

                Dim tmpReceivableSpecifiedTradeAccountingAccount As iXML.ReceivableSpecifiedTradeAccountingAccount
                For Each tmpReceivableSpecifiedTradeAccountingAccount In ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount

                    ' Err is cleared for each entry. An error while testing ID jumps to the label,
                    ' which clears Err again and moves on to the next entry.
                    Err.Clear()

                    If tmpReceivableSpecifiedTradeAccountingAccount.ID Is Nothing = False Then
                        If Err.Number <> 0 Then GoTo ReceivableSpecifiedTradeAccountingAccount0

                        ' An account is written only when its ID is non-blank. It holds the
                        ' trimmed ID and, when non-blank, the trimmed TypeCode, and it is appended
                        ' to the root in array order.
                        If Trim(tmpReceivableSpecifiedTradeAccountingAccount.ID) <> "" Then

                            xmlReceivableSpecifiedTradeAccountingAccount = Nothing

                            xmlReceivableSpecifiedTradeAccountingAccount = xmlDoc.CreateElement(PrefixRAM, "ReceivableSpecifiedTradeAccountingAccount", PrefixRAMURI)

                            If Trim(tmpReceivableSpecifiedTradeAccountingAccount.ID) <> "" Then

                                xmlReceivableSpecifiedTradeAccountingAccountID = Nothing

                                xmlReceivableSpecifiedTradeAccountingAccountID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)

                                xmlReceivableSpecifiedTradeAccountingAccountID.InnerText = tmpReceivableSpecifiedTradeAccountingAccount.ID.Trim
                                xmlReceivableSpecifiedTradeAccountingAccount.AppendChild(xmlReceivableSpecifiedTradeAccountingAccountID)

                            End If
                            If Trim(tmpReceivableSpecifiedTradeAccountingAccount.TypeCode) <> "" Then
                                xmlReceivableSpecifiedTradeAccountingAccountTypeCode = Nothing
                                xmlReceivableSpecifiedTradeAccountingAccountTypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)

                                xmlReceivableSpecifiedTradeAccountingAccountTypeCode.InnerText = tmpReceivableSpecifiedTradeAccountingAccount.TypeCode.Trim
                                xmlReceivableSpecifiedTradeAccountingAccount.AppendChild(xmlReceivableSpecifiedTradeAccountingAccountTypeCode)


                            End If

                            xmlInvoice_X.AppendChild(xmlReceivableSpecifiedTradeAccountingAccount)

                        End If

                    End If

ReceivableSpecifiedTradeAccountingAccount0:
                    Err.Clear()

                Next

                '/ReceivableSpecifiedTradeAccountingAccount

            End If

        End If

        'SpecifiedAdvancePayment
        If ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment Is Nothing = False Then
            If ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment.Length > 0 Then
                Dim tmpSpecifiedAdvancePayment As iXML.SpecifiedAdvancePayment
                For Each tmpSpecifiedAdvancePayment In ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment
                    ' An advance payment is written only when PaidAmount.Amount is not Nothing and
                    ' not empty. The test is untrimmed, so an amount made of spaces still creates
                    ' the element. Children come in the order PaidAmount,
                    ' FormattedReceivedDateTime, IncludedTradeTax entries,
                    ' InvoiceSpecifiedReferencedDocument.
                    If tmpSpecifiedAdvancePayment.PaidAmount.Amount Is Nothing = False Then
                        If tmpSpecifiedAdvancePayment.PaidAmount.Amount <> "" Then

                            xmlSpecifiedAdvancePayment = Nothing
                            xmlSpecifiedAdvancePayment_PaidAmount = Nothing
                            xmlSpecifiedAdvancePayment_ReceivedDateTimeDT = Nothing
                            xmlSpecifiedAdvancePayment_ReceivedDateTime = Nothing

                            xmlSpecifiedAdvancePayment = xmlDoc.CreateElement(PrefixRAM, "SpecifiedAdvancePayment", PrefixRAMURI)

                            ' PaidAmount goes through AddDoubleAfterdigits, NormalizeAmount with 2
                            ' and False, and comma replacement. Its currencyID comes only from its
                            ' own CurrencyID, for every standard, with no invoice-currency
                            ' fallback.
                            AddDoubleAfterdigits(tmpSpecifiedAdvancePayment.PaidAmount.Amount)

                            NormalizeAmount(tmpSpecifiedAdvancePayment.PaidAmount.Amount, 2, False)
                            tmpSpecifiedAdvancePayment.PaidAmount.Amount = tmpSpecifiedAdvancePayment.PaidAmount.Amount.Replace(",", ".")
                            xmlSpecifiedAdvancePayment_PaidAmount = xmlDoc.CreateElement(PrefixRAM, "PaidAmount", PrefixRAMURI)

                            If tmpSpecifiedAdvancePayment.PaidAmount.CurrencyID Is Nothing Then tmpSpecifiedAdvancePayment.PaidAmount.CurrencyID = ""
                            If Trim(tmpSpecifiedAdvancePayment.PaidAmount.CurrencyID) <> "" Then
                                xmlSpecifiedAdvancePayment_PaidAmount.SetAttribute("currencyID", Trim(tmpSpecifiedAdvancePayment.PaidAmount.CurrencyID))
                            End If
                            xmlSpecifiedAdvancePayment_PaidAmount.InnerText = Trim(tmpSpecifiedAdvancePayment.PaidAmount.Amount.Replace(",", "."))
                            xmlSpecifiedAdvancePayment.AppendChild(xmlSpecifiedAdvancePayment_PaidAmount)

                            If tmpSpecifiedAdvancePayment.ReceivedDateTime Is Nothing = False Then

                                If tmpSpecifiedAdvancePayment.ReceivedDateTime <> "" Then

                                    xmlSpecifiedAdvancePayment_ReceivedDateTime = xmlDoc.CreateElement(PrefixRAM, "FormattedReceivedDateTime", PrefixRAMURI)

                                    xmlSpecifiedAdvancePayment_ReceivedDateTimeDT = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                                    ' A missing or blank ReceivedDateTimeFormat defaults to "102",
                                    ' so the non-blank test that follows always passes and the
                                    ' format attribute is always set.
                                    If tmpSpecifiedAdvancePayment.ReceivedDateTimeFormat Is Nothing Then tmpSpecifiedAdvancePayment.ReceivedDateTimeFormat = "102"
                                    If tmpSpecifiedAdvancePayment.ReceivedDateTimeFormat.Trim = "" Then tmpSpecifiedAdvancePayment.ReceivedDateTimeFormat = "102"

                                    If Trim(tmpSpecifiedAdvancePayment.ReceivedDateTimeFormat) <> "" Then

                                        xmlSpecifiedAdvancePayment_ReceivedDateTimeDT.SetAttribute("format", Trim(tmpSpecifiedAdvancePayment.ReceivedDateTimeFormat))
                                    End If
                                    xmlSpecifiedAdvancePayment_ReceivedDateTimeDT.InnerText = Trim(tmpSpecifiedAdvancePayment.ReceivedDateTime)

                                    xmlSpecifiedAdvancePayment_ReceivedDateTime.AppendChild(xmlSpecifiedAdvancePayment_ReceivedDateTimeDT)

                                    xmlSpecifiedAdvancePayment.AppendChild(xmlSpecifiedAdvancePayment_ReceivedDateTime)

                                End If
                            End If

                            ' Each included tax needs a non-blank CalculatedAmount; entries
                            ' without one are skipped entirely. Inside, the order is
                            ' CalculatedAmount, TypeCode, ExemptionReason, CategoryCode,
                            ' RateApplicablePercent.
                            If tmpSpecifiedAdvancePayment.IncludedTradeTax Is Nothing = False Then
                                If tmpSpecifiedAdvancePayment.IncludedTradeTax.Length > 0 Then
                                    Dim tmpIncludedTradeTax As iXML.TradeTax
                                    For Each tmpIncludedTradeTax In tmpSpecifiedAdvancePayment.IncludedTradeTax

                                        xmlSpecifiedAdvancePayment_IncludedTradeTax = Nothing
                                        xmlSpecifiedAdvancePayment_IncludedTradeTax_CalculatedAmount = Nothing
                                        xmlSpecifiedAdvancePayment_IncludedTradeTax_TypeCode = Nothing
                                        xmlSpecifiedAdvancePayment_IncludedTradeTax_ExemptionReason = Nothing
                                        xmlSpecifiedAdvancePayment_IncludedTradeTax_CategoryCode = Nothing
                                        xmlSpecifiedAdvancePayment_IncludedTradeTax_RateApplicablePercent = Nothing

                                        If tmpIncludedTradeTax.CalculatedAmount.Amount Is Nothing = False Then

                                            If tmpIncludedTradeTax.CalculatedAmount.Amount.Trim <> "" Then

                                                xmlSpecifiedAdvancePayment_IncludedTradeTax = xmlDoc.CreateElement(PrefixRAM, "IncludedTradeTax", PrefixRAMURI)

                                                ' The tax amount goes through the same
                                                ' AddDoubleAfterdigits, NormalizeAmount and comma
                                                ' steps as PaidAmount, and it gets a currencyID only
                                                ' from its own CurrencyID.
                                                AddDoubleAfterdigits(tmpIncludedTradeTax.CalculatedAmount.Amount)

                                                NormalizeAmount(tmpIncludedTradeTax.CalculatedAmount.Amount, 2, False)
                                                tmpIncludedTradeTax.CalculatedAmount.Amount = tmpIncludedTradeTax.CalculatedAmount.Amount.Replace(",", ".")
                                                xmlSpecifiedAdvancePayment_IncludedTradeTax_CalculatedAmount = xmlDoc.CreateElement(PrefixRAM, "CalculatedAmount", PrefixRAMURI)

                                                If tmpIncludedTradeTax.CalculatedAmount.CurrencyID Is Nothing Then tmpIncludedTradeTax.CalculatedAmount.CurrencyID = ""
                                                If Trim(tmpIncludedTradeTax.CalculatedAmount.CurrencyID) <> "" Then
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_CalculatedAmount.SetAttribute("currencyID", Trim(tmpIncludedTradeTax.CalculatedAmount.CurrencyID))
                                                End If
                                                xmlSpecifiedAdvancePayment_IncludedTradeTax_CalculatedAmount.InnerText = Trim(tmpIncludedTradeTax.CalculatedAmount.Amount.Replace(",", "."))
                                                xmlSpecifiedAdvancePayment_IncludedTradeTax.AppendChild(xmlSpecifiedAdvancePayment_IncludedTradeTax_CalculatedAmount)

                                                If tmpIncludedTradeTax.TypeCode Is Nothing Then tmpIncludedTradeTax.TypeCode = ""
                                                If tmpIncludedTradeTax.TypeCode.Trim <> "" Then

                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                                                    ' TypeCode and CategoryCode are upper-cased here,
                                                    ' unlike in the header taxes, so "s" is written as
                                                    ' "S".
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_TypeCode.InnerText = tmpIncludedTradeTax.TypeCode.Trim.ToUpper
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax.AppendChild(xmlSpecifiedAdvancePayment_IncludedTradeTax_TypeCode)

                                                End If
                                                If tmpIncludedTradeTax.ExemptionReason Is Nothing Then tmpIncludedTradeTax.ExemptionReason = ""
                                                If tmpIncludedTradeTax.ExemptionReason.Trim <> "" Then
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_ExemptionReason = xmlDoc.CreateElement(PrefixRAM, "ExemptionReason", PrefixRAMURI)
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_ExemptionReason.InnerText = tmpIncludedTradeTax.ExemptionReason.Trim
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax.AppendChild(xmlSpecifiedAdvancePayment_IncludedTradeTax_ExemptionReason)

                                                End If
                                                If tmpIncludedTradeTax.CategoryCode Is Nothing Then tmpIncludedTradeTax.CategoryCode = ""
                                                If tmpIncludedTradeTax.CategoryCode.Trim <> "" Then
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_CategoryCode = xmlDoc.CreateElement(PrefixRAM, "CategoryCode", PrefixRAMURI)
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_CategoryCode.InnerText = tmpIncludedTradeTax.CategoryCode.Trim.ToUpper
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax.AppendChild(xmlSpecifiedAdvancePayment_IncludedTradeTax_CategoryCode)

                                                End If

                                                If tmpIncludedTradeTax.RateApplicablePercent Is Nothing Then tmpIncludedTradeTax.RateApplicablePercent = ""

                                                ' The rate is written as RateApplicablePercent
                                                ' whatever the standard switch says, after
                                                ' AddDoubleAfterdigits, NormalizeAmount with 2 and
                                                ' False, and comma replacement.
                                                If tmpIncludedTradeTax.RateApplicablePercent.Trim <> "" Then

                                                    AddDoubleAfterdigits(tmpIncludedTradeTax.RateApplicablePercent)

                                                    NormalizeAmount(tmpIncludedTradeTax.RateApplicablePercent, 2, False)
                                                    tmpIncludedTradeTax.RateApplicablePercent = tmpIncludedTradeTax.RateApplicablePercent.Replace(",", ".")
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_RateApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "RateApplicablePercent", PrefixRAMURI)
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax_RateApplicablePercent.InnerText = tmpIncludedTradeTax.RateApplicablePercent.Trim
                                                    xmlSpecifiedAdvancePayment_IncludedTradeTax.AppendChild(xmlSpecifiedAdvancePayment_IncludedTradeTax_RateApplicablePercent)


                                                End If
                                                xmlSpecifiedAdvancePayment.AppendChild(xmlSpecifiedAdvancePayment_IncludedTradeTax)

                                            End If
                                        End If
                                    Next
                                End If
                            End If


                            ' The referenced invoice is written only when IssuerAssignedID is
                            ' non-blank. It holds the trimmed ID, an optional trimmed TypeCode and
                            ' an optional FormattedIssueDateTime.
                            If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.IssuerAssignedID Is Nothing = False Then
                                If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.IssuerAssignedID.Trim <> "" Then

                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument = Nothing
                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_IssuerAssignedID = Nothing
                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_TypeCode = Nothing

                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument = xmlDoc.CreateElement(PrefixRAM, "InvoiceSpecifiedReferencedDocument", PrefixRAMURI)
                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_IssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)

                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_IssuerAssignedID.InnerText = tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.IssuerAssignedID.Trim
                                    xmlSpecifiedAdvancePayment_InvoiceReferencedDocument.AppendChild(xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_IssuerAssignedID)

                                    If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.TypeCode Is Nothing = False Then

                                        If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.TypeCode.Trim <> "" Then
                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_TypeCode.InnerText = tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.TypeCode.Trim
                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument.AppendChild(xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_TypeCode)
                                        End If
                                    End If

                                    If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_Date Is Nothing = False Then

                                        If (tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_Date) <> "" Then
                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_Date = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)

                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_DateDT = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")
                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_DateDT.InnerText = Trim(tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_Date)

                                            ' A Nothing or empty Document_DateFormat is derived by
                                            ' DateFormat from the date and "102". The empty test
                                            ' is untrimmed, so a format made of spaces is kept and
                                            ' ends up as an empty format attribute after Trim.
                                            If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_DateFormat Is Nothing Then tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_DateFormat = DateFormat(tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_Date, "102")
                                            If tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_DateFormat = "" Then tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_DateFormat = DateFormat(tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_Date, "102")

                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_DateDT.SetAttribute("format", Trim(tmpSpecifiedAdvancePayment.InvoiceSpecifiedReferencedDocument.Document_DateFormat))

                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_Date.AppendChild(xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_DateDT)
                                            xmlSpecifiedAdvancePayment_InvoiceReferencedDocument.AppendChild(xmlSpecifiedAdvancePayment_InvoiceReferencedDocument_Document_Date)
                                        End If
                                    End If
                                    xmlSpecifiedAdvancePayment.AppendChild(xmlSpecifiedAdvancePayment_InvoiceReferencedDocument)


                                End If

                            End If
                            ' The advance payment is appended to the root after all its children,
                            ' in array order.
                            xmlInvoice_X.AppendChild(xmlSpecifiedAdvancePayment)

                        End If
                    End If
                Next
            End If
        End If

        ' Clearing Err before returning keeps an error swallowed during the build from showing up
        ' to the caller through Err.Number.
        Err.Clear()

        'Return-Wert der Function
        ApplicableSupplyChainTradeSettlement = xmlInvoice_X

    End Get
    End Property

End Class
End Namespace
