' Exports the invoice data held by the XML class as separator-delimited text. It produces one
' table for line items, one for document-level allowances and charges, one from ReadTotalsCSV, and
' single-row tables for seller and buyer built from dictionaries filled by ReadBuyerSeller. The
' two table readers walk their collection by index, build the header row only while handling index
' 0, and join rows with CRLF. CreateCSV calls the readers in turn and, for each result, either
' writes it to a file or returns the text through its ByRef path argument. Check18Digits and
' AssemblyVersion are helpers that take no part in the export path.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Reflection

Namespace AlviNia
Partial Public Class XML
    Implements iXML, ISerializable, IDisposable

    ''' <summary>
    ''' Builds the line-item table as one string: a header row, then one row per trade item, joined
    ''' with CRLF and with no trailing line break. Every row has the same 33 columns as the header,
    ''' because each field either appends its value or appends a bare separator. Seperator_Char is
    ''' used as given here; CreateCSV replaces a null or blank separator with "," before calling
    ''' this.
    ''' </summary>
    Public Function ReadTradeItemCSV(Optional Seperator_Char As String = ",") As String Implements iXML.ReadTradeItemCSV
        ' A statement that raises an error is skipped and execution moves on to the next
        ' statement, so one bad item does not stop the export. Whatever has been built so far is
        ' still returned.
        On Error Resume Next

        Dim TradeItemzeilen As String = ""
        Dim TradeItemzeile As String = ""
        Dim ImTradeItemCSVToReadCount As Integer
        Dim ImTradeItemCSV_headline As String = ""
        ' The item count is read once up front, and the loop indexes Trade_Item from 0 to this
        ' count minus one.
        ImTradeItemCSVToReadCount = TradeItemsCount()


        ' With zero items the loop never runs, and the function returns an empty string rather
        ' than a header-only table.
        If ImTradeItemCSVToReadCount > 0 Then
            For n = 0 To ImTradeItemCSVToReadCount - 1 Step 1

                TradeItemzeile = ""

                ' Each pass starts from a fresh empty row string and reads item n, so nothing from
                ' the previous item leaks into this row.
                Dim ImTradeItemCSV_line As iXML.TradeItem = Trade_Item(n)

                ' Header names are appended only while n is 0. Each header append sits directly
                ' before the matching value append, so the order of header names and row fields
                ' stays aligned. Keep each pair together when adding or moving a column.
                If n = 0 Then
                    ImTradeItemCSV_headline = "AssignedID"
                End If

                ' Null string fields are replaced with "" before .Trim is called on them, so a
                ' missing value becomes an empty column instead of raising an error. The same
                ' guard is repeated before every field below.
                If ImTradeItemCSV_line.TradeProduct.SellerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.SellerAssignedID = ""
                End If

                If ImTradeItemCSV_line.TradeProduct.BuyerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.BuyerAssignedID = ""
                End If

                ' The first field is written without a leading separator. Every later field is
                ' written as separator plus value. Free-text and identifier fields go through
                ' replaceCRLF after trimming; codes, amounts and dates further down are only
                ' trimmed.
                TradeItemzeile = replaceCRLF(ImTradeItemCSV_line.TradeProduct.SellerAssignedID.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "BuyerID"
                End If

                If ImTradeItemCSV_line.TradeProduct.BuyerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.BuyerAssignedID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeProduct.BuyerAssignedID.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "GlobalID"
                End If

                If ImTradeItemCSV_line.TradeProduct.GlobalID.GlobalID Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.GlobalID.GlobalID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeProduct.GlobalID.GlobalID.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "GlobalIDScheme"
                End If

                If ImTradeItemCSV_line.TradeProduct.GlobalID.GlobalID_schemeID Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.GlobalID.GlobalID_schemeID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeProduct.GlobalID.GlobalID_schemeID.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "productname"
                End If

                If ImTradeItemCSV_line.TradeProduct.Name.Value Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.Name.Value = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeProduct.Name.Value.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "description"
                End If

                If ImTradeItemCSV_line.TradeProduct.Description.Value Is Nothing Then
                    ImTradeItemCSV_line.TradeProduct.Description.Value = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeProduct.Description.Value.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "ItemNote"
                End If


                ' Only the first content entry of the first note is exported. If the note array is
                ' null or empty, a bare separator keeps the ItemNote column in place.
                If ImTradeItemCSV_line.Note IsNot Nothing Then
                    If ImTradeItemCSV_line.Note.Length > 0 Then
                        If ImTradeItemCSV_line.Note(0).Content(0) Is Nothing Then
                            ImTradeItemCSV_line.Note(0).Content(0) = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.Note(0).Content(0).Trim)
                    Else
                        ' An empty note array still has to produce a field, otherwise every later
                        ' column of this row would shift one place left against the header.
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                    End If
                Else
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                End If


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "LineID"
                End If


                If ImTradeItemCSV_line.PositionNumber_LineID Is Nothing Then
                    ImTradeItemCSV_line.PositionNumber_LineID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.PositionNumber_LineID.Trim)


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "quantity"
                End If

                ' The quantity and price fields from here on are appended trimmed but not passed
                ' through replaceCRLF.
                If ImTradeItemCSV_line.TradeDelivery.BilledQuantity.BasisQuantity Is Nothing Then
                    ImTradeItemCSV_line.TradeDelivery.BilledQuantity.BasisQuantity = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeDelivery.BilledQuantity.BasisQuantity.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "unit"
                End If

                If ImTradeItemCSV_line.TradeDelivery.BilledQuantity.UnitCode Is Nothing Then
                    ImTradeItemCSV_line.TradeDelivery.BilledQuantity.UnitCode = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeDelivery.BilledQuantity.UnitCode.Trim


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "netbasisquantity"
                End If
                ' This is the basis quantity and unit of the net price, which is distinct from the
                ' billed quantity written just before it. It becomes the netbasisquantity and
                ' netbasisunit columns.
                If ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity.Trim


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "netbasisunit"
                End If
                If ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode.Trim


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "grossprice"
                End If

                ' Amounts are read from the f member of each amount object and written as stored
                ' text, with no numeric formatting or culture conversion.
                If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "netprice"
                End If

                If ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "totalamount"
                End If

                If ImTradeItemCSV_line.TradeSettlement.Monetary_Summation.LineTotalAmount.f Is Nothing Then
                    ImTradeItemCSV_line.TradeSettlement.Monetary_Summation.LineTotalAmount.f = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeSettlement.Monetary_Summation.LineTotalAmount.f.Trim


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "taxpercent"
                End If

                ' The tax fields are written in the order rate, category code, type code,
                ' exemption reason. This matches the header order taxpercent, taxcategorycode,
                ' taxtypecode, taxexcemptionreason.
                If ImTradeItemCSV_line.TradeSettlement.TradeTax.RateApplicablePercent Is Nothing Then
                    ImTradeItemCSV_line.TradeSettlement.TradeTax.RateApplicablePercent = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeSettlement.TradeTax.RateApplicablePercent.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "taxcategorycode"
                End If

                If ImTradeItemCSV_line.TradeSettlement.TradeTax.CategoryCode Is Nothing Then
                    ImTradeItemCSV_line.TradeSettlement.TradeTax.CategoryCode = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeSettlement.TradeTax.CategoryCode.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "taxtypecode"
                End If

                If ImTradeItemCSV_line.TradeSettlement.TradeTax.TypeCode Is Nothing Then
                    ImTradeItemCSV_line.TradeSettlement.TradeTax.TypeCode = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeSettlement.TradeTax.TypeCode.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "taxexcemptionreason"
                End If

                If ImTradeItemCSV_line.TradeSettlement.TradeTax.Reason Is Nothing Then
                    ImTradeItemCSV_line.TradeSettlement.TradeTax.Reason = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeSettlement.TradeTax.Reason.Trim

                ' All six allowance header names are appended together here. The matching six
                ' values are appended afterwards in one block, in the same order: basis quantity,
                ' basis unit, percent, amount, currency, basis amount.
                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "basisquantity"
                End If

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "basisunit"
                End If

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "allowancepercent"
                End If

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "allowanceamount"
                End If

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "allowancecurrency"
                End If

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "allowancebasisamount"
                End If


                ' Only the first allowance/charge applied to the gross price is exported. Any
                ' further entries in AppliedTradeAllowanceCharge are ignored.
                If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge IsNot Nothing Then
                    If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length > 0 Then

                        If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.BasisQuantity Is Nothing Then
                            ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.BasisQuantity = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.BasisQuantity.Trim

                        If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode Is Nothing Then
                            ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode.Trim

                        If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).CalculationPercent Is Nothing Then
                            ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).CalculationPercent = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).CalculationPercent.Trim

                        If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.f Is Nothing Then
                            ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.f = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.f.Trim

                        If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.CurrencyID Is Nothing Then
                            ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.CurrencyID = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.CurrencyID.Trim

                        If ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisAmount.f Is Nothing Then
                            ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisAmount.f = ""
                        End If

                        TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisAmount.f.Trim

                    Else
                        ' With an empty allowance array, six bare separators stand in for the six
                        ' allowance columns so the delivery and document columns after them stay
                        ' aligned with the header.
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                        TradeItemzeile = TradeItemzeile & Seperator_Char
                    End If
                Else

                    ' With a null allowance array, the same six empty columns are written as for
                    ' an empty one.
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                    TradeItemzeile = TradeItemzeile & Seperator_Char
                End If


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "DeliveryNote"
                End If

                ' The delivery note number is the last run of fields to pass through replaceCRLF
                ' together with its date column. The dates of the referenced documents are only
                ' trimmed.
                If ImTradeItemCSV_line.DeliveryDocument.IssuerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.DeliveryDocument.IssuerAssignedID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.DeliveryDocument.IssuerAssignedID.Trim)


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "DeliveryNoteDate"
                End If

                If ImTradeItemCSV_line.DeliveryDocument.Document_Date Is Nothing Then
                    ImTradeItemCSV_line.DeliveryDocument.Document_Date = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.DeliveryDocument.Document_Date.Trim


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "itemorderdoc"
                End If

                If ImTradeItemCSV_line.TradeAgreement.BuyerOrderReferencedDocument.IssuerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.BuyerOrderReferencedDocument.IssuerAssignedID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeAgreement.BuyerOrderReferencedDocument.IssuerAssignedID.Trim)


                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "itemorderdocdate"
                End If

                If ImTradeItemCSV_line.TradeAgreement.BuyerOrderReferencedDocument.Document_Date Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.BuyerOrderReferencedDocument.Document_Date = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.BuyerOrderReferencedDocument.Document_Date.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "itemcontractdoc"
                End If

                ' The contract document ID is appended only trimmed, whereas the order and
                ' quotation IDs next to it go through replaceCRLF.
                If ImTradeItemCSV_line.TradeAgreement.ContractReferencedDocument.IssuerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.ContractReferencedDocument.IssuerAssignedID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.ContractReferencedDocument.IssuerAssignedID.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "itemcontractdocdate"
                End If

                If ImTradeItemCSV_line.TradeAgreement.ContractReferencedDocument.Document_Date Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.ContractReferencedDocument.Document_Date = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.ContractReferencedDocument.Document_Date.Trim

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "itemquotationdoc"
                End If

                If ImTradeItemCSV_line.TradeAgreement.QuotationReferencedDocument.IssuerAssignedID Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.QuotationReferencedDocument.IssuerAssignedID = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & replaceCRLF(ImTradeItemCSV_line.TradeAgreement.QuotationReferencedDocument.IssuerAssignedID.Trim)

                If n = 0 Then
                    ImTradeItemCSV_headline = ImTradeItemCSV_headline & Seperator_Char & "itemquotationdocdate"
                End If

                If ImTradeItemCSV_line.TradeAgreement.QuotationReferencedDocument.Document_Date Is Nothing Then
                    ImTradeItemCSV_line.TradeAgreement.QuotationReferencedDocument.Document_Date = ""
                End If

                TradeItemzeile = TradeItemzeile & Seperator_Char & ImTradeItemCSV_line.TradeAgreement.QuotationReferencedDocument.Document_Date.Trim

                ' The accumulated text is empty only before the first row is added. At that point
                ' the header is put in front of the first row once. Example with ";" and two
                ' items: "AssignedID;BuyerID;…" CRLF row0 CRLF row1.
                If TradeItemzeilen = "" Then

                    TradeItemzeilen = ImTradeItemCSV_headline

                    TradeItemzeilen = TradeItemzeilen & vbCrLf & TradeItemzeile

                Else

                    TradeItemzeilen = TradeItemzeilen & vbCrLf & TradeItemzeile

                End If

            Next
        End If

        ' Clears any error left from a skipped statement, so the caller's Err object does not
        ' report a failure from inside this export.
        Err.Clear()
        Return TradeItemzeilen


    End Function

    ''' <summary>
    ''' Returns the version of the assembly that contains this code, formatted by Version.ToString
    ''' as dotted numbers. If reading it throws, an empty string is returned instead.
    ''' </summary>
    Public Function AssemblyVersion() As String Implements iXML.AssemblyVersion
        Dim buildV As String = ""
        Try
            Dim assemblyInfo As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            buildV = assemblyInfo.GetName().Version.ToString()

        Catch ex As Exception
            buildV = ""
        End Try

        Return buildV

    End Function

    ''' <summary>
    ''' Normalises a long number string in place through the ByRef argument. A null input becomes
    ''' "". Strings of 17 characters or fewer are left exactly as they are, untrimmed.
    ''' </summary>
    Public Sub Check18Digits(ByRef inputnumber As String)

        If inputnumber Is Nothing Then inputnumber = ""

        ' The length test uses the untrimmed string, so surrounding spaces count. For example, a
        ' 16-digit number with two leading spaces has length 18 and is sent to the normaliser.
        If inputnumber.Length > 17 Then
            ' The trimmed original is kept as the fallback for every case where normalisation
            ' gives no usable result.
            Dim inputnumberBefore As String = inputnumber.Trim
            Try
                Dim inputnumberAfter As String = ""
                ' Number18Normalizer.Normalize18DigitNumberOrThrow produces the replacement value.
                ' A successful result is stored as returned, without trimming.
                inputnumberAfter = Number18Normalizer.Normalize18DigitNumberOrThrow(inputnumber)
                ' A null or blank result from the normaliser is not accepted; the trimmed original
                ' is used instead.
                If inputnumberAfter Is Nothing Then inputnumberAfter = inputnumberBefore.Trim
                If inputnumberAfter.Trim = "" Then inputnumberAfter = inputnumberBefore.Trim
                inputnumber = inputnumberAfter

            Catch ex1 As Exception
                ' If the normaliser throws, the input is not rejected. It is kept in trimmed form,
                ' so after the call the caller always holds a non-null string.
                inputnumber = inputnumberBefore.Trim
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds the document-level allowance/charge table: a header row of eight columns
    ''' (chargeindicator, basisamount, calculationpercent, actualamount, reason, taxpercent,
    ''' taxtypecode, taxcategorycode), then one row per entry, joined with CRLF. No values go
    ''' through replaceCRLF here. Errors in individual statements are skipped under On Error Resume
    ''' Next.
    ''' </summary>
    Public Function ReadTradeAllowanceChargesCSV(Optional Seperator_Char As String = ",") As String Implements iXML.ReadTradeAllowanceChargesCSV
        On Error Resume Next

        Dim TradeAllowanceChargesLines As String = ""
        Dim TradeAllowanceChargesHeadline As String = ""

        ' A null or whitespace-only separator falls back to ",". This makes the function usable
        ' directly, not only through CreateCSV.
        If Seperator_Char Is Nothing Then Seperator_Char = ","
        If Seperator_Char.Trim = "" Then Seperator_Char = ","

        Dim TradeAllowanceCharge As String

        Dim _ChargeIndicator As Boolean = False
        Dim _ActualAmount As String = ""
        Dim _Reason As String = ""
        Dim _BasisAmount As String = ""
        Dim _CalculationPercent As String = ""
        Dim _BasisQuantity As String = ""
        Dim _BasisQuantityUnit As String = ""
        Dim _ReasonCode As String = ""
        Dim _Currency As String = ""
        Dim _SequenceNumeric As String = ""


        Dim _tax_Rate As String = ""
        Dim _tax_Type As String = ""
        Dim _tax_Category As String = ""
        Dim _tax_Reason As String = ""
        Dim _tax_CalculatedAmount As String = ""


        ' GetTradeAllowanceCharge sets this to the number of tax entries attached to the current
        ' allowance/charge. It decides whether the three tax columns are filled or left empty.
        Dim Anzahl_Tax_in_GLParams As Integer = 0

        Dim Anzahlines As Integer

        Anzahlines = TradeAllowanceCharges()

        If Anzahlines > 0 Then
            ' The loop's upper bound is taken from TradeAllowanceCharges, and Anzahlines only
            ' gates whether the loop runs at all. With zero entries the result is an empty string,
            ' with no header.
            For n = 0 To TradeAllowanceCharges - 1 Step 1

                ' Every ByRef target is reset before GetTradeAllowanceCharge fills it. If the call
                ' leaves a value unset or fails under Resume Next, the field comes out empty
                ' instead of repeating the previous entry's value.
                TradeAllowanceCharge = ""
                _ChargeIndicator = False
                _CalculationPercent = ""
                _BasisAmount = ""
                _BasisQuantity = ""
                _BasisQuantityUnit = ""
                _ActualAmount = ""
                _Reason = ""
                _ReasonCode = ""
                _Currency = ""
                _SequenceNumeric = ""
                Anzahl_Tax_in_GLParams = 0
                _tax_Rate = ""
                _tax_Category = ""
                _tax_Type = ""
                _tax_Reason = ""
                _tax_CalculatedAmount = ""


                ' Fills all the allowance/charge fields for entry n through ByRef arguments.
                ' SequenceNumeric, ReasonCode and Currency are read here but do not appear in the
                ' output row.
                GetTradeAllowanceCharge(n, _ChargeIndicator, _CalculationPercent, _BasisAmount, _BasisQuantity, _BasisQuantityUnit, _ActualAmount, _Reason, _ReasonCode, _SequenceNumeric, _Currency, Anzahl_Tax_in_GLParams)

                If n = 0 Then
                    TradeAllowanceChargesHeadline = "chargeindicator"
                End If

                ' The Boolean charge indicator is written as "1" for a charge and "0" otherwise.
                ' It is the first column, so it has no leading separator.
                If _ChargeIndicator = True Then
                    TradeAllowanceCharge = "1"
                Else
                    TradeAllowanceCharge = "0"
                End If

                If _BasisAmount Is Nothing Then _BasisAmount = ""
                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "basisamount"
                End If

                TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _BasisAmount.Trim

                If _CalculationPercent Is Nothing Then _CalculationPercent = ""
                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "calculationpercent"
                End If

                TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _CalculationPercent.Trim

                If _ActualAmount Is Nothing Then _ActualAmount = ""
                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "actualamount"
                End If

                TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _ActualAmount.Trim

                If _Reason Is Nothing Then _Reason = ""
                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "reason"
                End If

                TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _Reason.Trim


                ' The three tax header names are added before the values are known. This keeps the
                ' header at eight columns even when the first entry has no tax.
                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "taxpercent"
                End If

                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "taxtypecode"
                End If

                If n = 0 Then
                    TradeAllowanceChargesHeadline = TradeAllowanceChargesHeadline & Seperator_Char & "taxcategorycode"
                End If

                ' Only the tax entry at index 0 is exported. GetTradeAllowanceChargeTax takes
                ' category before type in its arguments, but the row writes rate, type, category
                ' to match the header.
                If Anzahl_Tax_in_GLParams > 0 Then

                    GetTradeAllowanceChargeTax(n, 0, _tax_Rate, _tax_Category, _tax_Type, _tax_Reason, _tax_CalculatedAmount)

                    If _tax_Rate Is Nothing Then _tax_Rate = ""
                    TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _tax_Rate.Trim


                    If _tax_Type Is Nothing Then _tax_Type = ""
                    TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _tax_Type.Trim

                    If _tax_Category Is Nothing Then _tax_Category = ""
                    TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char & _tax_Category.Trim
                Else
                    ' Without any tax entry, three bare separators keep the row at eight columns,
                    ' aligned with the header.
                    TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char
                    TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char
                    TradeAllowanceCharge = TradeAllowanceCharge & Seperator_Char
                End If



                ' The first row is combined with the header. Later rows are appended after a CRLF,
                ' so the text never ends with a line break. Example: one charge of 5.00 with 19
                ' percent tax gives the header line, then a line starting "1".
                If n = 0 Then
                    TradeAllowanceChargesLines = TradeAllowanceChargesHeadline & vbCrLf & TradeAllowanceCharge
                    TradeAllowanceCharge = ""
                Else
                    TradeAllowanceChargesLines = TradeAllowanceChargesLines & vbCrLf & TradeAllowanceCharge
                    TradeAllowanceCharge = ""
                End If

            Next


        End If
        ' Clears the error state left by any skipped statement before returning the built text.
        Err.Clear()
        Return TradeAllowanceChargesLines

    End Function

    ''' <summary>
    ''' Generates five exports in a fixed order: items, totals, allowances/charges, seller, buyer.
    ''' Each ByRef path argument is a target file if it contains both "." and "\". Otherwise that
    ''' argument is overwritten with the CSV text itself, for example "C:\out\items.csv" gets a
    ''' UTF-8 file while "" or "items" comes back holding the table. Returns True if at least one
    ''' export produced content.
    ''' </summary>
    Public Function CreateCSV(Optional ByRef SellerPath As String = "", Optional ByRef BuyerPath As String = "", Optional ByRef ItemsPath As String = "", Optional ByRef TotalsPath As String = "", Optional ByRef AllowancesPath As String = "", Optional DoOverWriteFiles As Boolean = False, Optional Seperator_Char As String = ",") As Boolean Implements iXML.CreateCSV
        On Error Resume Next

        Dim success As Boolean = False
        Dim ausgabe As String

        Dim SellerDictionary As New Dictionary(Of String, String)

        Dim SellerDictionaryKeys() As String = {}
        Dim BuyerDictionaryKeys() As String = {}
        Dim BuyerDictionary As New Dictionary(Of String, String)





        ' The separator is normalised once here, so a null or blank value becomes "," for all five
        ' exports and for the validity checks below.
        If Seperator_Char Is Nothing Then
            Seperator_Char = ""
        End If

        If Seperator_Char.Trim = "" Then
            Seperator_Char = ","
        End If

        ' The second argument selects the party: True fills the buyer dictionary and False fills
        ' the seller dictionary. Both are read before any file is touched.
        ReadBuyerSeller(BuyerDictionary, True)
        ReadBuyerSeller(SellerDictionary, False)

        If ItemsPath Is Nothing Then
            ItemsPath = ""
        End If

        ' With DoOverWriteFiles, any existing file is deleted before its content is generated, but
        ' only when the path contains "\". So the old file is gone even if the new export turns
        ' out empty. File.WriteAllText below replaces existing files in any case.
        If DoOverWriteFiles = True Then

            If ItemsPath.Contains("\") Then
                If File.Exists(ItemsPath) Then File.Delete(ItemsPath)
            End If

        End If

        ' The items CSV is generated with the normalised separator.
        ausgabe = ReadTradeItemCSV(Seperator_Char)

        If Not ausgabe Is Nothing Then
            If Not ausgabe = "" Then

                ' Output is accepted only if it is non-empty, has at least one line break and
                ' contains the separator. That means a header plus at least one row; otherwise
                ' neither the file nor ItemsPath is changed.
                If ausgabe.Contains(vbLf) Then
                    If ausgabe.Contains(Seperator_Char) Then
                        ' success is set before the write, so it records that content was
                        ' produced. Under Resume Next, a failing WriteAllText is skipped without
                        ' resetting it.
                        success = True

                        ' Both conditions are required for a file write. A path such as
                        ' "out\items" with no "." is treated as a request for text, so ItemsPath
                        ' is replaced by the CSV content.
                        If ItemsPath.Contains(".") And ItemsPath.Contains("\") Then
                            System.IO.File.WriteAllText(ItemsPath, ausgabe, System.Text.Encoding.UTF8)
                        Else
                            ItemsPath = ausgabe
                        End If

                    End If
                End If
            End If
        End If

        If TotalsPath Is Nothing Then TotalsPath = ""


        If DoOverWriteFiles = True Then

            If TotalsPath.Contains("\") Then
                If File.Exists(TotalsPath) Then File.Delete(TotalsPath)
            End If

        End If

        ' Totals go through the same delete, validate and write-or-return steps as items, using
        ' TotalsPath.
        ausgabe = ReadTotalsCSV(Seperator_Char)

        If Not ausgabe Is Nothing Then
            If Not ausgabe = "" Then

                If ausgabe.Contains(vbLf) Then
                    If ausgabe.Contains(Seperator_Char) Then
                        success = True
                        If TotalsPath.Contains(".") And TotalsPath.Contains("\") Then
                            System.IO.File.WriteAllText(TotalsPath, ausgabe, System.Text.Encoding.UTF8)
                        Else
                            TotalsPath = ausgabe
                        End If


                    End If
                End If
            End If
        End If


        If AllowancesPath Is Nothing Then AllowancesPath = ""

        If DoOverWriteFiles = True Then


            If AllowancesPath.Contains("\") Then
                If File.Exists(AllowancesPath) Then File.Delete(AllowancesPath)
            End If

        End If


        ' Allowances and charges follow the same steps, with AllowancesPath as the target or the
        ' returned text.
        ausgabe = ReadTradeAllowanceChargesCSV(Seperator_Char)

        If Not ausgabe Is Nothing Then
            If Not ausgabe = "" Then

                If ausgabe.Contains(vbLf) Then
                    If ausgabe.Contains(Seperator_Char) Then
                        success = True
                        If AllowancesPath.Contains(".") And AllowancesPath.Contains("\") Then
                            System.IO.File.WriteAllText(AllowancesPath, ausgabe, System.Text.Encoding.UTF8)
                        Else
                            AllowancesPath = ausgabe
                        End If

                    End If
                End If
            End If
        End If


        If SellerPath Is Nothing Then SellerPath = ""

        ' The seller table is produced only when ReadBuyerSeller put at least one entry in the
        ' dictionary. With an empty dictionary, SellerPath is left as given.
        If Not SellerDictionary Is Nothing Then

            If SellerDictionary.Count > 0 Then

                Dim SellerLine As String
                Dim SellerValue As String = ""

                Dim SellerHeader As String = ""
                Dim SellerHeaderLine As String = ""
                ' The keys are copied into an array sized to the dictionary. Indexing that array
                ' gives a stable order used for both the header line and the value line.
                Array.Resize(SellerDictionaryKeys, SellerDictionary.Count)
                SellerDictionary.Keys.CopyTo(SellerDictionaryKeys, 0)

                ' For seller and buyer, deleting the old file happens only inside the non-empty
                ' branch. An existing seller file survives when no seller data exists, even with
                ' DoOverWriteFiles.
                If DoOverWriteFiles = True Then


                    If SellerPath.Contains("\") Then
                        If File.Exists(SellerPath) Then File.Delete(SellerPath)
                    End If

                End If

                If Seperator_Char Is Nothing Then
                    Seperator_Char = ""
                End If

                If Seperator_Char.Trim = "" Then
                    Seperator_Char = ","
                End If

                ' The header line is the dictionary keys joined with the separator.
                SellerHeaderLine = Join(SellerDictionaryKeys, Seperator_Char)

                ' The single value line is built by looking up each key in the same array order,
                ' so value k lines up under header k. The first value has no leading separator.
                For k = 0 To SellerDictionaryKeys.Length - 1

                    SellerLine = SellerDictionaryKeys(k)
                    SellerValue = SellerDictionary(SellerLine)

                    If k = 0 Then
                        SellerHeader = SellerValue
                    Else
                        SellerHeader = SellerHeader & Seperator_Char & SellerValue
                    End If
                Next

                ' A seller table with at least one key always counts as produced content, with no
                ' line-break or separator check.
                success = True

                ' The same path rule applies as for the other exports: write a two-line UTF-8
                ' file, or return "keys CRLF values" through SellerPath.
                If SellerPath.Contains(".") And SellerPath.Contains("\") Then
                    System.IO.File.WriteAllText(SellerPath, SellerHeaderLine & vbCrLf & SellerHeader, System.Text.Encoding.UTF8)
                Else
                    SellerPath = SellerHeaderLine & vbCrLf & SellerHeader
                End If


            End If

        End If


        ' The buyer export mirrors the seller block, using BuyerDictionary and BuyerPath.
        If BuyerPath Is Nothing Then BuyerPath = ""

        If Not BuyerDictionary Is Nothing Then

            If BuyerDictionary.Count > 0 Then

                Dim BuyerLine As String
                Dim BuyerValue As String = ""

                Dim BuyerHeader As String = ""
                Dim BuyerHeaderLine As String = ""

                Array.Resize(BuyerDictionaryKeys, BuyerDictionary.Count)
                BuyerDictionary.Keys.CopyTo(BuyerDictionaryKeys, 0)


                If DoOverWriteFiles = True Then


                    If BuyerPath.Contains("\") Then
                        If File.Exists(BuyerPath) Then File.Delete(BuyerPath)
                    End If

                End If

                If Seperator_Char Is Nothing Then
                    Seperator_Char = ""
                End If

                If Seperator_Char.Trim = "" Then
                    Seperator_Char = ","
                End If

                BuyerHeaderLine = Join(BuyerDictionaryKeys, Seperator_Char)

                ' Buyer values are looked up in the same key order as the buyer header line, so
                ' the columns stay paired.
                For m = 0 To BuyerDictionaryKeys.Length - 1

                    BuyerLine = BuyerDictionaryKeys(m)
                    BuyerValue = BuyerDictionary(BuyerLine)

                    If m = 0 Then
                        BuyerHeader = BuyerValue
                    Else
                        BuyerHeader = BuyerHeader & Seperator_Char & BuyerValue
                    End If

                Next

                success = True

                ' A path with "." and "\" gets the two-line buyer file; any other path is
                ' overwritten with that text.
                If BuyerPath.Contains(".") And BuyerPath.Contains("\") Then
                    System.IO.File.WriteAllText(BuyerPath, BuyerHeaderLine & vbCrLf & BuyerHeader, System.Text.Encoding.UTF8)
                Else
                    BuyerPath = BuyerHeaderLine & vbCrLf & BuyerHeader
                End If


            End If


        End If

        ' Clears any error swallowed during file or generation steps. The result is True if any of
        ' the five exports yielded content, and False only when none did.
        Err.Clear()
        Return success
    End Function

End Class
End Namespace
