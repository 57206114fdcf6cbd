' Fills the tax-related parts of the shared ZUGFeRDData invoice model that this partial XML class
' holds. Logistics service charges and allowance/charge entries are appended to settlement arrays,
' a trade item's included tax is set on its net price, trade tax totals are read and written by
' index, and advance payment taxes are read back. Decimal commas are replaced by points, and
' currency codes are trimmed and uppercased. A blank currency falls back to the invoice currency,
' and an empty invoice currency is filled from the entry's currency. ZUGFeRDStandard decides
' whether a tax percent goes to ApplicablePercent or RateApplicablePercent, and most members
' swallow errors through On Error Resume Next or Try.
Imports System
Imports System.Xml
Imports System.Xml.Schema

Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "    XML data"

    ''' <summary>
    ''' Appends one logistics service charge, with a single tax entry, to the end of
    ''' LogisticsServiceCharge. The new slot index is the current array length, so with 2 charges
    ''' stored the index is 2 and ReDim Preserve grows the array to 3 elements. Because every
    ''' statement resumes on error, a failing step leaves the charge partly filled instead of
    ''' raising to the caller.
    ''' </summary>
    Public Sub AddLogisticsServiceCharge(ByVal Description As String, ByVal AppliedAmount As String, ByVal AppliedAmountCurrencyID As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal ApplicablePercent As String) Implements iXML.AddLogisticsServiceCharge
        On Error Resume Next

        ' Stays 0 when the array is still Nothing, so the first call creates a one-element array.
        Dim index As Integer = 0


        ' AppliedAmount passes through NormalizeAmount with 2 and False before it is trimmed and
        ' stored below.
        NormalizeAmount(AppliedAmount, 2, False)

        ' Clearing here means that only a failure while reading the length can reset index to 0 in
        ' the check that follows.
        Err.Clear()
        If Not (ZUGFeRDData.TradeSettlement.LogisticsServiceCharge Is Nothing) Then
            index = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge.Length
        End If
        If Err.Number <> 0 Then
            index = 0
        End If

        Err.Clear()

        ' A currency such as " eur " becomes "EUR" before it is compared and stored.
        AppliedAmountCurrencyID = UCase(Trim$(AppliedAmountCurrencyID))

        ' Preserve keeps the earlier charges while the array gains the new slot at index.
        ReDim Preserve ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index)
        ' This fallback runs before the invoice currency is filled, so if both are blank the
        ' charge keeps an empty currency and the invoice currency stays empty.
        If Trim$(AppliedAmountCurrencyID) = "" Then
            AppliedAmountCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        End If
        If Trim$(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then 'needs to be set, 
            ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = AppliedAmountCurrencyID
        End If

        ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).Description = Description
        NormalizeAmount(ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedAmount.Value, 2, False)
        ' A value such as "12,50" is stored as "12.50".
        ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedAmount.Value = Replace(Trim$(AppliedAmount), ",", ".")
        ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedAmount.CurrencyID = Trim$(AppliedAmountCurrencyID)

        'Steuern 
        ReDim Preserve ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0)
        ' Both branches store the same category and type codes and differ only in which percent
        ' field receives the rate. Each call writes the tax into slot 0 of the charge it has just
        ' appended.
        If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0).ApplicablePercent = Replace(Trim$(ApplicablePercent), ",", ".")
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0).CategoryCode = Trim$(CategoryCode)
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0).TypeCode = Trim$(TypeCode)
        Else
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0).RateApplicablePercent = Replace(Trim$(ApplicablePercent), ",", ".")
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0).CategoryCode = Trim$(CategoryCode)
            ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(index).AppliedTradeTax(0).TypeCode = Trim$(TypeCode)
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Sets the included tax on the net price of an existing trade item. The call does nothing
    ''' unless the item index is in range and the amount, type, category and rate are all non-blank;
    ''' the exemption reason and code are optional and stored as given.
    ''' </summary>
    Public Sub AddItemIncludedTradeTax(ByVal ItemIndex As Integer, ByVal CalculatedAmount As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal RateApplicablePercent As String, Optional ByVal ExemptionReason As String = "", Optional ByVal ExemptionReasonCode As String = "") Implements iXML.AddItemIncludedTradeTax
        ' Nothing becomes "" so that the Trim calls in the guard below cannot throw on a missing
        ' argument.
        If CalculatedAmount Is Nothing Then CalculatedAmount = ""
        If TypeCode Is Nothing Then TypeCode = ""
        If CategoryCode Is Nothing Then CategoryCode = ""
        If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
        If ExemptionReason Is Nothing Then ExemptionReason = ""
        If ExemptionReasonCode Is Nothing Then ExemptionReasonCode = ""

        ' With 3 items, ItemIndex 3 fails the Length > ItemIndex test and nothing is written; a
        ' rate of " " fails the non-blank test in the same way.
        If ItemIndex > -1 AndAlso (Not ZUGFeRDData.TradeItems Is Nothing) AndAlso ZUGFeRDData.TradeItems.Length > ItemIndex AndAlso CalculatedAmount.Trim() <> "" AndAlso TypeCode.Trim() <> "" AndAlso CategoryCode.Trim() <> "" AndAlso RateApplicablePercent.Trim() <> "" Then
            ' The amount is normalized with 4 and True, and the rate with 2 and True, before both
            ' are stored.
            NormalizeAmount(CalculatedAmount, 4, True)
            NormalizeAmount(RateApplicablePercent, 2, True)
            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.Value = CalculatedAmount
            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.TypeCode = TypeCode
            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CategoryCode = CategoryCode
            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent = RateApplicablePercent
            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReason = ExemptionReason
            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReasonCode = ExemptionReasonCode
            ' Writing an included item tax switches the document to the extended profile and
            ' replaces whichever profile was chosen before.
            If ZUGFeRD_Profile <> iXML.ZUGFeRDProfile.extended Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
        End If
    End Sub
    ''' <summary>
    ''' Appends an allowance (ChargeIndicator False) or a charge (True) to TradeAllowanceCharge,
    ''' using the same append-at-length pattern as the logistics charges, with one category tax
    ''' entry at slot 0.
    ''' </summary>
    Public Sub AddTradeAllowanceCharge(ByVal ChargeIndicator As Boolean, ByVal BasisAmount As String, ByVal BasisAmountCurrencyID As String, ByVal ActualAmount As String, ByVal ActualAmountCurrencyID As String, ByVal TypeCode As String, ByVal CategoryCode As String, ByVal TAXRateApplicablePercent As String, Optional ByVal Reason As String = "", Optional ByVal CalculationPercent As String = "", Optional ByVal ReasonCode As String = "", Optional ByVal SequenceNumeric As String = "") Implements iXML.AddTradeAllowanceCharge
        On Error Resume Next
        Dim index As Integer = 0
        If CalculationPercent Is Nothing Then CalculationPercent = ""
        If BasisAmount Is Nothing Then BasisAmount = ""
        If BasisAmountCurrencyID Is Nothing Then BasisAmountCurrencyID = ""
        If ActualAmount Is Nothing Then ActualAmount = ""
        If ActualAmountCurrencyID Is Nothing Then ActualAmountCurrencyID = ""
        If TypeCode Is Nothing Then TypeCode = ""
        If CategoryCode Is Nothing Then CategoryCode = ""
        If TAXRateApplicablePercent Is Nothing Then TAXRateApplicablePercent = ""
        If ReasonCode Is Nothing Then ReasonCode = ""
        ' A reason code of "0" is treated the same as no reason code.
        If ReasonCode.Trim() = "0" Then ReasonCode = ""
        If SequenceNumeric Is Nothing Then SequenceNumeric = ""


        ' BasisAmount is normalized and has its comma replaced here, and it passes through
        ' NormalizeAmount again before it is stored.
        NormalizeAmount(BasisAmount, 2, False)
        BasisAmount = Replace(BasisAmount, ",", ".")

        Err.Clear()
        If Not (ZUGFeRDData.TradeSettlement.TradeAllowanceCharge Is Nothing) Then
            index = ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length
        End If
        If Err.Number <> 0 Then
            index = 0
        End If

        Err.Clear()

        ActualAmountCurrencyID = UCase(Trim$(ActualAmountCurrencyID))
        BasisAmountCurrencyID = UCase(Trim$(BasisAmountCurrencyID))
        ReDim Preserve ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index)
        ' The currencies fall back in a fixed order: each blank currency first takes the other
        ' one, then the invoice currency. For example, Basis "EUR" with Actual "" gives Actual
        ' "EUR"; if both are blank, both take the invoice currency.
        If Trim$(ActualAmountCurrencyID) = "" Then
            ActualAmountCurrencyID = BasisAmountCurrencyID
        End If
        If Trim$(BasisAmountCurrencyID) = "" Then
            BasisAmountCurrencyID = ActualAmountCurrencyID
        End If
        If Trim$(ActualAmountCurrencyID) = "" Then
            ActualAmountCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        End If
        If Trim$(BasisAmountCurrencyID) = "" Then
            BasisAmountCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        End If
        ' An empty invoice currency is filled from ActualAmountCurrencyID, and then from
        ' BasisAmountCurrencyID if it is still blank.
        If Trim$(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then 'needs to be set, 
            ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = ActualAmountCurrencyID
        End If
        If Trim$(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then 'needs to be set, 
            ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = BasisAmountCurrencyID
        End If

        ' The indicator is stored as the text "true" or "false", not as a Boolean.
        If ChargeIndicator Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).ChargeIndicator = "true"
        Else
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).ChargeIndicator = "false"
        End If
        ' SequenceNumeric and CalculationPercent are written only when supplied, so otherwise the
        ' new entry keeps its default values for them.
        If SequenceNumeric.Trim() <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).SequenceNumeric = SequenceNumeric
        End If
        If CalculationPercent <> "" Then
            ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CalculationPercent = Replace(Trim$(CalculationPercent), ",", ".")
        End If
        NormalizeAmount(BasisAmount, 2, False)
        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).BasisAmount.Value = Replace(Trim$(BasisAmount), ",", ".")
        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).BasisAmount.CurrencyID = Trim$(BasisAmountCurrencyID)
        NormalizeAmount(ActualAmount, 2, False)
        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).ActualAmount.Value = Replace(Trim$(ActualAmount), ",", ".")
        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).ActualAmount.CurrencyID = Trim$(ActualAmountCurrencyID)
        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).Reason = Trim$(Reason)
        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).ReasonCode = Trim$(ReasonCode)
        'Steuern 
        ReDim Preserve ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0)
        ' A blank tax rate clears the percent, category and type together, so a call with
        ' CategoryCode "S" and an empty rate still stores an empty category.
        If ZUGFeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
            If Replace(Trim$(TAXRateApplicablePercent), ",", ".") <> "" Then
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).ApplicablePercent = Replace(Trim$(TAXRateApplicablePercent), ",", ".")
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).CategoryCode = Trim$(CategoryCode)
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).TypeCode = Trim$(TypeCode)
            Else
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).ApplicablePercent = ""
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).CategoryCode = ""
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).TypeCode = ""
            End If
        Else 'Factur-X
            If Replace(Trim$(TAXRateApplicablePercent), ",", ".") <> "" Then
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).RateApplicablePercent = Replace(Trim$(TAXRateApplicablePercent), ",", ".")
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).CategoryCode = Trim$(CategoryCode)
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).TypeCode = Trim$(TypeCode)
            Else
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).RateApplicablePercent = ""
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).CategoryCode = ""
                ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(index).CategoryTradeTax(0).TypeCode = ""
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' The getter returns "" when TradeTAX is Nothing or Index is out of range, because the failing
    ''' read is skipped and Result keeps its initial value. The setter grows the array to Index + 1
    ''' elements when it is too short; for example, Length 1 and Index 3 give 4 elements, with slots
    ''' 1 and 2 left empty. When TradeTAX is Nothing, reading Length fails, Count stays 0 and ReDim
    ''' Preserve creates the array.
    ''' </summary>
    Public Property TradeTaxAmount(ByVal Index As Long) As String
        Get
            On Error Resume Next
            Dim Result As String = ""
            ' An invalid index raises an error here, the assignment is skipped, and the getter
            ' returns "".
            Result = ZUGFeRDData.TradeSettlement.TradeTAX(Index).CalculatedAmount.Value
            If Result Is Nothing Then Result = ""
            Err.Clear()
            Return (Result)
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim Count As Long = 0
            Count = ZUGFeRDData.TradeSettlement.TradeTAX.Length
            If Count < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeTAX(Index)
            End If
            ' A Nothing value is stored as "", so the getter never has to turn this setter's value
            ' back from Nothing.
            If value Is Nothing Then value = ""
            ZUGFeRDData.TradeSettlement.TradeTAX(Index).CalculatedAmount.Value = value
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Uses the same grow-on-write and empty-on-failure pattern as TradeTaxAmount, applied to the
    ''' tax basis amount of entry Index.
    ''' </summary>
    Public Property TradeTaxBasisAmount(ByVal Index As Long) As String
        Get
            On Error Resume Next
            Dim Result As String = ""
            Result = ZUGFeRDData.TradeSettlement.TradeTAX(Index).BasisAmount.Value
            If Result Is Nothing Then Result = ""
            Err.Clear()
            Return (Result)
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim Count As Long = 0
            Count = ZUGFeRDData.TradeSettlement.TradeTAX.Length
            If Count < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeTAX(Index)
            End If
            If value Is Nothing Then value = ""
            ZUGFeRDData.TradeSettlement.TradeTAX(Index).BasisAmount.Value = value
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes RateApplicablePercent only, with the same indexing pattern, so a percent
    ''' stored in ApplicablePercent is not visible through this property.
    ''' </summary>
    Public Property TradeTaxPercent(ByVal Index As Long) As String
        Get
            On Error Resume Next
            Dim Result As String = ""
            Result = ZUGFeRDData.TradeSettlement.TradeTAX(Index).RateApplicablePercent
            If Result Is Nothing Then Result = ""
            Err.Clear()
            Return (Result)
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim Count As Long = 0
            Count = ZUGFeRDData.TradeSettlement.TradeTAX.Length
            If Count < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeTAX(Index)
            End If
            If value Is Nothing Then value = ""
            ZUGFeRDData.TradeSettlement.TradeTAX(Index).RateApplicablePercent = value
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Uses the same pattern for the tax type code of entry Index.
    ''' </summary>
    Public Property TradeTaxType(ByVal Index As Long) As String
        Get
            On Error Resume Next
            Dim Result As String = ""
            Result = ZUGFeRDData.TradeSettlement.TradeTAX(Index).TypeCode
            If Result Is Nothing Then Result = ""
            Err.Clear()
            Return (Result)
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim Count As Long = 0
            Count = ZUGFeRDData.TradeSettlement.TradeTAX.Length
            If Count < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeTAX(Index)
            End If
            If value Is Nothing Then value = ""
            ZUGFeRDData.TradeSettlement.TradeTAX(Index).TypeCode = value
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Uses the same pattern for the tax category code of entry Index.
    ''' </summary>
    Public Property TradeTaxCategory(ByVal Index As Long) As String
        Get
            On Error Resume Next
            Dim Result As String = ""
            Result = ZUGFeRDData.TradeSettlement.TradeTAX(Index).CategoryCode
            If Result Is Nothing Then Result = ""
            Err.Clear()
            Return (Result)
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim Count As Long = 0
            Count = ZUGFeRDData.TradeSettlement.TradeTAX.Length
            If Count < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradeTAX(Index)
            End If
            If value Is Nothing Then value = ""
            ZUGFeRDData.TradeSettlement.TradeTAX(Index).CategoryCode = value
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 when no advance payments exist or when reading the array fails, so callers can
    ''' loop from 0 to Count - 1 without checking for Nothing.
    ''' </summary>
    Public Function SpecifiedAdvancePaymentCount() As Integer Implements iXML.SpecifiedAdvancePaymentCount
        Dim Result As Integer = 0

        Try
            If Not (ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment Is Nothing) Then
                Result = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment.Length
            End If
        Catch ex As Exception
            Result = 0
        End Try
        Return (Result)
    End Function
    ''' <summary>
    ''' Copies one tax entry of one advance payment into the ByRef arguments. When either index is
    ''' out of range or the entry list is Nothing, the guard fails and the arguments keep the
    ''' caller's values. A negative index makes the first read throw before anything is assigned,
    ''' and the exception is caught and ignored.
    ''' </summary>
    Public Sub GetSpecifiedAdvancePaymentTax(ByVal index As Integer, ByVal TaxIndex As Integer, ByRef CalculatedAmount As String, Optional ByRef TypeCode As String = "", Optional ByRef ExemptionReason As String = "", Optional ByRef CategoryCode As String = "", Optional ByRef RateApplicablePercent As String = "") Implements iXML.GetSpecifiedAdvancePaymentTax
        Try
            ' SpecifiedAdvancePaymentCount is evaluated twice in this condition, and
            ' short-circuiting ensures IncludedTradeTax is checked for Nothing before its Length
            ' is read.
            If SpecifiedAdvancePaymentCount() > 0 AndAlso index < SpecifiedAdvancePaymentCount() AndAlso Not ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax Is Nothing AndAlso TaxIndex < ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax.Length Then
                CalculatedAmount = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax(TaxIndex).CalculatedAmount.Value
                TypeCode = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax(TaxIndex).TypeCode
                ExemptionReason = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax(TaxIndex).ExemptionReason
                CategoryCode = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax(TaxIndex).CategoryCode
                RateApplicablePercent = ZUGFeRDData.TradeSettlement.SpecifiedAdvancePayment(index).IncludedTradeTax(TaxIndex).RateApplicablePercent
                ' Nothing values become "" only on this success path; on any other path the
                ' arguments remain as the caller passed them.
                If CalculatedAmount Is Nothing Then CalculatedAmount = ""
                If TypeCode Is Nothing Then TypeCode = ""
                If ExemptionReason Is Nothing Then ExemptionReason = ""
                If CategoryCode Is Nothing Then CategoryCode = ""
                If RateApplicablePercent Is Nothing Then RateApplicablePercent = ""
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
End Namespace
