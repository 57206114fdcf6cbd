' Sets item-level gross-price allowance values and adds Comfort-profile line items on the invoice
' data held in ZUGFeRDData. Both allowance setters first run their string through NormalizeAmount.
' They then find the trade item by its zero-based index, make sure its AppliedTradeAllowanceCharge
' array has at least one slot, and write into slot 0. Only a successful percent write switches
' ZUGFeRD_Profile to extended. AddProduct_Comfort turns null strings into empty ones, hands every
' argument to AddProduct_Comfort_old, and returns that call's result, or -1 if it throws.
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports Microsoft.Xades
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates

Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "Add-on"

    ''' <summary>
    ''' AddItemAllowancePercent
    ''' </summary>
    ''' <param name="Itemno">Itemno</param>
    ''' <param name="AllowancePercent">AllowancePercent</param>
    Public Sub AddItemAllowancePercent(ByVal Itemno As Integer, ByVal AllowancePercent As String) Implements iXML.AddItemAllowancePercent

        ' Nothing becomes an empty string here so that the Trim call below cannot fail on a null
        ' value. Any exception raised by NormalizeAmount is swallowed, and the value goes on as it
        ' stands.
        Try
            If AllowancePercent Is Nothing Then
                AllowancePercent = ""
            End If
            NormalizeAmount(AllowancePercent, 2, False)
        Catch ex As Exception

        End Try
        ' A separate Try means a failure while writing, for example a Nothing TradeAgreement or
        ' GrossPriceProductTradePrice on the item, is also swallowed. The caller gets no signal
        ' that the write did not happen.
        Try
            ' A blank or whitespace-only percent is ignored completely, so no allowance slot is
            ' created and the profile is not changed.
            If AllowancePercent.Trim() <> "" Then
                ' Itemno must lie between 0 and Length-1. With three trade items, Itemno 3 fails
                ' the check 2 >= 3, and -1 fails the first test, so both calls do nothing.
                If Itemno > -1 Then
                    If ZUGFeRDData.TradeItems IsNot Nothing Then
                        If (ZUGFeRDData.TradeItems.Length - 1 >= Itemno) Then

                            ' Array.Resize on a Nothing array gives a new one-element array, so
                            ' slot 0 can be addressed below.
                            If ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge Is Nothing Then
                                Array.Resize(ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge, 1)
                            End If

                            ' This also covers an array that exists but has zero length, which the
                            ' Nothing test above lets through.
                            If ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length < 1 Then
                                Array.Resize(ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge, 1)
                            End If

                            ' The trimmed percent overwrites slot 0 on each call. Repeated calls
                            ' replace the value rather than adding more allowances, and any
                            ' entries past index 0 stay as they were.
                            ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).CalculationPercent = AllowancePercent.Trim()
                            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' AddItemAllowanceBasisAmount
    ''' </summary>
    ''' <param name="Itemno">Itemno</param>
    ''' <param name="AllowanceBasisAmount">AllowanceBasisAmount</param>
    Public Sub AddItemAllowanceBasisAmount(ByVal Itemno As Integer, ByVal AllowanceBasisAmount As String) Implements iXML.AddItemAllowanceBasisAmount

        ' As in the percent setter, Nothing is replaced by an empty string before NormalizeAmount
        ' is called with 4 instead of 2, and any exception from that call is swallowed.
        Try
            If AllowanceBasisAmount Is Nothing Then
                AllowanceBasisAmount = ""
            End If
            NormalizeAmount(AllowanceBasisAmount, 4, False)
        Catch ex As Exception

        End Try
        Try
            ' Unlike the percent setter, this test does not trim the value. A whitespace-only
            ' amount therefore passes and is stored as it is.
            If AllowanceBasisAmount <> "" Then


                ' Same bounds rule as the percent setter: only indices 0 through Length-1 of an
                ' existing TradeItems array are written.
                If Itemno > -1 Then
                    If ZUGFeRDData.TradeItems IsNot Nothing Then
                        If (ZUGFeRDData.TradeItems.Length - 1 >= Itemno) Then

                            ' Creates slot 0 on demand, so the basis amount and the percent end up
                            ' on the same first allowance entry whichever setter is called first.
                            If ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge Is Nothing Then
                                Array.Resize(ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge, 1)
                            End If

                            ' Also handles an existing array of length zero, not only a Nothing
                            ' array.
                            If ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length < 1 Then
                                Array.Resize(ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge, 1)
                            End If

                            ' The value goes into the f member of BasisAmount as given, without
                            ' trimming. Unlike the percent setter, this leaves ZUGFeRD_Profile
                            ' unchanged.
                            ZUGFeRDData.TradeItems(Itemno).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisAmount.f = AllowanceBasisAmount

                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' AddProductComfort
    ''' </summary>
    ''' <param name="PositionID">PositionID</param>
    ''' <param name="Note">Note</param>
    ''' <param name="SellerAssignedID">SellerAssignedID</param>
    ''' <param name="BilledQuantity">BilledQuantity</param>
    ''' <param name="QuantityUnit">QuantityUnit</param>
    ''' <param name="ProductName">ProductName</param>
    ''' <param name="ProductDescription">ProductDescription</param>
    ''' <param name="GrossPrice">GrossPrice</param>
    ''' <param name="GrossPriceCurrency">GrossPriceCurrency</param>
    ''' <param name="BasisQuantity">BasisQuantity</param>
    ''' <param name="BasisQuantityUnitCode">BasisQuantityUnitCode</param>
    ''' <param name="AllowanceChargeIndicator">AllowanceChargeIndicator</param>
    ''' <param name="AllowanceAmount">AllowanceAmount</param>
    ''' <param name="AllowanceAmountCurrencyID">AllowanceAmountCurrencyID</param>
    ''' <param name="AllowanceReason">AllowanceReason</param>
    ''' <param name="NetPrice">NetPrice</param>
    ''' <param name="NetPriceCurrencyID">NetPriceCurrencyID</param>
    ''' <param name="NetPriceBasisQuantity">NetPriceBasisQuantity</param>
    ''' <param name="NetPriceBasisQauntityUnit">NetPriceBasisQauntityUnit</param>
    ''' <param name="TaxTypeCode">TaxTypeCode</param>
    ''' <param name="TAXCategoryCode">TAXCategoryCode</param>
    ''' <param name="TAXPercent">TAXPercent</param>
    ''' <param name="TaxExemptionReason">TaxExemptionReason</param>
    ''' <param name="TotalAmount">TotalAmount</param>
    ''' <param name="TotalAmountCurrencyID">TotalAmountCurrencyID</param>
    ''' <param name="GlobalID">GlobalID</param>
    ''' <param name="GlobalIDScheme">GlobalIDScheme</param>
    Public Function AddProduct_Comfort(ByVal PositionID As String, ByVal Note As String, ByVal SellerAssignedID As String, ByVal BilledQuantity As String, ByVal QuantityUnit As String,
                                ByVal ProductName As String, ByVal ProductDescription As String, ByVal GrossPrice As String, ByVal GrossPriceCurrency As String, ByVal BasisQuantity As String,
                                ByVal BasisQuantityUnitCode As String, ByVal AllowanceChargeIndicator As Boolean,
                                ByVal AllowanceAmount As String, ByVal AllowanceAmountCurrencyID As String, ByVal AllowanceReason As String,
                                ByVal NetPrice As String, ByVal NetPriceCurrencyID As String, ByVal NetPriceBasisQuantity As String, ByVal NetPriceBasisQauntityUnit As String,
                                ByVal TaxTypeCode As String, ByVal TAXCategoryCode As String, ByVal TAXPercent As String, ByVal TaxExemptionReason As String, ByVal TotalAmount As String,
                                ByVal TotalAmountCurrencyID As String, Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDScheme As String = "") As Integer Implements iXML.AddProduct_Comfort

        ' -1 is the result whenever the delegated call is never reached or fails.
        Dim ret As Integer = -1
        ' Each optional text argument is turned from Nothing into an empty string before
        ' delegation. PositionID is not checked and is passed on exactly as received, and the
        ' Boolean AllowanceChargeIndicator needs no such handling.
        Try
            If Note Is Nothing Then
                Note = ""
            End If

            If SellerAssignedID Is Nothing Then
                SellerAssignedID = ""
            End If

            If BilledQuantity Is Nothing Then
                BilledQuantity = ""
            End If

            If QuantityUnit Is Nothing Then
                QuantityUnit = ""
            End If

            If ProductName Is Nothing Then
                ProductName = ""
            End If

            If ProductDescription Is Nothing Then
                ProductDescription = ""
            End If

            If GrossPrice Is Nothing Then
                GrossPrice = ""
            End If

            If GrossPriceCurrency Is Nothing Then
                GrossPriceCurrency = ""
            End If

            If BasisQuantity Is Nothing Then
                BasisQuantity = ""
            End If

            If BasisQuantityUnitCode Is Nothing Then
                BasisQuantityUnitCode = ""
            End If

            If AllowanceAmount Is Nothing Then
                AllowanceAmount = ""
            End If

            If AllowanceAmountCurrencyID Is Nothing Then
                AllowanceAmountCurrencyID = ""
            End If

            If AllowanceReason Is Nothing Then
                AllowanceReason = ""
            End If

            If NetPrice Is Nothing Then
                NetPrice = ""
            End If

            If NetPriceCurrencyID Is Nothing Then
                NetPriceCurrencyID = ""
            End If

            If NetPriceBasisQuantity Is Nothing Then
                NetPriceBasisQuantity = ""
            End If

            If NetPriceBasisQauntityUnit Is Nothing Then
                NetPriceBasisQauntityUnit = ""
            End If

            If TaxTypeCode Is Nothing Then
                TaxTypeCode = ""
            End If

            If TAXCategoryCode Is Nothing Then
                TAXCategoryCode = ""
            End If

            If TAXPercent Is Nothing Then
                TAXPercent = ""
            End If

            If TaxExemptionReason Is Nothing Then
                TaxExemptionReason = ""
            End If

            If TotalAmount Is Nothing Then
                TotalAmount = ""
            End If

            If TotalAmountCurrencyID Is Nothing Then
                TotalAmountCurrencyID = ""
            End If

            If GlobalID Is Nothing Then
                GlobalID = ""
            End If

            If GlobalIDScheme Is Nothing Then
                GlobalIDScheme = ""
            End If

        Catch ex As Exception

        End Try

        ' The delegate receives the arguments in the same order as this method's parameters,
        ' including the two optional global ID values. Its return value becomes this method's
        ' result unchanged.
        Try
            ret = AddProduct_Comfort_old(PositionID, Note, SellerAssignedID, BilledQuantity, QuantityUnit,
                                ProductName, ProductDescription, GrossPrice, GrossPriceCurrency, BasisQuantity,
                                BasisQuantityUnitCode, AllowanceChargeIndicator, AllowanceAmount, AllowanceAmountCurrencyID, AllowanceReason,
                                NetPrice, NetPriceCurrencyID, NetPriceBasisQuantity, NetPriceBasisQauntityUnit,
                                TaxTypeCode, TAXCategoryCode, TAXPercent, TaxExemptionReason, TotalAmount,
                                TotalAmountCurrencyID, GlobalID, GlobalIDScheme)

        Catch ex As Exception
            ' Any exception from the delegate is turned into -1, so callers see the same result
            ' for a thrown error as for the untouched default.
            ret = -1
        End Try

        ' The result is either what AddProduct_Comfort_old returned or -1. This method adds no
        ' other checks of its own.
        Return ret


    End Function

#End Region

End Class
End Namespace
