' Fills the party, billing-period and error parts of the ZUGFeRDData model that the XML class
' holds. The invoicee, buyer and seller writers share one pattern. They clean the inputs and write
' only non-empty fields. They register the VAT number as a "VA" tax entry and fall back to the VAT
' prefix for a missing country. The billing-period writers and the getter share date/format pairs,
' with "102" as the default format. IsBasicCompliant first reads a registry switch, then runs a
' chain of checks on the same model and reports the first failure through Last_Error, which the
' LastError property exposes.
Option Explicit On
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Security
Imports System.Web
Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements System.Runtime.Serialization.ISerializable
    Implements System.IDisposable

    ''' <summary>
    ''' Writes to ZUGFeRDData.TradeSettlement.InvoiceeTradeParty. A field is set only when its
    ''' trimmed argument is non-empty, so a blank argument keeps an earlier value instead of
    ''' clearing it, and repeated calls can update single fields. The body runs under On Error
    ''' Resume Next, so a failing step is skipped and the method never raises to the caller.
    ''' </summary>
    Public Sub WriteInvoiceeTradeParty(CompanyName As String,
                             PostCode As String,
                             City As String,
                             Streetline1 As String,
                             Optional Streetline2 As String = "",
                             Optional CountryCode_2Letter_ISO As String = "",
                             Optional CustomerNo As String = "",
                             Optional VAT_No As String = "",
                             Optional Leitweg_ID As String = "",
                             Optional Streetline3 As String = "") Implements iXML.WriteInvoiceeTradeParty
        'TAX-Scheme    VA (Umsatzsteuer-ID)
        'or
        'FC (Steuernr)
        'leitweg_id
        'tax_id

        On Error Resume Next
        Dim vatPrefix As String = ""
        Dim vatPrefixNumber As Integer = 0
        ' Spaces are removed everywhere, not only at the ends, so "de 123 456 789" becomes
        ' "DE123456789"; upper-casing lets the first two characters serve as a country code below.
        VAT_No = UCase(Trim(Replace(VAT_No, " ", "")))
        CountryCode_2Letter_ISO = UCase(Trim(Replace(CountryCode_2Letter_ISO, " ", "")))
        ' A country of any length other than two after cleaning, such as "DEU" or "D", is dropped
        ' so it is never stored; the VAT prefix may then supply the country.
        If Len(CountryCode_2Letter_ISO) <> 2 Then CountryCode_2Letter_ISO = ""

        If Trim(CompanyName) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Name = Trim(CompanyName)
        If Trim(PostCode) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.PostCode = Trim(PostCode)
        If Trim(City) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.City = Trim(City)
        If Trim(Streetline3) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.AddressLine3 = Trim(Streetline3)
        If Trim(Streetline2) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.AddressLine2 = Trim(Streetline2)
        If Trim(Streetline1) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.AddressLine1 = Trim(Streetline1)
        If Trim(CountryCode_2Letter_ISO) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Country = Trim(CountryCode_2Letter_ISO)

        ' CustomerNo and Leitweg_ID are tested trimmed but stored exactly as passed.
        If Trim(CustomerNo) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.ID = CustomerNo

        If Trim(Leitweg_ID) <> "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.BuyerReference = Leitweg_ID

        ' The cleaned VAT number is handed to AddInvoiceeTradePartyTAX with scheme "VA", and its
        ' first two characters become a fallback country. Example: "de123456789" gives prefix
        ' "DE", which is stored only if Country is still empty after the explicit country above or
        ' an earlier call.
        If Trim(Replace(VAT_No, " ", "")) <> "" Then
            AddInvoiceeTradePartyTAX(Trim(Replace(VAT_No, " ", "")), "VA")
            vatPrefix = Mid(Trim(Replace(VAT_No, " ", "")), 1, 2)
            If vatPrefix <> "" Then
                If Len(vatPrefix) = 2 Then
                    Err.Clear()
                    ' A letter prefix makes CInt fail. Under Resume Next the assignment is then
                    ' skipped and vatPrefixNumber stays 0, so both tests below mean "not numeric". A purely
                    ' numeric prefix such as "12" is never taken as a country.
                    vatPrefixNumber = CInt(vatPrefix)
                    If Err.Number <> 0 Or vatPrefixNumber = 0 Then
                        If ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Country = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Country = UCase(vatPrefix)
                    End If
                    Err.Clear()
                End If
            End If
        End If
        ' Under Resume Next, Err keeps the last swallowed error; clearing it leaves Err.Number at
        ' 0 for the caller whatever happened inside.
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Same pattern as the invoicee writer, but the target is ZUGFeRDData.Buyer and the VAT entry
    ''' goes through AddBuyerTAX.
    ''' </summary>
    Public Sub WriteBuyer(CompanyName As String,
                            PostCode As String,
                            City As String,
                            Streetline1 As String,
                            Optional Streetline2 As String = "",
                            Optional CountryCode_2Letter_ISO As String = "",
                            Optional CustomerNo As String = "",
                            Optional VAT_No As String = "",
                            Optional Leitweg_ID As String = "",
                            Optional Streetline3 As String = "") Implements iXML.WriteBuyer
        'TAX-Scheme    VA (Umsatzsteuer-ID)
        'or
        'FC (Steuernr)
        'leitweg_id
        'tax_id

        On Error Resume Next
        Dim vatPrefix As String = ""
        Dim vatPrefixNumber As Integer = 0
        ' Nothing arguments are turned into "" so that the trimming and length tests below see
        ' empty text and skip the field.
        If CompanyName Is Nothing Then CompanyName = ""
        If PostCode Is Nothing Then PostCode = ""
        If City Is Nothing Then City = ""
        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If PostCode Is Nothing Then PostCode = ""
        VAT_No = UCase(Trim(Replace(VAT_No, " ", "")))
        CountryCode_2Letter_ISO = UCase(Trim(Replace(CountryCode_2Letter_ISO, " ", "")))
        If Len(CountryCode_2Letter_ISO) <> 2 Then CountryCode_2Letter_ISO = ""
        If Trim(CompanyName) <> "" Then ZUGFeRDData.Buyer.Name = Trim(CompanyName)
        If Trim(PostCode) <> "" Then ZUGFeRDData.Buyer.PostCode = Trim(PostCode)
        If Trim(City) <> "" Then ZUGFeRDData.Buyer.City = Trim(City)
        If Trim(Streetline2) <> "" Then ZUGFeRDData.Buyer.AddressLine2 = Trim(Streetline2)
        If Trim(Streetline3) <> "" Then ZUGFeRDData.Buyer.AddressLine3 = Trim(Streetline3)
        If Trim(Streetline1) <> "" Then ZUGFeRDData.Buyer.AddressLine1 = Trim(Streetline1)
        If Trim(CountryCode_2Letter_ISO) <> "" Then ZUGFeRDData.Buyer.Country = Trim(CountryCode_2Letter_ISO)

        ' The Leitweg_ID becomes Buyer.BuyerReference here, while the invoicee writer puts it on
        ' the invoicee party.
        If Trim(Leitweg_ID) <> "" Then ZUGFeRDData.Buyer.BuyerReference = Leitweg_ID

        If Trim(CustomerNo) <> "" Then ZUGFeRDData.Buyer.ID = CustomerNo

        If Trim(Replace(VAT_No, " ", "")) <> "" Then
            AddBuyerTAX(Trim(Replace(VAT_No, " ", "")), "VA")
            vatPrefix = Mid(Trim(Replace(VAT_No, " ", "")), 1, 2)
            If vatPrefix <> "" Then
                If Len(vatPrefix) = 2 Then
                    Err.Clear()
                    ' Same prefix rule as for the invoicee: a failed conversion leaves vatPrefixNumber at
                    ' 0, and only a non-numeric prefix fills an empty Country.
                    vatPrefixNumber = CInt(vatPrefix)
                    If Err.Number <> 0 Or vatPrefixNumber = 0 Then
                        If ZUGFeRDData.Buyer.Country = "" Then ZUGFeRDData.Buyer.Country = UCase(vatPrefix)
                    End If
                    Err.Clear()
                End If
            End If
        End If
        ' Clears any error swallowed above so the caller sees Err.Number 0.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Seller counterpart of WriteBuyer without customer number or Leitweg_ID; the VAT number is
    ''' registered through AddSellerTAX with scheme "VA", and the same prefix fallback fills an
    ''' empty Seller.Country.
    ''' </summary>
    Public Sub WriteSeller(CompanyName As String,
                         PostCode As String,
                         City As String,
                         Streetline1 As String,
                         Optional Streetline2 As String = "",
                         Optional CountryCode_2Letter_ISO As String = "",
                         Optional VAT_No As String = "",
                         Optional Streetline3 As String = "") Implements iXML.WriteSeller
        'TAX-Scheme    VA (Umsatzsteuer-ID)
        'or
        'FC (Steuernr)

        On Error Resume Next
        Dim vatPrefix As String = ""
        Dim vatPrefixNumber As Integer = 0
        ' As in WriteBuyer, Nothing becomes "" so the tests below treat it as an absent field.
        If CompanyName Is Nothing Then CompanyName = ""
        If PostCode Is Nothing Then PostCode = ""
        If City Is Nothing Then City = ""
        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If PostCode Is Nothing Then PostCode = ""
        VAT_No = UCase(Trim(Replace(VAT_No, " ", "")))
        CountryCode_2Letter_ISO = UCase(Trim(Replace(CountryCode_2Letter_ISO, " ", "")))
        If Len(CountryCode_2Letter_ISO) <> 2 Then CountryCode_2Letter_ISO = ""

        If Trim(CompanyName) <> "" Then ZUGFeRDData.Seller.Name = Trim(CompanyName)
        If Trim(PostCode) <> "" Then ZUGFeRDData.Seller.PostCode = Trim(PostCode)
        If Trim(City) <> "" Then ZUGFeRDData.Seller.City = Trim(City)
        If Trim(Streetline2) <> "" Then ZUGFeRDData.Seller.AddressLine2 = Trim(Streetline2)
        If Trim(Streetline3) <> "" Then ZUGFeRDData.Seller.AddressLine3 = Trim(Streetline3)
        If Trim(Streetline1) <> "" Then ZUGFeRDData.Seller.AddressLine1 = Trim(Streetline1)
        If Trim(CountryCode_2Letter_ISO) <> "" Then ZUGFeRDData.Seller.Country = Trim(CountryCode_2Letter_ISO)

        If Trim(Replace(VAT_No, " ", "")) <> "" Then
            AddSellerTAX(Trim(Replace(VAT_No, " ", "")), "VA")
            vatPrefix = Mid(Trim(Replace(VAT_No, " ", "")), 1, 2)
            If vatPrefix <> "" Then
                If Len(vatPrefix) = 2 Then
                    Err.Clear()
                    ' Same prefix rule as for the invoicee: a failed conversion leaves vatPrefixNumber at
                    ' 0, and only a non-numeric prefix fills an empty Country.
                    vatPrefixNumber = CInt(vatPrefix)
                    If Err.Number <> 0 Or vatPrefixNumber = 0 Then
                        If ZUGFeRDData.Seller.Country = "" Then ZUGFeRDData.Seller.Country = UCase(vatPrefix)
                    End If
                    Err.Clear()
                End If
            End If
        End If
        ' Leaves Err cleared so no swallowed error reaches the caller.
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Returns through the ByRef parameters the values that WriteBillingPeriod stored. The format
    ''' is read only from the start entry. If reading a value fails, Resume Next skips that
    ''' assignment and the argument keeps the value the caller passed in.
    ''' </summary>
    Public Sub GetBillingPeriod(ByRef StartDateTime As String,
                                  ByRef EndDateTime As String,
                                  Optional ByRef DateFormat As String = "102") Implements iXML.GetBillingPeriod
        On Error Resume Next
        StartDateTime = ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date
        EndDateTime = ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date
        DateFormat = ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_DateFormat
        Err.Clear()
    End Sub

    ''' <summary>
    ''' An empty DateFormat becomes "102", and the same format is stored for both ends. Each date is
    ''' written together with its format only when the date is non-empty, so
    ''' WriteBillingPeriod("20240101", "") sets the start and keeps any stored end.
    ''' </summary>
    Public Sub WriteBillingPeriod(StartDateTime As String, EndDateTime As String, Optional DateFormat As String = "102") Implements iXML.WriteBillingPeriod
        On Error Resume Next
        ' The Nothing test must come first, because calling .Trim on Nothing would fail, and under
        ' Resume Next the blank test would be skipped.
        If DateFormat Is Nothing Then DateFormat = "102"
        If DateFormat.Trim = "" Then DateFormat = "102"

        If Trim(StartDateTime) <> "" Then
            ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date = Trim(StartDateTime)
            ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_DateFormat = Trim(DateFormat)
        End If
        If Trim(EndDateTime) <> "" Then
            ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date = Trim(EndDateTime)
            ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_DateFormat = Trim(DateFormat)
        End If
        ' Clears any swallowed error before returning.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Applies the WriteBillingPeriod rules to the entry ZUGFeRDData.TradeItems(ItemNo). ItemNo is
    ''' used as given. Any error from the lookup or the assignment is swallowed by Resume Next, so
    ''' the caller gets no sign that nothing was written.
    ''' </summary>
    Public Sub ItemWriteBillingPeriod(ItemNo As Integer, StartDateTime As String, EndDateTime As String, Optional DateFormat As String = "102") Implements iXML.ItemWriteBillingPeriod
        On Error Resume Next
        If DateFormat Is Nothing Then DateFormat = "102"
        If DateFormat.Trim = "" Then DateFormat = "102"

        If Trim(StartDateTime) <> "" Then
            ZUGFeRDData.TradeItems(ItemNo).BillingSpecifiedPeriod.StartDateTime.Document_Date = Trim(StartDateTime)
            ZUGFeRDData.TradeItems(ItemNo).BillingSpecifiedPeriod.StartDateTime.Document_DateFormat = Trim(DateFormat)
        End If
        If Trim(EndDateTime) <> "" Then
            ZUGFeRDData.TradeItems(ItemNo).BillingSpecifiedPeriod.EndDateTime.Document_Date = Trim(EndDateTime)
            ZUGFeRDData.TradeItems(ItemNo).BillingSpecifiedPeriod.EndDateTime.Document_DateFormat = Trim(DateFormat)
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The getter returns Last_Error unchanged. The setter ignores Nothing and blank text and
    ''' stores other values trimmed, so this property can replace the message but never empty it.
    ''' </summary>
    Public Property LastError As String Implements iXML.LastError
        Get
            On Error Resume Next
            Return Last_Error
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            If Trim(value) <> "" Then
                Last_Error = Trim(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the string value SkipChecks under the current user's registry key through
    ''' PlainHelper.RegistryRW_STR. A value of "1" makes the result True without any check.
    ''' Otherwise the header check, both party names, PostAddressesComplete, the invoice currency
    ''' and SumsCorrectlySet must all pass in that order. The first failing step ends the chain with
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsBasicCompliant() As Boolean Implements iXML.IsBasicCompliant
        Get
            Dim skipChecks As String
            Dim Result As Boolean
            Dim LookIfBasicCompliant As Boolean = False
            skipChecks = ""
            Try
                ' A failing read or a Nothing result both count as "" and so take the repair
                ' branch below.
                skipChecks = PlainHelper.RegistryRW_STR("HKCU\SOFTWARE\Selravio\ZUGFeRD\SkipChecks", True, False)
                If skipChecks Is Nothing Then skipChecks = ""
            Catch ex As Exception
                skipChecks = ""
            End Try
            ' Any value other than "1" or "0", including a missing one, is written back as "0" so
            ' later calls find a defined switch. If the write fails, the checks still run because
            ' the local value is set to "0" anyway.
            If skipChecks <> "1" And skipChecks <> "0" Then
                Try
                    PlainHelper.RegistryRW_STR("HKCU\SOFTWARE\Selravio\ZUGFeRD\SkipChecks", True, False) = CStr(0)
                    skipChecks = "0"
                Catch ex As Exception
                    skipChecks = "0"
                End Try
            End If
            If skipChecks = "1" Then
                LookIfBasicCompliant = True
            End If
            ' IsBasicCompliantResult is reset before the header check. Whatever text the checks
            ' leave in it is appended to the message when the header fails.
            IsBasicCompliantResult = ""
            If skipChecks = "1" Then
                Result = True
            Else

                Try
                    ' Replaces Nothing with "" so that Trim can be applied next; an exception
                    ' anywhere in the property chain is ignored.
                    If ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date Is Nothing Then ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date = ""
                Catch ex As Exception

                End Try
                If Trim(ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date) = "" Then
                    'Basic
                End If
                ' A failing header check stores a message and skips every later check.
                If Me.IsHeaderBasicCompliant = True Then

                    Try
                        ' Nothing names and currency become "" so that the comparisons below see
                        ' empty text.
                        If ZUGFeRDData.Buyer.Name Is Nothing Then ZUGFeRDData.Buyer.Name = ""
                        If ZUGFeRDData.Seller.Name Is Nothing Then ZUGFeRDData.Seller.Name = ""
                        If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode Is Nothing Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = ""
                        ' These messages are set only while Last_Error is blank, so an earlier
                        ' message is kept. If both names are missing, the buyer message is stored
                        ' because it is checked first.
                        If Trim(ZUGFeRDData.Buyer.Name) = "" AndAlso Last_Error.Trim = "" Then Last_Error = "Buyer.Name is missing (BT-44)"
                        If Trim(ZUGFeRDData.Seller.Name) = "" AndAlso Last_Error.Trim = "" Then Last_Error = "Seller.Name is missing (BT-27)"
                    Catch ex As Exception

                    End Try
                    ' Both names must be non-empty. When PostAddressesComplete returns False, the
                    ' result stays False and this getter writes no message of its own.
                    If Trim(ZUGFeRDData.Seller.Name) <> "" And Trim(ZUGFeRDData.Buyer.Name) <> "" Then
                        If Me.PostAddressesComplete = True Then
                            If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode Is Nothing Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = ""
                            ' An empty currency or a failing SumsCorrectlySet each replace
                            ' Last_Error unconditionally, unlike the name messages above.
                            If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) <> "" Then
                                If Me.SumsCorrectlySet = True Then
                                    Result = True
                                Else
                                    Last_Error = "Missing Sums"
                                End If
                            Else
                                Last_Error = "Missing InvoiceCurrencyCode"
                            End If
                        End If
                    End If
                Else
                    Last_Error = "Header is NOT BASIC compliant, value missing? " & IsBasicCompliantResult
                End If
            End If
            ' Result starts as False, the Boolean default. Only the skip switch or a passing sums
            ' check set it to True, so every other path returns False.
            Return Result
        End Get
    End Property
End Class
End Namespace
