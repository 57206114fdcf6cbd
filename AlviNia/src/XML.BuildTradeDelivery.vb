' Builds the delivery section of an electronic invoice as a read-only property of the partial XML
' class, creating elements in the given XmlDocument from the shared ZUGFeRDData object. The root
' element's name depends on ZUGFeRD_Version. Children are appended in a fixed order: ship-to
' party, ship-from party, actual delivery event, despatch advice reference, receiving advice
' reference and, outside the basic profile, the delivery note reference. A flag records whether
' any child was added, and the property yields Nothing when the section would be empty. Along the
' way it replaces Nothing fields in ZUGFeRDData with empty strings and may fill in a delivery note
' date format, so reading it changes that data.
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Web
Imports System.Drawing.Drawing2D

Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements System.Runtime.Serialization.ISerializable
    Implements IDisposable


#Region "SUPPLY CHAIN"

    ''' <summary>
    ''' The returned element is created through xmlDoc but never inserted into it, so the caller
    ''' receives a detached node (or Nothing) and must attach it itself.
    ''' </summary>
    Private ReadOnly Property ApplicableSupplyChainTradeDelivery(ByVal xmlDoc As System.Xml.XmlDocument) As System.Xml.XmlElement
        Get
        ' Any runtime error skips only the failing statement and the build continues. The
        ' Err.Clear calls and the Err.Number test further down depend on this mode, so removing it
        ' turns every null reference in ZUGFeRDData into an exception for the caller.
        On Error Resume Next
        Dim SupplyChainTradeDeliveryNode As System.Xml.XmlElement = Nothing
        Dim SupplyChainTradeDeliveryrahmen As System.Xml.XmlElement = Nothing
        Dim SupplyChainEventNode As System.Xml.XmlElement = Nothing
        Dim DeliveryNoteChildNode As System.Xml.XmlElement = Nothing
        Dim xtmpcubeID As String = ""
        Dim DeliveryNoteReferencedDocumentNode As System.Xml.XmlElement = Nothing
        Dim FormattedIssueDateTimeNode As System.Xml.XmlElement = Nothing
        ' Set to True whenever a child is appended to SupplyChainTradeDeliveryNode, and tested at
        ' the end to decide between returning the built element and returning Nothing.
        Dim NodeSend As Boolean = False
        Dim NeedNodeShipToData As Boolean = False
        Dim OccurrenceDateTimeAbstractNode As System.Xml.XmlElement = Nothing
        Dim DateTimeStringNode As System.Xml.XmlElement = Nothing

        xtmpcubeID = ""

        SupplyChainTradeDeliveryNode = Nothing
        DeliveryNoteReferencedDocumentNode = Nothing
        FormattedIssueDateTimeNode = Nothing

        NodeSend = False

        'ram:ApplicableHeaderTradeDelivery
        'ram:ApplicableSupplyChainTradeDelivery

        If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
            ' The xInvoice version uses the header element name; every other version value falls
            ' through to the supply-chain name. The children appended below are the same for both.
            SupplyChainTradeDeliveryNode = xmlDoc.CreateElement(PrefixRAM, "ApplicableHeaderTradeDelivery", PrefixRAMURI)
        Else
            SupplyChainTradeDeliveryNode = xmlDoc.CreateElement(PrefixRAM, "ApplicableSupplyChainTradeDelivery", PrefixRAMURI)
        End If

        '----------------------------------------------------------------------
        'Delivery Data
        'Example: 0702

        '///////////////////////////////////////////////////////////////////////
        'Null-Werten checken
        If ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name = ""
        ' These assignments write "" back into ZUGFeRDData itself, so the caller's data is changed
        ' for later readers as well as for the string comparisons below.
        If ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID = ""
        If ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value = ""
        '///////////////////////////////////////////////////////////////////////

        NeedNodeShipToData = False
        ' The delivery date and the Name, ID, GlobalID, City or PostCode of either party open
        ' this block. Trim returns "" for Nothing, so unset fields count as
        ' empty.
        If Trim(ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date) <> "" Then NeedNodeShipToData = True
        If Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name) <> "" Then NeedNodeShipToData = True
        ' Or evaluates every operand, which is harmless here because Trim accepts Nothing.
        ' Example: only ShipFromTradeParty.City is set, so the flag becomes True, the ship-to
        ' branch is skipped, the ship-from party is appended and no event follows because the date
        ' is empty.
        If Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID) <> "" Or Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value) <> "" Or Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.City) <> "" Or Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.PostCode) <> "" Then NeedNodeShipToData = True
        If Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.Name) <> "" Then NeedNodeShipToData = True
        If Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.ID) <> "" Or Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value) <> "" Or Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.City) <> "" Or Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode) <> "" Then NeedNodeShipToData = True

        ' ActualDeliverySupplyChainEvent is appended only when the delivery date is not empty.
        If NeedNodeShipToData = True Then


            '///////////////////////////////////////////////////////////////////////
            'Null-Werten checken
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.Name Is Nothing Then ZUGFeRDData.SupplyChain.ShipToTradeParty.Name = ""
            ' City and PostCode are not normalized, but VB string comparison treats Nothing as
            ' equal to "", so an unset city simply counts as empty in the test below.
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.ID Is Nothing Then ZUGFeRDData.SupplyChain.ShipToTradeParty.ID = ""
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value Is Nothing Then ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value = ""
            '///////////////////////////////////////////////////////////////////////

            If _
                ZUGFeRDData.SupplyChain.ShipToTradeParty.Name <> "" Or _
                ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value <> "" Or _
                ZUGFeRDData.SupplyChain.ShipToTradeParty.ID <> "" Or _
                ZUGFeRDData.SupplyChain.ShipToTradeParty.City <> "" Or _
                ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode <> "" _
               Then
                ' Children appear in the output in the order they are appended, so moving this
                ' block after the ship-from block changes the element sequence.
                SupplyChainTradeDeliveryNode.AppendChild(Me.ShipToTradeParty(xmlDoc))
                ' NodeSend is set only after the append, so a party counts toward the returned
                ' element only if its builder was reached.
                NodeSend = True
            End If

            '///////////////////////////////////////////////////////////////////////
            'Null-Werten checken
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name = ""
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID = ""
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value = ""
            '///////////////////////////////////////////////////////////////////////

            If _
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name <> "" Or _
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value <> "" Or _
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID <> "" Or _
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.City <> "" Or _
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.PostCode <> "" _
            Then
                SupplyChainTradeDeliveryNode.AppendChild(Me.ShipFromTradeParty(xmlDoc))
                NodeSend = True
            End If

            ' Only the date decides whether the event is written. A filled party without a date
            ' yields party elements and no ActualDeliverySupplyChainEvent.
            If Trim(ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date) <> "" Then
            '"ram:ActualDeliverySupplyChainEvent"
            SupplyChainEventNode = xmlDoc.CreateElement(PrefixRAM, "ActualDeliverySupplyChainEvent", PrefixRAMURI)

            '"ram:OccurrenceDateTime"
            OccurrenceDateTimeAbstractNode = xmlDoc.CreateElement(PrefixRAM, "OccurrenceDateTime", PrefixRAMURI)

            '"udt:DateTimeString"
            DateTimeStringNode = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)
            ' If Document_DateFormat is Nothing, Trim turns it into "", so the attribute is still
            ' written, with an empty value.
            DateTimeStringNode.SetAttribute("format", Trim(ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat))
            DateTimeStringNode.InnerText = Trim(ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date)
            OccurrenceDateTimeAbstractNode.AppendChild(DateTimeStringNode)

            '"ram:OccurrenceDateTime"
            SupplyChainEventNode.AppendChild(OccurrenceDateTimeAbstractNode)

            SupplyChainTradeDeliveryNode.AppendChild(SupplyChainEventNode)
            NodeSend = True
            End If
        End If
        ' Discards any error raised while building the party and event blocks, so the state does
        ' not carry into the sections below.
        Err.Clear()

        '----------------------------------------------------------------------
        'Delivery Data "ApplicableSupplyChainTradeDelivery"
        '"ram:DespatchAdviceReferencedDocument"
        If Not ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID Is Nothing Then
            ' The Is Nothing test above is what makes this .Trim call possible, because calling a
            ' method on Nothing would raise an error. A blank or whitespace-only ID leaves out the
            ' whole reference element, date included.
            If ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID.Trim <> "" Then
                Dim DespatchAdviceReferencedDocumentNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixRAM, "DespatchAdviceReferencedDocument", PrefixRAMURI)
                '"ram:DespatchAdviceReferencedDocument"
                'ID
                Dim idNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                ' The trimmed ID is written, so surrounding spaces in the source never reach the
                ' XML.
                idNode.InnerText = ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.IssuerAssignedID.Trim
                DespatchAdviceReferencedDocumentNode.AppendChild(idNode)

                'Date
                'Date empty? Date format not ready!
                If ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date Is Nothing Then ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date = ""
                ' The date is optional: with an empty date the reference is still appended,
                ' holding only its IssuerAssignedID.
                If ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date.Trim <> "" Then
                    '"ram:FormattedIssueDateTime"
                    Dim IssueDateTimeAbstractNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                    '"qdt:DateTimeString"
                    Dim IssueDateTimeStringNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")
                    ' The qualified data type namespace is written here as a literal, while the
                    ' udt element above takes its URI from PrefixUDTURI.
                    IssueDateTimeStringNode.SetAttribute("format", Trim(ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_DateFormat))
                    IssueDateTimeStringNode.InnerText = Trim(ZUGFeRDData.SupplyChain.DespatchAdviceReferencedDocument.Document_Date)
                    IssueDateTimeAbstractNode.AppendChild(IssueDateTimeStringNode)
                    DespatchAdviceReferencedDocumentNode.AppendChild(IssueDateTimeAbstractNode)
                End If
                SupplyChainTradeDeliveryNode.AppendChild(DespatchAdviceReferencedDocumentNode)
                NodeSend = True
            End If
        End If

        '----------------------------------------------------------------------
        'Delivery Data "ApplicableSupplyChainTradeDelivery"
        '"ram:ReceivingAdviceReferencedDocument"
        If Not ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID Is Nothing Then
            ' Same rules as the despatch advice block: the ID must be non-blank after trimming,
            ' and the date is added only when it is non-blank.
            If ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID.Trim <> "" Then
                Dim ReceivingAdviceReferencedDocumentNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixRAM, "ReceivingAdviceReferencedDocument", PrefixRAMURI)
                '"ram:ReceivingAdviceReferencedDocument"
                'ID
                Dim idNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                idNode.InnerText = ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.IssuerAssignedID.Trim
                ReceivingAdviceReferencedDocumentNode.AppendChild(idNode)


                'Date
                'Date empty? Date format not ready!
                If ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date Is Nothing Then ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date = ""
                If ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date.Trim <> "" Then
                    '"ram:FormattedIssueDateTime"
                    Dim IssueDateTimeAbstractNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                    '"qdt:DateTimeString"
                    Dim IssueDateTimeStringNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")
                    IssueDateTimeStringNode.SetAttribute("format", Trim(ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_DateFormat))
                    IssueDateTimeStringNode.InnerText = Trim(ZUGFeRDData.SupplyChain.ReceivingAdviceReferencedDocument.Document_Date)
                    IssueDateTimeAbstractNode.AppendChild(IssueDateTimeStringNode)
                    ReceivingAdviceReferencedDocumentNode.AppendChild(IssueDateTimeAbstractNode)
                End If

                ' Appended after the despatch advice reference, so when both IDs are set, despatch
                ' always comes first.
                SupplyChainTradeDeliveryNode.AppendChild(ReceivingAdviceReferencedDocumentNode)
                NodeSend = True
            End If
        End If

        '----------------------------------------------------------------------
        ' MAXIMUM, Comfort

        Err.Clear()
        ' Under the basic profile the delivery note is never written, whatever its fields hold.
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter <> iXML.ZUGFeRDProfile.basic Then
            ' Each normalization writes "" back into ZUGFeRDData.SupplyChain.DeliveryNote. If
            ' DeliveryNote itself were Nothing, these statements would fail, and the failure would
            ' only be recorded in Err.
            If ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date Is Nothing Then ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date = ""
            If ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat Is Nothing Then ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat = ""
            If ZUGFeRDData.SupplyChain.DeliveryNote.LineID Is Nothing Then ZUGFeRDData.SupplyChain.DeliveryNote.LineID = ""
            If ZUGFeRDData.SupplyChain.DeliveryNote.ID Is Nothing Then ZUGFeRDData.SupplyChain.DeliveryNote.ID = ""
            If Trim(ZUGFeRDData.SupplyChain.DeliveryNote.ID) <> "" Then
                ' Err was cleared just before the profile test, so a nonzero number means one of
                ' the statements since then failed. The delivery note is then skipped instead of
                ' being built from partial data.
                If Err.Number = 0 Then

                    DeliveryNoteReferencedDocumentNode = xmlDoc.CreateElement(PrefixRAM, "DeliveryNoteReferencedDocument", PrefixRAMURI)
                    DeliveryNoteChildNode = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                    DeliveryNoteChildNode.InnerText = Trim(ZUGFeRDData.SupplyChain.DeliveryNote.ID)
                    DeliveryNoteReferencedDocumentNode.AppendChild(DeliveryNoteChildNode)

                    ' LineID is optional and comes after IssuerAssignedID within the reference
                    ' element.
                    If Trim(ZUGFeRDData.SupplyChain.DeliveryNote.LineID) <> "" Then
                        DeliveryNoteChildNode = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                        DeliveryNoteChildNode.InnerText = Trim(ZUGFeRDData.SupplyChain.DeliveryNote.LineID)
                        DeliveryNoteReferencedDocumentNode.AppendChild(DeliveryNoteChildNode)
                    End If


                    If Trim(ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date) <> "" Then
                        'ram:FormattedIssueDateTime
                        FormattedIssueDateTimeNode = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                        'qdt:DateTimeString
                        Dim NoteDateTimeStringNode As System.Xml.XmlElement = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                        ' When no format is given, one is derived through DateFormat from the date
                        ' and "102". The result is stored back into the data, so a second read of
                        ' this property reuses it instead of deriving it again.
                        If Trim(ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat) = "" Then
                            ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat = Me.DateFormat(ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date, "102")
                        End If

                        NoteDateTimeStringNode.SetAttribute("format", Trim(ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat))
                        NoteDateTimeStringNode.InnerText = Trim(ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date)
                        FormattedIssueDateTimeNode.AppendChild(NoteDateTimeStringNode)
                        DeliveryNoteReferencedDocumentNode.AppendChild(FormattedIssueDateTimeNode)
                    End If

                    SupplyChainTradeDeliveryNode.AppendChild(DeliveryNoteReferencedDocumentNode)
                    NodeSend = True
                    ' Clears the error state once the delivery note is complete, so nothing raised
                    ' here is seen by later code.
                    Err.Clear()
                End If
            End If
       End If


        '----------------------------------------------------------------------
        'RETURN
        If NodeSend = False Then
            ' SupplyChainTradeDeliveryrahmen is never assigned after its declaration, so this
            ' branch returns Nothing whenever no child was appended.
            Return SupplyChainTradeDeliveryrahmen
        Else
            ' Otherwise the element goes back holding only the children whose data was present, in
            ' the order they were appended above.
            Return SupplyChainTradeDeliveryNode
        End If

        End Get
    End Property

#End Region


End Class
End Namespace
