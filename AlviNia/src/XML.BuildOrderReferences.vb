' Turns the order and document references held in ZUGFeRDData into invoice XML elements, and
' records line-level invoice references. The three read-only properties each take the target
' XmlDocument and read one reference: the buyer order, the seller order, or a per-item reference
' chosen by WhichReferencedDocument. Each returns a new element that xmlDoc created but has not
' attached, or Nothing, and the caller must append it. They also write "" over Nothing fields in
' the stored data and may store a defaulted date format. Everything runs under On Error Resume
' Next, so a failure shows up only as a missing element or child.
Imports System
Imports System.Xml
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath

Imports iTextSharp.text.xml
Imports iTextSharp.text.html
Imports Microsoft.VisualBasic.CallType
Imports System.Security.Cryptography.Pkcs
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Namespace AlviNia
Partial Public Class XML

#Region "Property ReferencedDocument"

    ''' <summary>
    ''' Builds BuyerOrderReferencedDocument from ZUGFeRDData.Buyer.OrderReferencedDocument. An
    ''' element is produced only when ID or IssuerAssignedID is non-blank after trimming. Its
    ''' children follow the fixed order IssuerAssignedID, URIID, TypeCode, LineID,
    ''' FormattedIssueDateTime, and each is added only when its value is non-blank. For example,
    ''' IssuerAssignedID "PO-7" with a Document_Date and no format yields IssuerAssignedID, then
    ''' FormattedIssueDateTime, whose DateTimeString carries the format returned by DateFormat.
    ''' </summary>
    Private ReadOnly Property BuyerOrderReferencedDocument(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            ' A runtime error, such as a missing ZUGFeRDData member, makes execution continue at
            ' the next statement, so the Err.Number checks below are the only signal that
            ' something failed.
            On Error Resume Next
            Dim ReferencedDocument As XmlElement = Nothing
            Dim ReferencedDocumentDate As XmlElement = Nothing
            Dim ReferencedDocumentDateString As XmlElement = Nothing
            Dim IssuerAssignedID As XmlElement = Nothing
            Dim URIID As XmlElement = Nothing
            Dim TypeCode As XmlElement = Nothing
            ' Replacing Nothing with "" writes back into the shared ZUGFeRDData, so later readers
            ' see empty strings. Trim treats Nothing as empty, so ID needs no such step for the
            ' test below.
            If ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = ""
            End If
            If ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date Is Nothing Then
                ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date = ""
            End If
            ' Early exit when the date, the issuer ID and the ID are all blank after trimming.
            ' Passing this check is not enough: a reference with only a Document_Date still
            ' returns Nothing, because the next test requires ID or IssuerAssignedID.
            If Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date) = "" And Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID) = "" And Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.ID) = "" Then
                Err.Clear() : Return ReferencedDocument : Exit Property
            End If

            ' Cleared so the check inside the If sees only an error raised while the condition was
            ' evaluated. Under Resume Next, such an error continues into the first line of the If
            ' body, and that check then returns Nothing.
            Err.Clear()
            If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.ID) = "" Or Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID) = "" Then
                If Err.Number <> 0 Then
                    Err.Clear()
                    Return ReferencedDocument
                    Exit Property
                End If
                ' Created by xmlDoc but left detached; the caller decides where it goes.
                ReferencedDocument = xmlDoc.CreateElement(PrefixRAM, "BuyerOrderReferencedDocument", PrefixRAMURI)

                If ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                    ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = ""
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID) = "" Then
                    IssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                End If
                If ZUGFeRDData.Buyer.OrderReferencedDocument.ID Is Nothing Then
                    ZUGFeRDData.Buyer.OrderReferencedDocument.ID = ""
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.ID) = "" Then
                    URIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                End If
                If ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode Is Nothing Then
                    ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode = ""
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode) = "" Then
                    TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                End If

                Dim LineID As XmlElement = Nothing
                If ZUGFeRDData.Buyer.OrderReferencedDocument.LineID Is Nothing Then
                    ZUGFeRDData.Buyer.OrderReferencedDocument.LineID = ""
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.LineID) = "" Then
                    LineID = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                End If

                ' The order of these appends, not the order in which the children were created
                ' above, fixes the child sequence: IssuerAssignedID, URIID, TypeCode, LineID, then
                ' the date block. Each value is written trimmed.
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID) = "" Then
                    IssuerAssignedID.InnerText = (Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID))
                    ReferencedDocument.AppendChild(IssuerAssignedID)
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.ID) = "" Then
                    URIID.InnerText = (Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.ID))
                    ReferencedDocument.AppendChild(URIID)
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode) = "" Then
                    TypeCode.InnerText = (Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode))
                    ReferencedDocument.AppendChild(TypeCode)
                End If
                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.LineID) = "" Then
                    LineID.InnerText = (Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.LineID))
                    ReferencedDocument.AppendChild(LineID)
                End If

                Err.Clear()
                If ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date Is Nothing Then
                    ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date = ""
                End If
                If ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat Is Nothing Then
                    ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat = ""
                End If
                Err.Clear()

                If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date) = "" Then
                    ' Err was just cleared, so this only catches an error from testing
                    ' Document_Date. In that case the date block is skipped, but the element built
                    ' so far is still returned.
                    If Err.Number <> 0 Then
                        Err.Clear()
                    Else
                        ReferencedDocumentDate = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                        ReferencedDocumentDateString = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                        ' With no stored format, DateFormat is asked for one with "102" as its
                        ' second argument. The result is written back into ZUGFeRDData, so a later
                        ' call reuses it instead of deriving it again.
                        If Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat) = "" Then
                            ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat = Me.DateFormat(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date, "102")
                        End If
                        ' If DateFormat also gave a blank, DateTimeString is written without a
                        ' format attribute. The date text itself is trimmed but not reformatted.
                        If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat) = "" Then ReferencedDocumentDateString.SetAttribute("format", Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat))
                        ReferencedDocumentDateString.InnerText = Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date)
                        ReferencedDocumentDate.AppendChild(ReferencedDocumentDateString)
                        ReferencedDocument.AppendChild(ReferencedDocumentDate)

                    End If
                End If
                Err.Clear()

            End If

            Err.Clear()
            Return ReferencedDocument
        End Get
    End Property

    ''' <summary>
    ''' Builds SellerOrderReferencedDocument from ZUGFeRDData.Seller.OrderReferencedDocument using
    ''' the buyer pattern, but with no LineID child and with children in the order URIID,
    ''' IssuerAssignedID, TypeCode, FormattedIssueDateTime.
    ''' </summary>
    Private ReadOnly Property SellerOrderReferencedDocument(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            On Error Resume Next
            Dim ReferencedDocumentDate As XmlElement = Nothing
            Dim ReferencedDocumentDateString As XmlElement = Nothing
            Dim ReferencedDocument As XmlElement = Nothing
            Dim URIID As XmlElement = Nothing
            Dim IssuerAssignedID As XmlElement = Nothing
            Dim TypeCode As XmlElement = Nothing
            If ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = ""
            End If
            If ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date Is Nothing Then
                ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date = ""
            End If
            ' ID is not part of this early test. A reference holding only an ID returns Nothing
            ' here, since ReferencedDocumentDate is still Nothing. One holding only a
            ' Document_Date passes this test but fails the next, so it also returns Nothing. An
            ' element therefore needs IssuerAssignedID, or an ID together with a date.
            If Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date) = "" And Trim(ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID) = "" Then
                Err.Clear() : Return ReferencedDocumentDate : Exit Property
            End If
            Err.Clear()
            ' As in the buyer variant, an error while this condition is evaluated lands inside the
            ' block and becomes a Nothing return.
            If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.ID) = "" Or Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID) = "" Then
                If Err.Number <> 0 Then
                    Err.Clear()
                    Return ReferencedDocument
                    Exit Property
                End If
                ReferencedDocument = xmlDoc.CreateElement(PrefixRAM, "SellerOrderReferencedDocument", PrefixRAMURI)
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.ID) = "" Then
                    URIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                End If
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID) = "" Then
                    IssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                End If
                ' URIID is appended before IssuerAssignedID here, the reverse of the buyer
                ' element's order.
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.ID) = "" Then
                    URIID.InnerText = (Trim(ZUGFeRDData.Seller.OrderReferencedDocument.ID))
                    ReferencedDocument.AppendChild(URIID)
                End If
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID) = "" Then
                    IssuerAssignedID.InnerText = (Trim(ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID))
                    ReferencedDocument.AppendChild(IssuerAssignedID)
                End If
                ' TypeCode is not normalised from Nothing, but Trim treats Nothing as blank, so a
                ' missing code just omits the element.
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.TypeCode) = "" Then
                    TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                End If
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.TypeCode) = "" Then
                    TypeCode.InnerText = (Trim(ZUGFeRDData.Seller.OrderReferencedDocument.TypeCode))
                    ReferencedDocument.AppendChild(TypeCode)
                End If
                Err.Clear()
                If ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date Is Nothing Then
                    ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date = ""
                End If
                If ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat Is Nothing Then
                    ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat = ""
                End If
                Err.Clear()
                ' The date handling matches the buyer element: an error from this test skips the
                ' date, and an empty format is filled from DateFormat(date, "102") and stored back
                ' on the seller data.
                If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date) = "" Then
                    If Err.Number <> 0 Then
                        Err.Clear()
                    Else
                        ReferencedDocumentDate = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                        ReferencedDocumentDateString = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                        If Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat) = "" Then
                            ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat = Me.DateFormat(ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date, "102")
                        End If
                        If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat) = "" Then ReferencedDocumentDateString.SetAttribute("format", Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat))
                        ReferencedDocumentDateString.InnerText = Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date)
                        ReferencedDocumentDate.AppendChild(ReferencedDocumentDateString)
                        ReferencedDocument.AppendChild(ReferencedDocumentDate)

                    End If

                End If
            End If
            Err.Clear()


            Return ReferencedDocument
        End Get
    End Property


    ''' <summary>
    ''' Builds one line-level reference for trade item ItemNo. When WhichDocType is
    ''' GLOBAL_UltimateCustomerOrderReferencedDocument, it reads the buyer's ultimate-customer list
    ''' instead. The element name comes from the selected case, and children follow the order
    ''' IssuerAssignedID, LineID, URIID, TypeCode, FormattedIssueDateTime. For example,
    ''' ContractReferencedDocument with IssuerAssignedID "C-12" and a TypeCode yields a
    ''' ContractReferencedDocument element holding IssuerAssignedID, then TypeCode.
    ''' </summary>
    Private ReadOnly Property ReferencedDocument(ByVal xmlDoc As XmlDocument, ByVal ItemNo As Long, ByVal WhichDocType As iXML.WhichReferencedDocument) As XmlElement
        Get
            On Error Resume Next
            Dim ReferencedDocumentDate As XmlElement = Nothing
            Dim ReferencedDocumentDateString As XmlElement = Nothing
            Dim ReferencedDocumentElement As XmlElement = Nothing
            Dim URIID As XmlElement = Nothing
            Dim IssuerAssignedID As XmlElement = Nothing
            Dim TypeCode As XmlElement = Nothing
            Dim OrderReferencedDocument As iXML.OrderReferencedDocument = Nothing

            Dim OrderReferencedDocumentIDString As String = ""


            ' Cleared so the Err.Number test after the Select reflects only the lookup. An ItemNo
            ' that the collection cannot index raises an error there, and the result is Nothing.
            Err.Clear()
            ' A WhichDocType outside these five cases matches nothing, which leaves
            ' OrderReferencedDocumentIDString empty.
            Select Case WhichDocType
                Case Is = iXML.WhichReferencedDocument.BuyerOrderReferencedDocument
                    OrderReferencedDocument = ZUGFeRDData.TradeItems(ItemNo).TradeAgreement.BuyerOrderReferencedDocument
                    OrderReferencedDocumentIDString = "BuyerOrderReferencedDocument"
                Case Is = iXML.WhichReferencedDocument.ContractReferencedDocument
                    OrderReferencedDocument = ZUGFeRDData.TradeItems(ItemNo).TradeAgreement.ContractReferencedDocument
                    OrderReferencedDocumentIDString = "ContractReferencedDocument"
                Case Is = iXML.WhichReferencedDocument.QuotationReferencedDocument
                    OrderReferencedDocument = ZUGFeRDData.TradeItems(ItemNo).TradeAgreement.QuotationReferencedDocument
                    OrderReferencedDocumentIDString = "QuotationReferencedDocument"
                Case Is = iXML.WhichReferencedDocument.UltimateCustomerOrderReferencedDocument
                    OrderReferencedDocument = ZUGFeRDData.TradeItems(ItemNo).TradeAgreement.UltimateCustomerOrderReferencedDocument
                    OrderReferencedDocumentIDString = "UltimateCustomerOrderReferencedDocument"
                ' The global entry is indexed by ItemNo in
                ' Buyer.UltimateCustomerOrderReferencedDocument rather than in TradeItems. It is
                ' still written under the same element name as the line-level ultimate-customer
                ' reference.
                Case Is = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument
                    OrderReferencedDocument = ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument(ItemNo)
                    OrderReferencedDocumentIDString = "UltimateCustomerOrderReferencedDocument"
            End Select
            If Err.Number = 0 Then
                If OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                    OrderReferencedDocument.IssuerAssignedID = ""
                End If
                If OrderReferencedDocument.Document_Date Is Nothing Then
                    OrderReferencedDocument.Document_Date = ""
                End If
                If OrderReferencedDocument.LineID Is Nothing Then
                    OrderReferencedDocument.LineID = ""
                End If
                ' The gate is IssuerAssignedID or LineID, so a reference holding only an ID, or
                ' only a Document_Date, produces no element. Unlike the order-level properties, an
                ' ID alone is never enough here.
                If Not Trim(OrderReferencedDocument.IssuerAssignedID) = "" Or Not Trim(OrderReferencedDocument.LineID) = "" Then
                    Err.Clear()

                    If Not Trim(OrderReferencedDocument.ID) = "" Or Not Trim(OrderReferencedDocument.IssuerAssignedID) = "" Or Not Trim(OrderReferencedDocument.LineID) = "" Then
                        ' An error while the condition above is evaluated falls into this block
                        ' under Resume Next and returns Nothing before any element is created.
                        If Err.Number <> 0 Then
                            Err.Clear()
                            Return ReferencedDocumentElement
                            Exit Property
                        End If
                        ' The element name is the string chosen in the Select, which lets one
                        ' builder serve every reference kind.
                        ReferencedDocumentElement = xmlDoc.CreateElement(PrefixRAM, OrderReferencedDocumentIDString, PrefixRAMURI)

                        If OrderReferencedDocument.ID Is Nothing Then
                            OrderReferencedDocument.ID = ""
                        End If
                        If Not Trim(OrderReferencedDocument.ID) = "" Then
                            URIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                        End If

                        Dim LineID As XmlElement = Nothing
                        If OrderReferencedDocument.LineID Is Nothing Then
                            OrderReferencedDocument.LineID = ""
                        End If
                        If Not Trim(OrderReferencedDocument.LineID) = "" Then
                            LineID = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                        End If

                        If OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                            OrderReferencedDocument.IssuerAssignedID = ""
                        End If
                        If Not Trim(OrderReferencedDocument.IssuerAssignedID) = "" Then
                            IssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                        End If

                        If OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                            OrderReferencedDocument.IssuerAssignedID = ""
                        End If
                        ' Appends happen in the order IssuerAssignedID, LineID, URIID, TypeCode,
                        ' whatever order the child elements were created in above.
                        If Not Trim(OrderReferencedDocument.IssuerAssignedID) = "" Then
                            IssuerAssignedID.InnerText = (Trim(OrderReferencedDocument.IssuerAssignedID))
                            ReferencedDocumentElement.AppendChild(IssuerAssignedID)
                        End If

                        If OrderReferencedDocument.LineID Is Nothing Then
                            OrderReferencedDocument.LineID = ""
                        End If
                        If Not Trim(OrderReferencedDocument.LineID) = "" Then
                            LineID.InnerText = (Trim(OrderReferencedDocument.LineID))
                            ReferencedDocumentElement.AppendChild(LineID)
                        End If

                        If OrderReferencedDocument.ID Is Nothing Then
                            OrderReferencedDocument.ID = ""
                        End If
                        If Not Trim(OrderReferencedDocument.ID) = "" Then
                            URIID.InnerText = (Trim(OrderReferencedDocument.ID))
                            ReferencedDocumentElement.AppendChild(URIID)
                        End If

                        If OrderReferencedDocument.TypeCode Is Nothing Then
                            OrderReferencedDocument.TypeCode = ""
                        End If

                        If Not Trim(OrderReferencedDocument.TypeCode) = "" Then
                            TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                        End If
                        If Not Trim(OrderReferencedDocument.TypeCode) = "" Then
                            TypeCode.InnerText = (Trim(OrderReferencedDocument.TypeCode))
                            ReferencedDocumentElement.AppendChild(TypeCode)
                        End If

                        Err.Clear()


                        If OrderReferencedDocument.Document_Date Is Nothing Then
                            OrderReferencedDocument.Document_Date = ""
                        End If
                        If OrderReferencedDocument.Document_DateFormat Is Nothing Then
                            OrderReferencedDocument.Document_DateFormat = ""
                        End If
                        Err.Clear()

                        If Not Trim(OrderReferencedDocument.Document_Date) = "" Then
                            If Err.Number <> 0 Then
                                Err.Clear()
                            Else
                                ReferencedDocumentDate = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                                ReferencedDocumentDateString = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                                ' Unlike the order-level properties, the default format here is
                                ' the literal "102" rather than a DateFormat result. It is stored
                                ' back on the reference, so the format attribute is written
                                ' whenever a date is.
                                If Trim(OrderReferencedDocument.Document_DateFormat) = "" Then
                                    OrderReferencedDocument.Document_DateFormat = "102"
                                End If
                                ReferencedDocumentDateString.InnerText = Trim(OrderReferencedDocument.Document_Date)
                                If Not Trim(OrderReferencedDocument.Document_DateFormat) = "" Then ReferencedDocumentDateString.SetAttribute("format", Trim(OrderReferencedDocument.Document_DateFormat))

                                ReferencedDocumentDate.AppendChild(ReferencedDocumentDateString)
                                ReferencedDocumentElement.AppendChild(ReferencedDocumentDate)
                            End If

                        End If
                    End If
                End If
            End If
            Err.Clear()

            ' Nothing is returned when the lookup failed, the gate was not met, or an error struck
            ' before the element was created. Otherwise the element may lack children whose steps
            ' failed silently.
            Return ReferencedDocumentElement
        End Get
    End Property

    ''' <summary>
    ''' Entry point for callers that pass a plain integer instead of the enum. The integer picks the
    ''' reference kind, and every other argument is forwarded unchanged to Add_ReferencedFile, whose
    ''' result is returned.
    ''' </summary>
    Public Function Add_ReferencedFileVBA(ByVal ReferencedFileType As Integer, ByVal PositionNO As Integer, ByVal FilePath As String, ByVal IssuerAssignedID As String, ByVal URIID As String, ByVal LineID As String, ByVal TypeCode As String, ByVal Name As String, ByVal ReferenceTypeCode As String, ByVal IssueDateTime As String, ByVal Document_DateFormat As String, ByVal MimeType As String) As Boolean Implements iXML.Add_ReferencedFileVBA
        On Error Resume Next
        Dim RefType As iXML.WhichReferencedDocument
        ' Mapping: 0 is NotSpecified, 1 the buyer order, 2 the quotation, 3 the contract, 4 the
        ' ultimate customer order, and 14 the buyer-level global ultimate-customer list. Any other
        ' code, such as 5, matches no case and leaves RefType at the enum's default value.
        Select Case ReferencedFileType
            Case Is = 0
                RefType = iXML.WhichReferencedDocument.NotSpecified
            Case Is = 1
                RefType = iXML.WhichReferencedDocument.BuyerOrderReferencedDocument
            Case Is = 2
                RefType = iXML.WhichReferencedDocument.QuotationReferencedDocument
            Case Is = 3
                RefType = iXML.WhichReferencedDocument.ContractReferencedDocument
            Case Is = 4
                RefType = iXML.WhichReferencedDocument.UltimateCustomerOrderReferencedDocument
            Case Is = 14
                RefType = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument
        End Select
        Return Add_ReferencedFile(RefType, PositionNO, FilePath, IssuerAssignedID, URIID, LineID, TypeCode, Name, ReferenceTypeCode, IssueDateTime, Document_DateFormat, MimeType)
    End Function
#End Region


    ''' <summary>
    ''' Stores an invoice reference on the settlement of trade item PositionNO and returns True only
    ''' when IssuerAssignedID is non-empty. The comparisons here are not trimmed, so a value made of
    ''' spaces counts as present.
    ''' </summary>
    Function Add_SpecifiedLineTradeSettlement_InvoiceReferencedDocument(ByVal PositionNO As Integer, ByVal IssuerAssignedID As String, ByVal TypeCode As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "") As Boolean Implements iXML.Add_SpecifiedLineTradeSettlement_InvoiceReferencedDocument
        On Error Resume Next
        Dim RTN As Boolean = False
        Dim InvoiceReferencedDocument As iXML.ItemReferencedDocument
        ' Every field starts as "", so unused parts of the stored reference are empty strings
        ' rather than Nothing. ReferenceTypeCode is never filled in this function.
        InvoiceReferencedDocument.IssuerAssignedID = ""
        InvoiceReferencedDocument.TypeCode = ""
        InvoiceReferencedDocument.Document_DateFormat = ""
        InvoiceReferencedDocument.Document_Date = ""
        InvoiceReferencedDocument.ReferenceTypeCode = ""
        ' Nothing arguments become "", so the comparisons below treat them as absent.
        If IssuerAssignedID Is Nothing Then
            IssuerAssignedID = ""
        End If
        If TypeCode Is Nothing Then
            TypeCode = ""
        End If
        If IssueDateTime Is Nothing Then
            IssueDateTime = ""
        End If
        If Document_DateFormat Is Nothing Then
            Document_DateFormat = ""
        End If
        If Not IssuerAssignedID = "" Then
            InvoiceReferencedDocument.IssuerAssignedID = IssuerAssignedID
            RTN = True
        End If

        If Not TypeCode = "" Then
            InvoiceReferencedDocument.TypeCode = TypeCode
        End If

        ' A date given without a format gets "102". A format passed without a date is ignored,
        ' leaving Document_DateFormat empty. The date text is stored as given, without trimming.
        If Not IssueDateTime = "" Then
            InvoiceReferencedDocument.Document_Date = IssueDateTime
            If Document_DateFormat = "" Then
                Document_DateFormat = "102"
            End If
            InvoiceReferencedDocument.Document_DateFormat = Document_DateFormat
        End If
        ' The reference is stored even when RTN is False, which replaces any earlier one with an
        ' entry holding only the non-empty fields. An error here, such as a PositionNO that
        ' TradeItems cannot index, is swallowed by Resume Next and does not change the returned
        ' value.
        ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.InvoiceReferencedDocument = InvoiceReferencedDocument
        Return RTN
    End Function

End Class
End Namespace
