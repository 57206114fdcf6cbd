' Reads and writes the per-item parts of the invoice data held in ZUGFeRDData.TradeItems:
' settlement, tax, gross-price allowances, product, referenced and delivery documents, billing
' period and notes. Two adders append allowance/charge entries and notes to an existing item. Each
' property accessor first checks that TradeItems exists and that the index is below its length.
' Getters otherwise fall back to a newly constructed default value, setters do nothing, and
' exceptions are swallowed. No member here grows the item array itself, so items must already
' exist before these members are used. WriteTotals turns text amounts into numbers under a fixed
' culture and hands them to the numeric overload, and the last properties expose flags kept in
' fields.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

Imports System.Security.Cryptography.Xml

Namespace AlviNia
Partial Public Class XML
    Implements iXML


    Implements System.IDisposable
    Implements System.Runtime.Serialization.ISerializable



    ''' <summary>
    ''' Appends one allowance or charge to the settlement of item ItemIndex and returns its position
    ''' in AppliedTradeAllowanceCharge, or -1 when ItemIndex is not below the item count. On Error
    ''' Resume Next suppresses runtime errors, so no exception reaches the caller and the returned
    ''' index is the only result to check.
    ''' </summary>
    Public Function addItemSpecifiedTradeAllowanceCharge(ItemIndex As Integer, isCharge As Boolean, CalculationPercent As String, BasisAmount As String, ActualAmount As String, ReasonCode As String, Reason As String) As Integer Implements iXML.addItemSpecifiedTradeAllowanceCharge
        On Error Resume Next
        Dim ret As Integer = -1

        If ItemIndex < ZUGFeRDData.TradeItems.Length Then
            ' Both Nothing and zero-length arrays end with a single slot at index 0. ReDim
            ' Preserve on a Nothing array simply creates it.
            If ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge Is Nothing Then
                ReDim Preserve ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(0)
                ret = 0
            ElseIf ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge.Length = 0 Then
                ReDim Preserve ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(0)
                ret = 0
            Else
                ' An upper bound equal to the old length adds exactly one slot at the end: with 2
                ' existing entries the array becomes length 3 and ret becomes 2.
                ReDim Preserve ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge.Length)
                ret = ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge.Length - 1
            End If

            ' Each amount becomes an empty string when Nothing. Only non-blank values are passed
            ' to NormalizeAmount with 2 and False, so blank inputs are stored as empty text rather
            ' than being normalized.
            If CalculationPercent Is Nothing Then CalculationPercent = ""
            If CalculationPercent.Trim <> "" Then NormalizeAmount(CalculationPercent, 2, False)

            If BasisAmount Is Nothing Then BasisAmount = ""
            If BasisAmount.Trim <> "" Then NormalizeAmount(BasisAmount, 2, False)

            If ActualAmount Is Nothing Then ActualAmount = ""
            If ActualAmount.Trim <> "" Then NormalizeAmount(ActualAmount, 2, False)

            ' Reason texts are stored as given, with Nothing replaced by an empty string.
            If ReasonCode Is Nothing Then ReasonCode = ""
            If Reason Is Nothing Then Reason = ""

            ' All fields are written through ret, so the entry at the returned index is the one
            ' just filled. BasisAmount and ActualAmount go into their f members.
            ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ret).ChargeIndicator = isCharge
            ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ret).CalculationPercent = CalculationPercent
            ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ret).BasisAmount.f = BasisAmount
            ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ret).ActualAmount.f = ActualAmount
            ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ret).ReasonCode = ReasonCode
            ZUGFeRDData.TradeItems(ItemIndex).TradeSettlement.AppliedTradeAllowanceCharge(ret).Reason = Reason

        End If
        Return ret
        Err.Clear()

    End Function


    ''' <summary>
    ''' Whole settlement block of one item. The getter returns a new default TradeItemSettlement
    ''' when TradeItems is Nothing, the index is not below its length, or access throws. The setter
    ''' ignores such indexes without raising.
    ''' </summary>
    Public Property Trade_ItemTradeSettlement(Index As Integer) As AlviNia.iXML.TradeItemSettlement Implements iXML.Trade_ItemTradeSettlement
        Get
            Dim ret As New AlviNia.iXML.TradeItemSettlement

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).TradeSettlement
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.TradeItemSettlement)
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ZUGFeRDData.TradeItems(Index).TradeSettlement = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Same guarded pattern, but reaching one level deeper to the TradeTax inside the item's
    ''' settlement.
    ''' </summary>
    Public Property Trade_ItemTradeTax(Index As Integer) As AlviNia.iXML.Trade_Tax Implements iXML.Trade_ItemTradeTax
        Get
            Dim ret As New AlviNia.iXML.Trade_Tax

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).TradeSettlement.TradeTax
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.Trade_Tax)
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ZUGFeRDData.TradeItems(Index).TradeSettlement.TradeTax = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property


    ''' <summary>
    ''' Gross-price allowance or charge number AllowanceIndex of item ItemIndex. It is taken from
    ''' TradeAgreement.GrossPriceProductTradePrice, not from the settlement list that
    ''' addItemSpecifiedTradeAllowanceCharge fills.
    ''' </summary>
    Public Property Trade_ItemAllowance(ItemIndex As Integer, AllowanceIndex As Integer) As AlviNia.iXML.AppliedTradeAllowanceCharge Implements iXML.Trade_ItemAllowance
        Get
            Dim ret As New AlviNia.iXML.AppliedTradeAllowanceCharge

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If ItemIndex < ZUGFeRDData.TradeItems.Length Then
                        ' When the allowance array is Nothing, reading its Length throws and the
                        ' catch leaves ret at the default value.
                        If AllowanceIndex < ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length Then
                            ret = ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(AllowanceIndex)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Replacing Nothing text fields with empty strings lets callers use the returned
            ' strings without null checks. This also covers the default value returned for a bad
            ' index.
            If ret.ActualAmount.f Is Nothing Then ret.ActualAmount.f = ""
            If ret.BasisAmount.f Is Nothing Then ret.BasisAmount.f = ""
            If ret.ActualAmount.f Is Nothing Then ret.ActualAmount.f = ""
            If ret.BasisQuantity.BasisQuantity Is Nothing Then ret.BasisQuantity.BasisQuantity = ""
            If ret.CalculationPercent Is Nothing Then ret.CalculationPercent = ""
            If ret.Reason Is Nothing Then ret.Reason = ""
            If ret.ReasonCode Is Nothing Then ret.ReasonCode = ""

            Return ret
        End Get
        Set(value As AlviNia.iXML.AppliedTradeAllowanceCharge)

            Try
                ' The incoming value gets the same Nothing-to-empty treatment before storage, so
                ' stored entries carry empty strings instead of Nothing.
                If value.ActualAmount.f Is Nothing Then value.ActualAmount.f = ""
                If value.BasisAmount.f Is Nothing Then value.BasisAmount.f = ""
                If value.ActualAmount.f Is Nothing Then value.ActualAmount.f = ""
                If value.BasisQuantity.BasisQuantity Is Nothing Then value.BasisQuantity.BasisQuantity = ""
                If value.CalculationPercent Is Nothing Then value.CalculationPercent = ""
                If value.Reason Is Nothing Then value.Reason = ""
                If value.ReasonCode Is Nothing Then value.ReasonCode = ""

                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If ItemIndex < ZUGFeRDData.TradeItems.Length Then
                        ' Writing past the end grows the array so that AllowanceIndex fits. With
                        ' length 1 and AllowanceIndex 3 the array becomes length 4, and the new
                        ' slots 1 and 2 are left unset.
                        If AllowanceIndex >= ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length Then
                            ReDim Preserve ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(AllowanceIndex)
                        End If
                        ' The bound is checked again after the possible resize, just before the
                        ' slot is overwritten with value.
                        If AllowanceIndex < ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length Then
                            ZUGFeRDData.TradeItems(ItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(AllowanceIndex) = value
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Product data of one item, guarded the same way as the settlement property.
    ''' </summary>
    Public Property Trade_ItemTradeProduct(Index As Integer) As AlviNia.iXML.TradeProduct Implements iXML.Trade_ItemTradeProduct
        Get
            Dim ret As New AlviNia.iXML.TradeProduct

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).TradeProduct
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.TradeProduct)
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ZUGFeRDData.TradeItems(Index).TradeProduct = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' The getter reads only ReferencedDocument. The setter writes the same value into both
    ''' ReferencedDocument and the item's TradeAgreement.AdditionalReferencedDocument, keeping the
    ''' two in step.
    ''' </summary>
    Public Property Trade_ItemTradeReferencedDocument(Index As Integer) As AlviNia.iXML.Attachment Implements iXML.Trade_ItemTradeReferencedDocument
        Get
            Dim ret As New AlviNia.iXML.Attachment

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).ReferencedDocument
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.Attachment)
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ZUGFeRDData.TradeItems(Index).ReferencedDocument = value
                        ZUGFeRDData.TradeItems(Index).TradeAgreement.AdditionalReferencedDocument = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property


    ''' <summary>
    ''' Delivery note reference of one item. A bad index makes the getter return a new default
    ''' instance and makes the setter do nothing.
    ''' </summary>
    Public Property Trade_ItemTradeDeliveryDocument(Index As Integer) As AlviNia.iXML.DeliveryNoteReferencedDocument Implements iXML.Trade_ItemTradeDeliveryDocument
        Get
            Dim ret As New AlviNia.iXML.DeliveryNoteReferencedDocument

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).DeliveryDocument
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.DeliveryNoteReferencedDocument)
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ZUGFeRDData.TradeItems(Index).DeliveryDocument = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Billing period of one item, with the same fallback on read and the same silent ignore on
    ''' write.
    ''' </summary>
    Public Property Trade_ItemTradeBillingPeriod(Index As Integer) As AlviNia.iXML.BillingPeriod Implements iXML.Trade_ItemTradeBillingPeriod
        Get
            Dim ret As New AlviNia.iXML.BillingPeriod

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).BillingSpecifiedPeriod
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.BillingPeriod)
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ZUGFeRDData.TradeItems(Index).BillingSpecifiedPeriod = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property


    ''' <summary>
    ''' Appends one note to item ItemIndex and returns its position in the Note array. It returns -1
    ''' if ItemIndex is not below the item count or if the append throws.
    ''' </summary>
    Public Function Add_Trade_ItemTradeNote(ItemIndex As Integer, Content As String, Optional ContentCode As String = "", Optional SubjectCode As String = "") As Integer Implements iXML.Add_Trade_ItemTradeNote
        Dim ret As Integer = -1
        If ItemIndex < ZUGFeRDData.TradeItems.Length Then
            If Content Is Nothing Then Content = ""
            If ContentCode Is Nothing Then ContentCode = ""
            If SubjectCode Is Nothing Then SubjectCode = ""

            Dim TItem As iXML.TradeItemNote
            ' Note content is held as a string array, so the single text is wrapped: the empty
            ' array resized to bound 0 gives one slot for Content.
            Dim ctList() As String = {}
            ReDim Preserve ctList(0)
            ctList(0) = Content
            TItem.Content = ctList
            TItem.ContentCode = ContentCode
            TItem.SubjectCode = SubjectCode

            Try
                Dim i As Integer
                ' The new note goes at the index equal to the old length: with 3 notes the array
                ' is resized to length 4 and 3 is returned. If Note is Nothing, reading Length
                ' throws, the catch keeps ret at -1, and nothing is stored.
                i = ZUGFeRDData.TradeItems(ItemIndex).Note.Length
                ReDim Preserve ZUGFeRDData.TradeItems(ItemIndex).Note(i)
                ZUGFeRDData.TradeItems(ItemIndex).Note(i) = TItem
                ret = i
            Catch ex As Exception
            End Try

            ' A non-blank ContentCode or SubjectCode switches the document profile to extended.
            ' This happens whether or not the append above succeeded.
            If (ContentCode.Trim <> "") Or (SubjectCode.Trim <> "") Then
                'DE-Norm requires the extended format!
                If ZUGFeRD_Profile <> iXML.ZUGFeRDProfile.extended Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If

        End If
        Return ret
    End Function


    ''' <summary>
    ''' All notes of one item. The getter returns the item's own Note array, or an empty array when
    ''' Note is Nothing, the index is too large, or access throws.
    ''' </summary>
    Public Property Trade_ItemTradeNotes(Index As Integer) As AlviNia.iXML.TradeItemNote() Implements iXML.Trade_ItemTradeNotes
        Get
            Dim ret As AlviNia.iXML.TradeItemNote() = {}
            Dim blank As AlviNia.iXML.TradeItemNote() = {}

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).Note
                        If ret Is Nothing Then ret = blank

                        Try
                            If ret IsNot Nothing Then
                                If ret.Length > 0 Then
                                    Dim i As Integer
                                    ' Any note whose Content is Nothing gets an empty array.
                                    ' Because ret refers to the stored array, this also changes
                                    ' the stored notes, so callers can index Content without null
                                    ' checks.
                                    For i = 0 To ret.Length - 1
                                        If ret(i).Content Is Nothing Then
                                            Dim ct1() As String = {}
                                            ret(i).Content = ct1
                                        End If
                                    Next

                                End If
                            End If
                        Catch exCt As Exception
                        End Try


                    End If
                End If
            Catch ex As Exception
                ret = blank
            End Try

            Return ret
        End Get
        Set(value As AlviNia.iXML.TradeItemNote())
            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ' The setter stores the caller's array as given, without the Content
                        ' filling that the getter applies.
                        ZUGFeRDData.TradeItems(Index).Note = value
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' This and the following read-only views use the same guarded lookup as the getters above.
    ''' This one exposes the item's TradeAgreement, which holds the gross-price allowances used by
    ''' Trade_ItemAllowance.
    ''' </summary>
    Public ReadOnly Property ItemTradeAgreement(Index As Integer) As AlviNia.iXML.TradeAgreement
        Get
            Dim ret As New AlviNia.iXML.TradeAgreement

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).TradeAgreement
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as the Trade_ItemTradeSettlement getter, without a setter.
    ''' </summary>
    Public ReadOnly Property ItemTradeItemSettlement(Index As Integer) As AlviNia.iXML.TradeItemSettlement
        Get
            Dim ret As New AlviNia.iXML.TradeItemSettlement

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).TradeSettlement
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as the Trade_ItemTradeProduct getter, returning a new default
    ''' TradeProduct for a bad index.
    ''' </summary>
    Public ReadOnly Property TradeItemTradeProduct(Index As Integer) As AlviNia.iXML.TradeProduct
        Get
            Dim ret As New AlviNia.iXML.TradeProduct

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).TradeProduct
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Reads ReferencedDocument only, like the Trade_ItemTradeReferencedDocument getter, and not
    ''' AdditionalReferencedDocument.
    ''' </summary>
    Public ReadOnly Property TradeItemReferencedDocument(Index As Integer) As AlviNia.iXML.Attachment
        Get
            Dim ret As New AlviNia.iXML.Attachment

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).ReferencedDocument
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as the Trade_ItemTradeDeliveryDocument getter.
    ''' </summary>
    Public ReadOnly Property TradeItemDeliveryDocument(Index As Integer) As AlviNia.iXML.DeliveryNoteReferencedDocument
        Get
            Dim ret As New AlviNia.iXML.DeliveryNoteReferencedDocument

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).DeliveryDocument
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as the Trade_ItemTradeBillingPeriod getter.
    ''' </summary>
    Public ReadOnly Property TradeItemBillingPeriod(Index As Integer) As AlviNia.iXML.BillingPeriod
        Get
            Dim ret As New AlviNia.iXML.BillingPeriod

            Try
                If Not ZUGFeRDData.TradeItems Is Nothing Then
                    If Index < ZUGFeRDData.TradeItems.Length Then
                        ret = ZUGFeRDData.TradeItems(Index).BillingSpecifiedPeriod
                    End If
                End If
            Catch ex As Exception
            End Try

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Passes the result of Trade_Item through unchanged, typed as Object.
    ''' </summary>
    Public Function GetTradeItemAsObject(index As Integer) As Object Implements iXML.GetTradeItemAsObject
        Dim ret As iXML.TradeItem = Trade_Item(index)

        Return ret
    End Function

    ''' <summary>
    ''' Accepts totals as text, converts them, and passes them in a fixed order to the numeric
    ''' WriteTotals overload. The optional totals default to "0.00".
    ''' </summary>
    Public Sub WriteTotals(NettoTotal As String, Total As String, DuePayable As String, Optional TaxableTotal As String = "0.00", Optional TaxTotal As String = "0.00", Optional DiscountTotal As String = "0.00", Optional Prepaid As String = "0.00", Optional RoundingAmount As String = "0.00", Optional ChargeTotal As String = "0.00")
        On Error Resume Next
        ' The thread culture is switched to en-US so that CDbl reads '.' as the decimal separator.
        ' The original culture is saved in ix and restored afterwards.
        Dim i1 As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim ix As Globalization.CultureInfo = Nothing

        ix = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = i1
        ' Commas become dots and spaces are dropped. For example, "1 234,50" becomes "1234.50",
        ' which CDbl reads as 1234.5 under en-US.
        NettoTotal = NettoTotal.Replace(",", ".").Replace(" ", "")
        Total = Total.Replace(",", ".").Replace(" ", "")
        DuePayable = DuePayable.Replace(",", ".").Replace(" ", "")
        TaxableTotal = TaxableTotal.Replace(",", ".").Replace(" ", "")
        TaxTotal = TaxTotal.Replace(",", ".").Replace(" ", "")
        DiscountTotal = DiscountTotal.Replace(",", ".").Replace(" ", "")
        ChargeTotal = ChargeTotal.Replace(",", ".").Replace(" ", "")
        Prepaid = Prepaid.Replace(",", ".").Replace(" ", "")
        RoundingAmount = RoundingAmount.Replace(",", ".").Replace(" ", "")

        ' If any conversion fails, On Error Resume Next skips this whole call and continues with
        ' the next line. The thread's original culture is therefore still restored.
        WriteTotals(CDbl(NettoTotal), CDbl(Total), CDbl(DuePayable), CDbl(TaxableTotal), CDbl(TaxTotal), CDbl(DiscountTotal), CDbl(Prepaid), CDbl(RoundingAmount), CDbl(ChargeTotal))
        System.Threading.Thread.CurrentThread.CurrentCulture = ix
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Exposes the ASIIOnSave field, with runtime errors suppressed in both accessors.
    ''' </summary>
    Public Property UseASIIOnSave As Boolean
        Get
            On Error Resume Next
            Return ASIIOnSave
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            ASIIOnSave = value
            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' SaveWithoutUTF8Header and SaveWithoutBOM read and write the same NoUTF8 field, so setting
    ''' either one changes what both return.
    ''' </summary>
    Public Property SaveWithoutUTF8Header As Boolean
        Get
            On Error Resume Next
            Return NoUTF8
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            NoUTF8 = value
        End Set
    End Property

    ''' <summary>
    ''' Same NoUTF8 field as SaveWithoutUTF8Header, under a second name.
    ''' </summary>
    Public Property SaveWithoutBOM As Boolean
        Get
            On Error Resume Next
            Return NoUTF8
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            NoUTF8 = value
        End Set
    End Property


End Class
End Namespace
