' Exports the invoice held in ZUGFeRDData as a Xero import CSV, and adds payment means and payment
' references to that same data. SaveAsXeroCSV builds one CSV row per trade item. AddToArray
' appends each invoice-level value as the next column of every row, the item loop then appends the
' per-item columns, and AddToArray adds the trailing columns. Column order therefore follows call
' order and must match the fixed header. ZUGFeRDData2XeroDate turns the document's yyyyMMdd dates
' into dd/MM/yyyy text for the export. The payment methods each grow TradeSettlement.PaymentMeans
' by one element under On Error Resume Next, and the two reference properties store trimmed text
' and return "" instead of Nothing.
Imports System.IO
Imports System.Text

Namespace AlviNia
    Partial Public Class XML
        Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

        ''' <summary>
        ''' Returns True only when a file was written and exists afterwards; every other path leaves
        ''' the result False, including any exception not caught by an inner Try. Each item row
        ''' repeats the same contact, address, invoice number, dates and total columns before its
        ''' own item columns.
        ''' </summary>
        Public Function SaveAsXeroCSV(ByVal OutputCSV As String, Optional DoOverwrite As Boolean = False) As Boolean Implements iXML.SaveAsXeroCSV
            Dim ReturnValue As Boolean = False

            '*ContactName,EmailAddress,POAddressLine1,POAddressLine2,POAddressLine3,POAddressLine4,POCity,PORegion,POPostalCode,POCountry,*InvoiceNumber,Reference,*InvoiceDate,*DueDate,Total,InventoryItemCode,*Description,*Quantity,*UnitAmount,Discount,*AccountCode,*TaxType,TaxAmount,TrackingName1,TrackingOption1,TrackingName2,TrackingOption2,Currency

            Dim lines() As String = {}
            ' A Nothing path is treated as empty so the extension test below fails instead of
            ' throwing.
            If OutputCSV Is Nothing Then OutputCSV = ""

            Try
                ' The test is case-sensitive, so a path ending in ".CSV" writes nothing and
                ' returns False.
                If OutputCSV.EndsWith(".csv") Or OutputCSV.EndsWith(".txt") Then
                    Dim GrandtotalAmount As String = GetMonetarySummation(iXML.SummationType.DuePayableAmount)
                    ' A TradeItems of Nothing throws here and the outer Catch leaves the result
                    ' False; zero items also write no file.
                    Dim NoOfItems As Int64 = ZUGFeRDData.TradeItems.Length

                    If NoOfItems > 0 Then
                        ' One row per trade item; the new elements start as Nothing, which
                        ' AddToArray treats as empty rows.
                        Array.Resize(lines, CInt(NoOfItems))

                        '----------- Lines for Header Fields

                        Dim ContactName As String = ZUGFeRDData.Buyer.Name ' Trade Buyer
                        If ContactName Is Nothing Then ContactName = ""
                        ' The contact name falls back from Buyer.Name to TradingBusinessName and
                        ' then to PersonName, each tried only when the previous one is blank after
                        ' trimming.
                        If ContactName.Trim = "" Then ContactName = ZUGFeRDData.Buyer.TradingBusinessName '"*ContactName,"
                        If ContactName Is Nothing Then ContactName = ""
                        If ContactName.Trim = "" Then ContactName = ZUGFeRDData.Buyer.PersonName '"*ContactName,"

                        If ContactName Is Nothing Then ContactName = ""
                        ' Without any contact name nothing is written and the method returns
                        ' False.
                        If ContactName.Trim <> "" Then

                            ' This is the first AddToArray call, so the rows are still empty and
                            ' the name starts each row without a leading comma.
                            AddToArray(lines, ContactName)

                            '"EmailAddress"
                            Dim EmailAddress As String = ZUGFeRDData.Buyer.email
                            If EmailAddress Is Nothing Then EmailAddress = ""
                            ' Only a value containing "@" is kept; otherwise the buyer's
                            ' URIUniversalCommunication.URIID is tried under the same rule, and if
                            ' that fails too the column is written empty.
                            If Not EmailAddress.Contains("@") Then EmailAddress = ""
                            If EmailAddress.Trim = "" Then EmailAddress = ZUGFeRDData.Buyer.URIUniversalCommunication.URIID '"EmailAddress,"
                            If EmailAddress Is Nothing Then EmailAddress = ""
                            If Not EmailAddress.Contains("@") Then EmailAddress = ""
                            AddToArray(lines, EmailAddress)

                            'AddressLine1,
                            Dim Street1 As String = ZUGFeRDData.Buyer.AddressLine1
                            If Street1 Is Nothing Then Street1 = ""
                            AddToArray(lines, Street1)

                            'AddressLine2,
                            Dim Street2 As String = ZUGFeRDData.Buyer.AddressLine2
                            If Street2 Is Nothing Then Street2 = ""
                            AddToArray(lines, Street2)

                            'AddressLine3,
                            Dim Street3 As String = ZUGFeRDData.Buyer.AddressLine3
                            If Street3 Is Nothing Then Street3 = ""
                            AddToArray(lines, Street3)

                            'AddressLine4,
                            Dim Street4 As String = ""
                            ' Always empty, but the call is still needed so POAddressLine4 keeps
                            ' its column position.
                            If Street4 Is Nothing Then Street4 = ""
                            AddToArray(lines, Street4)

                            'City,
                            Dim CityName As String = ZUGFeRDData.Buyer.City
                            If CityName Is Nothing Then CityName = ""
                            AddToArray(lines, CityName)

                            'RegionCode,
                            Dim RegionName As String = ZUGFeRDData.Buyer.CountrySubDivisionName
                            If RegionName Is Nothing Then RegionName = ""
                            AddToArray(lines, RegionName)

                            'PostCode,
                            Dim PostCodeValue As String = ZUGFeRDData.Buyer.PostCode
                            If PostCodeValue Is Nothing Then PostCodeValue = ""
                            AddToArray(lines, PostCodeValue)

                            'Country
                            Dim CountryCode As String = ZUGFeRDData.Buyer.Country
                            If CountryCode Is Nothing Then CountryCode = ""
                            AddToArray(lines, CountryCode)

                            'HeaderDocumentID
                            Dim InvoiceNumber As String = ZUGFeRDData.HeaderExchangedDocument.Document_ID
                            If InvoiceNumber Is Nothing Then InvoiceNumber = ""
                            AddToArray(lines, InvoiceNumber)

                            'HeaderBuyerReference, "*InvoiceNumber,Reference,"
                            Dim OrderReference As String = ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID
                            If OrderReference Is Nothing Then OrderReference = ""
                            ' Uses the buyer's order reference and falls back to BuyerReference
                            ' when that is empty.
                            If OrderReference = "" Then OrderReference = BuyerReference
                            If OrderReference Is Nothing Then OrderReference = ""
                            AddToArray(lines, OrderReference)

                            'BuiltOn, "*InvoiceDate,"
                            Dim BuiltOn As String = ZUGFeRDData.HeaderExchangedDocument.Document_Date
                            If BuiltOn Is Nothing Then BuiltOn = ""
                            ' A value that is not eight characters or does not parse converts to
                            ' "", which AddToArray writes as an empty column.
                            AddToArray(lines, ZUGFeRDData2XeroDate(BuiltOn))

                            'OurDueOn,
                            Try
                                ' Only the first payment term's due date is used; if
                                ' TradePaymentTerms is Nothing or empty the access throws, and the
                                ' Catch writes an empty DueDate column so later columns do not
                                ' shift.
                                Dim DueOn As String = ZUGFeRDData.TradeSettlement.TradePaymentTerms(0).DueDate.Document_Date
                                If DueOn Is Nothing Then DueOn = ""
                                AddToArray(lines, ZUGFeRDData2XeroDate(DueOn))
                            Catch ex As Exception
                                ' AddToArray appends a lone "," unquoted, giving the same empty
                                ' column a blank value produces.
                                AddToArray(lines, ",")
                            End Try

                            ' The Total column takes the GrandTotalAmount summation; a Nothing
                            ' result becomes an empty column.
                            Dim GrandTotalAmount1 As String = GetMonetarySummation(iXML.SummationType.GrandTotalAmount)
                            If GrandTotalAmount1 Is Nothing Then GrandTotalAmount1 = ""
                            AddToArray(lines, GrandTotalAmount1)


                            '----------- Lines for Item Positions
                            For iCounter As Int64 = 0 To NoOfItems - 1
                                'InventoryItemCode: SellerAssignedID, GlobalID, Name or BuyerAssignedID
                                Dim SellerAssignedID As String = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeProduct.SellerAssignedID
                                ' The item code falls back through SellerAssignedID, the product
                                ' GlobalID, the product Name and BuyerAssignedID, taking the first
                                ' that is not blank.
                                If SellerAssignedID Is Nothing Then SellerAssignedID = ""
                                If SellerAssignedID.Trim = "" Then SellerAssignedID = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeProduct.GlobalID.GlobalID
                                If SellerAssignedID Is Nothing Then SellerAssignedID = ""
                                If SellerAssignedID.Trim = "" Then SellerAssignedID = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeProduct.Name.Value
                                If SellerAssignedID Is Nothing Then SellerAssignedID = ""
                                If SellerAssignedID.Trim = "" Then SellerAssignedID = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeProduct.BuyerAssignedID
                                If SellerAssignedID Is Nothing Then SellerAssignedID = ""
                                ' Item columns bypass AddToArray because each row gets its own
                                ' value; a value containing a comma is wrapped in double quotes so
                                ' it stays one CSV field.
                                If SellerAssignedID.Contains(",") Then SellerAssignedID = """" & SellerAssignedID & """"
                                ' The separator is always added, so an empty item code still
                                ' yields an empty column.
                                lines(CInt(iCounter)) &= "," & SellerAssignedID

                                'PODescription,
                                Dim ItemDescription As String = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeProduct.Description.Value
                                If ItemDescription Is Nothing Then ItemDescription = ""
                                If ItemDescription.Contains(",") Then ItemDescription = """" & ItemDescription & """"
                                lines(CInt(iCounter)) &= "," & ItemDescription

                                'POQuantity,
                                Dim ItemQuantity As String = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeDelivery.BilledQuantity.BasisQuantity
                                ' The quantity is parsed before the Nothing check. The parsed
                                ' number is kept for the tax fallback below, while the raw text
                                ' goes into the Quantity column.
                                Dim dQuantity As Double = PlainHelper.Str2Double(ItemQuantity, False)
                                If ItemQuantity Is Nothing Then ItemQuantity = ""
                                lines(CInt(iCounter)) &= "," & ItemQuantity

                                'POUnitAmount,
                                Dim ItemNetPrice As String = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f
                                Dim dNetPrice As Double = 0
                                If ItemNetPrice Is Nothing Then ItemNetPrice = ""
                                If ItemNetPrice.Trim <> "" Then
                                    dNetPrice = PlainHelper.Str2Double(ItemNetPrice, False)
                                End If
                                Dim ItemNetPriceBasisQuantity As String = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity
                                Dim dpriceUnitbasis As Double = 0
                                If ItemNetPriceBasisQuantity Is Nothing Then ItemNetPriceBasisQuantity = ""
                                If ItemNetPriceBasisQuantity.Trim <> "" Then
                                    dpriceUnitbasis = PlainHelper.Str2Double(ItemNetPriceBasisQuantity, False)
                                End If
                                ' The source price applies to its basis quantity, so it is divided
                                ' down to a unit price. For example, charge 12 with basis 100
                                ' gives 0.12, formatted to four decimals by
                                ' PlainHelper.Double2Str. If either value is zero or blank, the
                                ' original price text is written unchanged.
                                If dNetPrice <> 0 And dpriceUnitbasis <> 0 Then
                                    dNetPrice /= dpriceUnitbasis
                                    ItemNetPrice = PlainHelper.Double2Str(dNetPrice, 4)
                                End If
                                ' Commas become dots so a decimal comma cannot split UnitAmount
                                ' into two columns.
                                lines(CInt(iCounter)) &= "," & ItemNetPrice.Replace(",", ".")

                                'PODiscount (optional),
                                Dim ItemDiscount As String = "0"
                                ' Discount is fixed at "0" for every row.
                                lines(CInt(iCounter)) &= "," & ItemDiscount.Replace(",", ".")


                                'AccountCode
                                Dim ItemAccountCode As String = "200"
                                ' AccountCode is fixed at "200" for every row.
                                lines(CInt(iCounter)) &= "," & ItemAccountCode.Replace(",", ".")

                                Dim TaxRateApplicablePercent As String = ""
                                Dim TaxCalculatedAmount As String = ""
                                Dim TaxCategoryCode As String = ""

                                'OUTPUT, EXEMPTEXPENSES, ZERORATED, EC-SERVICES
                                Try
                                    TaxRateApplicablePercent = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeSettlement.TradeTax.RateApplicablePercent
                                    ' A missing or blank rate or amount defaults to "0"; the Try
                                    ' blocks also turn a failing property access into "0".
                                    If TaxRateApplicablePercent Is Nothing Then TaxRateApplicablePercent = "0"
                                    If TaxRateApplicablePercent.Trim = "" Then TaxRateApplicablePercent = "0"
                                Catch ex As Exception
                                    TaxRateApplicablePercent = "0"
                                End Try

                                Try
                                    TaxCalculatedAmount = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeSettlement.TradeTax.CalculatedAmount
                                    If TaxCalculatedAmount Is Nothing Then TaxCalculatedAmount = "0"
                                    If TaxCalculatedAmount.Trim = "" Then TaxCalculatedAmount = "0"
                                Catch ex As Exception
                                    TaxCalculatedAmount = "0"
                                End Try


                                Try
                                    ' When the item has no tax amount but a nonzero rate, the
                                    ' amount is computed from the unit price and quantity. For
                                    ' example, price 10, quantity 3 and rate 19 give 30 / 100 * 19
                                    ' = 5.7. CDbl reads the text with the current culture, and any
                                    ' conversion error leaves the amount as it was.
                                    If CDbl(TaxCalculatedAmount) = 0 Then
                                        Dim dVatPercent As Double = PlainHelper.Str2Double(TaxRateApplicablePercent, False)
                                        If dVatPercent <> 0 Then
                                            Dim dVatAmount As Double = (dNetPrice * dQuantity) / 100 * dVatPercent
                                            TaxCalculatedAmount = PlainHelper.Double2Str(dVatAmount, 4)
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try

                                ' OUTPUT is the default tax type and stays when the category code
                                ' is missing or is not one of the mapped codes.
                                Dim TaxCategoryCode_Xero As String = "OUTPUT"
                                Try
                                    TaxCategoryCode = ZUGFeRDData.TradeItems(CInt(iCounter)).TradeSettlement.TradeTax.CategoryCode
                                    If TaxCategoryCode Is Nothing Then TaxCategoryCode = ""
                                Catch ex As Exception
                                    TaxCategoryCode = ""
                                End Try

                                ' Codes are matched case-insensitively: S maps to OUTPUT, E, O and
                                ' K map to EXEMPTEXPENSES, Z maps to ZERORATED and AE maps to
                                ' EC-SERVICES.
                                Select Case TaxCategoryCode.ToLower
                                    Case "s" : TaxCategoryCode_Xero = "OUTPUT"
                                    Case "e" : TaxCategoryCode_Xero = "EXEMPTEXPENSES"
                                    Case "o" : TaxCategoryCode_Xero = "EXEMPTEXPENSES"
                                    Case "k" : TaxCategoryCode_Xero = "EXEMPTEXPENSES"
                                    Case "z" : TaxCategoryCode_Xero = "ZERORATED"
                                    Case "ae" : TaxCategoryCode_Xero = "EC-SERVICES"
                                End Select

                                ' A nonzero rate overrides the category mapping with a type built
                                ' from the rate's integer part, so the mapping above survives only
                                ' when the rate is zero or does not parse. For example, "19.00"
                                ' gives "VAT19" and "7" gives "VAT7".
                                If Not TaxRateApplicablePercent Is Nothing AndAlso TaxRateApplicablePercent.Trim <> "" Then

                                    Try
                                        If CDbl(TaxRateApplicablePercent) <> 0 Then
                                            TaxCategoryCode_Xero = "VAT" & TaxRateApplicablePercent.Trim

                                            If TaxCategoryCode_Xero.Contains(".") Then
                                                TaxCategoryCode_Xero = TaxCategoryCode_Xero.Split("."c)(0)
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If

                                lines(CInt(iCounter)) &= "," & TaxCategoryCode_Xero

                                'TaxAmount
                                lines(CInt(iCounter)) &= "," & TaxCalculatedAmount

                            Next

                            ' The existence check runs after all rows are built but before any
                            ' write. Without DoOverwrite, an existing file makes the method return
                            ' False and stay untouched. A failed delete is ignored because the
                            ' writer below replaces the file anyway.
                            If DoOverwrite Then
                                If File.Exists(OutputCSV) Then
                                    Try
                                        File.Delete(OutputCSV)
                                    Catch ex As Exception

                                    End Try
                                End If
                            ElseIf File.Exists(OutputCSV) Then
                                Return False
                            End If

                            Dim empty As String = ""
                            Dim TrackingName1 As String = ""
                            Dim TrackingOption1 As String = ""

                            ' These five calls fill the header's last five columns in order: four
                            ' empty columns followed by the invoice currency code.
                            AddToArray(lines, empty)
                            AddToArray(lines, empty)
                            AddToArray(lines, TrackingName1)
                            AddToArray(lines, TrackingOption1)
                            AddToArray(lines, InvoiceCurrencyCode)

                            Dim header As String

                            ' The header must list columns in the same order as the AddToArray
                            ' calls and item appends above.
                            header = "*ContactName,EmailAddress,POAddressLine1,POAddressLine2,POAddressLine3,POAddressLine4,POCity,PORegion,POPostalCode,POCountry,*InvoiceNumber,Reference,*InvoiceDate,*DueDate,Total,InventoryItemCode,*Description,*Quantity,*UnitAmount,Discount,*AccountCode,*TaxType,TaxAmount,TrackingName1,TrackingOption1,TrackingName2,TrackingOption2,Currency"
                            ' Rows are joined with CRLF and follow the header line; with zero
                            ' items this point is never reached.
                            Dim CSVText As String = Join(lines, vbCrLf)


                            Dim encoding As Encoding = Encoding.UTF8
                            ' With append set to False the writer replaces any existing file,
                            ' which is only reached when DoOverwrite is set. Encoding.UTF8 writes a
                            ' byte order mark first.
                            Using writer As StreamWriter = New StreamWriter(OutputCSV, False, encoding)
                                writer.Write(header & vbCrLf & CSVText)
                                writer.Flush()
                            End Using

                            ' Success is judged by the file existing after the writer has been
                            ' disposed.
                            ReturnValue = File.Exists(OutputCSV)
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Parses a yyyyMMdd date with the invariant culture and returns it as dd/MM/yyyy text.
        ''' Nothing, values of another length after trimming, and unparsable values all return "".
        ''' </summary>
        Private Function ZUGFeRDData2XeroDate(ByVal zugferdDate As String) As String
            Dim ReturnValue As String = ""

            Dim OutputDate As DateTime
            If zugferdDate Is Nothing Then zugferdDate = ""
            zugferdDate = zugferdDate.Trim


            If zugferdDate.Length = 8 Then

                Try
                    OutputDate = DateTime.ParseExact(zugferdDate, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    ' The "/" in a .NET custom date format is the date separator placeholder, so
                    ' the output uses the current culture's separator.
                    ReturnValue = OutputDate.ToString("dd/MM/yyyy")

                    Return ReturnValue
                Catch ex As Exception
                    Return ""
                End Try
            End If

            Return ""

        End Function

        ''' <summary>
        ''' Appends one value as the next column to every element of datarr; this is how
        ''' SaveAsXeroCSV repeats invoice-level fields on each item row. An empty or Nothing array
        ''' is left unchanged, and any exception is swallowed.
        ''' </summary>
        Private Sub AddToArray(ByRef datarr() As String, ByVal data As String)
            Try
                If data Is Nothing Then data = ""
                ' A blank value becomes a lone ",", which is appended without a further separator
                ' and so yields exactly one empty column. For example, "Buyer,mail" plus ""
                ' becomes "Buyer,mail,".
                If data.Trim = "" Then data = ","

                If Not datarr Is Nothing And Not data Is Nothing Then
                    If datarr.Length > 0 Then

                        ' Values containing a comma are quoted, but the length test excludes the
                        ' lone "," marker so empty columns stay unquoted.
                        If data.Contains(",") And data.Trim.Length > 1 Then
                            data = """" & data & """"
                        End If

                        For i As Integer = 0 To datarr.Length - 1

                            If datarr(i) Is Nothing Then datarr(i) = ""
                            ' An empty row takes the value without a separator, so only the first
                            ' appended column has no leading comma.
                            If datarr(i).Trim = "" Then
                                datarr(i) &= data
                            ElseIf data.Trim.StartsWith(",") Then
                                datarr(i) &= data
                            Else
                                datarr(i) &= "," & data
                            End If


                        Next
                    End If
                End If
            Catch ex As Exception

            End Try

        End Sub


        ''' <summary>
        ''' Appends one payment means entry to TradeSettlement.PaymentMeans. With isDirectDebit it
        ''' fills the debtor account, otherwise the creditor account, and blanks the other side so
        ''' only one carries bank data. The body runs under On Error Resume Next, so a failing
        ''' statement is skipped and the remaining fields are still set.
        ''' </summary>
        Public Sub AddPaymentMeans(ByVal Payment_Type As String,
                                   ByVal Comment As String,
                                   ByVal FinancialAccount_IBANID As String,
                                   Optional ByVal AccountName As String = "",
                                   Optional ByVal FinancialAccount_ProprietaryID As String = "",
                                   Optional ByVal BICID As String = "",
                                   Optional ByVal GermanBankleitzahlID As String = "",
                                   Optional ByVal BankName As String = "",
                                   Optional ByVal isDirectDebit As Boolean = False,
                                   Optional ByVal DirectDebitID As String = "",
                                   Optional ByVal DirectDebitAgencyID As String = "") Implements iXML.AddPaymentMeans

            On Error Resume Next
            Dim items As Integer = 0

            ' items is the current length, or 0 when the array is Nothing or reading it fails.
            ' ReDim Preserve below then adds exactly one element at index items and keeps the
            ' existing entries.
            If Not ZUGFeRDData.TradeSettlement.PaymentMeans Is Nothing Then items = ZUGFeRDData.TradeSettlement.PaymentMeans.Length
            If Err.Number <> 0 Then items = 0

            If Payment_Type Is Nothing Then Payment_Type = ""
            If Comment Is Nothing Then Comment = ""
            If FinancialAccount_IBANID Is Nothing Then FinancialAccount_IBANID = ""
            If AccountName Is Nothing Then AccountName = ""
            If FinancialAccount_ProprietaryID Is Nothing Then FinancialAccount_ProprietaryID = ""
            If GermanBankleitzahlID Is Nothing Then GermanBankleitzahlID = ""
            If BankName Is Nothing Then BankName = ""
            If DirectDebitID Is Nothing Then DirectDebitID = ""
            If DirectDebitAgencyID Is Nothing Then DirectDebitAgencyID = ""

            ReDim Preserve ZUGFeRDData.TradeSettlement.PaymentMeans(items)

            ' Line breaks are normalized to LF and repeated LFs collapsed in two passes, so up to
            ' four consecutive LFs become one. Each remaining line becomes one Information entry.
            Comment = Replace(Comment, vbCrLf, vbLf)
            Comment = Replace(Comment, vbLf & vbLf, vbLf)
            Comment = Replace(Comment, vbLf & vbLf, vbLf)

            Dim data() As String = Split(Comment, vbLf)


            If Payment_Type Is Nothing Then Payment_Type = ""
            ' A non-empty payment type raises the profile from basic to comfort; other profiles
            ' are left as they are.
            If Payment_Type <> "" Then
                If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                    ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                End If
            End If

            ' CInt parses the numeric code text; an empty or non-numeric type raises an error that
            ' On Error Resume Next skips, so TypeCode is not set.
            ZUGFeRDData.TradeSettlement.PaymentMeans(items).TypeCode = CType(CInt(Payment_Type), iXML.Payment_Means)
            ZUGFeRDData.TradeSettlement.PaymentMeans(items).Information = data

            ZUGFeRDData.TradeSettlement.PaymentMeans(items).DirectDebitID = DirectDebitID
            ZUGFeRDData.TradeSettlement.PaymentMeans(items).DirectDebitAgencyID = DirectDebitAgencyID

            If isDirectDebit Then

                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.IBANID = FinancialAccount_IBANID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.ProprietaryID = FinancialAccount_ProprietaryID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.FinancialInstitution.BICID = BICID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = GermanBankleitzahlID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.FinancialInstitution.Name = BankName
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.AccountName = AccountName

                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.IBANID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.ProprietaryID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.FinancialInstitution.BICID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.FinancialInstitution.Name = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.AccountName = ""
            Else
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.IBANID = FinancialAccount_IBANID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.ProprietaryID = FinancialAccount_ProprietaryID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.FinancialInstitution.BICID = BICID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = GermanBankleitzahlID
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.FinancialInstitution.Name = BankName
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).CreditorFinancialAccount.AccountName = AccountName

                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.IBANID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.ProprietaryID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.FinancialInstitution.BICID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.FinancialInstitution.Name = ""
                ZUGFeRDData.TradeSettlement.PaymentMeans(items).DebtorFinancialAccount.AccountName = ""
            End If

            ' Clears the error state so an error skipped here is not visible to the caller through
            ' Err.
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Converts the enum to its numeric text and delegates to the string overload, so both
        ''' overloads append the same kind of entry.
        ''' </summary>
        Public Sub AddPaymentMeansCard(ByVal Payment_Type As iXML.Payment_Means,
                                       ByVal Comment As String,
                                       ByVal CardNumber As String,
                                       ByVal CardholderName As String)
            On Error Resume Next

            AddPaymentMeansCard(CStr(CInt(Payment_Type)), Comment, CardNumber, CardholderName)

            Err.Clear()
        End Sub

        ''' <summary>
        ''' Appends one card entry holding the card number and holder name, using the same
        ''' grow-by-one step and comment splitting as AddPaymentMeans. Unlike AddPaymentMeans, it
        ''' leaves the profile and the bank account fields untouched.
        ''' </summary>
        Public Sub AddPaymentMeansCard(ByVal Payment_Type As String,
                                       ByVal Comment As String,
                                       ByVal CardNumber As String,
                                       ByVal CardholderName As String) Implements iXML.AddPaymentMeansCard
            On Error Resume Next
            Dim items As Integer = 0

            If Not ZUGFeRDData.TradeSettlement.PaymentMeans Is Nothing Then items = ZUGFeRDData.TradeSettlement.PaymentMeans.Length
            If Err.Number <> 0 Then items = 0

            If Payment_Type Is Nothing Then Payment_Type = ""
            If Comment Is Nothing Then Comment = ""
            If CardNumber Is Nothing Then CardNumber = ""
            If CardholderName Is Nothing Then CardholderName = ""


            ReDim Preserve ZUGFeRDData.TradeSettlement.PaymentMeans(items)

            'ram:SpecifiedTradeSettlementPaymentMeans
            '<ram:Information>Inkasso per SEPA-Lastschrift</ram:Information>
            '<ram:DirectDebitMandateID>NS-Automatik</ram:DirectDebitMandateID>

            Comment = Replace(Comment, vbCrLf, vbLf)
            Comment = Replace(Comment, vbLf & vbLf, vbLf)
            Comment = Replace(Comment, vbLf & vbLf, vbLf)

            Dim data() As String = Split(Comment, vbLf)

            ZUGFeRDData.TradeSettlement.PaymentMeans(items).TypeCode = CType(CInt(Payment_Type), iXML.Payment_Means)
            ZUGFeRDData.TradeSettlement.PaymentMeans(items).Information = data

            ZUGFeRDData.TradeSettlement.PaymentMeans(items).SettlementFinancialCard.ID = CardNumber
            ZUGFeRDData.TradeSettlement.PaymentMeans(items).SettlementFinancialCard.CardholderName = CardholderName


            Err.Clear()
        End Sub

        Public Property PaymentReference As String Implements iXML.PaymentReference
            Set(value As String)
                On Error Resume Next
                If value Is Nothing Then value = ""
                ZUGFeRDData.TradeSettlement.PaymentReference = Trim(value)

                ' The trimmed reference also becomes the document ID when none is set; VB string
                ' comparison treats Nothing as equal to "", so a Nothing ID is filled too.
                If ZUGFeRDData.HeaderExchangedDocument.Document_ID = "" Then
                    ZUGFeRDData.HeaderExchangedDocument.Document_ID = Trim(value)
                End If
            End Set
            Get
                On Error Resume Next
                ' Reading writes "" back into the data when the stored value is Nothing, so the
                ' getter has that side effect.
                If ZUGFeRDData.TradeSettlement.PaymentReference Is Nothing Then ZUGFeRDData.TradeSettlement.PaymentReference = ""

                Return ZUGFeRDData.TradeSettlement.PaymentReference
            End Get
        End Property

        Public Property CreditorReferenceID As String Implements iXML.CreditorReferenceID
            Set(value As String)
                On Error Resume Next

                If value Is Nothing Then value = ""

                ' The value is stored trimmed, and Nothing is stored as "".
                ZUGFeRDData.TradeSettlement.CreditorReferenceID = Trim(value)
            End Set
            Get
                On Error Resume Next

                ' As with PaymentReference, reading replaces a stored Nothing with "" in the data.
                If ZUGFeRDData.TradeSettlement.CreditorReferenceID Is Nothing Then ZUGFeRDData.TradeSettlement.CreditorReferenceID = ""

                Return ZUGFeRDData.TradeSettlement.CreditorReferenceID

            End Get
        End Property

    End Class
End Namespace
