' Reads and writes the allowance/charge and tax entries held in ZUGFeRDData for the XML class,
' through the members of iXML. The indexed properties check the index against the backing arrays.
' When the index is out of range they return a newly constructed empty structure. The ByRef Get…
' subs pull an entry through those properties and copy its fields into the caller's variables.
' Every member catches and discards exceptions, so a failure shows up only as unchanged or empty
' outputs. The AddPaymentMeans overload turns the enum into its numeric text and hands off to the
' string-typed overload.
Imports System.ServiceProcess
Imports Microsoft.Xades
Imports SolreNix
Imports AlviNia

Namespace AlviNia
Partial Public Class XML
    Implements iXML

    ''' <summary>
    ''' A negative Item leaves every output as the caller passed it. An out-of-range Item gets an
    ''' empty entry from TradeAllowanceChargeItem, so the amounts stay untouched when their f is
    ''' Nothing. TaxCount tells the caller how many TaxItem indexes GetTradeAllowanceChargeTax will
    ''' accept for this entry.
    ''' </summary>
    Public Sub GetTradeAllowanceCharge(ByVal Item As Integer, ByRef ChargeIndicator As Boolean, ByRef CalculationPercent As String, ByRef BasisAmount As String, ByRef BasisQuantity As String, ByRef BasisQuantityUnitCode As String, ByRef ActualAmount As String, ByRef Reason As String, ByRef ReasonCode As String, Optional ByRef SequenceNumeric As String = "", Optional ByRef Currency As String = "", Optional ByRef TaxCount As Integer = 0) Implements iXML.GetTradeAllowanceCharge
        Try


            If (Item > -1) Then
                Dim k As iXML.TradeAllowanceCharge = Me.TradeAllowanceChargeItem(Item)

                ChargeIndicator = k.ChargeIndicator
                CalculationPercent = k.CalculationPercent
                SequenceNumeric = k.SequenceNumeric
                BasisQuantity = k.BasisQuantity.BasisQuantity
                BasisQuantityUnitCode = k.BasisQuantity.UnitCode
                Reason = k.Reason
                ReasonCode = k.ReasonCode
                If Currency Is Nothing Then Currency = ""
                If k.ActualAmount.f IsNot Nothing Then
                    ActualAmount = k.ActualAmount.f

                End If
                ' Currency is resolved in order: a non-empty value passed in by the caller wins,
                ' then ActualAmount.CurrencyID, then BasisAmount.CurrencyID. For example, with
                ' Currency "" and ActualAmount.CurrencyID "EUR", the result is "EUR" and the basis
                ' currency is never consulted.
                If Currency = "" Then Currency = k.ActualAmount.CurrencyID
                ' A Nothing CurrencyID is reset to "", so the BasisAmount fallback below still
                ' gets its turn.
                If Currency Is Nothing Then Currency = ""
                If k.BasisAmount.f IsNot Nothing Then
                    BasisAmount = k.BasisAmount.f

                End If
                If Currency = "" Then Currency = k.BasisAmount.CurrencyID
                If Currency Is Nothing Then Currency = ""
                Try
                    ' When CategoryTradeTax is Nothing, reading Length throws, and the catch
                    ' reports zero taxes instead.
                    TaxCount = k.CategoryTradeTax.Length
                Catch ex As Exception
                    TaxCount = 0
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Valid TaxItem values run from 0 to the TaxCount returned by GetTradeAllowanceCharge minus
    ''' one. Any other index, or a negative Item, leaves all outputs unchanged.
    ''' </summary>
    Public Sub GetTradeAllowanceChargeTax(ByVal Item As Integer, ByVal TaxItem As Integer, ByRef TaxRate As String, ByRef CategoryCode As String, ByRef TypeCode As String, ByRef TaxReason As String, ByRef CalculatedAmount As String) Implements iXML.GetTradeAllowanceChargeTax
        Try
            If (Item > -1) And (TaxItem > -1) Then
                Dim k As iXML.TradeAllowanceCharge = Me.TradeAllowanceChargeItem(Item)
                Try
                    ' A Nothing CategoryTradeTax array throws here, and the inner Try absorbs it,
                    ' so no outputs are written.
                    If (k.CategoryTradeTax.Length > TaxItem) Then
                        TaxRate = k.CategoryTradeTax(TaxItem).RateApplicablePercent
                        CategoryCode = k.CategoryTradeTax(TaxItem).CategoryCode
                        TypeCode = k.CategoryTradeTax(TaxItem).TypeCode
                        TaxReason = k.CategoryTradeTax(TaxItem).Reason
                        CalculatedAmount = k.CategoryTradeTax(TaxItem).CalculatedAmount
                    End If
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Indexes from 0 to Length-1 of ZUGFeRDData.TradeSettlement.TradeAllowanceCharge are served.
    ''' Anything else, or a missing array, yields a new empty TradeAllowanceCharge.
    ''' </summary>
    Public Property TradeAllowanceChargeItem(ByVal Item As Integer) As iXML.TradeAllowanceCharge Implements iXML.TradeAllowanceChargeItem
        Get
            Dim temp As New iXML.TradeAllowanceCharge
            Try
                If (Item > -1) AndAlso Not ZUGFeRDData.TradeSettlement.TradeAllowanceCharge Is Nothing AndAlso ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length > 0 AndAlso ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length > Item Then
                    ' Before returning the entry, the getter writes "" into the stored entry's
                    ' null text fields. Callers can then compare them without null checks.
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).ReasonCode Is Nothing Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).ReasonCode = ""
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).SequenceNumeric Is Nothing Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).SequenceNumeric = ""
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).Reason Is Nothing Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).Reason = ""
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).ActualAmount.f Is Nothing Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).ActualAmount.f = ""
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).BasisAmount.f Is Nothing Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).BasisAmount.f = ""
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).CalculationPercent Is Nothing Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).CalculationPercent = ""
                    ' A ReasonCode of "0", ignoring surrounding spaces, is treated as no code. For
                    ' example, " 0 " is stored back as "".
                    If ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).ReasonCode.Trim = "0" Then ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item).ReasonCode = ""
                    temp = ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item)

                End If
            Catch ex As Exception

            End Try

            Return temp
        End Get
        Set(ByVal value As iXML.TradeAllowanceCharge)
            Try
                ' The setter only replaces an existing slot and never grows the array. Writes to a
                ' missing array or an out-of-range index are dropped silently.
                If (Item > -1) AndAlso ZUGFeRDData.TradeSettlement.TradeAllowanceCharge IsNot Nothing AndAlso ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length > 0 AndAlso ZUGFeRDData.TradeSettlement.TradeAllowanceCharge.Length > Item Then
                    ZUGFeRDData.TradeSettlement.TradeAllowanceCharge(Item) = value
                End If
            Catch ex As Exception

            End Try


        End Set
    End Property


    ''' <summary>
    ''' Returns 0 both when TradeTAX is Nothing and when it is empty. Valid TradeTaxItem indexes are
    ''' 0 to this count minus one.
    ''' </summary>
    Public ReadOnly Property TradeTaxes As Integer Implements iXML.TradeTaxes
        Get
            Dim temp As Integer = 0
            Try
                If ZUGFeRDData.TradeSettlement.TradeTAX IsNot Nothing AndAlso ZUGFeRDData.TradeSettlement.TradeTAX.Length > 0 Then
                    temp = ZUGFeRDData.TradeSettlement.TradeTAX.Length
                End If
            Catch ex As Exception

            End Try
            Return temp
        End Get

    End Property

    ''' <summary>
    ''' Fields are copied only when the item's tax has a non-null ApplicablePercent. Afterwards,
    ''' only outputs that are still Nothing are replaced with "". So a value the caller passed in,
    ''' such as "x" for Reason, survives when the item has no tax.
    ''' </summary>
    Public Sub TradeItemTaxValues(ByVal ItemNo As Integer, ByRef ApplicablePercent As String, ByRef CalculatedAmount As String, ByRef TypeCode As String, ByRef CategoryCode As String, ByRef Reason As String) Implements iXML.TradeItemTaxValues
        Try
            Dim k As iXML.Trade_Tax = Me.TradeItemTax(ItemNo)
            If k.ApplicablePercent IsNot Nothing Then
                ApplicablePercent = k.ApplicablePercent
                CalculatedAmount = k.CalculatedAmount
                CategoryCode = k.CategoryCode
                Reason = k.Reason
                TypeCode = k.TypeCode
            End If
        Catch ex As Exception

        End Try
        If ApplicablePercent Is Nothing Then ApplicablePercent = ""


        If CalculatedAmount Is Nothing Then CalculatedAmount = ""

        If TypeCode Is Nothing Then TypeCode = ""

        If CategoryCode Is Nothing Then CategoryCode = ""

        If Reason Is Nothing Then Reason = ""

    End Sub

    ''' <summary>
    ''' This property has no lower-bound check. A negative ItemNo throws on the array access, and
    ''' the catch returns an empty Trade_Tax. The same happens when an item's TradeSettlement is
    ''' missing.
    ''' </summary>
    Public ReadOnly Property TradeItemTax(ByVal ItemNo As Integer) As iXML.Trade_Tax Implements iXML.TradeItemTax
        Get
            Dim temp As New iXML.Trade_Tax

            Try
                If ZUGFeRDData.TradeItems IsNot Nothing AndAlso ZUGFeRDData.TradeItems.Length > 0 AndAlso ZUGFeRDData.TradeItems.Length > ItemNo Then
                    temp = ZUGFeRDData.TradeItems(ItemNo).TradeSettlement.TradeTax
                End If
            Catch ex As Exception

            End Try

            Return temp
        End Get
    End Property

    ''' <summary>
    ''' The getter and the setter use the same range test, 0 to TradeTAX.Length-1. Out of range, the
    ''' getter returns a new empty TradeTax and the setter does nothing.
    ''' </summary>
    Public Property TradeTaxItem(ByVal Item As Integer) As iXML.TradeTax Implements iXML.TradeTaxItem
        Get
            Dim temp As New iXML.TradeTax
            Try
                If Item > -1 AndAlso ZUGFeRDData.TradeSettlement.TradeTAX IsNot Nothing AndAlso ZUGFeRDData.TradeSettlement.TradeTAX.Length > 0 AndAlso ZUGFeRDData.TradeSettlement.TradeTAX.Length > Item Then
                    temp = ZUGFeRDData.TradeSettlement.TradeTAX(Item)
                End If
            Catch ex As Exception

            End Try
            Return temp
        End Get
        Set(ByVal value As iXML.TradeTax)
            Try
                If Item > -1 AndAlso ZUGFeRDData.TradeSettlement.TradeTAX IsNot Nothing AndAlso ZUGFeRDData.TradeSettlement.TradeTAX.Length > 0 AndAlso ZUGFeRDData.TradeSettlement.TradeTAX.Length > Item Then
                    ZUGFeRDData.TradeSettlement.TradeTAX(Item) = value
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property


    Public Sub AddPaymentMeans(ByVal Payment_Type As iXML.Payment_Means, ByVal Comment As String, ByVal FinancialAccount_IBANID As String, Optional ByVal AccountName As String = "", Optional ByVal FinancialAccount_ProprietaryID As String = "", Optional ByVal BICID As String = "", Optional ByVal GermanBankleitzahlID As String = "", Optional ByVal BankName As String = "", Optional ByVal isDirectDebit As Boolean = False, Optional ByVal DirectDebitID As String = "", Optional ByVal DirectDebitAgencyID As String = "") Implements iXML.AddPaymentMeans
        Try
            ' CInt takes the enum's underlying number and CStr renders it as decimal text. For
            ' example, an enum value of 31 reaches the string overload as "31", with all other
            ' arguments passed through unchanged.
            Me.AddPaymentMeans(CStr(CInt(Payment_Type)), Comment, FinancialAccount_IBANID, AccountName, FinancialAccount_ProprietaryID, BICID, GermanBankleitzahlID, BankName, isDirectDebit, DirectDebitID, DirectDebitAgencyID)
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
