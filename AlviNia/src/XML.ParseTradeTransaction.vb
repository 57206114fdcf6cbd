' Reads the trade-transaction part of a ZUGFeRD-style invoice XML into the shared ZUGFeRDData
' object, and sets ZUGFeRD_Version to xInvoice when the newer "Header" element names appear.
' Parse_SpecifiedSupplyChainTradeTransaction finds the agreement, delivery, settlement and
' line-item elements under either naming, with or without a prefix, and hands each one to its own
' parser in that order. Parse_ApplicableSupplyChainTradeAgreement works the same way for the buyer
' reference, the parties and the referenced documents. GetXMLValue reads one element's text, and
' optionally an attribute, by loose name matching, and falls back to findAttribute, which streams
' the raw XML. The parsers run under On Error Resume Next, so a failed step is skipped instead of
' ending the parse.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Imports Microsoft.VisualBasic
Imports System


Namespace AlviNia
Partial Public Class XML
	Implements iXML

    ''' <summary>
    ''' Copies the transaction node into its own document so that tag searches reach only its
    ''' descendants. It then handles four sections in a fixed order: agreement, delivery, settlement
    ''' and line items. For each section it tries up to four tag names: the "SupplyChain" name with
    ''' "ram:", then without it, then the "Header" name with "ram:", then without it. The first
    ''' non-empty result wins. A match on any Header name marks the invoice as xInvoice, and nothing
    ''' here resets the version, so one Header-style section is enough.
    ''' </summary>
    Private Sub Parse_SpecifiedSupplyChainTradeTransaction(Node As XmlNode)
        ' Under Resume Next a failing statement is skipped and execution continues with the next
        ' one; the Err.Number checks below depend on this.
        On Error Resume Next
        Dim xml_SpecifiedSupplyChainTradeTransactiondoc As New System.Xml.XmlDocument
        xml_SpecifiedSupplyChainTradeTransactiondoc.LoadXml(Node.OuterXml)
        Dim SpecifiedSupplyChainTradeTransactionNodes As XmlNodeList = Nothing

        ' An empty list is set to Nothing so that the "Is Nothing" test below moves on to the next
        ' candidate name.
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ApplicableSupplyChainTradeAgreement")
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If

        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ApplicableSupplyChainTradeAgreement")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ApplicableHeaderTradeAgreement")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ' Only the Header names set the version. A match on a SupplyChain name leaves
                ' ZUGFeRD_Version unchanged.
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ApplicableHeaderTradeAgreement")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        ' If none of the four names matched, the list is Nothing and reading Count raises an
        ' error. Resume Next then continues on the first line inside the If, so the Err.Number
        ' test is what stops the agreement parser from being called. Example: a transaction with
        ' no agreement element goes straight on to the delivery lookup.
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                ' Only the first match is parsed; any further agreement elements are ignored.
                Parse_ApplicableSupplyChainTradeAgreement(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        ' The list is reset before each section so that a result from the previous section cannot
        ' carry over into this one.
        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ApplicableSupplyChainTradeDelivery")
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If

        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ApplicableSupplyChainTradeDelivery")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            ' Same fallback order as for the agreement: SupplyChain names first, then Header
            ' names, and only the Header names set xInvoice.
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ApplicableHeaderTradeDelivery")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ApplicableHeaderTradeDelivery")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        ' Same guard as for the agreement: a Nothing list makes Count fail, and the call is
        ' skipped.
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                Parse_ApplicableSupplyChainTradeDelivery(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ApplicableSupplyChainTradeSettlement")
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If

        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ApplicableSupplyChainTradeSettlement")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ApplicableHeaderTradeSettlement")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ApplicableHeaderTradeSettlement")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                ' Settlement is parsed after agreement and delivery, and as with them only its
                ' first element is used.
                Parse_ApplicableSupplyChainTradeSettlement(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        ' Line items use the same four-name fallback, with "IncludedSupplyHeaderTradeLineItem" as
        ' the Header-style name that sets xInvoice.
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:IncludedSupplyChainTradeLineItem")
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If

        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("IncludedSupplyChainTradeLineItem")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:IncludedSupplyHeaderTradeLineItem")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("IncludedSupplyHeaderTradeLineItem")
        End If
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If SpecifiedSupplyChainTradeTransactionNodes.Count = 0 Then
                SpecifiedSupplyChainTradeTransactionNodes = Nothing
            Else
                ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            End If
        End If
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                ' Unlike the three sections above, the whole list is passed on, so every line item
                ' found under the transaction reaches the line-item parser.
                Parse_IncludedSupplyChainTradeLineItems(SpecifiedSupplyChainTradeTransactionNodes)
            End If
        End If
        ' Leaves Err clear so that an error swallowed here does not show up in the caller's
        ' Err.Number.
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Reads the agreement block in this order: buyer reference, seller party, buyer party, buyer
    ''' order document, seller order document, contract document, procuring project, and finally
    ''' every additional referenced document. Each lookup searches a private copy of the node. It
    ''' tries the "ram:" tag first and falls back to the bare tag when that finds nothing. Only the
    ''' additional documents are passed on one by one; every other part passes just its first hit.
    ''' </summary>
    Private Sub Parse_ApplicableSupplyChainTradeAgreement(Node As XmlNode)
        On Error Resume Next
        ' A missing agreement node leaves ZUGFeRDData untouched.
        If Node Is Nothing Then Exit Sub

        ' Up to three attempts read the buyer reference, each made only when the previous one
        ' returned blank text. Nothing is turned into "" before each test so that Trim has a
        ' string to work on.
        Dim str As String = GetXMLValue("ram:", Node, "ram:BuyerReference")
        If str Is Nothing Then str = ""
        If str.Trim = "" Then
            ' With Valuename and the filter both set to "ram:BuyerReference", GetXMLValue picks
            ' that element, and because its name equals Valuename it returns the element's trimmed
            ' text. Example: <ram:BuyerReference> ABC-1 </ram:BuyerReference> gives "ABC-1".
            str = GetXMLValue("ram:BuyerReference", Node, "ram:BuyerReference")
        End If
        If str Is Nothing Then str = ""
        If str.Trim = "" Then
            ' Last attempt, for documents whose elements carry no prefix.
            str = GetXMLValue("BuyerReference", Node, "BuyerReference")
        End If
        ' A blank result never overwrites a buyer reference that is already stored.
        If str <> "" Then ZUGFeRDData.Buyer.BuyerReference = str

        ' A second copy of the node is used for the tag-name searches of the remaining parts.
        Dim xml_SpecifiedSupplyChainTradeTransactiondoc As New System.Xml.XmlDocument
        xml_SpecifiedSupplyChainTradeTransactiondoc.LoadXml(Node.OuterXml)
        Dim SpecifiedSupplyChainTradeTransactionNodes As XmlNodeList

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:BuyerReference")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("BuyerReference")
        End If
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                ' Parse_BuyerReference fills the buyer reference only if the GetXMLValue attempts
                ' above left it blank.
                Parse_BuyerReference(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:SellerTradeParty")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("SellerTradeParty")
        End If
        ' When the "ram:" search found no element, the unprefixed tag is searched instead; each
        ' part below repeats this pattern.
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("SellerTradeParty")
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                ' Only the first seller party found anywhere in the agreement subtree is parsed.
                Parse_SellerTradeParty(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:BuyerTradeParty")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("BuyerTradeParty")
        End If
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("BuyerTradeParty")
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                ' As for the seller, only the first buyer party in the subtree is used.
                Parse_BuyerTradeParty(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:BuyerOrderReferencedDocument")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("BuyerOrderReferencedDocument")
        End If
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("BuyerOrderReferencedDocument")
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                Parse_BuyerOrderReferencedDocuments(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:SellerOrderReferencedDocument")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("SellerOrderReferencedDocument")
        End If
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("SellerOrderReferencedDocument")
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                Parse_SellerOrderReferencedDocuments(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:ContractReferencedDocument")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ContractReferencedDocument")
        End If
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ContractReferencedDocument")
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                Parse_ContractReferencedDocument(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:SpecifiedProcuringProject")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("SpecifiedProcuringProject")
        End If
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("SpecifiedProcuringProject")
        Err.Clear()
        If SpecifiedSupplyChainTradeTransactionNodes.Count > 0 Then
            If Err.Number = 0 Then
                Parse_SpecifiedProcuringProject(SpecifiedSupplyChainTradeTransactionNodes(0))
            End If
        End If

        SpecifiedSupplyChainTradeTransactionNodes = Nothing
        SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("ram:AdditionalReferencedDocument")
        If SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("AdditionalReferencedDocument")
        End If
        ' Additional referenced documents can repeat, so all matches are kept for the loop below.
        If SpecifiedSupplyChainTradeTransactionNodes.Count < 1 Then SpecifiedSupplyChainTradeTransactionNodes = xml_SpecifiedSupplyChainTradeTransactiondoc.GetElementsByTagName("AdditionalReferencedDocument")
        Err.Clear()
        If Not SpecifiedSupplyChainTradeTransactionNodes Is Nothing Then
            If (SpecifiedSupplyChainTradeTransactionNodes.Count > 0) Then
                Dim z As Integer = 0
                ' Each document is passed with its zero-based position z; for example, the third
                ' match gets z = 2.
                For z = 0 To SpecifiedSupplyChainTradeTransactionNodes.Count - 1
                    ' Err is not cleared inside the loop, so once a call leaves an error in Err,
                    ' the remaining documents are skipped.
                    If Err.Number = 0 Then
                        Parse_BuyerAdditionalReferencedDocuments(SpecifiedSupplyChainTradeTransactionNodes(z), z)
                    End If
                Next
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Returns the trimmed text of the element named Valuename, found in two steps. First it picks
    ''' a start node: the first element at or under Node whose tag equals ElemetPrefilter (which
    ''' defaults to Valuename). For a bare name it also tries the ram, udt, qdt, ns1, ns2 and ns3
    ''' prefixes, and if nothing matches it uses Node itself. Second, it returns the start node's
    ''' text if that node's name matches Valuename, or else the text of its first direct child that
    ''' matches. If AttributName is given, the matched attribute's name and value are written back
    ''' through the ByRef arguments. A blank Valuename, a missing node or no match returns "".
    ''' </summary>
    Private Function GetXMLValue(Valuename As String, ByVal Node As XmlNode, Optional ElemetPrefilter As String = "", Optional ByRef AttributName As String = "", Optional ByRef AttributValue As String = "") As String
        On Error Resume Next
        Dim ChildNode As XmlNode = Nothing
        Dim TempNode As XmlNode = Nothing
        Dim nodeAttribute As XmlAttribute = Nothing
        Dim NodeList As XmlNodeList = Nothing
        ' XML_Doc receives a copy of Node, so the tag search covers only Node and its descendants.
        Dim XML_Doc As XmlDocument = New XmlDocument
        Dim ret As String = ""

        TempNode = Nothing
        nodeAttribute = Nothing
        Err.Clear()
        ' Nothing is searched for when Valuename is blank, and ret stays "".
        If Not Trim(Valuename) = "" Then
            ' Without an explicit filter the element searched for is the value's own name; for
            ' example, GetXMLValue("ram:Name", n) looks for "ram:Name" elements.
            If ElemetPrefilter = "" Then ElemetPrefilter = Trim(Valuename)
            If Not IsNothing(Node) Then
                If Not Trim(Node.Name) = "" Then
                    If Err.Number = 0 Then
                        If Not Trim(ElemetPrefilter) = "" Then
                            ' versuchen anhand Präfix das zu finden
                            XML_Doc.LoadXml(Node.OuterXml)
                            ' GetElementsByTagName compares qualified names, so "Name" does not
                            ' find "ram:Name"; this is why the prefixed retries below exist.
                            NodeList = XML_Doc.GetElementsByTagName(Trim(ElemetPrefilter))
                            If NodeList Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then
                                NodeList = XML_Doc.GetElementsByTagName("ram:" & Trim(ElemetPrefilter))
                            End If
                            If NodeList Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then
                                NodeList = XML_Doc.GetElementsByTagName("udt:" & Trim(ElemetPrefilter))
                            End If
                            If NodeList Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then
                                NodeList = XML_Doc.GetElementsByTagName("qdt:" & Trim(ElemetPrefilter))
                            End If
                            If NodeList Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then
                                NodeList = XML_Doc.GetElementsByTagName("ns1:" & Trim(ElemetPrefilter))
                            End If
                            If NodeList Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then
                                NodeList = XML_Doc.GetElementsByTagName("ns2:" & Trim(ElemetPrefilter))
                            End If
                            If NodeList Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then
                                NodeList = XML_Doc.GetElementsByTagName("ns3:" & Trim(ElemetPrefilter))
                            End If
                            If NodeList Is Nothing Then
                            Else
                                ' For a bare name, each prefix is tried in turn while nothing has
                                ' matched. Example: "CityName" tries CityName, then ram:CityName,
                                ' udt:CityName, qdt:CityName, ns1:CityName, ns2:CityName and
                                ' ns3:CityName. A name that already contains a colon is searched
                                ' only as given.
                                If (NodeList.Count = 0) And InStr(ElemetPrefilter, ":") = 0 Then
                                    NodeList = XML_Doc.GetElementsByTagName("ram:" & Trim(ElemetPrefilter))
                                End If
                                If (NodeList.Count = 0) And InStr(ElemetPrefilter, ":") = 0 Then
                                    NodeList = XML_Doc.GetElementsByTagName("udt:" & Trim(ElemetPrefilter))
                                End If
                                If (NodeList.Count = 0) And InStr(ElemetPrefilter, ":") = 0 Then
                                    NodeList = XML_Doc.GetElementsByTagName("qdt:" & Trim(ElemetPrefilter))
                                End If
                                If (NodeList.Count = 0) And InStr(ElemetPrefilter, ":") = 0 Then
                                    NodeList = XML_Doc.GetElementsByTagName("ns1:" & Trim(ElemetPrefilter))
                                End If
                                If (NodeList.Count = 0) And InStr(ElemetPrefilter, ":") = 0 Then
                                    NodeList = XML_Doc.GetElementsByTagName("ns2:" & Trim(ElemetPrefilter))
                                End If
                                If (NodeList.Count = 0) And InStr(ElemetPrefilter, ":") = 0 Then
                                    NodeList = XML_Doc.GetElementsByTagName("ns3:" & Trim(ElemetPrefilter))
                                End If
                            End If

                            ' A failure while reading the list, or an empty list, makes Node
                            ' itself the start node.
                            Err.Clear()
                            If NodeList.Count > 0 Then
                                If Err.Number = 0 Then
                                    TempNode = NodeList(0)
                                Else
                                    TempNode = Node
                                End If
                            Else
                                TempNode = Node
                            End If
                        Else
                            TempNode = Node
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()

        ' Second step: decide whether the start node holds the value itself or is a parent whose
        ' child holds it.
        If Not Trim(Valuename) = "" Then
            If Not TempNode.Name = "" Then
                ' If TempNode is Nothing, reading its Name raises an error and Resume Next lands
                ' here, inside the If. This check then skips the rest of the block, so the
                ' function returns "".
                If Err.Number = 0 Then
                    Dim _currentNodename As String
                    Dim foundAttributeValue As String
                    ' Case-insensitive match on the start node itself, also accepting ram:, udt:
                    ' or qdt: in front of Valuename. For example, Valuename "ID" matches a node
                    ' named "ram:ID".
                    If (LCase(Trim(TempNode.Name)) = LCase(Trim(Valuename))) Or
                        (LCase(Trim(TempNode.Name)) = LCase("ram:" & Trim(Valuename))) Or
                        (LCase(Trim(TempNode.Name)) = LCase("udt:" & Trim(Valuename))) Or
                        (LCase(Trim(TempNode.Name)) = LCase("qdt:" & Trim(Valuename))) Then
                        ' den Text holen
                        ret = Trim(TempNode.InnerText)

                        ' Boolean text is normalised to lower case, so "TRUE" and "False" come
                        ' back as "true" and "false"; other text keeps its case.
                        If ret.ToLower = "true" Then ret = "true"
                        If ret.ToLower = "false" Then ret = "false"

                        ' Attributwerte gehen nur über den key
                        If Not AttributName = "" Then
                            ' Attributes are read only when a name was asked for. The match is
                            ' case-insensitive, and because the loop does not stop on a match, the
                            ' last matching attribute wins.
                            Err.Clear()
                            If Not TempNode Is Nothing Then
                                If Not TempNode.Attributes Is Nothing Then
                                    If TempNode.Attributes.Count > 0 Then
                                        If Err.Number = 0 Then
                                            For Each nodeAttribute In TempNode.Attributes
                                                Err.Clear()
                                                ' den Text holen
                                                If LCase(Trim(nodeAttribute.Name)) = LCase(Trim(AttributName)) Then
                                                    ' Writing back the attribute's actual name lets the
                                                    ' caller see its exact spelling; for example, asking
                                                    ' for "currencyid" returns "currencyID".
                                                    AttributName = nodeAttribute.Name
                                                    AttributValue = nodeAttribute.InnerText
                                                Else
                                                    If Not Err.Number = 0 Then Exit For
                                                End If
                                            Next

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf Not TempNode Is Nothing Then

                        ' Otherwise the value is looked for among the direct children only, not
                        ' among deeper descendants.
                        For Each ChildNode In TempNode
                            Err.Clear()
                            If Not ChildNode.Name = "" Then
                                If Err.Number = 0 Then
                                    _currentNodename = ChildNode.Name
                                    If _currentNodename.Contains(":") Then
                                        ' Strips the prefix so that "ns1:Name" and "ram:Name" both
                                        ' match Valuename "Name". Split(":") receives the string
                                        ' as a separator character, which Option Strict Off
                                        ' allows.
                                        _currentNodename = _currentNodename.Split(":")(1)
                                    End If
                                    If (LCase(Trim(ChildNode.Name)) = LCase(Trim(Valuename))) Or
                                       (LCase(Trim(_currentNodename)) = LCase(Trim(Valuename))) Or
                                       (LCase(Trim(ChildNode.Name)) = LCase("ram:" & Trim(Valuename))) Or
                                       (LCase(Trim(ChildNode.Name)) = LCase("udt:" & Trim(Valuename))) Or
                                       (LCase(Trim(ChildNode.Name)) = LCase("qdt:" & Trim(Valuename))) Then

                                        ' den Text holen
                                        ret = Trim(ChildNode.InnerText)

                                        If ret.ToLower = "true" Then ret = "true"
                                        If ret.ToLower = "false" Then ret = "false"

                                        ' Attributwerte gehen nur über den key
                                        If Not AttributName = "" Then
                                            Err.Clear()
                                            If ChildNode.Attributes.Count > 0 Then
                                                If Err.Number = 0 Then
                                                    For Each nodeAttribute In ChildNode.Attributes
                                                        Err.Clear()
                                                        ' den Text holen
                                                        If LCase(Trim(nodeAttribute.Name)) = LCase(Trim(AttributName)) Then
                                                            AttributName = nodeAttribute.Name
                                                            AttributValue = nodeAttribute.InnerText
                                                        Else
                                                            If Not Err.Number = 0 Then Exit For
                                                        End If
                                                    Next

                                                End If
                                            End If
                                            ' The first matching child ends the loop whether or
                                            ' not an attribute was requested, so a repeated child
                                            ' yields only its first occurrence.
                                            Exit For
                                        Else
                                            ' key immer nur einmal vorkommen lassen
                                            Exit For
                                        End If
                                    End If
                                Else
                                    Exit For
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If
                    ' Fallback for attributes: when text was found but the attribute is still
                    ' blank, findAttribute scans the whole XML of the start node. The attribute
                    ' can therefore come from any element in that subtree.
                    If Not ret Is Nothing And Not TempNode Is Nothing Then
                        If Not AttributName Is Nothing Then
                            If Not ret = "" Then
                                If Not AttributName.Trim = "" Then
                                    If AttributValue Is Nothing Then AttributValue = ""
                                    If AttributValue.Trim = "" Then
                                        foundAttributeValue = findAttribute(TempNode.OuterXml, AttributName)
                                        If Not foundAttributeValue Is Nothing Then
                                            If Not foundAttributeValue.Trim = "" Then AttributValue = foundAttributeValue
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Err is cleared before returning so that the caller's own Err checks are not affected.
        GetXMLValue = ret
        Err.Clear()
    End Function

    ''' <summary>
    ''' Streams OuterXML with an XmlReader, looking at elements in document order. It returns the
    ''' trimmed value of the first non-blank attribute whose name matches attribname, ignoring case.
    ''' Nothing or empty inputs return "". There is no On Error here, so an XML read error
    ''' propagates to the caller.
    ''' </summary>
    Private Function findAttribute(OuterXML As String, attribname As String) As String
        Dim ret As String = ""
        If OuterXML Is Nothing Then OuterXML = ""
        If attribname Is Nothing Then attribname = ""

        If Not OuterXML = "" And Not attribname = "" Then
            Using reader As XmlReader = XmlReader.Create(New StringReader(OuterXML))
                ' The loop stops as soon as ret holds a non-blank value, so later elements are not
                ' read.
                Do While ret.Trim = "" And reader.Read()
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            If reader.AttributeCount > 0 Then
                                Dim readerAttributeName As String = ""
                                ' MoveToAttribute positions the reader on each attribute in turn
                                ' so that Name and Value describe that attribute. Blank values are
                                ' passed over and the search continues.
                                For r = 0 To reader.AttributeCount - 1
                                    reader.MoveToAttribute(r)
                                    readerAttributeName = reader.Name
                                    If readerAttributeName Is Nothing Then readerAttributeName = ""
                                    If Not readerAttributeName.Trim = "" Then
                                        If readerAttributeName.Trim.ToLower = attribname.Trim.ToLower Then
                                            Dim readerAttributeValue As String = reader.Value
                                            If Not readerAttributeValue Is Nothing Then
                                                If Not readerAttributeValue.Trim = "" Then
                                                    ret = readerAttributeValue.Trim
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                    End Select
                Loop
            End Using
        End If

        ' Example: for <a><b currencyID=" EUR "/></a> and the name "CURRENCYID", the result is
        ' "EUR".
        Return ret
    End Function

    ''' <summary>
    ''' Fills the buyer reference from the given node only when none is stored yet. It tries the
    ''' "ram:" name first and then the bare name; a blank result leaves the stored value unchanged.
    ''' </summary>
    Private Sub Parse_BuyerReference(Node As XmlNode)
        On Error Resume Next
        If Trim(ZUGFeRDData.Buyer.BuyerReference) = "" Then
            Dim val As String = GetXMLValue("ram:BuyerReference", Node, "ram:BuyerReference")
            If val = "" Then
                val = GetXMLValue("BuyerReference", Node, "BuyerReference")
            End If
            If val <> "" Then ZUGFeRDData.Buyer.BuyerReference = val
        End If
        Err.Clear()
    End Sub



End Class
End Namespace
