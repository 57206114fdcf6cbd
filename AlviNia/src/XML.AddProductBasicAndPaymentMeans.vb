' Adds invoice line items to the ZUGFeRDData model held by the XML class and exposes read and
' write accessors over that model's line items, notes, allowances, parties, tax numbers and
' payment means. AddProduct_Basic appends one trade item, fills its quantity, name, description
' and prices, may set the invoice currency, and records the new item in LastAddedTradeItem and
' LastAddedTradeItemID. The note, allowance and count accessors bound their indexes with
' TradeItemsCount and TradeItemNotesCount, so those two must stay consistent with the arrays they
' read. Most getters catch errors and return an empty string, zero, -1, NotDefined, Nothing or a
' default structure instead of failing. Several string getters also write an empty string back
' into the model when the stored value is Nothing.
Option Explicit On
Option Strict On

Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports JalroMex.Net
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Xades
Imports System.Globalization
Imports System.Threading


Namespace AlviNia

Partial Public Class XML
    Implements iXML, ISerializable, IDisposable




#Region "Public Members"

#End Region

#Region "Private Members"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Appends a new trade item at the end of ZUGFeRDData.TradeItems and returns its zero-based
    ''' index. With two existing items the new one lands at index 2 and the array length becomes 3.
    ''' Fields are set only from non-blank arguments, so empty optional parameters leave those parts
    ''' of the new item at their defaults.
    ''' </summary>
    Function AddProduct_Basic(ByVal BilledQuantity As String, ByVal QuantityUnit As String, ByVal ProductName As String, Optional ByVal ProductDescription As String = "", Optional ByVal GrossPrice As String = "", Optional ByVal NetPrice As String = "", Optional ByVal NetPriceBasisQuantity As String = "", Optional ByVal CurrencyID As String = "") As Integer Implements iXML.AddProduct_Basic
        ' With On Error Resume Next a failing statement is skipped and the next one runs, so the
        ' culture restore and the return below are still reached after an error.
        On Error Resume Next

        Dim iTradeItemCount As Integer = 0
        ' Both price currencies start from the CurrencyID argument, and each falls back separately
        ' to the invoice currency code when blank.
        Dim grossCurrencyID As String = CurrencyID
        Dim netCurrencyID As String = CurrencyID
        Dim MyQuantityUnit As String = QuantityUnit

        ' The thread culture is switched to en-US for the rest of the call and restored from
        ' BackupCulture near the end. This keeps culture-dependent number handling during the
        ' call, including inside NormalizeAmount, from following the caller's regional settings.
        Dim MyTempCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim BackupCulture As System.Globalization.CultureInfo = Nothing
        BackupCulture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = MyTempCulture

        ' Both incoming price strings go through NormalizeAmount with 4 and False before they are
        ' tested for emptiness below.
        NormalizeAmount(GrossPrice, 4, False)
        NormalizeAmount(NetPrice, 4, False)

        Err.Clear()
        ' The current item count becomes the index of the new slot. A missing array, or an error
        ' while reading it, counts as zero, so the first item gets index 0.
        If ZUGFeRDData.TradeItems IsNot Nothing Then iTradeItemCount = ZUGFeRDData.TradeItems.Length
        If Err.Number <> 0 Then iTradeItemCount = 0

        Err.Clear()
        ' ReDim Preserve with upper bound iTradeItemCount grows the array by exactly one element
        ' and keeps the existing items.
        ReDim Preserve ZUGFeRDData.TradeItems(iTradeItemCount) ' Neuen Platz im Array schaffen
        ' Decimal commas become dots, so a quantity of "2,5" is stored as "2.5".
        If BilledQuantity IsNot Nothing Then BilledQuantity = BilledQuantity.Replace(",", ".")

        ' Eigenschaften setzen, wenn Wert nicht leer ist...
        If Trim(BilledQuantity) <> "" Then ZUGFeRDData.TradeItems(iTradeItemCount).TradeDelivery.BilledQuantity.BasisQuantity = Trim(BilledQuantity)
        ' The unit code is written only together with a quantity. A unit passed with a blank
        ' quantity is not stored here, though it is still used for the net price basis below.
        If Trim(BilledQuantity) <> "" Then ZUGFeRDData.TradeItems(iTradeItemCount).TradeDelivery.BilledQuantity.UnitCode = Trim(QuantityUnit)
        If Trim(ProductName) <> "" Then ZUGFeRDData.TradeItems(iTradeItemCount).TradeProduct.Name.Value = Trim(ProductName)
        If Trim(ProductDescription) <> "" Then ZUGFeRDData.TradeItems(iTradeItemCount).TradeProduct.Description.Value = Trim(ProductDescription)
        ' The invoice currency is filled from CurrencyID only while it is still blank. The first
        ' item that supplies a currency therefore fixes it, and later items cannot change it.
        If CurrencyID IsNot Nothing Then If CurrencyID <> "" Then If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = UCase(Trim(CurrencyID))
        ' If no currency was passed, the gross price uses the invoice currency. That may itself be
        ' blank, in which case no currency is attached to the price.
        If grossCurrencyID Is Nothing Or grossCurrencyID = "" Then grossCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        If GrossPrice <> "" Then
            ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.innerText = Trim(Replace(GrossPrice, ",", "."))
            ' The stored gross amount is normalized again with the same arguments, after commas
            ' were converted and whitespace trimmed.
            NormalizeAmount(ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.innerText, 4, False)
            If grossCurrencyID <> "" Then ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.CurrencyID = UCase(Trim(Replace(grossCurrencyID, ",", ".")))
        End If
        If netCurrencyID Is Nothing Or netCurrencyID = "" Then netCurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        ' A net price is stored only when both the price and its basis quantity are supplied;
        ' either one alone is ignored.
        If NetPrice <> "" And NetPriceBasisQuantity <> "" Then
            NetPrice = NetPrice.Replace(",", ".")
            NetPriceBasisQuantity = NetPriceBasisQuantity.Replace(",", ".")
            ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.innerText = Replace(Trim(NetPrice), ",", ".")
            NormalizeAmount(ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.innerText, 4, False)
            If netCurrencyID <> "" Then
                ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID = UCase(Replace(Trim(netCurrencyID), ",", "."))
            End If
            ' The basis quantity is stored with commas converted but without trimming. Its unit
            ' code reuses the billed quantity's unit argument.
            ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity = NetPriceBasisQuantity
            If MyQuantityUnit <> "" Then ZUGFeRDData.TradeItems(iTradeItemCount).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode = MyQuantityUnit
        End If

        Err.Clear()

        ' The new item and its index are kept in LastAddedTradeItem and LastAddedTradeItemID, so
        ' the class keeps track of the item added last.
        LastAddedTradeItem = ZUGFeRDData.TradeItems(iTradeItemCount)
        LastAddedTradeItemID = iTradeItemCount
        ' Restores the caller's culture saved at the start.
        Threading.Thread.CurrentThread.CurrentCulture = BackupCulture

        Err.Clear()

        ' The returned index equals LastAddedTradeItemID and can be passed as TradeItemIndex to
        ' the accessors below.
        Return iTradeItemCount
    End Function

#End Region

#Region "Extended Functions"

    ''' <summary>
    ''' Reads or writes one line of text within one note of one trade item, addressed by item, note
    ''' and line indexes. The getter returns an empty string for any out-of-range index, missing
    ''' content or Nothing. The setter grows the note and content arrays as needed but never adds
    ''' trade items.
    ''' </summary>
    Property TradeItemNoteLine(ByVal TradeItemIndex As Integer, Optional ByVal NoteIndex As Integer = 0, Optional ByVal NoteLine As Integer = 0) As String Implements AlviNia.iXML.TradeItemNoteLine
        Get
            Dim strRet As String = ""
            Try
                If TradeItemIndex < TradeItemsCount Then
                    If NoteIndex < TradeItemNotesCount(TradeItemIndex) Then
                        ' A negative index, or a note whose Content is Nothing, throws here, and
                        ' the Catch turns it into an empty string.
                        strRet = ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content(NoteLine)
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            ' Content entries skipped when the setter resized the array hold Nothing and come back
            ' here as an empty string.
            If strRet Is Nothing Then strRet = ""
            Return strRet
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string.
            If value Is Nothing Then value = ""
            ' Writes to a trade item that does not exist yet are ignored. The item must first be
            ' created, for example with AddProduct_Basic or by raising TradeItemsCount.
            If TradeItemIndex < TradeItemsCount Then
                If NoteIndex >= TradeItemNotesCount(TradeItemIndex) Then
                    ' Grows the note array to NoteIndex + 1 elements. With one existing note and
                    ' NoteIndex 3, notes 1 to 3 are added and the text goes into note 3.
                    Array.Resize(Of iXML.TradeItemNote)(ZUGFeRDData.TradeItems(TradeItemIndex).Note, NoteIndex + 1)
                End If
                ' The count is read again after the resize, so this test passes whenever the
                ' resize succeeded.
                If NoteIndex < TradeItemNotesCount(TradeItemIndex) Then
                    If ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content Is Nothing OrElse NoteLine >= ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content.Length Then
                        Array.Resize(Of String)(ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content, NoteLine + 1)
                    End If
                    If NoteLine < ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content.Length Then
                        ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content(NoteLine) = value
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the content array of one note, or an empty array when the item or note index is out
    ''' of range or access fails. When the note exists but its Content was never set, the stored
    ''' Nothing is returned as is.
    ''' </summary>
    ReadOnly Property TradeItemNotes(ByVal TradeItemIndex As Integer, Optional ByVal NoteIndex As Integer = 0) As String() Implements AlviNia.iXML.TradeItemNotes
        Get
            Dim strRet As String() = New String() {}
            Try
                If TradeItemIndex < TradeItemsCount Then
                    If NoteIndex < TradeItemNotesCount(TradeItemIndex) Then
                        strRet = ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex).Content
                    End If
                End If
            Catch ex As Exception
                strRet = New String() {}
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns one note of one trade item. When the indexes are out of range or reading fails, it
    ''' returns a note with empty content and empty codes.
    ''' </summary>
    ReadOnly Property TradeItemNoteObject(ByVal TradeItemIndex As Integer, Optional ByVal NoteIndex As Integer = 0) As iXML.TradeItemNote Implements AlviNia.iXML.TradeItemNoteObject
        Get
            Dim strET As New iXML.TradeItemNote
            strET.Content = New String() {}
            strET.ContentCode = ""
            strET.SubjectCode = ""
            Try
                If TradeItemIndex < TradeItemsCount Then
                    If NoteIndex < TradeItemNotesCount(TradeItemIndex) Then
                        strET = ZUGFeRDData.TradeItems(TradeItemIndex).Note(NoteIndex)
                    End If
                End If
            Catch ex As Exception
                strET.Content = New String() {}
                strET.ContentCode = ""
                strET.SubjectCode = ""
            End Try
            Return strET
        End Get
    End Property


    ''' <summary>
    ''' Counts the allowances and charges attached to the gross price of one trade item. The result
    ''' is zero when the index is out of range, the list is Nothing or reading fails.
    ''' </summary>
    ReadOnly Property TradeItemAllowanceCount(ByVal TradeItemIndex As Integer) As Integer Implements iXML.TradeItemAllowanceCount
        Get
            Dim strRet As Integer = 0
            Try
                If TradeItemIndex < TradeItemsCount Then
                    If ZUGFeRDData.TradeItems(TradeItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge IsNot Nothing Then
                        strRet = ZUGFeRDData.TradeItems(TradeItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length
                    End If
                End If
            Catch ex As Exception
                strRet = 0
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the allowance and charge array of the gross price of one trade item. Unlike the
    ''' count above, the result is Nothing rather than zero-length when the index is out of range,
    ''' the array is unset or reading fails.
    ''' </summary>
    ReadOnly Property TradeItemAllowances(ByVal TradeItemIndex As Integer) As iXML.AppliedTradeAllowanceCharge() Implements iXML.TradeItemAllowances
        Get
            Dim strRet As iXML.AppliedTradeAllowanceCharge() = Nothing
            Try
                If TradeItemIndex < TradeItemsCount Then
                    strRet = ZUGFeRDData.TradeItems(TradeItemIndex).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge
                End If
            Catch ex As Exception

            End Try
            Return strRet
        End Get
    End Property


    ''' <summary>
    ''' Counts the notes of one trade item. An item whose Note array is Nothing throws on Length and
    ''' yields zero through the Catch, which lets the note setter above treat it as having no notes.
    ''' </summary>
    ReadOnly Property TradeItemNotesCount(ByVal TradeItemIndex As Integer) As Integer Implements iXML.TradeItemNotesCount
        Get
            Dim strRet As Integer = 0
            Try
                If TradeItemIndex < TradeItemsCount Then strRet = ZUGFeRDData.TradeItems(TradeItemIndex).Note.Length
            Catch ex As Exception
                strRet = 0
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' The getter reports the length of ZUGFeRDData.TradeItems, or zero when the array is Nothing
    ''' or an error occurs. The setter resizes the array to exactly value elements, keeping existing
    ''' items and dropping those beyond the new size; setting 5 gives indexes 0 to 4.
    ''' </summary>
    Property TradeItemsCount() As Integer Implements iXML.TradeItemsCount
        Get
            On Error Resume Next
            Dim strRet As Integer = 0
            Err.Clear()
            If ZUGFeRDData.TradeItems IsNot Nothing Then
                strRet = ZUGFeRDData.TradeItems.Length
            End If
            If Err.Number <> 0 Then strRet = 0
            Return strRet
        End Get
        Set(value As Integer)
            On Error Resume Next
            ' Zero or negative values are ignored, so the array cannot be emptied through this
            ' property.
            If value > 0 Then
                ReDim Preserve ZUGFeRDData.TradeItems(value - 1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the whole ZUGFeRDData model. The setter replaces it entirely, which changes what
    ''' every accessor here reads afterwards.
    ''' </summary>
    Property ZUGFeRD_Structure() As iXML.ZUGFeRD Implements AlviNia.iXML.ZUGFeRD_Structure
        Get
            Dim strRet As New iXML.ZUGFeRD
            Try
                strRet = ZUGFeRDData
            Catch ex As Exception
            End Try
            Return strRet
        End Get
        Set(value As iXML.ZUGFeRD)
            ZUGFeRDData = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the document context part of the model typed as Object, or Nothing if reading it
    ''' throws.
    ''' </summary>
    ReadOnly Property ExchangedDocumentContext_Structure() As Object Implements iXML.ExchangedDocumentContext_Structure
        Get
            Dim objRet As Object = Nothing
            Try
                objRet = ZUGFeRDData.SpecifiedExchangedDocumentContext
            Catch ex As Exception

            End Try
            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the header document part of the model typed as Object, or Nothing if reading it
    ''' throws.
    ''' </summary>
    ReadOnly Property HeaderExchangedDocument_Structure() As Object Implements iXML.HeaderExchangedDocument_Structure
        Get
            Dim objRet As Object = Nothing
            Try
                objRet = ZUGFeRDData.HeaderExchangedDocument
            Catch ex As Exception

            End Try
            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the buyer part of the model typed as Object, or Nothing if reading it throws.
    ''' </summary>
    ReadOnly Property Buyer_Structure() As Object Implements iXML.Buyer_Structure
        Get
            Dim objRet As Object = Nothing
            Try
                objRet = ZUGFeRDData.Buyer
            Catch ex As Exception

            End Try
            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the seller part of the model typed as Object, or Nothing if reading it throws.
    ''' </summary>
    ReadOnly Property Seller_Structure() As Object Implements iXML.Seller_Structure
        Get
            Dim objRet As Object = Nothing
            Try
                objRet = ZUGFeRDData.Seller
            Catch ex As Exception

            End Try
            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the supply chain part of the model typed as Object, or Nothing if reading it throws.
    ''' </summary>
    ReadOnly Property SupplyChain_Structure() As Object Implements iXML.SupplyChain_Structure
        Get
            Dim objRet As Object = Nothing
            Try
                objRet = ZUGFeRDData.SupplyChain
            Catch ex As Exception

            End Try
            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed order reference ID from the buyer's side when Buyer is True, otherwise
    ''' from the seller's side. When the stored ID is Nothing, the getter returns an empty string
    ''' and also writes an empty string into the model, so reading it changes the data.
    ''' </summary>
    ReadOnly Property OrderNumber(ByVal Buyer As Boolean) As String Implements iXML.OrderNumber
        Get
            Dim strRet As String = ""
            Try
                If Buyer Then
                    If ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID IsNot Nothing Then
                        strRet = ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID.Trim
                        If strRet Is Nothing Then
                            strRet = ""
                            ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = ""
                        End If
                    Else
                        ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = ""
                    End If
                Else
                    If ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID IsNot Nothing Then
                        strRet = ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID.Trim
                        If strRet Is Nothing Then
                            strRet = ""
                            ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = ""
                        End If
                    Else
                        ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = ""
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Searches the buyer's or seller's tax entries for a type of VAT or VA, compared trimmed and
    ''' case-insensitively, and returns the first non-blank trimmed number. Matching entries with
    ''' blank numbers are passed over, and if none has a number the result stays empty. A matching
    ''' entry whose number is Nothing makes Trim throw, and the Catch then returns an empty string.
    ''' </summary>
    ReadOnly Property VATNumber(ByVal Buyer As Boolean) As String Implements iXML.VATNumber
        Get
            Dim strRet As String = ""
            Try
                If Buyer Then
                    If ZUGFeRDData.Buyer.TAX IsNot Nothing Then
                        If ZUGFeRDData.Buyer.TAX.Length > 0 Then
                            For Each itm As iXML.TAX In ZUGFeRDData.Buyer.TAX
                                If (itm.TAXType IsNot Nothing AndAlso (itm.TAXType.ToUpper.Trim = "VAT" Or itm.TAXType.ToUpper.Trim = "VA")) Then
                                    strRet = itm.TAXNumber.Trim
                                    If strRet Is Nothing Then strRet = ""
                                    If strRet.Trim <> "" Then Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    If ZUGFeRDData.Seller.TAX IsNot Nothing Then
                        If ZUGFeRDData.Seller.TAX.Length > 0 Then
                            For Each itm As iXML.TAX In ZUGFeRDData.Seller.TAX
                                If (itm.TAXType IsNot Nothing AndAlso (itm.TAXType.ToUpper.Trim = "VAT" Or itm.TAXType.ToUpper.Trim = "VA")) Then
                                    strRet = itm.TAXNumber.Trim
                                    If strRet Is Nothing Then strRet = ""
                                    If strRet.Trim <> "" Then Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Runs the same search as VATNumber but for tax entries of type FC, returning the first
    ''' non-blank number of the buyer or seller.
    ''' </summary>
    ReadOnly Property TAXNumber(ByVal Buyer As Boolean) As String Implements iXML.TAXNumber
        Get
            Dim strRet As String = ""
            Try
                If Buyer Then
                    If ZUGFeRDData.Buyer.TAX IsNot Nothing Then
                        If ZUGFeRDData.Buyer.TAX.Length > 0 Then
                            For Each itm As iXML.TAX In ZUGFeRDData.Buyer.TAX
                                If (itm.TAXType IsNot Nothing AndAlso (itm.TAXType.ToUpper.Trim = "FC")) Then
                                    strRet = itm.TAXNumber.Trim
                                    If strRet Is Nothing Then strRet = ""
                                    If strRet.Trim <> "" Then Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    If ZUGFeRDData.Seller.TAX IsNot Nothing Then
                        If ZUGFeRDData.Seller.TAX.Length > 0 Then
                            For Each itm As iXML.TAX In ZUGFeRDData.Seller.TAX
                                If (itm.TAXType IsNot Nothing AndAlso (itm.TAXType.ToUpper.Trim = "FC")) Then
                                    strRet = itm.TAXNumber.Trim
                                    If strRet Is Nothing Then strRet = ""
                                    If strRet.Trim <> "" Then Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Number of payment means entries in the trade settlement, or zero when none are set. Valid
    ''' indexes for the payment means accessors below run from 0 to this count minus one.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansCount() As Integer Implements iXML.InvoicePaymentMeansCount
        Get
            Dim strRet As Integer = 0
            Try
                If ZUGFeRDData.TradeSettlement.PaymentMeans IsNot Nothing Then strRet = ZUGFeRDData.TradeSettlement.PaymentMeans.Length
            Catch ex As Exception
                strRet = 0
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the type code of the payment means at Index. The result is NotDefined when the index
    ''' is out of range or the list is Nothing.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansCode(ByVal Index As Integer) As iXML.Payment_Means Implements iXML.InvoicePaymentMeansCode
        Get
            Dim strRet As iXML.Payment_Means = iXML.Payment_Means.NotDefined
            Try
                strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).TypeCode
            Catch ex As Exception
                strRet = iXML.Payment_Means.NotDefined
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the same type code converted to an Integer, with -1 for an out-of-range index or a
    ''' missing list.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansCodeINT(ByVal Index As Integer) As Integer Implements iXML.InvoicePaymentMeansCodeINT
        Get
            Dim strRet As Integer = -1
            Try
                strRet = CType(ZUGFeRDData.TradeSettlement.PaymentMeans(Index).TypeCode, Integer)
            Catch ex As Exception
                strRet = -1
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the IBAN of the creditor account for the payment means at Index when UseCreditor is
    ''' True, otherwise that of the debtor account. A stored Nothing is returned as an empty string
    ''' and replaced by one in the model. An invalid index yields an empty string without changing
    ''' anything.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansIBAN(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String Implements iXML.InvoicePaymentMeansIBAN
        Get
            Dim strRet As String = ""
            Try
                If UseCreditor Then
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.IBANID
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.IBANID = ""
                    End If
                Else
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.IBANID
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.IBANID = ""
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern as the IBAN getter for the BIC of the chosen account's financial
    ''' institution.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansBIC(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String Implements iXML.InvoicePaymentMeansBIC
        Get
            Dim strRet As String = ""
            Try
                If UseCreditor Then
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.FinancialInstitution.BICID
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.FinancialInstitution.BICID = ""
                    End If
                Else
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.FinancialInstitution.BICID
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.FinancialInstitution.BICID = ""
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet

        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern for the name of the chosen account's financial institution.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansBankName(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String Implements iXML.InvoicePaymentMeansBankName
        Get
            Dim strRet As String = ""
            Try
                If UseCreditor Then
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.FinancialInstitution.Name
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.FinancialInstitution.Name = ""
                    End If
                Else
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.FinancialInstitution.Name
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.FinancialInstitution.Name = ""
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet

        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern for the account name of the creditor or debtor account.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeansAccountName(ByVal Index As Integer, ByVal UseCreditor As Boolean) As String Implements iXML.InvoicePaymentMeansAccountName
        Get
            Dim strRet As String = ""
            Try
                If UseCreditor Then
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.AccountName
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).CreditorFinancialAccount.AccountName = ""
                    End If
                Else
                    strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.AccountName
                    If strRet Is Nothing Then
                        strRet = ""
                        ZUGFeRDData.TradeSettlement.PaymentMeans(Index).DebtorFinancialAccount.AccountName = ""
                    End If
                End If
            Catch ex As Exception
                strRet = ""
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the payment means entry at Index, or a new default entry when the index is invalid
    ''' or the list is Nothing.
    ''' </summary>
    ReadOnly Property InvoicePaymentMeans(ByVal Index As Integer) As iXML.PaymentMeans Implements iXML.InvoicePaymentMeans
        Get
            Dim strRet As New iXML.PaymentMeans
            Try
                strRet = ZUGFeRDData.TradeSettlement.PaymentMeans(Index)
            Catch ex As Exception
            End Try
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the trade settlement part of the model typed as Object, or Nothing if reading it
    ''' throws.
    ''' </summary>
    ReadOnly Property TradeSettlement_Structure() As Object Implements iXML.TradeSettlement_Structure
        Get
            Dim objRet As Object = Nothing
            Try
                objRet = ZUGFeRDData.TradeSettlement
            Catch ex As Exception

            End Try
            Return objRet
        End Get
    End Property


#End Region

End Class

End Namespace
