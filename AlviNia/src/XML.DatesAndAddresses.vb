' Exposes the invoice currency, document and delivery dates, document notes, delivery-note
' references and seller and buyer address and identity fields of the partial XML class as
' properties and setter methods over the shared ZUGFeRDData structure. Most getters replace
' Nothing with "" in the stored field itself before returning it, so reading a property can also
' initialise the underlying data. Most setters trim the incoming value, and country, state and
' currency codes are also upper-cased. Several writers raise ZUGFeRD_Profile to extended when they
' store per-item delivery dates, note content codes or delivery-note references, and nothing here
' lowers it again. Errors are swallowed by On Error Resume Next or empty Catch blocks, so a failed
' write leaves the data unchanged without telling the caller.
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Security
Imports System.Xml.XPath
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Runtime.Serialization

Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements ISerializable
    Implements IDisposable

    ''' <summary>
    ''' When no currency code is stored yet, the getter asks getTotals for one before returning.
    ''' </summary>
    Public Property InvoiceCurrencyCode As String Implements iXML.InvoiceCurrencyCode
        Get
            On Error Resume Next
            ' Normalising Nothing to "" first makes the empty-string comparison below well
            ' defined.
            If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode Is Nothing Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = ""
            If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = "" Then
                ' Only the last argument matters here, and it is the stored currency field itself.
                ' Nothing is checked again afterwards, so the getter returns "" rather than
                ' Nothing whatever getTotals leaves in the field.
                getTotals("", "", "", "", "", "", "", "", "", ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode)
                If ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode Is Nothing Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = ""
            End If
            Return ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ' The code is stored upper-cased and trimmed, so " eur " is kept as "EUR".
            ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = Trim(UCase(value))
        End Set
    End Property

    ''' <summary>
    ''' Unlike most setters in this class, the value is stored as given, without trimming.
    ''' </summary>
    Public Property CompleteDate As String Implements iXML.CompleteDate
        Get
            On Error Resume Next
            If ZUGFeRDData.HeaderExchangedDocument.Complete_Date Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Complete_Date = ""
            Return ZUGFeRDData.HeaderExchangedDocument.Complete_Date
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.HeaderExchangedDocument.Complete_Date = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a DocumentDate and stores it through the ActualDeliveryDate setter. The format falls
    ''' back to "102" only when the argument is omitted; an explicit Nothing or "" is stored
    ''' unchanged. Unlike the per-item variant, this does not change ZUGFeRD_Profile.
    ''' </summary>
    Public Overloads Sub Set_Actual_DeliveryDate(DeliveryDate As String, Optional DeliveryDateFormat As String = "102") Implements iXML.Set_Actual_DeliveryDate
        Try
            Dim DA As iXML.DocumentDate
            DA.Document_Date = DeliveryDate
            DA.Document_DateFormat = DeliveryDateFormat
            ActualDeliveryDate = DA
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The getter writes "" into missing date or format fields of the header delivery date before
    ''' returning it. The setter stores the value without any normalisation.
    ''' </summary>
    Public Property ActualDeliveryDate As iXML.DocumentDate Implements iXML.ActualDeliveryDate
        Get
            On Error Resume Next
            If ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date Is Nothing Then ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date = ""
            If ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat Is Nothing Then ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat = ""
            Return ZUGFeRDData.SupplyChain.ActualDeliveryDate
        End Get
        Set(value As iXML.DocumentDate)
            On Error Resume Next
            ZUGFeRDData.SupplyChain.ActualDeliveryDate = value
        End Set
    End Property

    ''' <summary>
    ''' Reads or writes the delivery date of one trade item, where Position is a zero-based index
    ''' into TradeItems.
    ''' </summary>
    Public Property ActualDeliveryDateItem(Position As Integer) As iXML.DocumentDate Implements iXML.ActualDeliveryDateItem
        Get
            On Error Resume Next
            Dim DD As iXML.DocumentDate
            ' A Position at or beyond the item count skips to the empty result below. With 3
            ' items, Position 3 returns a date whose fields are both "".
            If Position < ZUGFeRDData.TradeItems.Length Then
                If ZUGFeRDData.TradeItems(Position).TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat Is Nothing Then ZUGFeRDData.TradeItems(Position).TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat = ""
                If ZUGFeRDData.TradeItems(Position).TradeDelivery.ActualDeliverySupplyChainEvent.Document_Date Is Nothing Then ZUGFeRDData.TradeItems(Position).TradeDelivery.ActualDeliverySupplyChainEvent.Document_Date = ""
                DD = ZUGFeRDData.TradeItems(Position).TradeDelivery.ActualDeliverySupplyChainEvent
                Return DD
            End If

            Return New iXML.DocumentDate() With {.Document_Date = "", .Document_DateFormat = ""}
        End Get
        Set(value As iXML.DocumentDate)
            On Error Resume Next
            ' The setter silently ignores positions at or beyond the item count.
            If Position < ZUGFeRDData.TradeItems.Length Then
                If value.Document_DateFormat Is Nothing Then value.Document_DateFormat = ""
                If value.Document_Date Is Nothing Then value.Document_Date = ""
                ZUGFeRDData.TradeItems(Position).TradeDelivery.ActualDeliverySupplyChainEvent = value
                ' Any per-item delivery date with a non-blank format switches the document to the
                ' extended profile.
                If value.Document_DateFormat.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
        End Set
    End Property

    ''' <summary>
    ''' Convenience wrapper over ActualDeliveryDateItem that ignores negative positions and blank
    ''' date text.
    ''' </summary>
    Public Overloads Sub setActualDeliveryDateItem(Position As Integer, DeliveryDateTimeString As String, Optional DeliveryDateFormat As String = "102") Implements iXML.setActualDeliveryDateItem
        Try
            If Position > -1 Then
                If DeliveryDateTimeString Is Nothing Then DeliveryDateTimeString = ""
                If DeliveryDateTimeString.Trim <> "" Then
                    If DeliveryDateFormat Is Nothing Then DeliveryDateFormat = ""
                    ' Unlike Set_Actual_DeliveryDate, a blank or Nothing format is replaced with
                    ' "102". Because of this the item setter always sees a non-blank format, so
                    ' every stored date raises the profile to extended. For example, (1, date
                    ' text, "") stores the trimmed text at TradeItems(1) with format "102".
                    If DeliveryDateFormat.Trim = "" Then DeliveryDateFormat = "102"
                    Dim DD As New iXML.DocumentDate
                    DD.Document_Date = DeliveryDateTimeString.Trim
                    DD.Document_DateFormat = DeliveryDateFormat.Trim
                    ActualDeliveryDateItem(Position) = DD
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shortcut over the header delivery date that always uses format "102".
    ''' </summary>
    Public Property ActualDeliveryDate_102 As String Implements iXML.ActualDeliveryDate_102
        Get
            On Error Resume Next
            ' The getter returns only the date text, whatever format is actually stored.
            Dim DD As iXML.DocumentDate = ZUGFeRDData.SupplyChain.ActualDeliveryDate
            If DD.Document_Date Is Nothing Then DD.Document_Date = ""
            Return DD.Document_Date
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ' Blank values are ignored, so setting "" cannot clear an existing date. A non-blank
            ' value replaces both fields, and the text is stored untrimmed.
            If value.Trim <> "" Then
                Dim DA As iXML.DocumentDate
                DA.Document_Date = value
                DA.Document_DateFormat = "102"
                ZUGFeRDData.SupplyChain.ActualDeliveryDate = DA
            End If
        End Set
    End Property

    ''' <summary>
    ''' Appends one note to the header's note array.
    ''' </summary>
    Public Overloads Sub AddDocumentNote(Content As String, Optional SubjectCode As String = "", Optional ContentCode As String = "") Implements iXML.AddDocumentNote
        On Error Resume Next
        Dim N1 As Integer = 0
        Err.Clear()
        ' N1 becomes the current note count, or stays 0 when the array is Nothing or reading its
        ' length failed.
        If ZUGFeRDData.HeaderExchangedDocument.Document_Note IsNot Nothing Then N1 = ZUGFeRDData.HeaderExchangedDocument.Document_Note.Length
        ' A non-zero error number converts to True here.
        If Err.Number Then N1 = 0
        ' ReDim Preserve to upper bound N1 adds exactly one slot at index N1 and keeps existing
        ' notes. With 2 notes, N1 is 2 and the array grows to 3 elements.
        ReDim Preserve ZUGFeRDData.HeaderExchangedDocument.Document_Note(N1)
        If Content Is Nothing Then Content = ""
        If SubjectCode Is Nothing Then SubjectCode = ""
        If ContentCode Is Nothing Then ContentCode = ""
        ZUGFeRDData.HeaderExchangedDocument.Document_Note(N1).Content = Trim(Content)
        ZUGFeRDData.HeaderExchangedDocument.Document_Note(N1).SubjectCode = Trim(SubjectCode)
        ZUGFeRDData.HeaderExchangedDocument.Document_Note(N1).ContentCode = Trim(ContentCode)
        ' Only a content code forces the extended profile; a subject code alone leaves the profile
        ' unchanged.
        If Trim(ContentCode) <> "" Then If ZUGFeRD_Profile <> iXML.ZUGFeRDProfile.extended Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Records a delivery-note reference, either on one trade item when LineID is given or on the
    ''' header supply chain otherwise.
    ''' </summary>
    Public Overloads Sub AddDeliveryNote(DocumentID As String, DocumentDate As String, DocumentDateFormat As String, Optional LineID As String = "") Implements iXML.AddDeliveryNote
        On Error Resume Next
        Dim N1 As Integer = 0
        If LineID Is Nothing Then LineID = ""
        If DocumentID Is Nothing Then DocumentID = ""
        If DocumentDate Is Nothing Then DocumentDate = ""
        If DocumentDateFormat Is Nothing Then DocumentDateFormat = ""


        ' When a date is given without a format, the format is derived in two steps.
        ' get_DateFormat is first called with the date and the blank format, and its trimmed
        ' result is then passed to get_DateFormat again with "102".
        If Trim(DocumentDate) <> "" Then If DocumentDateFormat.Trim = "" Then DocumentDateFormat = get_DateFormat(Trim(get_DateFormat(Trim(DocumentDate), Trim(DocumentDateFormat))), "102")

        ' A blank DocumentID stores nothing and leaves the profile as it is.
        If Trim(DocumentID) <> "" Then
            Err.Clear()
            If LineID.Trim <> "" Then
                Dim ID1 As Integer = -1
                Err.Clear()
                ' Implicit conversion of the text to Integer; if it fails, Err.Number is set and
                ' ID1 keeps -1, so the item block below is skipped.
                ID1 = LineID
                If ID1 > -1 And Err.Number = 0 Then
                    ZUGFeRDData.TradeItems(ID1).DeliveryDocument.Document_Date = DocumentDate
                    ZUGFeRDData.TradeItems(ID1).DeliveryDocument.Document_DateFormat = DocumentDateFormat
                    ZUGFeRDData.TradeItems(ID1).DeliveryDocument.LineID = ID1 + 1
                    ZUGFeRDData.TradeItems(ID1).DeliveryDocument.IssuerAssignedID = DocumentID
                End If
                ' The profile is raised even when the LineID conversion or the item write failed.
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            Else
                Err.Clear()
                ' At header level the same DocumentID goes into both ID and IssuerAssignedID, and
                ' the blank LineID is stored as passed.
                ZUGFeRDData.SupplyChain.DeliveryNote.ID = DocumentID
                ZUGFeRDData.SupplyChain.DeliveryNote.IssuerAssignedID = DocumentID
                ZUGFeRDData.SupplyChain.DeliveryNote.LineID = LineID
                ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date = DocumentDate
                ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat = DocumentDateFormat
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
        End If
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Unlike BuyerPostCode, the getter returns the stored value without replacing Nothing.
    ''' </summary>
    Public Property SellerPostCode As String Implements iXML.SellerPostCode
        Get
            On Error Resume Next
            Return ZUGFeRDData.Seller.PostCode
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.PostCode = Trim(value)
        End Set
    End Property

    Public Property SellerAddressLine1 As String Implements iXML.SellerAddressLine1
        Get
            On Error Resume Next
            If ZUGFeRDData.Seller.AddressLine1 Is Nothing Then ZUGFeRDData.Seller.AddressLine1 = ""
            If ZUGFeRDData.Seller.AddressLine2 Is Nothing Then ZUGFeRDData.Seller.AddressLine2 = ""
            If ZUGFeRDData.Seller.AddressLine3 Is Nothing Then ZUGFeRDData.Seller.AddressLine3 = ""
            Return ZUGFeRDData.Seller.AddressLine1
        End Get
        Set(value As String)
            On Error Resume Next
            ' No Nothing check is needed, because Trim of Nothing yields "".
            ZUGFeRDData.Seller.AddressLine1 = Trim(value)
            If ZUGFeRDData.Seller.AddressLine2 Is Nothing Then ZUGFeRDData.Seller.AddressLine2 = ""
            If ZUGFeRDData.Seller.AddressLine3 Is Nothing Then ZUGFeRDData.Seller.AddressLine3 = ""
        End Set
    End Property

    Public Property SellerAddressLine2 As String Implements iXML.SellerAddressLine2
        Get
            On Error Resume Next
            Return ZUGFeRDData.Seller.AddressLine2
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.AddressLine2 = Trim(value)
        End Set
    End Property

    Public Property SellerAddressLine3 As String Implements iXML.SellerAddressLine3
        Get
            On Error Resume Next
            Return ZUGFeRDData.Seller.AddressLine3
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.AddressLine3 = Trim(value)
        End Set
    End Property

    Public Property SellerCity As String Implements iXML.SellerCity
        Get
            On Error Resume Next
            ' Returns the stored city without replacing Nothing.
            Return ZUGFeRDData.Seller.City
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.City = Trim(value)
        End Set
    End Property

    Public Property SellerCountry As String Implements iXML.SellerCountry
        Get
            On Error Resume Next
            If ZUGFeRDData.Seller.Country Is Nothing Then ZUGFeRDData.Seller.Country = ""
            Return ZUGFeRDData.Seller.Country
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ' Country codes are stored trimmed and upper-cased, so " de " becomes "DE".
            ZUGFeRDData.Seller.Country = UCase(Trim(value))
        End Set
    End Property

    Public Property SellerState As String Implements iXML.SellerState
        Get
            On Error Resume Next
            If ZUGFeRDData.Seller.CountrySubDivisionName Is Nothing Then ZUGFeRDData.Seller.CountrySubDivisionName = ""
            Return ZUGFeRDData.Seller.CountrySubDivisionName
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ' The subdivision name is also upper-cased, not only trimmed.
            ZUGFeRDData.Seller.CountrySubDivisionName = UCase(Trim(value))
        End Set
    End Property

    Public Property BuyerState As String Implements iXML.BuyerState
        Get
            On Error Resume Next
            If ZUGFeRDData.Buyer.CountrySubDivisionName Is Nothing Then ZUGFeRDData.Buyer.CountrySubDivisionName = ""
            Return ZUGFeRDData.Buyer.CountrySubDivisionName
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ' The buyer subdivision name is upper-cased like the seller's.
            ZUGFeRDData.Buyer.CountrySubDivisionName = UCase(Trim(value))
        End Set
    End Property

    Public Property BuyerPostCode As String Implements iXML.BuyerPostCode
        Get
            On Error Resume Next
            If ZUGFeRDData.Buyer.PostCode Is Nothing Then ZUGFeRDData.Buyer.PostCode = ""
            Return ZUGFeRDData.Buyer.PostCode
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.PostCode = Trim(value)
        End Set
    End Property

    Public Property BuyerAddressLine1 As String Implements iXML.BuyerAddressLine1
        Get
            On Error Resume Next
            If ZUGFeRDData.Buyer.AddressLine1 Is Nothing Then ZUGFeRDData.Buyer.AddressLine1 = ""
            If ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then ZUGFeRDData.Buyer.AddressLine2 = ""
            If ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then ZUGFeRDData.Buyer.AddressLine3 = ""
            Return ZUGFeRDData.Buyer.AddressLine1
        End Get
        Set(value As String)
            On Error Resume Next
            ZUGFeRDData.Buyer.AddressLine1 = Trim(value)
            If ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then ZUGFeRDData.Buyer.AddressLine2 = ""
            If ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then ZUGFeRDData.Buyer.AddressLine3 = ""
        End Set
    End Property

    Public Property BuyerAddressLine2 As String Implements iXML.BuyerAddressLine2
        Get
            On Error Resume Next
            If ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then ZUGFeRDData.Buyer.AddressLine2 = ""
            Return ZUGFeRDData.Buyer.AddressLine2
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.AddressLine2 = Trim(value)
        End Set
    End Property

    Public Property BuyerAddressLine3 As String Implements iXML.BuyerAddressLine3
        Get
            On Error Resume Next
            ' This getter likewise replaces Nothing with "" in its own field.
            If ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then ZUGFeRDData.Buyer.AddressLine3 = ""
            Return ZUGFeRDData.Buyer.AddressLine3
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.AddressLine3 = Trim(value)
        End Set
    End Property

    Public Property BuyerCity As String Implements iXML.BuyerCity
        Get
            On Error Resume Next
            ' The buyer city getter replaces Nothing with "", unlike SellerCity.
            If ZUGFeRDData.Buyer.City Is Nothing Then ZUGFeRDData.Buyer.City = ""
            Return ZUGFeRDData.Buyer.City
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.City = Trim(value)
        End Set
    End Property
    Public Property BuyerTradingBusinessName As String Implements iXML.BuyerTradingBusinessName
        Get
            On Error Resume Next
            ' The buyer trading name getter stores "" in place of Nothing before returning.
            If ZUGFeRDData.Buyer.TradingBusinessName Is Nothing Then ZUGFeRDData.Buyer.TradingBusinessName = ""
            Return ZUGFeRDData.Buyer.TradingBusinessName
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.TradingBusinessName = Trim(value)
        End Set
    End Property

    Public Property SellerTradingBusinessName As String Implements iXML.SellerTradingBusinessName
        Get
            On Error Resume Next
            ' The seller trading name getter follows the same pattern.
            If ZUGFeRDData.Seller.TradingBusinessName Is Nothing Then ZUGFeRDData.Seller.TradingBusinessName = ""
            Return ZUGFeRDData.Seller.TradingBusinessName
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.TradingBusinessName = Trim(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the seller legal ID and its schema through the ByRef parameters.
    ''' </summary>
    Public Overloads Sub ReadSellerLegalID(ByRef LegalID As String, Optional ByRef Schema As String = "") Implements iXML.ReadSellerLegalID
        On Error Resume Next

        ' A missing value also resets the schema to "", so a schema stored without a value is
        ' discarded. Schema can still come back as Nothing when a value exists but no schema was
        ' set.
        If ZUGFeRDData.Seller.LegalID.Value Is Nothing Then
            ZUGFeRDData.Seller.LegalID.Value = ""
            ZUGFeRDData.Seller.LegalID.Schema = ""
        End If
        LegalID = ZUGFeRDData.Seller.LegalID.Value
        Schema = ZUGFeRDData.Seller.LegalID.Schema
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Buyer counterpart of ReadSellerLegalID with the same reset rule.
    ''' </summary>
    Public Overloads Sub ReadBuyerLegalID(ByRef LegalID As String, Optional ByRef Schema As String = "") Implements iXML.ReadBuyerLegalID
        On Error Resume Next
        If ZUGFeRDData.Buyer.LegalID.Value Is Nothing Then
            ZUGFeRDData.Buyer.LegalID.Value = ""
            ZUGFeRDData.Buyer.LegalID.Schema = ""
        End If
        LegalID = ZUGFeRDData.Buyer.LegalID.Value
        Schema = ZUGFeRDData.Buyer.LegalID.Schema
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Schema is used only by the setter; the getter ignores it and returns the value whatever
    ''' schema is stored. Setting without a Schema argument overwrites any stored schema with "".
    ''' </summary>
    Public Property SellerLegalID(Optional Schema As String = "") As String Implements iXML.SellerLegalID
        Get
            On Error Resume Next
            If ZUGFeRDData.Seller.LegalID.Value Is Nothing Then
                ZUGFeRDData.Seller.LegalID.Value = ""
                ZUGFeRDData.Seller.LegalID.Schema = ""
            End If
            Return ZUGFeRDData.Seller.LegalID.Value
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            If Schema Is Nothing Then Schema = ""
            ZUGFeRDData.Seller.LegalID.Value = Trim(value)
            ZUGFeRDData.Seller.LegalID.Schema = Trim(Schema)
        End Set
    End Property

    ''' <summary>
    ''' Buyer counterpart of SellerLegalID: the getter ignores Schema, and a write without one
    ''' clears the stored schema.
    ''' </summary>
    Public Property BuyerLegalID(Optional Schema As String = "") As String Implements iXML.BuyerLegalID
        Get
            On Error Resume Next
            If ZUGFeRDData.Buyer.LegalID.Value Is Nothing Then
                ZUGFeRDData.Buyer.LegalID.Value = ""
                ZUGFeRDData.Buyer.LegalID.Schema = ""
            End If
            Return ZUGFeRDData.Buyer.LegalID.Value
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            If Schema Is Nothing Then Schema = ""
            ZUGFeRDData.Buyer.LegalID.Value = Trim(value)
            ZUGFeRDData.Buyer.LegalID.Schema = Trim(Schema)
        End Set
    End Property

    ''' <summary>
    ''' The buyer country is stored trimmed and upper-cased like SellerCountry.
    ''' </summary>
    Public Property BuyerCountry As String Implements iXML.BuyerCountry
        Get
            On Error Resume Next
            If ZUGFeRDData.Buyer.Country Is Nothing Then ZUGFeRDData.Buyer.Country = ""
            Return ZUGFeRDData.Buyer.Country
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.Country = UCase(Trim(value))
        End Set
    End Property

    ''' <summary>
    ''' The getter normalises Nothing to "", and the setter trims.
    ''' </summary>
    Public Property SellerPersonalName As String Implements iXML.SellerPersonalName
        Get
            On Error Resume Next
            If ZUGFeRDData.Seller.PersonName Is Nothing Then ZUGFeRDData.Seller.PersonName = ""
            Return ZUGFeRDData.Seller.PersonName
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.PersonName = Trim(value)
        End Set
    End Property

    ''' <summary>
    ''' The department follows the same normalise-on-read and trim-on-write pattern.
    ''' </summary>
    Public Property SellerDepartment As String Implements iXML.SellerDepartment
        Get
            On Error Resume Next
            If ZUGFeRDData.Seller.Department Is Nothing Then ZUGFeRDData.Seller.Department = ""
            Return ZUGFeRDData.Seller.Department
        End Get
        Set(value As String)
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Seller.Department = Trim(value)
        End Set
    End Property

End Class
End Namespace
