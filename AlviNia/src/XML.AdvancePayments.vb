' Reads and appends advance-payment entries and document-level tax entries in the shared
' ZUGFeRDData.TradeSettlement structure, and counts its allowance/charge entries. Each add method
' grows its array by one slot with ReDim Preserve and writes only the fields whose inputs are
' non-blank; some also blank out the other fields of the new slot. Amount strings have commas
' turned into dots and are passed through NormalizeAmount before they are stored.
' GetSpecifiedAdvancePayment reads an entry back by zero-based index and hands out "" wherever a
' stored field is Nothing. Exceptions are caught with empty Catch blocks or skipped by On Error
' Resume Next, so callers get no error signal and an entry can be left partly written.
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports JalroMex.NET
Imports System.Xml.Schema

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable





#Region "Add Invoice Items"
    ' --------------------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------------------

#Region "Specified Advance Payment"
    ''' <summary>
    ''' Copies the advance payment at the zero-based index into the ByRef outputs. If there are no
    ''' entries or the index is at or past the count, nothing is assigned and the outputs keep the
    ''' caller's values. A negative index passes the range check, throws on the array access and is
    ''' swallowed, which also leaves the outputs unchanged. On success ReceivedDateFormat is
    ''' overwritten with the stored format, which may be "", so its "102" default only holds when
    ''' nothing is read.
    ''' </summary>
    Public Sub GetSpecifiedAdvancePayment(ByVal index As Integer, ByRef PaidAmount As String, Optional ByRef TaxCount As Integer = 0, Optional ByRef ReceivedDate As String = "", Optional ByRef ReceivedDateFormat As String = "102", Optional ByRef InvoiceNumber As String = "", Optional ByRef TypeCode As String = "", Optional ByRef InvoiceDate As String = "", Optional ByRef InvoiceDateFormat As String = "") Implements iXML.GetSpecifiedAdvancePayment
        Try

            ' The count is checked before the index so that an empty list never reaches the array
            ' access below.
            If SpecifiedAdvancePaymentCount() > 0 Then
                If index < SpecifiedAdvancePaymentCount() Then

                    ' Each stored field is read on its own and Nothing is mapped to "", so callers
                    ' can compare every output with "" without a null check.
                    PaidAmount = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).PaidAmount.f
                    If PaidAmount Is Nothing Then
                        PaidAmount = ""
                    End If
                    ReceivedDate = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).ReceivedDateTime
                    If ReceivedDate Is Nothing Then
                        ReceivedDate = ""
                    End If
                    ReceivedDateFormat = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).ReceivedDateTimeFormat
                    If ReceivedDateFormat Is Nothing Then
                        ReceivedDateFormat = ""
                    End If
                    InvoiceNumber = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).InvoiceSpecifiedReferencedDocument.IssuerAssignedID
                    If InvoiceNumber Is Nothing Then
                        InvoiceNumber = ""
                    End If
                    TypeCode = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).InvoiceSpecifiedReferencedDocument.TypeCode
                    If TypeCode Is Nothing Then
                        TypeCode = ""
                    End If
                    InvoiceDate = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).InvoiceSpecifiedReferencedDocument.Document_Date
                    If InvoiceDate Is Nothing Then
                        InvoiceDate = ""
                    End If
                    InvoiceDateFormat = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).InvoiceSpecifiedReferencedDocument.Document_DateFormat
                    If InvoiceDateFormat Is Nothing Then
                        InvoiceDateFormat = ""
                    End If

                    ' TaxCount is set only when the tax array exists; otherwise the caller's value
                    ' (default 0) stays. AddSpecifiedAdvancePayment always creates exactly one tax
                    ' slot, so entries added there report 1.
                    If Not ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax Is Nothing Then
                        TaxCount = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax.Length
                    End If


                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Appends one advance payment, but only when PaidAmount is non-empty; an empty or Nothing
    ''' PaidAmount changes nothing, not even the profile. Tax details are stored only together with
    ''' CalculatedTAXAmount, and invoice reference details only together with InvoiceNumber.
    ''' </summary>
    Public Sub AddSpecifiedAdvancePayment(ByVal PaidAmount As String, _
                                      ByVal CalculatedTAXAmount As String, _
                                      Optional ByVal ReceivedDate As String = "", _
                                      Optional ByVal ReceivedDateFormat As String = "102", _
                                      Optional ByVal TAXRatePercent As String = "", _
                                      Optional ByVal TAXExemptionReason As String = "", _
                                      Optional ByVal TAXTypeCode As String = "VAT", _
                                      Optional ByVal TAXCategoryCode As String = "S", _
                                      Optional ByVal InvoiceNumber As String = "", _
                                      Optional ByVal TypeCode As String = "", _
                                      Optional ByVal InvoiceDate As String = "", _
                                      Optional ByVal InvoiceDateFormat As String = "" _
                                      ) Implements iXML.AddSpecifiedAdvancePayment
        Try
            Dim idx As Integer = 0

            ' Every Nothing argument becomes "", so the later <> "" tests and .Trim calls cannot
            ' fail on a null string.
            If PaidAmount Is Nothing Then
                PaidAmount = ""
            End If
            If CalculatedTAXAmount Is Nothing Then
                CalculatedTAXAmount = ""
            End If
            If TAXCategoryCode Is Nothing Then
                TAXCategoryCode = ""
            End If
            If TAXTypeCode Is Nothing Then
                TAXTypeCode = ""
            End If
            If ReceivedDate Is Nothing Then
                ReceivedDate = ""
            End If
            If TAXExemptionReason Is Nothing Then
                TAXExemptionReason = ""
            End If
            If TAXRatePercent Is Nothing Then
                TAXRatePercent = ""
            End If
            If InvoiceNumber Is Nothing Then
                InvoiceNumber = ""
            End If
            If TypeCode Is Nothing Then
                TypeCode = ""
            End If
            If InvoiceDate Is Nothing Then
                InvoiceDate = ""
            End If
            If InvoiceDateFormat Is Nothing Then
                InvoiceDateFormat = ""
            End If

            If PaidAmount <> "" Then

                ' Commas become dots before NormalizeAmount is called with 2 as its second
                ' argument; for example "1234,5" reaches it as "1234.5".
                PaidAmount = PaidAmount.Replace(",", ".")
                NormalizeAmount(PaidAmount, 2, False)

                If CalculatedTAXAmount <> "" Then
                    CalculatedTAXAmount = CalculatedTAXAmount.Replace(",", ".")
                    NormalizeAmount(CalculatedTAXAmount, 2, False)
                End If

                ' When the array does not exist, ReDim Preserve (0) creates a single element at
                ' index 0. Otherwise it is resized to upper bound Length, adding one slot at the
                ' end: with 2 entries it becomes 3 elements and the new entry is index 2.
                If ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment Is Nothing Then
                    ReDim Preserve ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(0)
                    idx = 0
                Else
                    Dim i As Integer = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment.Length
                    ReDim Preserve ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(i)
                    idx = i
                End If

                ' Gives the new entry exactly one tax slot and sets every string field in it to
                ' "". A field that is never filled afterwards therefore holds "" rather than
                ' Nothing.
                ReDim Preserve ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0)

                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).AllowanceChargeBasisAmount.f = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).AllowanceChargeBasisAmount.CurrencyID = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).ApplicablePercent = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).BasisAmount.f = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).BasisAmount.CurrencyID = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).CalculatedAmount.f = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).CalculatedAmount.CurrencyID = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).CategoryCode = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).DueDateTypeCode = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).ExemptionReason = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).LineTotalBasisAmount.f = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).LineTotalBasisAmount.CurrencyID = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).RateApplicablePercent = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).TaxPointDate = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).TaxPointDateFormat = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).TypeCode = ""

                ' The entry's own fields are reset the same way, and PaidAmount is stored with an
                ' empty currency ID.
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).ReceivedDateTime = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).ReceivedDateTimeFormat = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).PaidAmount.f = PaidAmount
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).PaidAmount.CurrencyID = ""

                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.IssuerAssignedID = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.TypeCode = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.Document_Date = ""
                ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.Document_DateFormat = ""

                ' The received date is written only when it is given, and a blank or whitespace
                ' format falls back to "102". With no date, the format stays "" even though the
                ' parameter defaults to "102".
                If ReceivedDate <> "" Then
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).ReceivedDateTime = ReceivedDate
                    If ReceivedDateFormat Is Nothing Then
                        ReceivedDateFormat = "102"
                    End If
                    If ReceivedDateFormat.Trim = "" Then
                        ReceivedDateFormat = "102"
                    End If
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).ReceivedDateTimeFormat = ReceivedDateFormat
                End If

                ' Every accepted advance payment switches the shared profile to extended, whatever
                ' the other arguments are.
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                ' TypeCode and InvoiceDate are ignored unless an invoice number is given. An
                ' invoice date with a blank format is stored with "102".
                If InvoiceNumber <> "" Then
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.IssuerAssignedID = InvoiceNumber
                    If TypeCode <> "" Then
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.TypeCode = TypeCode
                    End If
                    If InvoiceDate <> "" Then
                        If InvoiceDateFormat Is Nothing Then
                            InvoiceDateFormat = ""
                        End If
                        If InvoiceDateFormat.Trim = "" Then
                            InvoiceDateFormat = "102"
                        End If
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.Document_Date = InvoiceDate
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).InvoiceSpecifiedReferencedDocument.Document_DateFormat = InvoiceDateFormat
                    End If
                End If

                ' Tax type, category, exemption reason and rate are stored only when a tax amount
                ' is given; a rate passed without an amount is dropped. Type and category are
                ' stored as passed, with defaults "VAT" and "S", and a Nothing argument ends up as
                ' "".
                If CalculatedTAXAmount <> "" Then
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).CalculatedAmount.f = CalculatedTAXAmount
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).CalculatedAmount.CurrencyID = ""

                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).TypeCode = TAXTypeCode
                    ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).CategoryCode = TAXCategoryCode

                    ' The exemption reason is stored trimmed, and only when it is not blank.
                    If TAXExemptionReason.Trim <> "" Then
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).ExemptionReason = TAXExemptionReason.Trim
                    End If

                    If TAXExemptionReason.Trim <> "" Then
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).ExemptionReason = TAXExemptionReason.Trim
                    End If
                    ' The rate goes through the same comma-to-dot step and NormalizeAmount call as
                    ' the amounts. It is stored in RateApplicablePercent, not ApplicablePercent.
                    If TAXRatePercent.Trim <> "" Then
                        TAXRatePercent = TAXRatePercent.Replace(",", ".")
                        NormalizeAmount(TAXRatePercent, 2, False)
                        ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(idx).IncludedTradeTax(0).RateApplicablePercent = TAXRatePercent
                    End If

                End If

            End If


        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "TradeTax"
    ''' <summary>
    ''' Appends one document-level tax entry on every call, with no check that any amount is given.
    ''' Under On Error Resume Next a failing statement is skipped and the rest still runs, so the
    ''' entry may be only partly filled. Currency IDs are filled in from each other or from the
    ''' invoice currency, and the rate goes to ApplicablePercent or RateApplicablePercent depending
    ''' on ZUGfeRDStandard.
    ''' </summary>
    Public Sub AddTradeTax(ByVal CalculatedAmount As String, _
                       ByVal CalculatedAmountCurrencyID As String, _
                       ByVal BasisAmount As String, _
                       ByVal BasisAmountCurrencyID As String, _
                       ByVal TypeCode As String, _
                       ByVal CategoryCode As String, _
                       ByVal ApplicablePercent As String, _
                       Optional ByVal ExemptionReason As String = "", _
                       Optional ByVal TaxPointDate As String = "", _
                       Optional ByVal TaxPointDateFormat As String = "", _
                       Optional ByVal DueDateTypeCode As String = "", _
                       Optional ByVal ExemptionReasonCode As String = "" _
                           ) Implements iXML.AddTradeTax
        On Error Resume Next

        Dim cnt As Integer = 0

        If TypeCode Is Nothing Then
            TypeCode = Nothing
        End If
        If CategoryCode Is Nothing Then
            CategoryCode = ""
        End If
        If ExemptionReason Is Nothing Then
            ExemptionReason = ""
        End If
        If ExemptionReasonCode Is Nothing Then
            ExemptionReasonCode = ""
        End If
        If BasisAmount Is Nothing Then
            BasisAmount = ""
        End If
        If BasisAmountCurrencyID Is Nothing Then
            BasisAmountCurrencyID = ""
        End If
        If CalculatedAmountCurrencyID Is Nothing Then
            CalculatedAmountCurrencyID = ""
        End If
        If CalculatedAmount Is Nothing Then
            CalculatedAmount = ""
        End If

        ' CalculatedAmount is passed to NormalizeAmount with 4 here and again just before it is
        ' stored.
        NormalizeAmount(CalculatedAmount, 4, False)

        If TaxPointDate Is Nothing Then TaxPointDate = ""
        If TaxPointDateFormat Is Nothing Then TaxPointDateFormat = ""
        ' A "102" format is supplied only when a tax point date is present; a format given without
        ' a date is never stored.
        If TaxPointDate.Trim <> "" Then
            If TaxPointDateFormat.Trim = "" Then
                TaxPointDateFormat = "102"
            End If
        End If
        ' A currency ID of "0.00" is treated as missing, so it goes through the fallback chain
        ' below.
        If CalculatedAmountCurrencyID = "0.00" Then
            CalculatedAmountCurrencyID = ""
        End If

        ' Err is cleared around the length read so that a failure while reading the array resets
        ' cnt to 0 instead of using a stale count.
        Err.Clear()
        If Not ZUGFeRDData.TradeSettlement.TradeTAX Is Nothing Then
            cnt = ZUGFeRDData.TradeSettlement.TradeTAX.Length
        End If
        If Err.Number <> 0 Then
            cnt = 0
        End If
        Err.Clear()

        CalculatedAmountCurrencyID = UCase(Trim(CalculatedAmountCurrencyID))
        BasisAmountCurrencyID = UCase(Trim(BasisAmountCurrencyID))

        ' Resizing to upper bound cnt adds one slot at index cnt; with 3 existing entries the new
        ' one is TradeTAX(3).
        ReDim Preserve ZUGFeRDData.TradeSettlement.TradeTAX(cnt)

        ' Fallback chain: a blank calculated currency takes the basis currency and the other way
        ' round, then either takes the invoice currency. A blank invoice currency is then taken
        ' from them. Example: calculated "" and basis "eur" both become "EUR", and a blank invoice
        ' currency also becomes "EUR". If both are blank and the invoice currency is "USD", both
        ' become "USD".
        If Trim(CalculatedAmountCurrencyID) = "" Then CalculatedAmountCurrencyID = BasisAmountCurrencyID
        If Trim(BasisAmountCurrencyID) = "" Then BasisAmountCurrencyID = CalculatedAmountCurrencyID
        If Trim(CalculatedAmountCurrencyID) = "" Then CalculatedAmountCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        If Trim(BasisAmountCurrencyID) = "" Then BasisAmountCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = CalculatedAmountCurrencyID
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = BasisAmountCurrencyID

        If ApplicablePercent Is Nothing Then
            ApplicablePercent = ""
        End If
        If ExemptionReason Is Nothing Then
            ExemptionReason = ""
        End If
        If ExemptionReasonCode Is Nothing Then
            ExemptionReasonCode = ""
        End If

        ' --------------------------------

        CategoryCode = UCase(CategoryCode)

        ' The category code was upper-cased just above. The ZUGFeRD standard stores the rate in
        ' ApplicablePercent and every other standard in RateApplicablePercent, in both cases
        ' trimmed with commas turned into dots but not normalized.
        If (ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD) Then
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).ExemptionReason = Trim(ExemptionReason)
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).ApplicablePercent = Replace(Trim(ApplicablePercent), ",", ".")
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).CategoryCode = Trim(CategoryCode)
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).TypeCode = Trim(TypeCode)
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).ExemptionReasonCode = Trim(ExemptionReasonCode)
        Else
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).ExemptionReason = Trim(ExemptionReason)
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).RateApplicablePercent = Replace(Trim(ApplicablePercent), ",", ".")
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).CategoryCode = Trim(CategoryCode)
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).TypeCode = Trim(TypeCode)
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).ExemptionReasonCode = Trim(ExemptionReasonCode)

        End If

        ' Here NormalizeAmount runs first and the comma replacement is applied afterwards, when
        ' the value is stored.
        NormalizeAmount(BasisAmount, 4, False)

        ZUGFeRDData.TradeSettlement.TradeTAX(cnt).BasisAmount.f = Replace(Trim(BasisAmount), ",", ".")
        ZUGFeRDData.TradeSettlement.TradeTAX(cnt).BasisAmount.CurrencyID = Trim(BasisAmountCurrencyID)

        NormalizeAmount(CalculatedAmount, 4, False)

        ZUGFeRDData.TradeSettlement.TradeTAX(cnt).CalculatedAmount.f = Replace(Trim(CalculatedAmount), ",", ".")
        ZUGFeRDData.TradeSettlement.TradeTAX(cnt).CalculatedAmount.CurrencyID = Trim(CalculatedAmountCurrencyID)

        ' The tax point date and its format are stored only for a non-blank date. DueDateTypeCode
        ' is stored only when it is not blank.
        If TaxPointDate.Trim <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).TaxPointDate = TaxPointDate
            If TaxPointDateFormat.Trim <> "" Then
                ZUGFeRDData.TradeSettlement.TradeTAX(cnt).TaxPointDateFormat = TaxPointDateFormat
            End If
        End If
        If DueDateTypeCode.Trim <> "" Then
            ZUGFeRDData.TradeSettlement.TradeTAX(cnt).DueDateTypeCode = DueDateTypeCode
        End If

        ' Leaves Err cleared on exit, so an error skipped by On Error Resume Next is not left in
        ' Err for the caller to see.
        Err.Clear()

    End Sub
#End Region

    ' --------------------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------------------
#End Region

#Region "Read Invoice Items"
    ' --------------------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------------------

#Region "Trade Allowance/Charges"
    ''' <summary>
    ''' Number of trade allowance/charge entries: 0 when the array is Nothing, empty or cannot be
    ''' read, otherwise its Length.
    ''' </summary>
    Public ReadOnly Property TradeAllowanceCharges() As Integer
        Get
            Dim erg As Integer = 0

            Try
                If Not ZUGFeRDData.TradeSettlement.TradeAllowanceCharge Is Nothing Then
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length > 0 Then
                        erg = ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length
                    End If
                End If

            Catch ex As Exception
            End Try

            Return erg
        End Get
    End Property


#End Region


    ' --------------------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------------------
#End Region

End Class
End Namespace
