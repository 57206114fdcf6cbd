' Reads the trade-agreement part of one invoice line item from an XML node into
' ZUGFeRDData.TradeItems(ID). It fills the gross and net prices, the basis quantity, the
' allowances and charges, and the buyer-order, quotation, contract and additional referenced
' documents. Each value is looked up first under its ram: or qdt: prefixed name and then under the
' bare name, and a field is written only when a non-empty value is found, so values already
' present survive missing elements. A recursive walker visits a node tree, bounded by a shared
' call counter. A property on the business-process context parameter also switches isKOSIT,
' ZUGfeRDStandard and the profile whenever it holds a non-blank value.
Imports System.Drawing.Imaging
Imports System.Runtime.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports JalroMex.NET
Imports LorbeLio

Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements ISerializable
    Implements IDisposable

    ''' <summary>
    ''' Fills ZUGFeRDData.TradeItems(ID).TradeAgreement from Node, so TradeItems must already hold
    ''' an entry at index ID. Count is accepted but not read in this method. Element lists are
    ''' searched in a private copy of Node, while prices and quantities are read from Node itself
    ''' through GetXMLValue. For each referenced-document kind, only the first matching element is
    ''' used.
    ''' </summary>
    Private Sub Parse_SpecifiedSupplyChainTradeAgreement(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)

        ' Any runtime error, such as an index ID beyond TradeItems or a failed load, skips just
        ' the failing statement and parsing continues. A partly filled item is therefore possible,
        ' and the caller gets no error.
        On Error Resume Next

        Dim AttributeValue As String = ""
        Dim AttributeName As String = ""

        Dim Value As String

        Dim NodeList As XmlNodeList
        Dim Document As New XmlDocument

        Value = ""

        If Node Is Nothing Then

        Else

            ' Loading the node's outer XML into its own document limits each GetElementsByTagName
            ' search below to this line item's subtree rather than the whole invoice. If the load
            ' fails, Document stays empty and every list lookup finds nothing, while the price
            ' lookups still read from Node.
            Document.LoadXml(Node.OuterXml)

            If Document Is Nothing Then

            Else


                NodeList = Nothing
                ' GetElementsByTagName matches the qualified name as written and searches all
                ' descendants, so allowance or charge elements at any depth under the item are
                ' collected. Elements written with a different prefix match neither lookup.
                NodeList = Document.GetElementsByTagName("ram:AppliedTradeAllowanceCharge")
                If NodeList Is Nothing Or NodeList.Count = 0 Then NodeList = Document.GetElementsByTagName("AppliedTradeAllowanceCharge")
                If Not NodeList Is Nothing Then
                    Err.Clear()
                    If NodeList.Count > 0 Then
                        If Err.Number = 0 Then

                            Dim DiscountIndex As Integer = 0

                            ' The array is sized to exactly the number of elements found. For
                            ' example, 3 elements give indices 0 to 2. Preserve keeps any entries
                            ' already stored in the lower slots.
                            ReDim Preserve ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(NodeList.Count - 1)

                            Dim DiscountNode As XmlNode

                            ' Each element is passed with its running position and the total, so
                            ' Parse_AppliedTradeAllowanceCharge can write slot DiscountIndex of
                            ' the array sized above.
                            For Each DiscountNode In NodeList
                                Parse_AppliedTradeAllowanceCharge(DiscountNode, ID, DiscountIndex, NodeList.Count)
                                DiscountIndex = DiscountIndex + 1
                            Next

                        End If
                    End If
                End If

                ' AttributeValue is reset before each lookup so an attribute value read for an earlier
                ' field is not carried over.
                AttributeValue = ""
                AttributeName = "currencyID"
                ' The search is scoped to the GrossPriceProductTradePrice parent, so the
                ' ChargeAmount under the net price is not picked up here. The code then reads
                ' AttributeValue as the currencyID attribute of the element found.
                Value = GetXMLValue("ram:ChargeAmount", Node, "ram:GrossPriceProductTradePrice", AttributeName, AttributeValue)

                If Trim(Value) = "" Then
                    Value = GetXMLValue("ChargeAmount", Node, "GrossPriceProductTradePrice", AttributeName, AttributeValue)
                End If
                If Value Is Nothing Then Value = ""
                If Not Value = "" Then
                    NormalizeAmount(Value, 4, False)
                    ' Commas become dots after NormalizeAmount runs, so "19,99" is stored as
                    ' "19.99". When the element has no currencyID, the invoice currency is used
                    ' instead. That fallback only applies if TradeSettlement.InvoiceCurrencyCode
                    ' was filled before this method runs; otherwise CurrencyID is left unchanged.
                    ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.Amount = Value.Trim.Replace(",", ".")
                    If AttributeValue = "" Then AttributeValue = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.CurrencyID = AttributeValue
                End If

                AttributeValue = ""
                AttributeName = "currencyID"
                Value = ""
                ' Value and AttributeValue are cleared first so the gross price result cannot leak
                ' into the net price when both lookups come back empty.
                Value = GetXMLValue("ram:ChargeAmount", Node, "ram:NetPriceProductTradePrice", AttributeName, AttributeValue)
                If Value Is Nothing Then Value = ""
                If Trim(Value) = "" Then
                    Value = GetXMLValue("ChargeAmount", Node, "NetPriceProductTradePrice", AttributeName, AttributeValue)
                End If
                If Not Value = "" Then
                    NormalizeAmount(Value, 4, False)
                    ZUGFeRDData.TradeItems(ID).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.Amount = Value.Trim.Replace(",", ".")
                    If AttributeValue = "" Then AttributeValue = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID = AttributeValue
                End If
                AttributeValue = ""
                AttributeName = "unitCode"
                Dim BasisQuantity As String = ""
                ' BasisQuantity is stored as read, without amount normalization. The unitCode
                ' attribute is written only when present, and there is no fallback value.
                BasisQuantity = GetXMLValue("ram:BasisQuantity", Node, "ram:NetPriceProductTradePrice", AttributeName, AttributeValue)

                If Trim(BasisQuantity) = "" Then
                    BasisQuantity = GetXMLValue("BasisQuantity", Node, "NetPriceProductTradePrice", AttributeName, AttributeValue)
                End If
                If BasisQuantity Is Nothing Then BasisQuantity = ""
                If Not BasisQuantity = "" Then

                    ZUGFeRDData.TradeItems(ID).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity = BasisQuantity
                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode = AttributeValue

                End If

                NodeList = Nothing
                ' Only the ram: prefixed element name is searched for the list here, with no
                ' bare-name retry. A document without that prefix therefore leaves the buyer-order
                ' fields unset, even though the child lookups below have bare-name fallbacks.
                NodeList = Document.GetElementsByTagName("ram:BuyerOrderReferencedDocument")
                If Not NodeList Is Nothing Then
                    If NodeList.Count > 0 Then

                        Dim BuyerOrderReferencedDocument As XmlNode = NodeList(0)
                        Dim tmp As String


                        If Not BuyerOrderReferencedDocument Is Nothing Then

                            AttributeValue = ""
                            AttributeName = "format"

                            tmp = GetXMLValue("ram:IssuerAssignedID", BuyerOrderReferencedDocument, "ram:BuyerOrderReferencedDocument", "", "")

                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("IssuerAssignedID", BuyerOrderReferencedDocument, "BuyerOrderReferencedDocument", "", "")
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.BuyerOrderReferencedDocument.IssuerAssignedID = tmp
                            End If

                            tmp = GetXMLValue("ram:LineID", BuyerOrderReferencedDocument, "ram:BuyerOrderReferencedDocument", "", "")

                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("LineID", BuyerOrderReferencedDocument, "BuyerOrderReferencedDocument", "", "")
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.BuyerOrderReferencedDocument.LineID = tmp

                            End If

                            ' The format attribute of the date string is requested here, since
                            ' AttributeName was set to "format" above. Document_DateFormat is
                            ' written only when the date itself is non-empty and the attribute is
                            ' present.
                            tmp = GetXMLValue("qdt:DateTimeString", BuyerOrderReferencedDocument, "ram:FormattedIssueDateTime", AttributeName, AttributeValue)
                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("DateTimeString", BuyerOrderReferencedDocument, "FormattedIssueDateTime", AttributeName, AttributeValue)
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then

                                ZUGFeRDData.TradeItems(ID).TradeAgreement.BuyerOrderReferencedDocument.Document_Date = tmp
                                If Not AttributeValue Is Nothing Then
                                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.BuyerOrderReferencedDocument.Document_DateFormat = AttributeValue
                                End If

                            End If

                        End If

                    End If
                End If

                NodeList = Nothing
                ' Uses the same pattern as the buyer-order block: the first match, prefixed name
                ' only, and the identifier, line and date with format.
                NodeList = Document.GetElementsByTagName("ram:QuotationReferencedDocument")
                If Not NodeList Is Nothing Then
                    If NodeList.Count > 0 Then
                        Dim QuotationReferencedDocument As XmlNode = NodeList(0)
                        Dim tmp As String

                        If Not QuotationReferencedDocument Is Nothing Then
                            AttributeValue = ""
                            AttributeName = "format"

                            tmp = GetXMLValue("ram:IssuerAssignedID", QuotationReferencedDocument, "ram:QuotationReferencedDocument", "", "")

                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("IssuerAssignedID", QuotationReferencedDocument, "QuotationReferencedDocument", "", "")
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.QuotationReferencedDocument.IssuerAssignedID = tmp
                            End If

                            tmp = GetXMLValue("ram:LineID", QuotationReferencedDocument, "ram:QuotationReferencedDocument", "", "")

                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("LineID", QuotationReferencedDocument, "QuotationReferencedDocument", "", "")
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.QuotationReferencedDocument.LineID = tmp
                            End If

                            tmp = GetXMLValue("qdt:DateTimeString", QuotationReferencedDocument, "ram:FormattedIssueDateTime", AttributeName, AttributeValue)
                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("DateTimeString", QuotationReferencedDocument, "FormattedIssueDateTime", AttributeName, AttributeValue)
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.QuotationReferencedDocument.Document_Date = tmp
                                If Not AttributeValue Is Nothing Then
                                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.QuotationReferencedDocument.Document_DateFormat = AttributeValue
                                End If
                            End If
                        End If
                    End If
                End If

                NodeList = Nothing
                ' Mirrors the quotation block for the contract reference, writing into
                ' ContractReferencedDocument.
                NodeList = Document.GetElementsByTagName("ram:ContractReferencedDocument")
                If Not NodeList Is Nothing Then
                    If NodeList.Count > 0 Then
                        Dim ContractReferencedDocument As XmlNode = NodeList(0)
                        Dim tmp As String

                        If Not ContractReferencedDocument Is Nothing Then
                            AttributeValue = ""
                            AttributeName = "format"

                            tmp = GetXMLValue("ram:IssuerAssignedID", ContractReferencedDocument, "ram:ContractReferencedDocument", "", "")
                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("IssuerAssignedID", ContractReferencedDocument, "ContractReferencedDocument", "", "")
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.ContractReferencedDocument.IssuerAssignedID = tmp
                            End If

                            tmp = GetXMLValue("ram:LineID", ContractReferencedDocument, "ram:ContractReferencedDocument", "", "")
                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("LineID", ContractReferencedDocument, "ContractReferencedDocument", "", "")
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.ContractReferencedDocument.LineID = tmp
                            End If

                            tmp = GetXMLValue("qdt:DateTimeString", ContractReferencedDocument, "ram:FormattedIssueDateTime", AttributeName, AttributeValue)
                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("DateTimeString", ContractReferencedDocument, "FormattedIssueDateTime", AttributeName, AttributeValue)
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.ContractReferencedDocument.Document_Date = tmp
                                If Not AttributeValue Is Nothing Then
                                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.ContractReferencedDocument.Document_DateFormat = AttributeValue
                                End If
                            End If
                        End If
                    End If
                End If

                NodeList = Nothing
                ' Only the first additional referenced document is read. Further occurrences under
                ' the same item are ignored, and the values of this one overwrite fields from any
                ' earlier call for the same ID.
                NodeList = Document.GetElementsByTagName("ram:AdditionalReferencedDocument")
                If Not NodeList Is Nothing Then
                    If NodeList.Count > 0 Then
                        Dim AdditionalReferencedDocument As XmlNode = NodeList(0)
                        Dim tmp As String
                        Dim doc_id As String
                        Dim doc_lineid As String
                        Dim doc_namebase64 As String
                        Dim doc_typecode As String
                        Dim doc_urlid As String
                        Dim doc_name As String

                        If Not AdditionalReferencedDocument Is Nothing Then
                            AttributeValue = ""
                            AttributeName = "format"

                            doc_id = GetXMLValue("ram:IssuerAssignedID", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", "", "")

                            If doc_id Is Nothing Then doc_id = ""
                            If doc_id = "" Then
                                doc_id = GetXMLValue("IssuerAssignedID", AdditionalReferencedDocument, "AdditionalReferencedDocument", "", "")
                            End If
                            If doc_id Is Nothing Then doc_id = ""
                            If Not doc_id = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.IssuerAssignedID = doc_id
                            End If

                            doc_lineid = GetXMLValue("ram:LineID", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", "", "")

                            If doc_lineid Is Nothing Then doc_lineid = ""
                            If doc_lineid = "" Then
                                doc_lineid = GetXMLValue("LineID", AdditionalReferencedDocument, "AdditionalReferencedDocument", "", "")
                            End If

                            If doc_lineid Is Nothing Then doc_lineid = ""
                            If Not doc_lineid = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.LineID = doc_lineid

                            End If

                            doc_urlid = GetXMLValue("ram:URIID", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", "", "")

                            If doc_urlid Is Nothing Then doc_urlid = ""
                            If doc_urlid = "" Then
                                doc_urlid = GetXMLValue("URIID", AdditionalReferencedDocument, "AdditionalReferencedDocument", "", "")
                            End If

                            If doc_urlid Is Nothing Then doc_urlid = ""
                            If Not doc_urlid = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.URIID = doc_urlid

                            End If


                            doc_typecode = GetXMLValue("ram:TypeCode", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", "", "")

                            If doc_typecode Is Nothing Then doc_typecode = ""
                            If doc_typecode = "" Then
                                doc_typecode = GetXMLValue("TypeCode", AdditionalReferencedDocument, "AdditionalReferencedDocument", "", "")
                            End If
                            If doc_typecode Is Nothing Then doc_typecode = ""
                            If Not doc_typecode = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.TypeCode = doc_typecode
                            End If

                            doc_name = GetXMLValue("ram:Name", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", "", "")
                            If doc_name Is Nothing Then doc_name = ""
                            If doc_name = "" Then
                                doc_name = GetXMLValue("Name", AdditionalReferencedDocument, "AdditionalReferencedDocument", "", "")
                            End If
                            If doc_name Is Nothing Then doc_name = ""
                            If Not doc_name = "" Then
                                ' Names is forced to a single slot, and slot 0 is overwritten, so
                                ' only one name is kept per item.
                                ReDim Preserve ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.Names(0)
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.Names(0) = doc_name
                            End If

                            AttributeValue = ""
                            AttributeName = "filename"
                            ' The first pass over the attachment element collects the filename
                            ' attribute. AttributeName is switched afterwards because each lookup
                            ' returns just one attribute.
                            doc_namebase64 = GetXMLValue("ram:AttachmentBinaryObject", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", AttributeName, AttributeValue)
                            If doc_namebase64 Is Nothing Then doc_namebase64 = ""
                            If doc_namebase64 = "" Then
                                doc_namebase64 = GetXMLValue("AttachmentBinaryObject", AdditionalReferencedDocument, "AdditionalReferencedDocument", AttributeName, AttributeValue)
                            End If
                            If doc_namebase64 Is Nothing Then doc_namebase64 = ""
                            If Not doc_namebase64 = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.AttachmentBinaryObject.mimeCode = doc_namebase64
                                If Not AttributeValue Is Nothing Then
                                    If Not AttributeValue = "" Then
                                        ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.AttachmentBinaryObject.FileName = AttributeValue
                                    End If
                                End If

                                AttributeValue = ""
                                AttributeName = "mimeCode"
                                doc_namebase64 = ""

                                ' A second lookup of the same attachment element is needed to read
                                ' the mimeCode attribute. It runs only when the first pass found
                                ' non-empty element content.
                                doc_namebase64 = GetXMLValue("ram:AttachmentBinaryObject", AdditionalReferencedDocument, "ram:AdditionalReferencedDocument", AttributeName, AttributeValue)
                                If doc_namebase64 Is Nothing Then doc_namebase64 = ""
                                If doc_namebase64 = "" Then
                                    doc_namebase64 = GetXMLValue("AttachmentBinaryObject", AdditionalReferencedDocument, "AdditionalReferencedDocument", AttributeName, AttributeValue)
                                End If
                                If Not AttributeValue Is Nothing Then
                                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.AttachmentBinaryObject.MimeType = AttributeValue
                                End If
                            End If

                            ' AttributeName is restored to "format" because the attachment lookups
                            ' changed it. Without this, the date would be read together with the
                            ' filename or mimeCode attribute instead.
                            AttributeValue = ""
                            AttributeName = "format"


                            tmp = GetXMLValue("qdt:DateTimeString", AdditionalReferencedDocument, "ram:FormattedIssueDateTime", AttributeName, AttributeValue)
                            If tmp Is Nothing Then tmp = ""
                            If tmp = "" Then
                                tmp = GetXMLValue("DateTimeString", AdditionalReferencedDocument, "FormattedIssueDateTime", AttributeName, AttributeValue)
                            End If
                            If tmp Is Nothing Then tmp = ""
                            If Not tmp = "" Then
                                ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.FormattedIssueDateTime.Document_Date = tmp
                                If Not AttributeValue Is Nothing Then
                                    If Not AttributeValue = "" Then ZUGFeRDData.TradeItems(ID).TradeAgreement.AdditionalReferencedDocument.FormattedIssueDateTime.Document_DateFormat = AttributeValue
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        End If

        ' Clearing Err here keeps an error suppressed during parsing from being seen by a caller
        ' that checks Err.Number afterwards.
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Visits nodes depth-first, first child before next sibling, by recursion. A long run of
    ''' siblings therefore deepens the call stack just as nesting does. Only comment and element
    ''' nodes continue the walk, so reaching any other node type, such as text or a declaration,
    ''' stops that branch and its following siblings.
    ''' </summary>
    Private Sub XmlDocumentWalker(ByVal XmlNode As XmlNode)

        On Error Resume Next

        Dim Result As String = ""
        Dim Result_1 As String = ""

        If XmlNode Is Nothing Then
            Exit Sub
        End If

        ' XmlDocumentWalkerLocker counts every call, including the sibling steps. Once it reaches
        ' 1,000,000, every further call returns at once. This method only increments the counter,
        ' so the limit covers all walks made until it is reset.
        If XmlDocumentWalkerLocker >= 1000000 Then
            Exit Sub
        End If
        XmlDocumentWalkerLocker = XmlDocumentWalkerLocker + 1

        ' The children and siblings of a comment are still walked, so a comment between elements
        ' does not cut off the elements after it.
        If TypeOf XmlNode Is XmlComment Then
            If XmlNode.HasChildNodes Then
                XmlDocumentWalker(XmlNode.FirstChild)
            End If

            If Not IsNothing(XmlNode.NextSibling) Then
                XmlDocumentWalker(XmlNode.NextSibling)
            End If

        ElseIf TypeOf XmlNode Is XmlElement Then

            Err.Clear()
            ' If ParentNode is Nothing, the failing assignment is skipped and Result would keep
            ' its old value. The explicit reset on a non-zero Err.Number guarantees an empty
            ' string instead.
            Result = XmlNode.ParentNode.Name
            If Err.Number <> 0 Then
                Result = ""
            End If

            ' Only the local part of the name is kept, so "ram:SpecifiedTradeProduct" becomes
            ' "SpecifiedTradeProduct". A name such as "#document" contains "#" and is cleared
            ' below.
            If InStr(Result, ":") > 0 Then
                Result = Split(Result, ":")(1)
            End If

            If InStr(Result, "#") > 0 Then
                Result = ""
            End If

            Err.Clear()
            ' The grandparent's name goes through the same error reset, prefix stripping and "#"
            ' clearing as the parent's name.
            Result_1 = XmlNode.ParentNode.ParentNode.Name
            If Err.Number <> 0 Then
                Result_1 = ""
            End If

            If InStr(Result_1, ":") > 0 Then
                Result_1 = Split(Result_1, ":")(1)
            End If
            If InStr(Result_1, "#") > 0 Then
                Result_1 = ""
            End If


            Err.Clear()

            ' Elements whose first child is text are treated as leaves and not descended into. An
            ' element that holds only a value therefore ends the downward walk there.
            If XmlNode.HasChildNodes And Not TypeOf XmlNode.FirstChild Is XmlText Then
                XmlDocumentWalker(XmlNode.FirstChild)
            End If

            If Not IsNothing(XmlNode.NextSibling) Then
                XmlDocumentWalker(XmlNode.NextSibling)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reading this property has side effects. A non-blank stored value sets isKOSIT, selects the
    ''' xInvoice standard and raises a basic profile to comfort on every read. Any exception while
    ''' reading returns an empty string.
    ''' </summary>
    Public Property BusinessProcessSpecifiedDocumentContextParameter As String Implements iXML.BusinessProcessSpecifiedDocumentContextParameter
        Get
            Dim Result As String = ""
            Try
                Result = ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter
                If Result Is Nothing Then Result = ""
                If Trim(Result) <> "" Then
                    isKOSIT = True
                    ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                    If ZUGFeRD_Profile = iXML.ZUGFeRDProfile.basic Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.comfort
                End If
            Catch ex As Exception
                Result = ""
            End Try
            Return Result
        End Get
        Set(value As String)

            ' Nothing is stored as an empty string, and other values are trimmed first, so " A "
            ' is stored as "A". Assigning a blank value leaves isKOSIT, the standard and the
            ' profile as they were rather than resetting them.
            If value Is Nothing Then value = ""
            ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = value.Trim

            If Not Trim(value) = "" Then
                isKOSIT = True
                ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                If ZUGFeRD_Profile = iXML.ZUGFeRDProfile.basic Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.comfort
            End If
        End Set
    End Property
End Class
End Namespace
