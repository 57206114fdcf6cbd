Namespace AlviNia
''' <summary>
''' Contract implemented by XML: the members of an e-invoice (ZUGFeRD / xInvoice) object and the
''' types of its data. The data types are structures with public fields, so they are copied on
''' assignment and usable without New.
''' </summary>
Public Interface iXML

    ''' <summary>
    ''' Every output is set to "" first. A negative or too-large Index, or any failure,
    ''' therefore returns empty strings rather than values from an earlier call.
    ''' </summary>
    Sub TradePaymentTerm(ByVal Index As Integer, ByRef Description As String, Optional ByRef ActualDiscountAmount As String = "", Optional ByRef CalculationPercent As String = "", Optional ByRef DirectDebitMandateID As String = "", Optional ByRef BasisDateTime As String = "", Optional ByRef BasisPeriod As String = "", Optional ByRef DueDate As String = "", Optional ByVal DiscountBasisAmount As String = "")

    ''' <summary>
    ''' Appends an allowance or charge to the settlement of the given item and returns its index. It
    ''' returns -1 when ItemIndex is not below the number of items. Errors are resumed past, so a
    ''' failure part way can leave a new entry partly filled.
    ''' </summary>
    Function addItemSpecifiedTradeAllowanceCharge(ItemIndex As Integer, isCharge As Boolean, CalculationPercent As String, BasisAmount As String, ActualAmount As String, ReasonCode As String, Reason As String) As Integer

    ''' <summary>
    ''' On read, an out-of-range or negative index, or any error, yields a new default instance. A
    ''' write to such an index is ignored.
    ''' </summary>
    Property Trade_ItemTradeSettlement(Index As Integer) As iXML.TradeItemSettlement

    Property Trade_ItemTradeTax(Index As Integer) As iXML.Trade_Tax

    ''' <summary>
    ''' This reads and writes the allowance list under TradeAgreement.GrossPriceProductTradePrice.
    ''' It does not touch the TradeSettlement list that addItemSpecifiedTradeAllowanceCharge appends
    ''' to, and the two lists are kept apart.
    ''' </summary>
    Property Trade_ItemAllowance(ItemIndex As Integer, AllowanceIndex As Integer) As iXML.AppliedTradeAllowanceCharge

    Property Trade_ItemTradeProduct(Index As Integer) As iXML.TradeProduct

    Property Trade_ItemTradeReferencedDocument(Index As Integer) As iXML.Attachment

    Property Trade_ItemTradeDeliveryDocument(Index As Integer) As iXML.DeliveryNoteReferencedDocument

    Property Trade_ItemTradeBillingPeriod(Index As Integer) As iXML.BillingPeriod

    Function Add_Trade_ItemTradeNote(ItemIndex As Integer, Content As String, Optional ContentCode As String = "", Optional SubjectCode As String = "") As Integer

    Property Trade_ItemTradeNotes(Index As Integer) As iXML.TradeItemNote()

    Function GetTradeItemAsObject(index As Integer) As Object

    ''' <summary>
    ''' Returns the invoice totals as text. A missing or empty amount comes back as "0.00".
    ''' </summary>
    Sub getTotals(ByRef NettoTotal As String, Optional ByRef Total As String = "0.00", Optional ByRef DuePayable As String = "0.00", Optional ByRef TaxableTotal As String = "0.00", Optional ByRef TaxTotal As String = "0.00", Optional ByRef DiscountTotal As String = "0.00", Optional ByRef Prepaid As String = "0.00", Optional ByRef RoundingAmount As String = "0.00", Optional ByRef ChargeTotal As String = "0.00", Optional ByRef Currency As String = "")

    ''' <summary>
    ''' Writes all nine totals as text with two decimals into the monetary summation.
    ''' </summary>
    Sub WriteTotals(NettoTotal As Double, Total As Double, DuePayable As Double, Optional TaxableTotal As Double = 0.0, Optional TaxTotal As Double = 0.0, Optional DiscountTotal As Double = 0.0, Optional Prepaid As Double = 0.0, Optional RoundingAmount As Double = 0.0, Optional ChargeTotal As Double = 0.0)

    Sub WriteBuyerContactPerson(Person_Name As String, Optional Department As String = "", Optional email As String = "", Optional Telephone As String = "", Optional FAX As String = "")

    Sub WriteSellerContactPerson(Person_Name As String, Optional Department As String = "", Optional email As String = "", Optional Telephone As String = "", Optional FAX As String = "")

    ''' <summary>
    ''' Returns the ship-to party's address, identifiers and VAT number. Values are trimmed.
    ''' </summary>
    Sub GetShipToTradeParty(ByRef CompanyName As String, ByRef PostCode As String, ByRef City As String, ByRef Streetline1 As String, Optional ByRef Streetline2 As String = "", Optional ByRef CountryCode_2Letter_ISO As String = "", Optional ByRef CustomerNo As String = "", Optional ByRef VAT_No As String = "", Optional ByRef Leitweg_ID As String = "", Optional ByRef Streetline3 As String = "", Optional ByRef GlobalID As String = "", Optional ByRef GlobalIDSchemeID As String = "")

    ''' <summary>
    ''' Same rules as GetShipToTradeParty, applied to the ship-from party.
    ''' </summary>
    Sub GetShipFromTradeParty(ByRef CompanyName As String, ByRef PostCode As String, ByRef City As String, ByRef Streetline1 As String, Optional ByRef Streetline2 As String = "", Optional ByRef CountryCode_2Letter_ISO As String = "", Optional ByRef CustomerNo As String = "", Optional ByRef VAT_No As String = "", Optional ByRef Leitweg_ID As String = "", Optional ByRef Streetline3 As String = "", Optional ByRef GlobalID As String = "", Optional ByRef GlobalIDSchemeID As String = "")

    ''' <summary>
    ''' Fills the document-level ship-to party. Blank or whitespace-only arguments leave the stored
    ''' field as it is, so repeated calls only add or overwrite and never clear. Unlike the
    ''' line-level and ship-from writers, nothing here switches the profile.
    ''' </summary>
    Sub WriteShipToTradeParty(ByVal CompanyName As String, ByVal PostCode As String, ByVal City As String, ByVal Streetline1 As String, Optional ByVal Streetline2 As String = "", Optional ByVal CountryCode_2Letter_ISO As String = "", Optional ByVal LocationID As String = "", Optional ByVal VAT_No As String = "", Optional ByVal Leitweg_ID As String = "", Optional ByVal Streetline3 As String = "", Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDSchemeID As String = "")

    ''' <summary>
    ''' Line-level version of the ship-to writer, addressed by ItemID. A name, customer number or
    ''' global ID each switch the whole invoice to the extended profile; a scheme ID alone does not.
    ''' </summary>
    Sub WriteShipToTradePartyItem(ByVal ItemID As String, ByVal CompanyName As String, ByVal PostCode As String, ByVal City As String, ByVal Streetline1 As String, Optional ByVal Streetline2 As String = "", Optional ByVal CountryCode_2Letter_ISO As String = "", Optional ByVal CustomerNo As String = "", Optional ByVal VAT_No As String = "", Optional ByVal Leitweg_ID As String = "", Optional ByVal Streetline3 As String = "", Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDSchemeID As String = "")

    ''' <summary>
    ''' Fills the document-level ship-from party, with the same blank-argument and VAT-prefix rules
    ''' as the ship-to writer. A name, customer number or global ID switch the invoice to the
    ''' extended profile.
    ''' </summary>
    Sub WriteShipFromTradeParty(ByVal CompanyName As String, ByVal PostCode As String, ByVal City As String, ByVal Streetline1 As String, Optional ByVal Streetline2 As String = "", Optional ByVal CountryCode_2Letter_ISO As String = "", Optional ByVal CustomerNo As String = "", Optional ByVal VAT_No As String = "", Optional ByVal Leitweg_ID As String = "", Optional ByVal Streetline3 As String = "", Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDSchemeID As String = "")

    Sub WriteInvoiceeTradeParty(CompanyName As String, PostCode As String, City As String, Streetline1 As String, Optional Streetline2 As String = "", Optional CountryCode_2Letter_ISO As String = "", Optional CustomerNo As String = "", Optional VAT_No As String = "", Optional Leitweg_ID As String = "", Optional Streetline3 As String = "")

    Sub WriteBuyer(CompanyName As String, PostCode As String, City As String, Streetline1 As String, Optional Streetline2 As String = "", Optional CountryCode_2Letter_ISO As String = "", Optional CustomerNo As String = "", Optional VAT_No As String = "", Optional Leitweg_ID As String = "", Optional Streetline3 As String = "")

    Sub WriteSeller(CompanyName As String, PostCode As String, City As String, Streetline1 As String, Optional Streetline2 As String = "", Optional CountryCode_2Letter_ISO As String = "", Optional VAT_No As String = "", Optional Streetline3 As String = "")

    Sub GetBillingPeriod(ByRef StartDateTime As String, ByRef EndDateTime As String, Optional ByRef DateFormat As String = "102")

    Sub WriteBillingPeriod(StartDateTime As String, EndDateTime As String, Optional DateFormat As String = "102")

    ''' <summary>
    ''' ItemNo indexes TradeItems directly. An index out of range raises an error that Resume Next
    ''' swallows, and nothing is written.
    ''' </summary>
    Sub ItemWriteBillingPeriod(ItemNo As Integer, StartDateTime As String, EndDateTime As String, Optional DateFormat As String = "102")

    Property LastError As String

    ReadOnly Property IsBasicCompliant() As Boolean

    ''' <summary>
    ''' This is the public entry point. It returns AddProduct_Comfort's result, or -1 if an
    ''' exception escapes.
    ''' </summary>
    Function AddProduct_Comfort_Quick(ByVal PositionID As String, ByVal ProductName As String, ByVal ProductDescription As String, ByVal ProductCode As String, ByVal ProductNote As String, ByVal BilledQuantity As Double, ByVal QuantityUnit As String, ByVal GrossPrice_Per_Unit As Double, ByVal CurrencyID As String, ByVal Discount_per_Unit As Double, ByVal DiscountText As String, Optional ByVal TAXPercent As String = "", Optional ByVal TaxTypeCode As String = "VAT", Optional ByVal TaxExemptionReason As String = "", Optional ByVal TAXCategoryCode As String = "", Optional ByVal TotalAmount As String = "") As Integer

    ''' <summary>
    ''' This matches the overload above but takes no PositionID; it returns -1 if an exception
    ''' escapes.
    ''' </summary>
    Function AddProduct_Comfort_Quick(ByVal ProductName As String, ByVal ProductDescription As String, ByVal ProductCode As String, ByVal ProductNote As String, ByVal BilledQuantity As Double, ByVal QuantityUnit As String, ByVal GrossPrice_Per_Unit As Double, ByVal CurrencyID As String, ByVal Discount_per_Unit As Double, ByVal DiscountText As String, Optional ByVal TAXPercent As String = "", Optional ByVal TaxTypeCode As String = "VAT", Optional ByVal TaxExemptionReason As String = "", Optional ByVal TAXCategoryCode As String = "", Optional ByVal TotalAmount As String = "") As Integer

    ''' <summary>
    ''' https://wiki.ferd-net.de/display/ZRE/Comfort
    ''' </summary>
    Function AddProduct_Comfort(PositionID As Integer, Note As String, SellerAssignedID As String, BilledQuantity As String, QuantityUnit As String, ProductName As String, ProductDescription As String, GrossPrice As String, GrossPriceCurrency As String, BasisQuantity As String, BasisQuantityUnitCode As String, AllowanceChargeIndicator As Boolean, AllowanceAmount As String, AllowanceAmountCurrencyID As String, AllowanceReason As String, NetPrice As String, NetPriceCurrencyID As String, NetPriceBasisQuantity As String, NetPriceBasisQauntityUnit As String, TaxTypeCode As String, TAXCategoryCode As String, TAXPercent As String, TaxExemptionReason As String, TotalAmount As String, TotalAmountCurrencyID As String, Optional GlobalID As String = "", Optional GlobalIDScheme As String = "") As Integer

    ''' <summary>
    ''' Replaces the item's whole TradeTax with the given values. Fields not passed, including
    ''' ApplicablePercent, become "". A negative or out-of-range index, or no items at all, leaves
    ''' everything unchanged without an error.
    ''' </summary>
    Sub WriteItemTradeTax(ByVal ItemIndex As Integer, ByVal RateApplicablePercent As String, ByVal CategoryCode As String, Optional ByVal Reason As String = "", Optional ByVal ExemptionReasonCode As String = "", Optional ByVal CalculatedAmount As String = "", Optional ByVal TypeCode As String = "VAT")

    ''' <summary>
    ''' Reads the item's tax fields into the ByRef arguments. For an invalid index the caller's
    ''' values are left as passed in, except that Nothing becomes "". ApplicablePercent is not
    ''' returned.
    ''' </summary>
    Sub GetItemTradeTax(ByVal ItemIndex As Integer, ByRef RateApplicablePercent As String, ByRef CategoryCode As String, Optional ByRef Reason As String = "", Optional ByRef ExemptionReasonCode As String = "", Optional ByRef CalculatedAmount As String = "", Optional ByRef TypeCode As String = "")

    ''' <summary>
    ''' AddItemAllowancePercent
    ''' </summary>
    Sub AddItemAllowancePercent(ByVal Itemno As Integer, ByVal AllowancePercent As String)

    ''' <summary>
    ''' AddItemAllowanceBasisAmount
    ''' </summary>
    Sub AddItemAllowanceBasisAmount(ByVal Itemno As Integer, ByVal AllowanceBasisAmount As String)

    ''' <summary>
    ''' AddProductComfort
    ''' </summary>
    Function AddProduct_Comfort(ByVal PositionID As String, ByVal Note As String, ByVal SellerAssignedID As String, ByVal BilledQuantity As String, ByVal QuantityUnit As String, ByVal ProductName As String, ByVal ProductDescription As String, ByVal GrossPrice As String, ByVal GrossPriceCurrency As String, ByVal BasisQuantity As String, ByVal BasisQuantityUnitCode As String, ByVal AllowanceChargeIndicator As Boolean, ByVal AllowanceAmount As String, ByVal AllowanceAmountCurrencyID As String, ByVal AllowanceReason As String, ByVal NetPrice As String, ByVal NetPriceCurrencyID As String, ByVal NetPriceBasisQuantity As String, ByVal NetPriceBasisQauntityUnit As String, ByVal TaxTypeCode As String, ByVal TAXCategoryCode As String, ByVal TAXPercent As String, ByVal TaxExemptionReason As String, ByVal TotalAmount As String, ByVal TotalAmountCurrencyID As String, Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDScheme As String = "") As Integer

    ''' <summary>
    ''' Appends one trade item and returns its zero-based index, for example 0 for the first item.
    ''' Prices and quantities are stored as text, so the thread culture is switched to en-US for the
    ''' whole call and restored at the end.
    ''' </summary>
    Function AddProduct_Basic(ByVal BilledQuantity As String, ByVal QuantityUnit As String, ByVal ProductName As String, Optional ByVal ProductDescription As String = "", Optional ByVal GrossPrice As String = "", Optional ByVal NetPrice As String = "", Optional ByVal NetPriceBasisQuantity As String = "", Optional ByVal CurrencyID As String = "") As Integer

    ''' <summary>
    ''' Get returns "" for any index out of range, negative or not, and for a missing line. Set
    ''' grows the note list and the line list as needed, but never adds trade items. An index at or
    ''' beyond TradeItemsCount is ignored.
    ''' </summary>
    Property TradeItemNoteLine(ByVal TradeItemIndex As Integer, Optional ByVal NoteIndex As Integer = 0, Optional ByVal NoteLine As Integer = 0) As String

    ''' <summary>
    ''' Returns an empty array when the item or note index is out of range or the lookup throws.
    ''' </summary>
    ReadOnly Property TradeItemNotes(ByVal TradeItemIndex As Integer, Optional ByVal NoteIndex As Integer = 0) As String()

    ''' <summary>
    ''' When out of range, returns a note with empty content and empty codes rather than Nothing.
    ''' </summary>
    ReadOnly Property TradeItemNoteObject(ByVal TradeItemIndex As Integer, Optional ByVal NoteIndex As Integer = 0) As iXML.TradeItemNote

    ''' <summary>
    ''' Counts only the allowances attached to the gross price. Returns 0 when there are none or the
    ''' index is invalid.
    ''' </summary>
    ReadOnly Property TradeItemAllowanceCount(ByVal TradeItemIndex As Integer) As Integer

    ''' <summary>
    ''' Unlike the count above, this returns Nothing, not an empty array, when the index is invalid
    ''' or no allowances exist.
    ''' </summary>
    ReadOnly Property TradeItemAllowances(ByVal TradeItemIndex As Integer) As iXML.AppliedTradeAllowanceCharge()

    ''' <summary>
    ''' Returns 0 when the item has no note array, since reading Length on Nothing throws and the
    ''' exception is caught.
    ''' </summary>
    ReadOnly Property TradeItemNotesCount(ByVal TradeItemIndex As Integer) As Integer

    ''' <summary>
    ''' Set resizes to exactly value items, keeping existing ones: 5 keeps or creates indices 0 to 4
    ''' and drops any beyond. A value of 0 or less leaves the array untouched.
    ''' </summary>
    Property TradeItemsCount() As Integer

    ''' <summary>
    ''' Set replaces the whole invoice data at once.
    ''' </summary>
    Property ZUGFeRD_Structure() As iXML.ZUGFeRD

    ''' <summary>
    ''' These structure getters return the section as Object and return Nothing only if reading it
    ''' throws.
    ''' </summary>
    ReadOnly Property ExchangedDocumentContext_Structure() As Object

    ReadOnly Property HeaderExchangedDocument_Structure() As Object

    ReadOnly Property Buyer_Structure() As Object

    ReadOnly Property Seller_Structure() As Object

    ReadOnly Property SupplyChain_Structure() As Object

    ''' <summary>
    ''' Buyer selects the buyer's order reference, otherwise the seller's. A reference that is
    ''' Nothing is written back as "", so reading also changes the stored data.
    ''' </summary>
    ReadOnly Property OrderNumber(ByVal Buyer As Boolean) As String

    ''' <summary>
    ''' Matches tax entries typed "VAT" or "VA", ignoring case and surrounding spaces. The first
    ''' matching entry with a non-blank number wins. If all matching numbers are blank, the result
    ''' is "".
    ''' </summary>
    ReadOnly Property VATNumber(ByVal Buyer As Boolean) As String

    ''' <summary>
    ''' Same search as VATNumber, but for entries typed "FC".
    ''' </summary>
    ReadOnly Property TAXNumber(ByVal Buyer As Boolean) As String

    ''' <summary>
    ''' Returns 0 when no payment means exist.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansCount() As Integer

    ''' <summary>
    ''' Any invalid index or missing entry yields NotDefined.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansCode(ByVal Index As Integer) As iXML.Payment_Means

    ''' <summary>
    ''' Returns the type code as a number, or -1 when the lookup throws.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansCodeINT(ByVal Index As Integer) As Integer

    ''' <summary>
    ''' UseCreditor picks the creditor account, otherwise the debtor account. An IBAN that is
    ''' Nothing is written back as "". A bad index returns "".
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansIBAN(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String

    ''' <summary>
    ''' Same account choice and write-back of "" as the IBAN getter, applied to the bank's BIC.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansBIC(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String

    ''' <summary>
    ''' Same account choice and write-back of "" as the IBAN getter, applied to the bank name.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansBankName(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String

    ''' <summary>
    ''' Same account choice and write-back of "" as the IBAN getter, applied to the account holder
    ''' name.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansAccountName(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String

    ''' <summary>
    ''' A bad index returns a new, empty PaymentMeans instead of raising an error.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeans(ByVal Index As Integer) As iXML.PaymentMeans

    ReadOnly Property TradeSettlement_Structure() As Object

    ''' <summary>
    ''' returns the provided zugferd object with all the data
    ''' </summary>
    ReadOnly Property getZUGFeRD_StructureOBJ() As Object

    Sub setZUGFeRD_StructureOBJ(ByRef ZugferdObj As Object)

    ''' <summary>
    ''' Delivers the ZUGFeRD Monetary Summation Values
    ''' </summary>
    Function GetMonetarySummation(ByVal SummationType As iXML.SummationType) As String

    ''' <summary>
    ''' Adds an monetary summation value to the ZUGFeRD invoice
    ''' </summary>
    Sub AddMonetarySummation(ByVal Amount As String, ByVal SummationType As iXML.SummationType, Optional ByVal CurrencyID As String = "")

    Property PaymentTermsDescription(ByVal Index As Integer) As String

    Property PaymentTermsDate(ByVal Index As Integer) As String

    ''' <summary>
    ''' Returns 0 when the terms array is Nothing or cannot be read.
    ''' </summary>
    Function PaymentTermsCount() As Integer

    Sub removeTradePaymentTerms()

    Sub AddTradePaymentTerms(ByVal Description As String, Optional ByVal DueDate As String = "", Optional ByVal DueDateFormat As String = "", Optional ByVal DirectDebitMandateID As String = "", Optional ByVal PeriodUnit As String = "", Optional ByVal Period As String = "", Optional ByVal DiscountPercent As String = "", Optional ByVal DiscountAmount As String = "", Optional ByVal BasisOfDiscountAmount As String = "")

    ''' <summary>
    ''' Returns 0 when the charges array is Nothing or cannot be read; GetLogisticsServiceCharge
    ''' relies on this for its index check.
    ''' </summary>
    Function LogisticsServiceChargesCount() As Integer

    ''' <summary>
    '''   ZUGFeRD20: Description/Bezeichnung(BG-DEX-11/BT-DEX-014)
    ''' '''   ZUGFeRD 2.04: Description/Bezeichnung (H033/BT-110)
    ''' </summary>
    Sub GetLogisticsServiceCharge(ByVal Index As Integer, ByRef Description As String, ByRef AppliedAmount As String, ByRef AppliedAmountCurrencyID As String, ByRef TypeCode As String, ByRef CategoryCode As String, ByRef ApplicablePercent As String)

    ''' <summary>
    ''' Appends one shipping or service charge with exactly one tax entry. Errors are suppressed, so
    ''' a failing step leaves the entry partly filled rather than raising.
    ''' </summary>
    Sub AddLogisticsServiceCharge(ByVal Description As String, ByVal AppliedAmount As String, ByVal AppliedAmountCurrencyID As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal ApplicablePercent As String)

    Sub AddItemIncludedTradeTax(ByVal ItemIndex As Integer, ByVal CalculatedAmount As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal RateApplicablePercent As String, Optional ByVal ExemptionReason As String = "", Optional ByVal ExemptionReasonCode As String = "")

    ''' <summary>
    ''' Appends one allowance (ChargeIndicator False) or charge (True) at document level. Errors are
    ''' suppressed, like in the other add methods.
    ''' </summary>
    Sub AddTradeAllowanceCharge(ByVal ChargeIndicator As Boolean, ByVal BasisAmount As String, ByVal BasisAmountCurrencyID As String, ByVal ActualAmount As String, ByVal ActualAmountCurrencyID As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal TAXRateApplicablePercent As String, Optional ByVal Reason As String = "", Optional ByVal CalculationPercent As String = "", Optional ByVal ReasonCode As String = "", Optional ByVal SequenceNumeric As String = "")

    ''' <summary>
    ''' Returns 0 when there are no advance payments or the list cannot be read.
    ''' </summary>
    Function SpecifiedAdvancePaymentCount() As Integer

    ''' <summary>
    ''' On any index outside the lists, the ByRef outputs keep the values the caller passed in.
    ''' Check the count first, or preset the outputs, to tell "missing" from "empty".
    ''' </summary>
    Sub GetSpecifiedAdvancePaymentTax(ByVal index As Integer, ByVal TaxIndex As Integer, ByRef CalculatedAmount As String, Optional ByRef TypeCode As String = "", Optional ByRef ExemptionReason As String = "", Optional ByRef CategoryCode As String = "", Optional ByRef RateApplicablePercent As String = "")

    ''' <summary>
    ''' Copies the advance payment at index into the ByRef outputs, with Nothing fields returned as
    ''' "". If index is out of range, nothing is assigned. If an exception occurs, it is swallowed,
    ''' and outputs not yet assigned keep the caller's values.
    ''' </summary>
    Sub GetSpecifiedAdvancePayment(ByVal index As Integer, ByRef PaidAmount As String, Optional ByRef TaxCount As Integer = 0, Optional ByRef ReceivedDate As String = "", Optional ByRef ReceivedDateFormat As String = "102", Optional ByRef InvoiceNumber As String = "", Optional ByRef TypeCode As String = "", Optional ByRef InvoiceDate As String = "", Optional ByRef InvoiceDateFormat As String = "")

    ''' <summary>
    ''' Appends one advance payment with a single included tax entry, but only when PaidAmount is
    ''' not empty. Currency IDs are left empty. Any exception is swallowed, so the array may already
    ''' have grown by an entry that is only partly filled.
    ''' </summary>
    Sub AddSpecifiedAdvancePayment(ByVal PaidAmount As String, ByVal CalculatedTAXAmount As String, Optional ByVal ReceivedDate As String = "", Optional ByVal ReceivedDateFormat As String = "102", Optional ByVal TAXRatePercent As String = "", Optional ByVal TAXExemptionReason As String = "", Optional ByVal TAXTypeCode As String = "VAT", Optional ByVal TAXCategoryCode As String = "S", Optional ByVal InvoiceNumber As String = "", Optional ByVal TypeCode As String = "", Optional ByVal InvoiceDate As String = "", Optional ByVal InvoiceDateFormat As String = "")

    ''' <summary>
    ''' Appends one TradeTAX entry. Currencies are trimmed, upper-cased and filled in from each
    ''' other and from the invoice currency.
    ''' </summary>
    Sub AddTradeTax(ByVal CalculatedAmount As String, ByVal CalculatedAmountCurrencyID As String, ByVal BasisAmount As String, ByVal BasisAmountCurrencyID As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal ApplicablePercent As String, Optional ByVal ExemptionReason As String = "", Optional ByVal TaxPointDate As String = "", Optional ByVal TaxPointDateFormat As String = "", Optional ByVal DueDateTypeCode As String = "", Optional ByVal ExemptionReasonCode As String = "")

    Sub GetTradeAllowanceCharge(ByVal Item As Integer, ByRef ChargeIndicator As Boolean, ByRef CalculationPercent As String, ByRef BasisAmount As String, ByRef BasisQuantity As String, ByRef BasisQuantityUnitCode As String, ByRef ActualAmount As String, ByRef Reason As String, ByRef ReasonCode As String, Optional ByRef SequenceNumeric As String = "", Optional ByRef Currency As String = "", Optional ByRef TaxCount As Integer = 0)

    Sub GetTradeAllowanceChargeTax(ByVal Item As Integer, ByVal TaxItem As Integer, ByRef TaxRate As String, ByRef CategoryCode As String, ByRef TypeCode As String, ByRef TaxReason As String, ByRef CalculatedAmount As String)

    Property TradeAllowanceChargeItem(ByVal Item As Integer) As iXML.TradeAllowanceCharge

    ReadOnly Property TradeTaxes As Integer

    Sub TradeItemTaxValues(ByVal ItemNo As Integer, ByRef ApplicablePercent As String, ByRef CalculatedAmount As String, ByRef TypeCode As String, ByRef CategoryCode As String, ByRef Reason As String)

    ReadOnly Property TradeItemTax(ByVal ItemNo As Integer) As iXML.Trade_Tax

    Property TradeTaxItem(ByVal Item As Integer) As iXML.TradeTax

    Sub AddPaymentMeans(ByVal Payment_Type As iXML.Payment_Means, ByVal Comment As String, ByVal FinancialAccount_IBANID As String, Optional ByVal AccountName As String = "", Optional ByVal FinancialAccount_ProprietaryID As String = "", Optional ByVal BICID As String = "", Optional ByVal GermanBankleitzahlID As String = "", Optional ByVal BankName As String = "", Optional ByVal isDirectDebit As Boolean = False, Optional ByVal DirectDebitID As String = "", Optional ByVal DirectDebitAgencyID As String = "")

    ''' <summary>
    ''' Writes the invoice as a CSV with one row per trade item, with buyer and header fields
    ''' repeated on each row. Returns False without writing when the name does not end in
    ''' lowercase .csv or .txt, when there are no items, when no buyer name is found, or on any
    ''' exception, which is swallowed.
    ''' </summary>
    Function SaveAsXeroCSV(ByVal OutputCSV As String, Optional DoOverwrite As Boolean = False) As Boolean

    Sub AddPaymentMeans(ByVal Payment_Type As String, ByVal Comment As String, ByVal FinancialAccount_IBANID As String, Optional ByVal AccountName As String = "", Optional ByVal FinancialAccount_ProprietaryID As String = "", Optional ByVal BICID As String = "", Optional ByVal GermanBankleitzahlID As String = "", Optional ByVal BankName As String = "", Optional ByVal isDirectDebit As Boolean = False, Optional ByVal DirectDebitID As String = "", Optional ByVal DirectDebitAgencyID As String = "")

    Sub AddPaymentMeansCard(ByVal Payment_Type As String, ByVal Comment As String, ByVal CardNumber As String, ByVal CardholderName As String)

    Property PaymentReference As String

    Property CreditorReferenceID As String

    Property InvoiceCurrencyCode As String

    Property CompleteDate As String

    ''' <summary>
    ''' The date and format are stored untrimmed, and an empty date still overwrites the current
    ''' one. Only the format defaults to "102".
    ''' </summary>
    Sub Set_Actual_DeliveryDate(DeliveryDate As String, Optional DeliveryDateFormat As String = "102")

    Property ActualDeliveryDate As iXML.DocumentDate

    Property ActualDeliveryDateItem(Position As Integer) As iXML.DocumentDate

    ''' <summary>
    ''' Negative positions and blank dates are ignored. A blank format becomes "102", and both
    ''' strings are trimmed. Because the format is then never blank, every date stored through this
    ''' routine switches the profile to extended in the item setter.
    ''' </summary>
    Sub setActualDeliveryDateItem(Position As Integer, DeliveryDateTimeString As String, Optional DeliveryDateFormat As String = "102")

    ''' <summary>
    ''' The getter returns only the date part, even when the stored format is not "102". A blank
    ''' value leaves the existing delivery date untouched. A non-blank one is stored untrimmed with
    ''' format "102".
    ''' </summary>
    Property ActualDeliveryDate_102 As String

    Sub AddDocumentNote(Content As String, Optional SubjectCode As String = "", Optional ContentCode As String = "")

    Sub AddDeliveryNote(DocumentID As String, DocumentDate As String, DocumentDateFormat As String, Optional LineID As String = "")

    Property SellerPostCode As String

    Property SellerAddressLine1 As String

    Property SellerAddressLine2 As String

    Property SellerAddressLine3 As String

    Property SellerCity As String

    Property SellerCountry As String

    Property SellerState As String

    Property BuyerState As String

    Property BuyerPostCode As String

    Property BuyerAddressLine1 As String

    Property BuyerAddressLine2 As String

    Property BuyerAddressLine3 As String

    Property BuyerCity As String

    Property BuyerTradingBusinessName As String

    Property SellerTradingBusinessName As String

    Sub ReadSellerLegalID(ByRef LegalID As String, Optional ByRef Schema As String = "")

    Sub ReadBuyerLegalID(ByRef LegalID As String, Optional ByRef Schema As String = "")

    ''' <summary>
    ''' The Schema argument is used only by the setter; the getter returns just the value, and
    ''' ReadSellerLegalID returns the schema as well. Each assignment overwrites the schema, so
    ''' setting a value without a schema clears any earlier one.
    ''' </summary>
    Property SellerLegalID(Optional Schema As String = "") As String

    ''' <summary>
    ''' The Schema argument is used only by the setter; the getter returns just the value, and
    ''' ReadBuyerLegalID returns the schema as well. Each assignment overwrites the schema, so
    ''' setting a value without a schema clears any earlier one.
    ''' </summary>
    Property BuyerLegalID(Optional Schema As String = "") As String

    Property BuyerCountry As String

    Property SellerPersonalName As String

    Property SellerDepartment As String

    ''' <summary>
    ''' Setters store the trimmed value and turn Nothing into "". Getters write "" back into the
    ''' data when the field is Nothing, so even reading changes the stored state.
    ''' </summary>
    Property SellerTelephone() As String

    Property SellerFax() As String

    Property SellerEmail() As String

    Property BuyerPersonalName() As String

    Property BuyerDepartment() As String

    Property BuyerTelephone() As String

    Property BuyerFax() As String

    Property BuyerEmail() As String

    Property BuyerName() As String

    Property SellerName() As String

    Property SellerDescription() As String

    Property BuyerDescription() As String

    Property BuyerID() As String

    Property SellerID() As String

    Sub AddBuyerGlobalID(ByVal IDVal As String, ByVal IDType As String)

    Sub AddShipToTradePartyGlobalID(ByVal IDVal As String, ByVal IDType As String)

    Sub AddSellerGlobalID(ByVal IDVal As String, ByVal IDType As String)

    Sub AddContractReferencedDocument(ByVal IssuerAssignedID As String, Optional ByVal DocumentDate As String = "", Optional ByVal DocumentDateFormat As String = "")

    Sub GetContractReferencedDocument(ByRef IssuerAssignedID As String, Optional ByRef DocumentDate As String = "", Optional ByRef DocumentDateFormat As String = "")

    Sub GetSpecifiedProcuringProject(ByRef ProjectID As String, Optional ByRef ProjectName As String = "")

    Sub AddSpecifiedProcuringProject(ByVal ProjectID As String, Optional ByVal ProjectName As String = "")

    Sub AddSellerAssignedID(ByVal SellerAssignedID As String, Optional ByVal DocumentDate As String = "", Optional ByVal DocumentDateFormat As String = "")

    Sub AddBuyerAssignedID(ByVal BuyerAssignedID As String, Optional ByVal DocumentDate As String = "", Optional ByVal DocumentDateFormat As String = "")

    Sub AddBuyerOrderReferencedDocument(ByVal IssuerAssignedID As String, ByVal DocumentDate As String, ByVal DocumentDateFormat As String, Optional ByVal DocumentID As String = "", Optional ByVal LineID As String = "")

    Sub AddInvoiceeTradePartyTAX(ByVal TAXNumber As String, ByVal TAXType As String)

    Sub AddShipToTradePartyTAX(ByVal TAXNumber As String, ByVal TAXType As String)

    Sub AddShipFromTradePartyTAX(ByVal TAXNumber As String, ByVal TAXType As String)

    Sub AddBuyerTAX(ByVal TAXNumber As String, ByVal TAXType As String)

    Sub AddSellerTAX(ByVal TAXNumber As String, ByVal TAXType As String)

    Property BuyerReference As String

    Property ferdVersion As String

    Property Document_ID As String

    Property Document_Name As String

    Property Document_Type As iXML.DocumentType

    Property Document_TypeINT As Integer

    Property Document_Date As String

    Property Document_DateFormat As String

    Property Document_Language As String

    Property Document_IsCopy As Boolean

    Property Document_Note As iXML.DocumentNote()

    Function WriteAllBytes(path As String, bytes() As Byte) As Boolean

    Function ReadAllBytes(path As String) As Byte()

    Function ExtractXML(ByVal InvoicePath As String) As String

    Function InvoiceReferencedDocuments() As Integer

    Sub GetInvoiceReferencedDocument(ByVal Index As Integer, ByRef InvoiceReferencedDocument As String, ByRef InvoiceReferencedDocumentDate As String, Optional ByRef InvoiceReferencedDocumentDateFormat As String = "", Optional ByRef TypeCode As String = "")

    Function GetElectronicAddressSchemeNameFromValue(value As String) As String

    ReadOnly Property is_UBL As Boolean

    ''' <summary>
    ''' Convert a string to GlobalID
    ''' </summary>
    Function GlobalIDFromString(ByVal s As String) As iXML.GlobalIDSchemas

    ''' <summary>
    ''' Convert a GlobalID to string
    ''' </summary>
    Function GlobalID2String(ByVal c As iXML.GlobalIDSchemas) As String

    ''' <summary>
    ''' Convert string to ElectronicAddressScheme
    ''' </summary>
    Function ElectronicAddressSchemeFromString(ByVal s As String) As iXML.ElectronicAddressSchemes

    ''' <summary>
    ''' Convert ElectronicAddressScheme to string
    ''' </summary>
    Function ElectronicAddressSchemeToString(ByVal eas As iXML.ElectronicAddressSchemes) As String

    ''' <summary>
    ''' Gets or sets a note of the document.
    ''' </summary>
    Property Note(ByVal Index As Integer) As iXML.DocumentNote

    ''' <summary>
    ''' Get an single note
    ''' </summary>
    Sub getDocumentNote(ByVal Index As Integer, ByRef Content As String, Optional ByRef ContentCode As String = "", Optional ByRef SubjectCode As String = "")

    ''' <summary>
    ''' Number of notes
    ''' </summary>
    ReadOnly Property DocumentNotesCount() As Integer

    ''' <summary>
    ''' Sets the name of the log file
    ''' </summary>
    Function info() As Integer

    ''' <summary>
    ''' get infos about the payee
    ''' </summary>
    Sub GetPayeeTradeParty(Optional ByRef ID As String = "", Optional ByRef GlobalID As String = "", Optional ByRef GlobalIDScheme As String = "", Optional ByRef CompanyName As String = "", Optional ByRef RoleCode As String = "", Optional ByRef VAT As String = "", Optional ByRef PersonName As String = "", Optional ByRef DepartmentName As String = "", Optional ByRef PhoneNumber As String = "", Optional ByRef FAXNumber As String = "", Optional ByRef email As String = "", Optional ByRef Street1 As String = "", Optional ByRef Street2 As String = "", Optional ByRef Street3 As String = "", Optional ByRef PostCode As String = "", Optional ByRef City As String = "", Optional ByRef Country As String = "", Optional ByRef CountrySubDivisionName As String = "")

    ''' <summary>
    ''' Writes straight into ZUGFeRDData.TradeSettlement.PayeeTradeParty, so ZUGFeRDData must hold
    ''' that structure before the call. Every field is overwritten, including with "" when an
    ''' argument is Nothing or empty.
    ''' </summary>
    Sub SetPayeeTradeParty(ByVal ID As String, ByVal GlobalID As String, ByVal GlobalIDScheme As String, ByVal CompanyName As String, ByVal RoleCode As String, ByVal VAT As String, ByVal PersonName As String, ByVal DepartmentName As String, ByVal PhoneNumber As String, ByVal FAXNumber As String, ByVal email As String, ByVal Street1 As String, ByVal Street2 As String, ByVal Street3 As String, ByVal PostCode As String, ByVal City As String, ByVal Country As String, ByVal CountrySubDivisionName As String)

    ''' <summary>
    ''' Builds a header line while reading the first item, then one row per item. Rows are joined
    ''' with vbCrLf and there is no trailing line break. The header has 33 columns, so every row
    ''' must append exactly one value per header name, each after Seperator_Char except the first.
    ''' Adding a column needs both a header step under n = 0 and a value step in every branch.
    ''' Returns "" when there are no items. Unlike the other callers, this function uses an empty
    ''' Seperator_Char as given.
    ''' </summary>
    Function ReadTradeItemCSV(Optional Seperator_Char As String = ",") As String

    Function AssemblyVersion() As String

    ''' <summary>
    ''' Uses the same layout as the item export: a header taken while reading the first charge, then
    ''' one row per charge, eight columns in all. For example, a charge with basis 100.00, 10
    ''' percent, amount 10.00, reason Freight and no tax gives "1,100.00,10,10.00,Freight,,,".
    ''' Returns "" when there are no charges.
    ''' </summary>
    Function ReadTradeAllowanceChargesCSV(Optional Seperator_Char As String = ",") As String

    ''' <summary>
    ''' Each path argument is ByRef and does two jobs. If it contains both "." and "\", the export
    ''' is written to that file as UTF-8 with a byte order mark. Otherwise the CSV text is handed
    ''' back in the same argument, replacing what was passed. Returns True if at least one of the
    ''' five exports produced data.
    ''' </summary>
    Function CreateCSV(Optional ByRef SellerPath As String = "", Optional ByRef BuyerPath As String = "", Optional ByRef ItemsPath As String = "", Optional ByRef TotalsPath As String = "", Optional ByRef AllowancesPath As String = "", Optional DoOverWriteFiles As Boolean = False, Optional Seperator_Char As String = ",") As Boolean

    Function ImportCSV(Optional ByRef SellerPath As String = "", Optional ByRef BuyerPath As String = "", Optional ByRef ItemsPath As String = "", Optional ByRef TotalsPath As String = "", Optional ByRef AllowancesPath As String = "", Optional SeperatorChar As String = ",", Optional ImportCharacterSet As String = "", Optional ByVal deliverto As String = "", Optional ByVal deliverfrom As String = "") As Boolean

    Property Exchanged_Document_Context As iXML.ExchangedDocumentContext

    Property ZUGFeRD_Profile As iXML.ZUGFeRDProfile

    Property ZUGFeRD_TestIndikator As Boolean

    Sub AddFile2Attach(FilePath As String)

    Property Files2Attach As String()

    Sub DoStartupWork()

    WriteOnly Property Licensekey As String

    Function is_Licensed(LicenseKey As String) As Boolean

    Sub Create_Invoice(InvoiceID As String, Optional InvoiceNote As String = "", Optional InvoiceDate As String = "", Optional InvoiceDateFormat As String = "", Optional InvoiceName_FreeText As String = "", Optional InvoiceLanguageID_2Letter_ISO As String = "", Optional CurrencyID As String = "")

    Function CreateInvoiceObject(InvoiceID As String, Optional InvoiceNote As String = "", Optional InvoiceDate As String = "", Optional InvoiceDateFormat As String = "", Optional InvoiceName_FreeText As String = "", Optional InvoiceLanguageID_2Letter_ISO As String = "", Optional CurrencyID As String = "") As Object

    Function CreateNewInvoice(ByVal InvoiceID As String, Optional ByVal InvoiceNote As String = "", Optional ByVal InvoiceDate As String = "", Optional ByVal InvoiceDateFormat As String = "", Optional ByVal InvoiceName_FreeText As String = "", Optional ByVal InvoiceLanguageID_2Letter_ISO As String = "", Optional ByVal CurrencyID As String = "") As Boolean

    ''' <summary>
    ''' Create a new invoice
    ''' </summary>
    Function CreateInvoice(ByVal InvoiceID As String, Optional ByVal InvoiceNote As String = "", Optional ByVal InvoiceDate As String = "", Optional ByVal InvoiceDateFormat As String = "", Optional ByVal InvoiceName_FreeText As String = "", Optional ByVal InvoiceLanguageID_2Letter_ISO As String = "", Optional ByVal CurrencyID As String = "") As iXML.ZUGFeRD

    ''' <summary>
    ''' Appends a note. Blank content is ignored, content and subject are trimmed, and ContentCode
    ''' is always empty.
    ''' </summary>
    Sub Add_Invoice_Document_Note(ByVal Content As String, ByVal SubjectCode As String)

    ''' <summary>
    ''' If any index is out of range, the ByRef arguments keep their incoming values. Stored Nothing
    ''' values come back as "".
    ''' </summary>
    Sub getApplicableProductCharacteristics(ByVal ProductIndex As Integer, ByVal CharacteristicsIndex As Integer, ByRef Description As String, ByRef Value As String, Optional ByRef TypeCode As String = "", Optional ByRef ValueMeasure As String = "", Optional ByRef ValueMeasureUnitCode As String = "")

    ''' <summary>
    ''' Returns the new number of characteristics, or 0 when the product does not exist or the index
    ''' is negative. Example: with 2 existing, the array grows to 3, index 2 is written and 3 is
    ''' returned.
    ''' </summary>
    Function addApplicableProductCharacteristics(ByVal ProductIndex As Integer, ByVal Description As String, ByVal Value As String, Optional ByVal TypeCode As String = "", Optional ByVal ValueMeasure As String = "", Optional ByVal ValueMeasureUnitCode As String = "") As Integer

    Sub SetIncludedNote(ByVal Content As String, Optional ByVal SubjectCode As String = "", Optional ByVal ContentCode As String = "")

    ''' <summary>
    ''' Every step has its own Try so cleanup always runs to the end. UnloadAll runs before the
    ''' reference is dropped.
    ''' </summary>
    Sub UnloadEverything()

    ''' <summary>
    ''' Always saves as the xInvoice version. Any exception becomes False.
    ''' </summary>
    Function Save_XMLDoc(ByVal XMLPath As String, ByVal LicenseKey As String) As Boolean

    ''' <summary>
    ''' Builds the invoice XML and writes it to XMLPath. Returns True only when the file exists
    ''' afterwards: in the check loop it must also be over 100 bytes, and the rewrite steps below
    ''' must then find it again. On failure Last_Error holds the first error recorded. A
    ''' ZUGFeRDInvoiceStandard of auto keeps the current ZUGfeRDStandard.
    ''' </summary>
    Function SaveXML(ByVal XMLPath As String, Optional ByVal LicenseKey As String = "", Optional ByRef ZUGFeRDInvoiceStandard As iXML.ZUGFeRDVersion = iXML.ZUGFeRDVersion.xInvoice) As Boolean

    Function LoadXML(XMLPath As String, Optional LicenseKey As String = "") As System.Xml.XmlDocument

    ''' <summary>
    ''' All exceptions are swallowed, so any failure returns False.
    ''' </summary>
    Function FillZUGFeRD_Structure(XMLPath As String, Optional Licensekey As String = "") As Boolean

    ''' <summary>
    ''' Reads and writes the parsed copy flag directly. Parsing only changes it when a CopyIndicator
    ''' holds non-blank text.
    ''' </summary>
    Property InvoiceIsCopy As Boolean

    ''' <summary>
    ''' Counts the buyer's referenced documents, including entries that ReDim Preserve created for
    ''' skipped indexes and that were never filled. Any exception gives 0.
    ''' </summary>
    Function AdditionalReferencedFileCount() As Integer

    ''' <summary>
    ''' Returns the decoded attachment of entry Index and fills the ByRef outputs, with "" for each
    ''' null field.
    ''' </summary>
    Function GetAdditionalReferencedFile(ByVal Index As Integer, ByRef ID As String, ByRef FileName As String, ByRef MimeType As String, ByRef IssuerAssignedID As String, Optional ByRef LineID As String = "", Optional ByRef TypeCode As String = "", Optional ByRef ReferenceTypeCode As String = "", Optional ByRef Document_Date As String = "", Optional ByRef Name As String = "") As Byte()

    Function GetLineItemReferencedDocument(ByVal LineIndex As Integer, ByRef URIID As String, ByRef FileName As String, ByRef MimeType As String, ByRef IssuerAssignedID As String, Optional ByRef LineID As String = "", Optional ByRef TypeCode As String = "", Optional ByRef ReferenceTypeCode As String = "", Optional ByRef Document_Date As String = "") As Byte()

    ''' <summary>
    ''' Returns the signed bytes of the file at XMLPath. Returns Nothing when no licence is in
    ''' effect, the path is empty or the file does not exist.
    ''' </summary>
    Function SignXML(XMLPath As String, CertHash As String, Optional ByRef XMLData As System.Xml.XmlElement = Nothing, Optional ByVal Licensekey As String = "") As Byte()

    ''' <summary>
    ''' Signs XMLInputPath and writes the result to XMLOutPutPath. Returns True only if the output
    ''' file exists after writing. An existing output is left untouched and False returned unless
    ''' DoOverWrite is set.
    ''' </summary>
    Function Sign_XML(XMLInputPath As String, XMLOutPutPath As String, CertHash As String, Optional DoOverWrite As Boolean = False, Optional LicenseKey As String = "") As Boolean

    ''' <summary>
    ''' Reading this property is not free of side effects. A non-blank stored value sets isKOSIT,
    ''' switches the standard to xInvoice and raises a basic profile to comfort, the same as the
    ''' setter does.
    ''' </summary>
    Property BusinessProcessSpecifiedDocumentContextParameter As String

    ''' <summary>
    ''' Entry point for callers that pass the reference kind as a plain integer: 0, 1, 2, 3, 4 and
    ''' 14 map to the WhichReferencedDocument values of the same number; any other number counts as
    ''' NotSpecified. The result is whatever Add_ReferencedFile returns.
    ''' </summary>
    Function Add_ReferencedFileVBA(ByVal ReferencedFileType As Integer, ByVal PositionNO As Integer, ByVal FilePath As String, ByVal IssuerAssignedID As String, ByVal URIID As String, ByVal LineID As String, ByVal TypeCode As String, ByVal Name As String, ByVal ReferenceTypeCode As String, ByVal IssueDateTime As String, ByVal Document_DateFormat As String, ByVal MimeType As String) As Boolean

    ''' <summary>
    ''' Stores one invoice reference on the settlement of item PositionNO. Each call replaces the
    ''' reference that item already held. Returns True only when IssuerAssignedID is non-blank, but
    ''' the structure is stored in either case.
    ''' </summary>
    Function Add_SpecifiedLineTradeSettlement_InvoiceReferencedDocument(ByVal PositionNO As Integer, ByVal IssuerAssignedID As String, ByVal TypeCode As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "") As Boolean

    ''' <summary>
    ''' Reads the invoice reference of one line item. PositionNO is a zero-based index into
    ''' TradeItems. When the index is past the end, the outputs keep their incoming values, with
    ''' Nothing turned into "". Any exception is swallowed.
    ''' </summary>
    Sub get_SpecifiedLineTradeSettlement_InvoiceReferencedDocument(ByVal PositionNO As Integer, ByRef IssuerAssignedID As String, ByRef TypeCode As String, Optional ByRef IssueDateTime As String = "", Optional ByRef Document_DateFormat As String = "")

    ''' <summary>
    ''' Reads entry ID (zero-based) of a line's additional referenced documents. Both indexes are
    ''' bounds-checked, and a miss leaves the normalized incoming values.
    ''' </summary>
    Sub get_SpecifiedLineTradeSettlement_AdditionalReferencedDocument(ByVal PositionNO As Integer, ByVal ID As Integer, ByRef TypeCode As String, Optional ByRef IssuerAssignedID As String = "", Optional ByRef ReferenceTypeCode As String = "")

    ''' <summary>
    ''' Reads account ItemNo of line PositionNO. Both are zero-based, and an out-of-range index
    ''' leaves the normalized inputs.
    ''' </summary>
    Sub Get_SpecifiedLineTradeSettlement_ReceivableSpecifiedTradeAccountingAccount(ByVal PositionNO As Integer, ByVal ItemNo As Integer, ByRef ID As String, Optional ByRef TypeCode As String = "")

    ''' <summary>
    ''' Appends one receivable accounting account to a line item. The entry is appended whether or
    ''' not ID is given. The return value only reports whether a non-empty ID was supplied.
    ''' </summary>
    Function Add_SpecifiedLineTradeSettlement_ReceivableSpecifiedTradeAccountingAccount(ByVal PositionNO As Integer, ByVal ID As String, Optional ByVal TypeCode As String = "") As Boolean

    ''' <summary>
    ''' Appends one additional referenced document to a line item. The result is True only when
    ''' TypeCode is non-empty. IssuerAssignedID and ReferenceTypeCode are optional. Date fields stay
    ''' "".
    ''' </summary>
    Function Add_SpecifiedLineTradeSettlement_AdditionalReferencedDocument(ByVal PositionNO As Integer, ByVal TypeCode As String, Optional ByVal IssuerAssignedID As String = "", Optional ByVal ReferenceTypeCode As String = "") As Boolean

    ''' <summary>
    ''' Reads a file and stores it as an attachment of the line item PositionNO. The result is True
    ''' only when that assignment raised no error. Validation failures record only the first message
    ''' in LastError, because an earlier error is never overwritten.
    ''' </summary>
    Function Add_ReferencedFile(ByVal ReferencedFileType As iXML.WhichReferencedFile, ByVal PositionNO As Long, ByVal FilePath As String, ByVal IssuerAssignedID As String, ByVal URIID As String, ByVal LineID As String, ByVal TypeCode As String, Optional ByVal Name As String = "", Optional ByVal ReferenceTypeCode As String = "", Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal MimeType As String = "") As Boolean

    ''' <summary>
    ''' Reads a file and adds it as an additional referenced document of the whole invoice. Path
    ''' checks and LastError handling match Add_ReferencedFile.
    ''' </summary>
    Function Add_AdditionalReferencedFile(ByVal FilePath As String, ByVal IssuerAssignedID As String, ByVal URIID As String, Optional ByVal TypeCode As String = "916", Optional ByVal Name As String = "", Optional ByVal ReferenceTypeCode As String = "", Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal MimeType As String = "") As Boolean

    ''' <summary>
    ''' Maps plain integer codes to WhichReferencedDocument so callers can pass numbers instead of
    ''' the enum. Codes 0 to 4 and 14 are mapped; any other number counts as NotSpecified.
    ''' </summary>
    Function Add_ReferencedDocumentVBA(ByVal Doctype As Integer, ByVal PositionNo As Integer, ByVal IssuerAssignedID As String, ByVal ReferencedLineID As String, ByVal IssueDateTime As String, ByVal Document_DateFormat As String) As Boolean

    ''' <summary>
    ''' Reads back one referenced document of a line item. PositionNo is a zero-based index into
    ''' TradeItems. The ByRef outputs are never returned as Nothing. If nothing is found or
    ''' anything throws, they keep the caller's values with Nothing turned into "".
    ''' </summary>
    Sub Read_ReferencedDocument(ByVal Doctype As iXML.WhichReferencedDocument, ByVal PositionNo As Long, ByRef IssuerAssignedID As String, ByRef ReferencedLineID As String, Optional ByRef IssueDateTime As String = "", Optional ByRef Document_DateFormat As String = "")

    ''' <summary>
    ''' Stores a referenced document on one line item, or appends a global one to the buyer. It
    ''' returns True only when a Doctype case stored the entry. Errors never reach the caller
    ''' and only show up as False.
    ''' </summary>
    Function Add_ReferencedDocument(ByVal Doctype As iXML.WhichReferencedDocument, ByVal PositionNo As Long, ByVal IssuerAssignedID As String, ByVal ReferencedLineID As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "") As Boolean

    ''' <summary>
    ''' Returns 0 when the buyer has no additional documents or the lookup throws.
    ''' </summary>
    Function AdditionalReferencedDocumentCount() As Integer

    ''' <summary>
    ''' Reads the additional document at a zero-based Index. A negative or too large Index, or
    ''' an entry whose ID is Nothing, leaves the outputs as the caller passed them with Nothing
    ''' turned into "".
    ''' </summary>
    Sub ReadAdditionalReferencedDocument(ByVal Index As Integer, ByRef IssuerAssignedID As String, ByRef URIID As String, Optional ByRef TypeCode As String = "", Optional ByRef Name As String = "", Optional ByRef MimeCode As String = "", Optional ByRef FileName As String = "", Optional ByRef IssueDateTime As String = "", Optional ByRef Document_DateFormat As String = "", Optional ByRef ReferenceTypeCode As String = "", Optional ByRef MimeType As String = "")

    ''' <summary>
    ''' Appends one additional document to the buyer's list. Errors are suppressed, and no
    ''' result is returned.
    ''' </summary>
    Sub Add_AdditionalReferencedDocument(ByVal IssuerAssignedID As String, ByVal URIID As String, Optional ByVal TypeCode As String = "916", Optional ByVal Name As String = "", Optional ByVal MimeCode As String = "", Optional ByVal FileName As String = "", Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal ReferenceTypeCode As String = "", Optional ByVal MimeType As String = "")

    ''' <summary>
    ''' Appends a preceding invoice to the settlement. A blank IssuerAssignedID adds nothing.
    ''' Exceptions are swallowed.
    ''' </summary>
    Sub AddInvoiceReferencedDocument(ByVal IssuerAssignedID As String, ByVal ReferenceTypeCode As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "102")

    ''' <summary>
    ''' Appends an additional document by ID. ReferenceTypeCode is stored as its TypeCode.
    ''' </summary>
    Sub AddAdditionalReferencedDocument(ByVal ID As String, ByVal ReferenceTypeCode As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal LineID As String = "")

    Function getDespatchAdviceReferencedDocument(Optional ByRef FormattedIssueDateTime As String = "", Optional ByRef Format As String = "") As String

    Sub SetDespatchAdviceReferencedDocument(ByVal IssuerAssignedID As String, Optional ByVal FormattedIssueDateTime As String = "", Optional ByVal Format As String = "")

    Function getReceivingAdviceReferencedDocument(Optional ByRef FormattedIssueDateTime As String = "", Optional ByRef Format As String = "") As String

    Function getDeliveryNoteReferencedDocument(Optional ByRef FormattedIssueDateTime As String = "", Optional ByRef Format As String = "") As String

    Sub SetReceivingAdviceReferencedDocument(ByVal IssuerAssignedID As String, Optional ByVal FormattedIssueDateTime As String = "", Optional ByVal Format As String = "")

    Sub SetActualDeliveryDate(ByVal OccurrenceDateTime As String, Optional ByVal Format As String = "102")

    Sub GetActualDeliveryDate(ByRef OccurrenceDateTime As String, Optional ByRef Format As String = "102")

    Sub SetCompleteDate(ByVal CompleteDateTime As String, Optional ByVal Format As String = "102")

    Sub GetCompleteDate(ByRef CompleteDateTime As String, Optional ByRef Format As String = "102")

    ''' <summary>
    ''' This is not the exact reverse of VatCategoryCode. "E" always comes back as ExemptFromTax and
    ''' "G" as FreeExportItem. Any unknown or empty code gives StandardRate.
    ''' </summary>
    Function GetVatTypeByCategoryCode(ByVal code As String) As iXML.VAT_Category

    Function Ascii2PDF(ByVal AsciiText As String, Optional ByVal OutputFile As String = "", Optional ByVal Font_name As String = "", Optional ByVal Font_Size As Double = 0, Optional ByVal Line_Distance As Double = 0, Optional ByVal LetterHeadPath As String = "", Optional ByVal LetterheadOnFirstPageOnly As Boolean = False) As Boolean

    Function ExportZUGFeRDXML2Disk(ByVal InputPDFPath As String, ByVal OutputXMLPath As String, Optional ByVal Licensekey As String = "", Optional ByVal DoOverwrite As Boolean = False) As Boolean

    ''' <summary>
    ''' Never throws and never returns Nothing. Failures and empty results both yield a zero-length
    ''' array with DataLenght 0.
    ''' </summary>
    Function GetZUGFeRD_XMLfromPDF(ByVal InputPDF As String, Optional ByVal Licensekey As String = "", Optional ByRef DataLenght As Integer = 0) As Byte()

    Function ConvertPDF2PDFA(ByVal InputPDF As String, ByVal OutputPDF As String, ByVal Licensekey As String, Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean

    Function AddAttachments2PDF(ByVal InputPDF As String, ByVal AttachmentFileList() As String, ByVal OutPutPDF As String, ByVal DoOverWrite As Boolean, ByVal Licensekey As String) As Boolean

    ''' <summary>
    ''' Deprecated
    ''' </summary>
    Function GetZUGFeRD_XMLfromPDFStream(ByVal InputPDFStream As System.IO.Stream, Optional ByVal Licensekey As String = "") As Byte()

    Function GetFileAsMemoryStream(ByRef FileName As String) As System.IO.MemoryStream

    Function GetStreamAsByteArray(ByRef InputStream As System.IO.Stream) As Byte()

    Function GetZUGFeRD_XMLStreamfromPDFStream(ByVal InputPDFStream As System.IO.Stream, Optional ByVal Licensekey As String = "") As System.IO.Stream

    Function MergeXMLStreamIntoPDFStream(ByVal XMLData As System.IO.Stream, ByVal PDFInputStream As System.IO.Stream, ByRef PDFOutputStream As System.IO.Stream, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean

    Function MergeXMLIntoTargetPDF(ByVal XMLPath As String, ByVal PDFInputPath As String, ByVal PDFOutputPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean

    Function MergeXMLIntoPDF(ByVal XMLPath As String, ByVal PDFInputPath As String, ByVal PDFOutputPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean

    Function MergeXMLIntoPDFWait4PDF(ByVal XMLPath As String, ByVal PDFInputPath As String, ByVal PDFOutputPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal waitTimeInMilliseconds As Integer = 0, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean

    ''' <summary>
    ''' The key is taken from the first non-empty source in this order: the argument,
    ''' LicenseString, PlainHelper.DotNetLicenseKey, then registry entries for ZUGFeRD,
    ''' ZUGFeRDsdk and PDFViewer.
    ''' </summary>
    Function PrintPDFDocument(ByVal FileName As String, ByVal LicenseKey As String, Optional ByRef PrinterName As String = "", Optional ByVal AutoRotate As Boolean = True, Optional ByVal AutoScaling As Boolean = True, Optional ByRef PrintTitle As String = "", Optional ByVal Password As String = "", Optional ByVal StartPage As Integer = -1, Optional ByVal EndPage As Integer = -1) As Boolean

    ''' <summary>
    ''' Calls that lock the same asdf object run one at a time, so they cannot share Strings2Delete
    ''' or the temp template file. asdf must hold an object before the call, because SyncLock on
    ''' Nothing throws.
    ''' </summary>
    Function CreateDocFromXML(XMLPath As String, OutputDocPath As String, Optional ByRef DocxTemplatePath As String = "", Optional Licensekey As String = "", Optional DoOverWrite As Boolean = True, Optional AdditionalAttachment As String = "", Optional ConverDecimalDot2Comma As Boolean = False) As Boolean

    ''' <summary>
    ''' Returns True only when a .docx, .doc or .rtf input produced an output file. The reason for
    ''' any failure is left in Last_Error.
    ''' </summary>
    Function ConvertDOCX2PDF(ByVal Input_DOCX_Path As String, Optional ByRef Output_PDF_Path As String = "", Optional ByVal DoOverWrite As Boolean = True, Optional ByVal Licensekey As String = "", Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean

    ''' <summary>
    ''' Returns the library's result. The error text is returned through LastErrorSTR, and
    ''' Last_Error is not used.
    ''' </summary>
    Function SignPDF(ByVal InputPDFPath As String, ByVal Licensekey As String, Optional ByVal CertificateSerialNumber As String = "", Optional ByVal SignatureHashtype As Integer = 2, Optional ByVal SignReason As String = "I have seen this document", Optional ByVal SignContact As String = "", Optional ByVal SignLocation As String = "", Optional ByVal OutputPDFPath As String = "", Optional ByVal SignatureImagePath As String = "", Optional ByVal SignatureLeft As Double = 0, Optional ByVal SignatureTop As Double = 0, Optional ByVal SignatureWidth As Double = 0, Optional ByVal SignatureHeight As Double = 0, Optional ByVal SignPage As Integer = 1, Optional ByVal InputPDFPassword As String = "", Optional ByVal DoOverWrite As Boolean = True, Optional ByVal TSAURL As String = "", Optional ByVal signatureLength As Integer = 30000, Optional ByVal SizeIsPercent As Boolean = False, Optional ByVal ForceSettingsGUI As Boolean = False, Optional ByVal StopIfCertNotFound As Boolean = False, Optional ByRef LastErrorSTR As String = "", Optional ByVal DoCAdES As Boolean = False, Optional ByVal IncludeCRL As Boolean = False, Optional ByVal PIN As String = "", Optional ByRef CertificateEmailAddress As String = "", Optional ByVal RenderText As String = "", Optional ByVal RenderOnImage As Boolean = False, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing) As Boolean

    Function LoadPDF2Mem(ByVal PDFFilePath As String, Optional ByVal OwnwerPass As String = "", Optional ByVal LicenseKey As String = "") As Boolean

    Sub CloseAll()

    Function SaveAttachment(ByVal TargetPath As String, ByVal Index As Integer, Optional ByVal DoOverWrite As Boolean = False) As Boolean

    ''' <summary>
    ''' Never throws: any failure is reported as False, and the reasons can be read from
    ''' GetXSDValidationErrors.
    ''' </summary>
    Function ValidateXmlAgainstXsd(ByVal xmlPath As String, ByVal xsdPath As String, Optional ByVal schemaNamespace As String = Nothing) As Boolean

    Function GetXSDValidationErrors() As System.Collections.Generic.List(Of String)


#Region "Enums"

    ''' <summary>
    ''' The e-invoice standard written: ZUGFeRD (1.x namespaces) or xInvoice (EN 16931 / XRechnung
    ''' namespaces). auto leaves the choice to the constructor, which then takes ZUGFeRD.
    ''' </summary>
    Enum ZUGFeRDVersion
        ZUGFeRD = 0
        xInvoice = 1
        auto = 2
    End Enum

    ''' <summary>
    ''' Profiles in rising order; the code only ever raises a profile (basic, comfort, extended).
    ''' </summary>
    Enum ZUGFeRDProfile
        basic = 0
        comfort = 1
        extended = 2
    End Enum

    ''' <summary>
    ''' One member per amount of the document's monetary summation.
    ''' </summary>
    Enum SummationType
        LineTotalAmount
        ChargeTotalAmount
        AllowanceTotalAmount
        TaxBasisTotalAmount
        TaxTotalAmount
        RoundingAmount
        GrandTotalAmount
        TotalPrepaidAmount
        DuePayableAmount
    End Enum

    ''' <summary>
    ''' Document type codes (UNTDID 1001); the number is written as ram:TypeCode. NotDefined (0)
    ''' marks a missing or unreadable code.
    ''' </summary>
    Enum DocumentType
        NotDefined = 0
        PartialInvoice = 326
        Invoice = 380
        CreditNote = 381
        Corrected = 384
        PrepaymentInvoice = 386
        SelfBilledInvoice = 389
    End Enum

    ''' <summary>
    ''' Payment means codes (UNTDID 4461); the number is written as the payment means TypeCode.
    ''' OTHER is the lowest code that is written, so an entry left at 0 gets no TypeCode.
    ''' </summary>
    Enum Payment_Means
        NotDefined = 1
        OTHER = 1
        InCash = 10
        Cheque = 20
        CreditTransfer = 30
        DebitTransfer = 31
        PaymentToBankAccount = 42
        BankCard = 48
        DirectDebit = 49
        StandingAgreement = 57
        SEPACreditTransfer = 58
        SEPADirectDebit = 59
        ClearingBetweenPartners = 97
    End Enum

    ''' <summary>
    ''' Which referenced document is meant; the numbers are the codes the VBA entry points take.
    ''' </summary>
    Enum WhichReferencedDocument
        NotSpecified = 0
        BuyerOrderReferencedDocument = 1
        QuotationReferencedDocument = 2
        ContractReferencedDocument = 3
        UltimateCustomerOrderReferencedDocument = 4
        GLOBAL_UltimateCustomerOrderReferencedDocument = 14
    End Enum

    ''' <summary>
    ''' Where a referenced file is attached.
    ''' </summary>
    Enum WhichReferencedFile
        LineItem_AdditionalReferencedDocument = 0
    End Enum

    ''' <summary>
    ''' VAT exemption reason codes (VATEX); the code is the member name with "_" read as "-".
    ''' </summary>
    Enum TaxExemptionReasonCodes
        VATEX_EU_79_C
        VATEX_EU_132
        VATEX_EU_143
        VATEX_EU_148
        VATEX_EU_151
        VATEX_EU_309
        VATEX_EU_AE
        VATEX_EU_D
        VATEX_EU_F
        VATEX_EU_G
        VATEX_EU_I
        VATEX_EU_IC
        VATEX_EU_O
        VATEX_EU_J
        VATEX_FR_FRANCHISE
        VATEX_FR_CNWVAT
    End Enum

    ''' <summary>
    ''' Global identifier schemes; the values are the ISO 6523 ICD codes.
    ''' </summary>
    Enum GlobalIDSchemas
        Unknown = 0
        Sirene = 2
        SiretCode = 9
        Swift = 21
        DUNS = 60
        GLN = 88
        EAN = 160
        ODETTE = 177
        CompanyNumber = 208
    End Enum

    ''' <summary>
    ''' VAT categories; VatCategoryCode maps them to the UNTDID 5305 letters.
    ''' </summary>
    Enum VAT_Category
        StandardRate
        ZeroRatedGoods
        ExemptFromTax
        VATReverseCharge
        VATExempt
        IntraCommunitySupply
        FreeExportItem
        OutsideScopeOfTax
        CanaryIslands
        CeutaMelilla
        TravelAgentVAT
        ExportOutsideEU
        WorksOfArt
        CollectorsItemAndAntique
        SecondHandGoods
        TransferredVATItaly
    End Enum

    ''' <summary>
    ''' Electronic address schemes (EAS); the values are the numeric scheme codes, so
    ''' [Enum].GetName finds a member from its code.
    ''' </summary>
    Enum ElectronicAddressSchemes
        EanLocationCode = 88
        LeitwegID = 204
        HungaryVatNumber = 9910
        AustriaVatNumber = 9914
        AndorraVatNumber = 9922
        AlbaniaVatNumber = 9923
        BosniaAndHerzegovinaVatNumber = 9924
        BelgiumVatNumber = 9925
        BulgariaVatNumber = 9926
        SwitzerlandVatNumber = 9927
        CyprusVatNumber = 9928
        CzechRepublicVatNumber = 9929
        GermanyVatNumber = 9930
        EstoniaVatNumber = 9931
        UnitedKingdomVatNumber = 9932
        GreeceVatNumber = 9933
        CroatiaVatNumber = 9934
        IrelandVatNumber = 9935
        LiechtensteinVatNumber = 9936
        LithuaniaVatNumber = 9937
        LuxemburgVatNumber = 9938
        LatviaVatNumber = 9939
        MonacoVatNumber = 9940
        MontenegroVatNumber = 9941
        MacedoniaVatNumber = 9942
        MaltaVatNumber = 9943
        NetherlandsVatNumber = 9944
        PolandVatNumber = 9945
        PortugalVatNumber = 9946
        RomaniaVatNumber = 9947
        SerbiaVatNumber = 9948
        SloveniaVatNumber = 9949
        SlovakiaVatNumber = 9950
        SanMarinoVatNumber = 9951
        TurkeyVatNumber = 9952
        HolySeeVatNumber = 9953
        SwedishVatNumber = 9955
        BelgianCrossroad = 9956
        FrenchVatNumber = 9957
        GermanLeitwegID = 9958
        EmployerIdentificationNumber = 9959
    End Enum

#End Region

#Region "Structures"

    ''' <summary>
    ''' The whole invoice. All parts are structures with public fields: a new value, a local or a
    ''' ReDim-ed array element is usable at once, without New.
    ''' </summary>
    Structure ZUGFeRD
        Public SpecifiedExchangedDocumentContext As ExchangedDocumentContext
        Public HeaderExchangedDocument As HeaderExchangedDocument
        Public Seller As TradeParty
        Public Buyer As TradeParty
        Public SupplyChain As SupplyChain
        Public TradeItems() As TradeItem
        Public TradeSettlement As TradeSettlement
        Public VersionProperties As VersionProperties
    End Structure

    Structure ExchangedDocumentContext
        Public TestIndicator As Boolean
        Public BusinessProcessSpecifiedDocumentContextParameter As String
        Public GuidelineSpecifiedDocumentContextParameter As ZUGFeRDProfile
        Public GuidelineSpecifiedDocumentContextParameterSTR As String
    End Structure

    Structure HeaderExchangedDocument
        Public Document_ID As String
        Public Document_Name As String
        Public Document_Type As DocumentType
        Public Document_Date As String
        Public Document_DateFormat As String
        Public Complete_Date As String
        Public Complete_DateFormat As String
        Public Document_Language As String
        Public Document_IsCopy As Boolean
        Public Document_Note() As DocumentNote
        Public LP As String
        Public VIN As String
        Public Reference1 As String
        Public Reference2 As String
    End Structure

    Structure DocumentNote
        Public Content As String
        Public ContentCode As String
        Public SubjectCode As String
    End Structure

    ''' <summary>
    ''' A party: seller, buyer, ship-to, ship-from, invoicee or payee.
    ''' </summary>
    Structure TradeParty
        Public ID As String
        Public GlobalID As TradePartyGlobalID
        Public Name As String
        Public TradingBusinessName As String
        Public Description As String
        Public CompanyLegalForm As String
        Public LegalID As LegalID
        Public RoleCode As String
        Public PersonName As String
        Public Department As String
        Public Telephone As String
        Public FAX As String
        Public email As String
        Public URIUniversalCommunication As UniversalCommunication
        Public AddressLine1 As String
        Public AddressLine2 As String
        Public AddressLine3 As String
        Public PostCode As String
        Public City As String
        Public CountrySubDivisionName As String
        Public Country As String
        Public TAX() As TAX
        Public BuyerReference As String
        Public OrderReferencedDocument As OrderReferencedDocument
        Public AdditionalReferencedDocument() As OrderReferencedDocument
        Public UltimateCustomerOrderReferencedDocument() As OrderReferencedDocument
    End Structure

    ''' <summary>
    ''' Type is the ISO 6523 scheme code as text (e.g. "0088").
    ''' </summary>
    Structure TradePartyGlobalID
        Public Type As String
        Public Value As String
    End Structure

    Structure LegalID
        Public Value As String
        Public Schema As String
    End Structure

    Structure UniversalCommunication
        Public URIID As String
        Public schemeID As String
    End Structure

    Structure TAX
        Public TAXNumber As String
        Public TAXType As String
    End Structure

    Structure OrderReferencedDocument
        Public ID As String
        Public IssuerAssignedID As String
        Public LineID As String
        Public TypeCode As String
        Public ReferenceTypeCode As String
        Public Name As String
        Public Document_Date As String
        Public Document_DateFormat As String
        Public AttachmentBinaryObject As BinaryObject
    End Structure

    Structure BinaryObject
        Public FileName As String
        Public MimeType As String
        Public mimeCode As String
    End Structure

    Structure SupplyChain
        Public ShipToTradeParty As TradeParty
        Public ShipFromTradeParty As TradeParty
        Public ActualDeliveryDate As DocumentDate
        Public DeliveryNote As DeliveryNoteReferencedDocument
        Public DespatchAdviceReferencedDocument As DeliveryNoteReferencedDocument
        Public ReceivingAdviceReferencedDocument As DeliveryNoteReferencedDocument
    End Structure

    Structure DeliveryNoteReferencedDocument
        Public ID As String
        Public IssuerAssignedID As String
        Public LineID As String
        Public Document_Date As String
        Public Document_DateFormat As String
    End Structure

    ''' <summary>
    ''' A date as text with its format code (e.g. "102" for yyyyMMdd).
    ''' </summary>
    Structure DocumentDate
        Public Document_Date As String
        Public Document_DateFormat As String
    End Structure

    Structure TradeSettlement
        Public PaymentReference As String
        Public CreditorReferenceID As String
        Public InvoiceCurrencyCode As String
        Public TAXCurrencyCode As String
        Public InvoiceeTradeParty As TradeParty
        Public PayeeTradeParty As TradeParty
        Public PaymentMeans() As PaymentMeans
        Public TradeTAX() As TradeTax
        Public BillingSpecifiedPeriod As BillingPeriod
        Public TradeAllowanceCharge() As TradeAllowanceCharge
        Public LogisticsServiceCharge() As LogisticsServiceCharge
        Public TradePaymentTerms() As TradePaymentTerms
        Public MonetarySummation As MonetarySummation
        Public InvoiceReferencedDocument() As ReferencedDocument
        Public ReceivedSpecifiedTradeAccountingAccount() As ReceivableSpecifiedTradeAccountingAccount
        Public SpecifiedAdvancePayment() As SpecifiedAdvancePayment
        Public SpecifiedProcuringProject As ProcuringProject
        Public ContractReferencedDocument As OrderReferencedDocument
    End Structure

    Structure BillingPeriod
        Public StartDateTime As DocumentDate
        Public EndDateTime As DocumentDate
    End Structure

    Structure MonetarySummation
        Public LineTotalAmount As Amount
        Public ChargeTotalAmount As Amount
        Public AllowanceTotalAmount As Amount
        Public TaxBasisTotalAmount As Amount
        Public TaxTotalAmount As Amount
        Public RoundingAmount As Amount
        Public GrandTotalAmount As Amount
        Public TotalPrepaidAmount As Amount
        Public DuePayableAmount As Amount
    End Structure

    ''' <summary>
    ''' An amount as text. The code writes and reads the one value under six names (f, Amount,
    ''' Amount2, FormatedAmount, innerText, Value): AddMonetarySummation writes f, the XML writer
    ''' and the compliance check read Amount and Amount2, so all six share one slot.
    ''' </summary>
    Structure Amount
        Private _Text As String
        Public CurrencyID As String
        Public Property f As String
            Get
                Return _Text
            End Get
            Set(ByVal v As String)
                _Text = v
            End Set
        End Property
        Public Property Amount As String
            Get
                Return _Text
            End Get
            Set(ByVal v As String)
                _Text = v
            End Set
        End Property
        Public Property Amount2 As String
            Get
                Return _Text
            End Get
            Set(ByVal v As String)
                _Text = v
            End Set
        End Property
        Public Property FormatedAmount As String
            Get
                Return _Text
            End Get
            Set(ByVal v As String)
                _Text = v
            End Set
        End Property
        Public Property innerText As String
            Get
                Return _Text
            End Get
            Set(ByVal v As String)
                _Text = v
            End Set
        End Property
        Public Property Value As String
            Get
                Return _Text
            End Get
            Set(ByVal v As String)
                _Text = v
            End Set
        End Property
    End Structure

    Structure PaymentMeans
        Public TypeCode As Payment_Means
        Public Information() As String
        Public DirectDebitID As String
        Public DirectDebitAgencyID As String
        Public CreditorFinancialAccount As FinancialAccount
        Public DebtorFinancialAccount As FinancialAccount
        Public SettlementFinancialCard As FinancialCard
    End Structure

    Structure FinancialAccount
        Public IBANID As String
        Public ProprietaryID As String
        Public AccountName As String
        Public FinancialInstitution As FinancialInstitution
    End Structure

    Structure FinancialInstitution
        Public BICID As String
        Public GermanBankleitzahlID As String
        Public Name As String
    End Structure

    Structure FinancialCard
        Public ID As String
        Public CardholderName As String
    End Structure

    ''' <summary>
    ''' A document-level allowance or charge. ChargeIndicator holds "true" or "false".
    ''' </summary>
    Structure TradeAllowanceCharge
        Public ChargeIndicator As String
        Public SequenceNumeric As String
        Public CalculationPercent As String
        Public BasisAmount As Amount
        Public BasisQuantity As Quantity
        Public ActualAmount As Amount
        Public ReasonCode As String
        Public Reason As String
        Public CategoryTradeTax() As Trade_Tax
    End Structure

    ''' <summary>
    ''' Tax of a line item, an allowance or a logistics charge; amounts as plain text. The rate is
    ''' one value under ApplicablePercent (ZUGFeRD 1.0) and RateApplicablePercent (later versions).
    ''' </summary>
    Structure Trade_Tax
        Public TypeCode As String
        Public CategoryCode As String
        Private _Percent As String
        Public Property ApplicablePercent As String
            Get
                Return _Percent
            End Get
            Set(ByVal v As String)
                _Percent = v
            End Set
        End Property
        Public Property RateApplicablePercent As String
            Get
                Return _Percent
            End Get
            Set(ByVal v As String)
                _Percent = v
            End Set
        End Property
        Public CalculatedAmount As String
        Public Reason As String
        Public ExemptionReasonCode As String
    End Structure

    Structure LogisticsServiceCharge
        Public Description As String
        Public AppliedAmount As Amount
        Public AppliedTradeTax() As Trade_Tax
    End Structure

    ''' <summary>
    ''' A tax breakdown entry with its amounts; the rate as in Trade_Tax.
    ''' </summary>
    Structure TradeTax
        Public TypeCode As String
        Public CategoryCode As String
        Private _Percent As String
        Public Property ApplicablePercent As String
            Get
                Return _Percent
            End Get
            Set(ByVal v As String)
                _Percent = v
            End Set
        End Property
        Public Property RateApplicablePercent As String
            Get
                Return _Percent
            End Get
            Set(ByVal v As String)
                _Percent = v
            End Set
        End Property
        Public CalculatedAmount As Amount
        Public BasisAmount As Amount
        Public LineTotalBasisAmount As Amount
        Public AllowanceChargeBasisAmount As Amount
        Public ExemptionReason As String
        Public ExemptionReasonCode As String
        Public TaxPointDate As String
        Public TaxPointDateFormat As String
        Public DueDateTypeCode As String
    End Structure

    Structure TradePaymentTerms
        Public Description As String
        Public DueDate As DocumentDate
        Public DirectDebitMandateID As String
        Public PartialPaymentAmount() As Amount
        Public ApplicableTradePaymentDiscountTerms As ApplicableTradePaymentDiscountTerms
    End Structure

    Structure ApplicableTradePaymentDiscountTerms
        Public BasisDateTime As DocumentDate
        Public BasisPeriod As String
        Public UnitCode As String
        Public BasisAmount As String
        Public CalculationPercent As String
        Public ActualDiscountAmount As String
    End Structure

    Structure SpecifiedAdvancePayment
        Public PaidAmount As Amount
        Public ReceivedDateTime As String
        Public ReceivedDateTimeFormat As String
        Public IncludedTradeTax() As TradeTax
        Public InvoiceSpecifiedReferencedDocument As ItemReferencedDocument
    End Structure

    Structure ItemReferencedDocument
        Public IssuerAssignedID As String
        Public TypeCode As String
        Public ReferenceTypeCode As String
        Public Document_Date As String
        Public Document_DateFormat As String
    End Structure

    Structure ReferencedDocument
        Public ID As String
        Public TypeCode As String
        Public IssueDateTime As String
        Public IssueDateTimeFormat As String
    End Structure

    Structure ReceivableSpecifiedTradeAccountingAccount
        Public ID As String
        Public TypeCode As String
    End Structure

    Structure ProcuringProject
        Public ID As String
        Public Name As String
    End Structure

    Structure VersionProperties
        Public IsKosit As Boolean
        Public IsXRechnung As Boolean
    End Structure

    ''' <summary>
    ''' One line item.
    ''' </summary>
    Structure TradeItem
        Public PositionNumber_LineID As String
        Public Note() As TradeItemNote
        Public TradeProduct As TradeProduct
        Public TradeAgreement As TradeAgreement
        Public TradeDelivery As TradeDelivery
        Public TradeSettlement As TradeItemSettlement
        Public BillingSpecifiedPeriod As BillingPeriod
        Public DeliveryDocument As DeliveryNoteReferencedDocument
        Public ReferencedDocument As Attachment
    End Structure

    ''' <summary>
    ''' A note of a line item; Content holds its lines.
    ''' </summary>
    Structure TradeItemNote
        Public Content() As String
        Public ContentCode As String
        Public SubjectCode As String
    End Structure

    Structure TradeAgreement
        Public BuyerOrderReferencedDocument As OrderReferencedDocument
        Public QuotationReferencedDocument As OrderReferencedDocument
        Public ContractReferencedDocument As OrderReferencedDocument
        Public UltimateCustomerOrderReferencedDocument As OrderReferencedDocument
        Public AdditionalReferencedDocument As Attachment
        Public GrossPriceProductTradePrice As TradePrice
        Public NetPriceProductTradePrice As TradePrice
    End Structure

    Structure TradePrice
        Public ChargeAmount As Amount
        Public BasisQuantity As Quantity
        Public AppliedTradeAllowanceCharge() As AppliedTradeAllowanceCharge
        Public IncludedTradeTax As TradeTax
    End Structure

    ''' <summary>
    ''' An allowance or charge on a price or a line item.
    ''' </summary>
    Structure AppliedTradeAllowanceCharge
        Public ChargeIndicator As Boolean
        Public CalculationPercent As String
        Public BasisAmount As Amount
        Public BasisQuantity As Quantity
        Public ActualAmount As Amount
        Public ReasonCode As String
        Public Reason As String
    End Structure

    Structure Quantity
        Public BasisQuantity As String
        Public UnitCode As String
    End Structure

    Structure TradeDelivery
        Public BilledQuantity As Quantity
        Public PackageQuantity As Quantity
        Public ActualDeliverySupplyChainEvent As DocumentDate
        Public ShipToTradeParty As TradeParty
    End Structure

    Structure TradeProduct
        Public GlobalID As ProductGlobalID
        Public SellerAssignedID As String
        Public BuyerAssignedID As String
        Public Name As TextWithLanguage
        Public Description As TextWithLanguage
        Public OriginTradeCountry As String
        Public ApplicableProductCharacteristics() As ProductCharacteristic
        Public DesignatedProductClassification() As ProductClassification
    End Structure

    Structure TextWithLanguage
        Public Value As String
        Public LanguageID As String
    End Structure

    Structure ProductGlobalID
        Public GlobalID As String
        Public GlobalID_schemeID As String
    End Structure

    Structure ProductCharacteristic
        Public TypeCode As String
        Public Description As String
        Public CharacteristicsValue As String
        Public ValueMeasure As String
        Public ValueMeasureUnitCode As String
    End Structure

    Structure ProductClassification
        Public ClassCode As String
        Public listID As String
        Public listVersionID As String
        Public ClassName As String
    End Structure

    Structure TradeItemSettlement
        Public TradeTax As Trade_Tax
        Public AppliedTradeAllowanceCharge() As AppliedTradeAllowanceCharge
        Public Monetary_Summation As MonetarySummation
        Public InvoiceReferencedDocument As ItemReferencedDocument
        Public AdditionalReferencedDocuments() As ItemReferencedDocument
        Public ReceivableSpecifiedTradeAccountingAccount() As ReceivableSpecifiedTradeAccountingAccount
    End Structure

    ''' <summary>
    ''' A referenced document with an embedded file (base64 in the XML).
    ''' </summary>
    Structure Attachment
        Public IssuerAssignedID As String
        Public URIID As String
        Public LineID As String
        Public TypeCode As String
        Public ReferenceTypeCode As String
        Public Names() As String
        Public FormattedIssueDateTime As DocumentDate
        Public AttachmentBinaryObject As BinaryObject
    End Structure

    ''' <summary>
    ''' A file attached to a PDF.
    ''' </summary>
    Structure PDFAttachment
        Public FileName As String
        Public FileBytes() As Byte
    End Structure

#End Region

End Interface
End Namespace
