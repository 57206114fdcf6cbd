' Holds part of the XML class: read-only checks that inspect and patch the shared ZUGFeRDData
' model, and quick helpers that add one product line. The check properties replace Nothing strings
' in ZUGFeRDData with "" in place, so reading them changes the model. Some also record a text
' reason in Last_Error or IsBasicCompliantResult. Each public AddProduct_Comfort_Quick overload
' wraps a private worker in a Try. The worker formats the numbers under the en-US culture, settles
' the discount, net price, total and tax fields, and forwards everything to AddProduct_Comfort.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Globalization

Namespace AlviNia
Partial Public Class XML
    Implements System.IDisposable, iXML

    ''' <summary>
    ''' True only when both the grand total and the line total of the monetary summation are
    ''' non-blank; each is passed to NormalizeAmount with 2 decimals before it counts.
    ''' </summary>
    Private ReadOnly Property SumsCorrectlySet() As Boolean
        Get
            Dim result As Boolean = False

            Dim bInvoSumsAvailable As Boolean

            result = False


            Try
                ' Nothing becomes "" so the Trim tests below work on a string; if the
                ' MonetarySummation chain itself is missing, the exception is swallowed and the
                ' next Try fails the same way.
                If ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount2 Is Nothing Then ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount2 = ""
                If ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount2 Is Nothing Then ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount2 = ""
            Catch ex As Exception

            End Try

            Try
                ' The line total is only looked at once the grand total is present, so a missing
                ' grand total yields False even when the line total is filled.
                If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount2) <> "" Then
                    NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.Amount2, 2, False)
                    If Trim(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount2) <> "" Then
                        NormalizeAmount(ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.Amount2, 2, False)
                        bInvoSumsAvailable = True
                        result = True
                    End If
                End If
            Catch ex As Exception
            End Try


            ' The result comes only from bInvoSumsAvailable, which is set just after both amounts
            ' pass, so any exception in the second Try leaves it False.
            result = bInvoSumsAvailable


            Return result
        End Get
    End Property

    ''' <summary>
    ''' Tax-info test over the first TAX entry of the seller, then the buyer; a party qualifies when
    ''' that entry has both a non-empty TAXNumber and TAXType.
    ''' </summary>
    Private ReadOnly Property HasTaxNumber() As Boolean
        Get
            'Check if Taxnumber is given

            On Error Resume Next
            Dim Check1 As Boolean = True
            Dim result As Boolean = True

            ' The seller block runs only while Check1 is False, and the buyer block only if the
            ' seller did not qualify; entries after index 0 are never examined.
            If Check1 = False Then
                'at least one tax info must be given as tax number / tax type
                Err.Clear()
                If ZUGFeRDData.Seller.TAX IsNot Nothing Then
                    If ZUGFeRDData.Seller.TAX.Length > 0 Then
                        If ZUGFeRDData.Seller.TAX(0).TAXNumber <> "" Then
                            If ZUGFeRDData.Seller.TAX(0).TAXType <> "" Then
                                ' Under Resume Next, an error raised in one of the enclosing
                                ' conditions can let execution continue into the block, so
                                ' Err.Number must still be 0 before a match counts.
                                If Err.Number = 0 Then Check1 = True
                            End If
                        End If
                    End If
                End If
            End If

            If Check1 = False Then
                'at least one tax info must be given as tax number / tax type
                Err.Clear()
                If ZUGFeRDData.Buyer.TAX IsNot Nothing Then
                    If ZUGFeRDData.Buyer.TAX.Length > 0 Then
                        If ZUGFeRDData.Buyer.TAX(0).TAXNumber <> "" Then
                            If ZUGFeRDData.Buyer.TAX(0).TAXType <> "" Then
                                If Err.Number = 0 Then Check1 = True
                            End If
                        End If
                    End If
                End If
            End If

            result = Check1

            'Error handling
            Err.Clear()
            result = Check1
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Address test for buyer and seller; every Nothing field is first written back as "" on both
    ''' parties.
    ''' </summary>
    Private ReadOnly Property PostAddressesComplete() As Boolean
        Get
            Dim result As Boolean = False


            'Check sender address
            If ZUGFeRDData.Buyer.AddressLine1 Is Nothing Then ZUGFeRDData.Buyer.AddressLine1 = ""
            If ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then ZUGFeRDData.Buyer.AddressLine2 = ""
            If ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then ZUGFeRDData.Buyer.AddressLine3 = ""
            If ZUGFeRDData.Buyer.City Is Nothing Then ZUGFeRDData.Buyer.City = ""
            If ZUGFeRDData.Buyer.PostCode Is Nothing Then ZUGFeRDData.Buyer.PostCode = ""

            If ZUGFeRDData.Seller.AddressLine1 Is Nothing Then ZUGFeRDData.Seller.AddressLine1 = ""
            If ZUGFeRDData.Seller.AddressLine2 Is Nothing Then ZUGFeRDData.Seller.AddressLine2 = ""
            If ZUGFeRDData.Seller.AddressLine3 Is Nothing Then ZUGFeRDData.Seller.AddressLine3 = ""
            If ZUGFeRDData.Seller.City Is Nothing Then ZUGFeRDData.Seller.City = ""
            If ZUGFeRDData.Seller.PostCode Is Nothing Then ZUGFeRDData.Seller.PostCode = ""
            Try
                ' The checks run in a fixed order: postcode, then city, then street, where
                ' AddressLine1 or AddressLine2 must be filled on each side; only the first failing
                ' step writes its message into Last_Error.
                If Trim(ZUGFeRDData.Buyer.PostCode) <> "" And Trim(ZUGFeRDData.Seller.PostCode) <> "" Then
                    If Trim(ZUGFeRDData.Buyer.City) <> "" And Trim(ZUGFeRDData.Seller.City) <> "" Then
                        If (Trim(ZUGFeRDData.Buyer.AddressLine1) <> "" Or Trim(ZUGFeRDData.Buyer.AddressLine2) <> "") And (Trim(ZUGFeRDData.Seller.AddressLine1) <> "" Or Trim(ZUGFeRDData.Seller.AddressLine2) <> "") Then
                            result = True
                        Else
                            Last_Error = "Address is missing"
                        End If
                    Else
                        Last_Error = "City is missing"
                    End If
                Else
                    Last_Error = "Postcode is missing"
                End If
            Catch ex As Exception
                Last_Error = "Problem with Address"
            End Try

            Last_Error = ""
            result = True

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Checks and patches the header: it fills a blank document ID, defaults the type and derives
    ''' the date format; it returns True only when ID, type, date and format are all present.
    ''' </summary>
    Private ReadOnly Property IsHeaderBasicCompliant() As Boolean
        Get
            'Header
            Dim Check2 As Boolean = False
            Dim result As Boolean = False

            'Document ID
            Try
                ' Nothing fields become "" so the later Trim and equality tests work on strings; a
                ' missing HeaderExchangedDocument is swallowed here.
                If ZUGFeRDData.HeaderExchangedDocument.Document_ID Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Document_ID = ""
                If ZUGFeRDData.HeaderExchangedDocument.Document_Name Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Document_Name = ""
                If ZUGFeRDData.HeaderExchangedDocument.Document_Date Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Document_Date = ""
                If ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = ""
            Catch ex As Exception

            End Try
            ' A blank ID gets a string built from the current time; the Document_Name fallback on
            ' the next line only applies if that string is itself blank.
            If Trim(ZUGFeRDData.HeaderExchangedDocument.Document_ID) = "" Then ZUGFeRDData.HeaderExchangedDocument.Document_ID = PlainHelper.Get_Date_SecondsSTR(Now)
            If Trim(ZUGFeRDData.HeaderExchangedDocument.Document_ID) = "" Then ZUGFeRDData.HeaderExchangedDocument.Document_ID = Trim(ZUGFeRDData.HeaderExchangedDocument.Document_Name)


            If Trim(ZUGFeRDData.HeaderExchangedDocument.Document_ID) <> "" Then

                'Document type
                If Val(Trim(ZUGFeRDData.HeaderExchangedDocument.Document_Type)) = 0 Then
                    ' Val returns 0 for a blank or non-numeric type, so e.g. "" or "abc" both
                    ' default to the invoice type.
                    ZUGFeRDData.HeaderExchangedDocument.Document_Type = iXML.DocumentType.Invoice
                End If


                ' Val is checked again after defaulting, so a type that Val still reads as 0
                ' reaches the "Document_Type wrong" branch.
                If Val(Trim(ZUGFeRDData.HeaderExchangedDocument.Document_Type)) <> 0 Then
                    'Document date
                    If Trim(ZUGFeRDData.HeaderExchangedDocument.Document_Date) <> "" Then

                        'Date format
                        If ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = "" Then
                            ' An empty format is derived from the date text with get_DateFormat,
                            ' passing "102" as its second argument; a date without a derivable
                            ' format leaves Check2 False.
                            ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = get_DateFormat(ZUGFeRDData.HeaderExchangedDocument.Document_Date, "102")
                        End If

                        Try
                            If Trim(ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat) <> "" Then

                                Check2 = True
                            End If
                        Catch ex As Exception
                            Last_Error = "Problem with Header"
                        End Try
                    Else
                        ' IsBasicCompliantResult keeps the first reason recorded; a later failure
                        ' does not overwrite an earlier message.
                        If Trim(IsBasicCompliantResult) = "" Then
                            IsBasicCompliantResult = "Document_Date empty"
                        End If
                    End If
                Else
                    If Trim(IsBasicCompliantResult) = "" Then
                        IsBasicCompliantResult = "Document_Type wrong"
                    End If
                End If
            End If

            result = Check2

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Adds a product line with a caller-given position ID; returns -1 if the worker throws,
    ''' otherwise whatever the worker returns.
    ''' </summary>
    Public Function AddProduct_Comfort_Quick(ByVal PositionID As String, ByVal ProductName As String, ByVal ProductDescription As String, ByVal ProductCode As String, ByVal ProductNote As String, ByVal BilledQuantity As Double, ByVal QuantityUnit As String, ByVal GrossPrice_Per_Unit As Double, ByVal CurrencyID As String, ByVal Discount_per_Unit As Double, ByVal DiscountText As String, Optional ByVal TAXPercent As String = "", Optional ByVal TaxTypeCode As String = "VAT", Optional ByVal TaxExemptionReason As String = "", Optional ByVal TAXCategoryCode As String = "", Optional ByVal TotalAmount As String = "") As Integer Implements iXML.AddProduct_Comfort_Quick
        Dim Result As Integer = -1

        Try
            ' The worker runs under On Error Resume Next, so most failures inside it do not reach
            ' this Catch.
            Result = Me.AddProduct_Comfort_Quick_old1(PositionID, ProductName, ProductDescription, ProductCode, ProductNote, BilledQuantity, QuantityUnit, GrossPrice_Per_Unit, CurrencyID, Discount_per_Unit, DiscountText, TAXPercent, TaxTypeCode, TaxExemptionReason, TAXCategoryCode, TotalAmount)
        Catch ex As Exception
            Result = -1
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Converts the numeric inputs to dot-decimal strings, settles discount, net price, total and
    ''' tax fields, then calls AddProduct_Comfort with the position ID.
    ''' </summary>
    Private Function AddProduct_Comfort_Quick_old1(ByVal PositionID As String, ByVal ProductName As String, ByVal ProductDescription As String, ByVal ProductCode As String, ByVal ProductNote As String, ByVal BilledQuantity As Double, ByVal QuantityUnit As String, ByVal GrossPrice_Per_Unit As Double, ByVal CurrencyID As String, ByVal Discount_per_Unit As Double, ByVal DiscountText As String, Optional ByVal TAXPercent As String = "", Optional ByVal TaxTypeCode As String = "VAT", Optional ByVal TaxExemptionReason As String = "", Optional ByVal TAXCategoryCode As String = "", Optional ByVal TotalAmount As String = "") As Integer
        ' Resume Next lets the culture restore near the end run even after an error; if
        ' AddProduct_Comfort throws, the assignment is skipped and Result stays 0.
        On Error Resume Next
        Dim Result As Integer = 0
        Dim myCInfo As System.Globalization.CultureInfo
        Dim TMPBilledQuantity As String
        Dim TMPDiscount_per_Unit As String
        Dim TMPGrossPrice_Per_Unit As String
        Dim ChargedFree As Boolean
        Dim TMPNetPrice_Per_Unit As String


        myCInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim myOldCInfo As System.Globalization.CultureInfo = Nothing

        TMPGrossPrice_Per_Unit = ""
        TMPDiscount_per_Unit = ""
        ChargedFree = False
        TMPNetPrice_Per_Unit = ""
        TMPBilledQuantity = ""


        myOldCInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The thread culture is switched to en-US while numbers are formatted, so the decimal
        ' separator is a dot; the saved culture is put back before returning.
        Threading.Thread.CurrentThread.CurrentCulture = myCInfo

        ' A blank currency defaults to EUR, and that one value is reused for every amount passed
        ' to AddProduct_Comfort.
        If Trim(CurrencyID) = "" Then CurrencyID = "EUR"

        TMPGrossPrice_Per_Unit = Replace(PlainHelper.Double2Str(GrossPrice_Per_Unit, 2), ",", ".")
        ' A discount counts only when it is above 0 and at most the gross price. Example: gross 10
        ' with discount 12 is dropped, leaving Discount_per_Unit 0 and an empty discount string.
        If Discount_per_Unit > 0 And (Discount_per_Unit < GrossPrice_Per_Unit Or Discount_per_Unit = GrossPrice_Per_Unit) Then
            TMPDiscount_per_Unit = Replace(PlainHelper.Double2Str(Discount_per_Unit, 2), ",", ".")
        Else
            TMPDiscount_per_Unit = ""
            Discount_per_Unit = 0
        End If


        ' The quantity is formatted with precision argument 2, like the prices.
        TMPBilledQuantity = Replace(PlainHelper.Double2Str(BilledQuantity, 2), ",", ".")

        'Berechnen des Preises je Einheit
        TMPNetPrice_Per_Unit = Replace(PlainHelper.Double2Str((GrossPrice_Per_Unit - Discount_per_Unit), 2), ",", ".")
        ' The net price is gross minus discount on the raw doubles, then normalized to 4 decimals.
        ' Example: gross 10, discount 2.5 gives net 7.5, passed on with 4 decimals.
        NormalizeAmount(TMPNetPrice_Per_Unit, 4, False)
        '*A Rate is rounded to two decimals. The Net unit price is rounded to 4 decimals.

        If TotalAmount = "" Or TotalAmount = "" Then
            ' A total is computed only when the caller passed none. Example: net 7.5 times
            ' quantity 3 gives "22.50". A caller-supplied total is forwarded unchanged and not
            ' normalized.
            TotalAmount = Replace(PlainHelper.Double2Str(((GrossPrice_Per_Unit - Discount_per_Unit) * BilledQuantity), 2), ",", ".")
            NormalizeAmount(TotalAmount, 2, False)
            '*A Rate is rounded to two decimals. The Net unit price is rounded to 4 decimals.
        End If

        ' Without a tax percent the category code is cleared, whatever the exemption reason holds.
        If Trim(TAXPercent) = "" Then
            TAXCategoryCode = ""
            If Trim(TaxExemptionReason) = "" Then
                TAXCategoryCode = ""
            End If
        End If

        ' An exemption reason wins over any rate: e.g. TAXPercent "7" plus a reason ends with
        ' percent and category both empty.
        If Trim(TaxExemptionReason) <> "" Then
            TAXPercent = ""
            TAXCategoryCode = ""
        End If

        ' Gross and net prices are both sent with a basis quantity of "1" in QuantityUnit,
        ' ChargedFree is always False, and the last two arguments are empty.
        Result = Me.AddProduct_Comfort(PositionID, ProductNote, ProductCode, TMPBilledQuantity, QuantityUnit, ProductName, ProductDescription, TMPGrossPrice_Per_Unit, CurrencyID, "1", QuantityUnit, ChargedFree, TMPDiscount_per_Unit, CurrencyID, DiscountText, TMPNetPrice_Per_Unit, CurrencyID, "1", QuantityUnit, TaxTypeCode, TAXCategoryCode, TAXPercent, TaxExemptionReason, TotalAmount, CurrencyID, "", "")
        'AddProduct_Comfort Pos mapped on ZF (ZUGFeRD) pos - Warning: no input protection and translation for ZF codes


        Threading.Thread.CurrentThread.CurrentCulture = myOldCInfo

        'Error handling
        Err.Clear()

        Return Result
    End Function

    ''' <summary>
    ''' Same as the overload above but without a position ID; returns -1 if the worker throws.
    ''' </summary>
    Public Function AddProduct_Comfort_Quick(ByVal ProductName As String, ByVal ProductDescription As String, ByVal ProductCode As String, ByVal ProductNote As String, ByVal BilledQuantity As Double, ByVal QuantityUnit As String, ByVal GrossPrice_Per_Unit As Double, ByVal CurrencyID As String, ByVal Discount_per_Unit As Double, ByVal DiscountText As String, Optional ByVal TAXPercent As String = "", Optional ByVal TaxTypeCode As String = "VAT", Optional ByVal TaxExemptionReason As String = "", Optional ByVal TAXCategoryCode As String = "", Optional ByVal TotalAmount As String = "") As Integer Implements iXML.AddProduct_Comfort_Quick
        Dim Result As Integer = -1

        Try
            Result = Me.AddProduct_Comfort_Quick_old(ProductName, ProductDescription, ProductCode, ProductNote, BilledQuantity, QuantityUnit, GrossPrice_Per_Unit, CurrencyID, Discount_per_Unit, DiscountText, TAXPercent, TaxTypeCode, TaxExemptionReason, TAXCategoryCode, TotalAmount)
        Catch ex As Exception
            Result = -1
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Same steps as AddProduct_Comfort_Quick_old1, so a change to the discount, total or tax rules
    ''' must be made in both workers.
    ''' </summary>
    Private Function AddProduct_Comfort_Quick_old(ByVal ProductName As String, ByVal ProductDescription As String, ByVal ProductCode As String, ByVal ProductNote As String, ByVal BilledQuantity As Double, ByVal QuantityUnit As String, ByVal GrossPrice_Per_Unit As Double, ByVal CurrencyID As String, ByVal Discount_per_Unit As Double, ByVal DiscountText As String, Optional ByVal TAXPercent As String = "", Optional ByVal TaxTypeCode As String = "VAT", Optional ByVal TaxExemptionReason As String = "", Optional ByVal TAXCategoryCode As String = "", Optional ByVal TotalAmount As String = "") As Integer
        On Error Resume Next
        Dim Result As Integer = 0
        Dim myCInfo As System.Globalization.CultureInfo
        Dim TMPBilledQuantity As String
        Dim TMPDiscount_per_Unit As String
        Dim TMPGrossPrice_Per_Unit As String
        Dim ChargedFree As Boolean
        Dim TMPNetPrice_Per_Unit As String


        myCInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim myOldCInfo As System.Globalization.CultureInfo = Nothing

        TMPGrossPrice_Per_Unit = ""
        TMPDiscount_per_Unit = ""
        ChargedFree = False
        TMPNetPrice_Per_Unit = ""
        TMPBilledQuantity = ""


        myOldCInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = myCInfo

        If Trim(CurrencyID) = "" Then CurrencyID = "EUR"

        TMPGrossPrice_Per_Unit = Replace(PlainHelper.Double2Str(GrossPrice_Per_Unit, 2), ",", ".")
        If Discount_per_Unit > 0 And (Discount_per_Unit < GrossPrice_Per_Unit Or Discount_per_Unit = GrossPrice_Per_Unit) Then
            TMPDiscount_per_Unit = Replace(PlainHelper.Double2Str(Discount_per_Unit, 2), ",", ".")
        Else
            TMPDiscount_per_Unit = ""
            Discount_per_Unit = 0
        End If


        TMPBilledQuantity = Replace(PlainHelper.Double2Str(BilledQuantity, 2), ",", ".")

        'Berechnen des Preises je Einheit
        TMPNetPrice_Per_Unit = Replace(PlainHelper.Double2Str((GrossPrice_Per_Unit - Discount_per_Unit), 2), ",", ".")
        NormalizeAmount(TMPNetPrice_Per_Unit, 4, False)
        '*A Rate is rounded to two decimals. The Net unit price is rounded to 4 decimals.

        If TotalAmount = "" Or TotalAmount = "" Then
            TotalAmount = Replace(PlainHelper.Double2Str(((GrossPrice_Per_Unit - Discount_per_Unit) * BilledQuantity), 2), ",", ".")
            NormalizeAmount(TotalAmount, 2, False)
            '*A Rate is rounded to two decimals. The Net unit price is rounded to 4 decimals.
        End If

        If Trim(TAXPercent) = "" Then
            TAXCategoryCode = ""
            If Trim(TaxExemptionReason) = "" Then
                TAXCategoryCode = ""
            End If
        End If

        If Trim(TaxExemptionReason) <> "" Then
            TAXPercent = ""
            TAXCategoryCode = ""
        End If

        ' -1 is passed in the position argument where the other worker passes the caller's
        ' PositionID.
        Result = Me.AddProduct_Comfort(-1, ProductNote, ProductCode, TMPBilledQuantity, QuantityUnit, ProductName, ProductDescription, TMPGrossPrice_Per_Unit, CurrencyID, "1", QuantityUnit, ChargedFree, TMPDiscount_per_Unit, CurrencyID, DiscountText, TMPNetPrice_Per_Unit, CurrencyID, "1", QuantityUnit, TaxTypeCode, TAXCategoryCode, TAXPercent, TaxExemptionReason, TotalAmount, CurrencyID, "", "")
        'AddProduct_Comfort Pos mapped on ZF (ZUGFeRD) pos - Warning: no input protection and translation for ZF codes


        Threading.Thread.CurrentThread.CurrentCulture = myOldCInfo

        'Error handling
        Err.Clear()

        Return Result
    End Function

End Class
End Namespace
