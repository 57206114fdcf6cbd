' Builds the line-level delivery element of a trade item for a ZUGFeRD-style invoice document. The
' element is created lazily the first time any part has content; parts are then appended in a
' fixed order: billed quantity, package quantity, ship-to party, actual delivery event, delivery
' note reference. Under On Error Resume Next a failing statement is skipped rather than thrown, so
' a missing sub-object drops only its own part. The result is Nothing when no part contributes
' anything.
Imports System.Math
Imports System.Xml

Namespace AlviNia
Partial Public Class XML

    ''' <summary>
    ''' Creates a SpecifiedSupplyChainTradeDelivery XML Element for a specific TradeItem at position ItemNo.
    ''' </summary>
    ''' <param name="xmlDoc">Required for creating an XML Element the XML document for which the Element should be created must be passed as a parameter.</param>
    ''' <param name="TradeItem">The actual TradeItem record for which the element is to be created.</param>
    ''' <param name="ItemNo">The ItemNo for which the ship-to trade party is looked up.</param>
    Public ReadOnly Property SpecifiedSupplyChainTradeDelivery(ByVal xmlDoc As XmlDocument, TradeItem As iXML.TradeItem, Optional ItemNo As Integer = -1) As XmlElement
        Get
            ' Any failing statement is skipped and execution goes on with the next one, so the
            ' returned element may lack parts whose data could not be read.
            On Error Resume Next

            ' All parts start as Nothing, so a part that is never built is never appended.
            Dim BilledQuantity As XmlElement = Nothing
            Dim ActualDeliverySupplyChainEvent As XmlElement = Nothing
            Dim DeliveryNoteReferencedDocument As XmlElement = Nothing
            Dim FormattedIssueDateTime As XmlElement = Nothing
            Dim OccurrenceDateTime As XmlElement = Nothing
            Dim DateTimeString As XmlElement = Nothing
            Dim ShipToTradeParty As XmlElement = Nothing

            Err.Clear()
            ' Starts False and is passed to ShipToTradePartyItem; the party element is only used
            ' when the flag reads True after the call and an element came back.
            Dim withShipToTradeParty As Boolean = False
            ShipToTradeParty = ShipToTradePartyItem(xmlDoc, ItemNo, withShipToTradeParty)
            If withShipToTradeParty = True Then
                If (Not ShipToTradeParty Is Nothing) Then
                    ' Inside the Get, the property name without arguments is the return variable,
                    ' which starts as Nothing; every section repeats this check so the element is
                    ' made exactly once, by whichever section needs it first.
                    If (SpecifiedSupplyChainTradeDelivery Is Nothing) Then
                        ' The element name depends on the standard, for example xInvoice gives
                        ' SpecifiedLineTradeDelivery and any other value gives
                        ' SpecifiedSupplyChainTradeDelivery, both in the RAM namespace.
                        If (ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice) Then
                            SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLineTradeDelivery", PrefixRAMURI)
                        Else
                            SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedSupplyChainTradeDelivery", PrefixRAMURI)
                        End If
                    End If
                End If
            End If


            ' Clears any error left by the ship-to lookup so the check below reflects only this
            ' section.
            Err.Clear()
            If (Trim(TradeItem.TradeDelivery.BilledQuantity.BasisQuantity) <> "") Then
                ' If reading BasisQuantity threw, Resume Next continues at this statement inside
                ' the If, so checking Err keeps the block from running on a failed condition.
                If Err.Number = 0 Then

                    If (SpecifiedSupplyChainTradeDelivery Is Nothing) Then
                        If (ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice) Then
                            SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLineTradeDelivery", PrefixRAMURI)
                        Else
                            SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedSupplyChainTradeDelivery", PrefixRAMURI)
                        End If
                    End If

                    BilledQuantity = xmlDoc.CreateElement(PrefixRAM, "BilledQuantity", PrefixRAMURI)

                    ' A missing unit code is resolved in order: the item's own code, then the
                    ' first allowance or charge on the gross price, then the net price basis. The
                    ' first non-blank one is written back into TradeItem.
                    If (TradeItem.TradeDelivery.BilledQuantity.UnitCode Is Nothing) Then TradeItem.TradeDelivery.BilledQuantity.UnitCode = ""
                    If (Trim(TradeItem.TradeDelivery.BilledQuantity.UnitCode) = "") Then
                        If Not (TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge Is Nothing) Then
                            ' Only element 0 of the allowance or charge list is consulted.
                            If Not (TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode Is Nothing) Then
                                If (TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode <> "") Then
                                    TradeItem.TradeDelivery.BilledQuantity.UnitCode = TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode
                                End If
                            End If
                        End If
                    End If

                    ' Normalised again because the step above may have left the code untouched.
                    If (TradeItem.TradeDelivery.BilledQuantity.UnitCode Is Nothing) Then TradeItem.TradeDelivery.BilledQuantity.UnitCode = ""
                    If (Trim(TradeItem.TradeDelivery.BilledQuantity.UnitCode) = "") Then
                        If (TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode IsNot Nothing) Then
                            If (TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode <> "") Then
                                TradeItem.TradeDelivery.BilledQuantity.UnitCode = TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode
                            End If
                        End If
                    End If

                    If (TradeItem.TradeDelivery.BilledQuantity.UnitCode Is Nothing) Then TradeItem.TradeDelivery.BilledQuantity.UnitCode = ""
                    ' The attribute is set only when some source gave a non-blank code; otherwise
                    ' BilledQuantity carries no unitCode.
                    If (Trim(TradeItem.TradeDelivery.BilledQuantity.UnitCode) <> "") Then
                        If (TradeItem.TradeDelivery.BilledQuantity.UnitCode IsNot Nothing) Then
                            If (TradeItem.TradeDelivery.BilledQuantity.UnitCode <> "") Then
                                BilledQuantity.SetAttribute("unitCode", Trim(TradeItem.TradeDelivery.BilledQuantity.UnitCode))
                            End If
                        End If
                    End If

                    If (TradeItem.TradeDelivery.BilledQuantity.BasisQuantity Is Nothing) Then TradeItem.TradeDelivery.BilledQuantity.BasisQuantity = ""
                    ' A decimal comma becomes a dot and the value is trimmed, so " 1,5 " is
                    ' written as "1.5".
                    BilledQuantity.InnerText = Trim(TradeItem.TradeDelivery.BilledQuantity.BasisQuantity.Replace(",", "."))
                    ' Appends only when the text is not empty.
                    If (BilledQuantity.InnerXml <> "") Then
                        SpecifiedSupplyChainTradeDelivery.AppendChild(BilledQuantity)
                    End If
                End If
            End If

            Dim PackageQuantity As XmlElement = Nothing
            Err.Clear()
            ' Unlike the billed quantity, the package unit code has no fallback sources.
            If (Trim(TradeItem.TradeDelivery.PackageQuantity.BasisQuantity) <> "") Then
                ' Err is cleared after the billed quantity section, so an error left from
                ' there does not skip the package quantity.
                If Err.Number = 0 Then
                    If (SpecifiedSupplyChainTradeDelivery Is Nothing) Then
                        If (ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice) Then
                            SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLineTradeDelivery", PrefixRAMURI)
                        Else
                            SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedSupplyChainTradeDelivery", PrefixRAMURI)
                        End If
                    End If

                    PackageQuantity = xmlDoc.CreateElement(PrefixRAM, "PackageQuantity", PrefixRAMURI)
                    If (Trim(TradeItem.TradeDelivery.PackageQuantity.UnitCode) <> "") Then
                        PackageQuantity.SetAttribute("unitCode", Trim(TradeItem.TradeDelivery.PackageQuantity.UnitCode))
                    End If
                    ' Uses the same comma-to-dot conversion as the billed quantity, for example
                    ' "2,25" becomes "2.25".
                    PackageQuantity.InnerText = Trim(TradeItem.TradeDelivery.PackageQuantity.BasisQuantity.Replace(",", "."))
                    If (PackageQuantity.InnerXml <> "") Then
                        SpecifiedSupplyChainTradeDelivery.AppendChild(PackageQuantity)
                    End If
                End If
            End If


            ' The party element is appended after the quantities because the append order fixes
            ' the child order in the output.
            If withShipToTradeParty = True Then
                If Not ShipToTradeParty Is Nothing Then

                    ' SpecifiedSupplyChainTradeDelivery was created above whenever this condition
                    ' holds, so it is not Nothing here.
                    SpecifiedSupplyChainTradeDelivery.AppendChild(ShipToTradeParty)

                End If
            End If


            ' Nothing is normalised to an empty string so the Trim calls below do not fail.
            If (TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_Date Is Nothing) Then TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_Date = ""
            If (TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat Is Nothing) Then TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat = ""

            If (TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_Date.Trim <> "") Then
                If (TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat.Trim = "") Then
                    ' A date without a format gets "102", and that value is written back into
                    ' TradeItem.
                    TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat = "102"
                End If

                If (SpecifiedSupplyChainTradeDelivery Is Nothing) Then
                    If (ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice) Then
                        SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLineTradeDelivery", PrefixRAMURI)
                    Else
                        SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedSupplyChainTradeDelivery", PrefixRAMURI)
                    End If
                End If

                ActualDeliverySupplyChainEvent = xmlDoc.CreateElement(PrefixRAM, "ActualDeliverySupplyChainEvent", PrefixRAMURI)
                OccurrenceDateTime = xmlDoc.CreateElement(PrefixRAM, "OccurrenceDateTime", PrefixRAMURI)

                ' The occurrence date uses the UDT namespace, while the delivery note date below
                ' uses the QDT prefix with a literal URI.
                DateTimeString = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)
                DateTimeString.SetAttribute("format", TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_DateFormat)
                ' The date text goes out trimmed but otherwise unchanged; it is not reformatted to
                ' match the format code.
                DateTimeString.InnerText = TradeItem.TradeDelivery.ActualDeliverySupplyChainEvent.Document_Date.Trim

                OccurrenceDateTime.AppendChild(DateTimeString)
                ActualDeliverySupplyChainEvent.AppendChild(OccurrenceDateTime)
                SpecifiedSupplyChainTradeDelivery.AppendChild(ActualDeliverySupplyChainEvent)

            End If

            If (TradeItem.DeliveryDocument.IssuerAssignedID Is Nothing) Then TradeItem.DeliveryDocument.IssuerAssignedID = ""
            ' A delivery note reference is only built when an issuer-assigned ID is present.
            ' LineID and the date are optional children.
            If (TradeItem.DeliveryDocument.IssuerAssignedID.Trim <> "") Then
                If (SpecifiedSupplyChainTradeDelivery Is Nothing) Then
                    If (ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice) Then
                        SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLineTradeDelivery", PrefixRAMURI)
                    Else
                        SpecifiedSupplyChainTradeDelivery = xmlDoc.CreateElement(PrefixRAM, "SpecifiedSupplyChainTradeDelivery", PrefixRAMURI)
                    End If
                End If

                ' Normalised so the Trim checks below can compare against an empty string.
                If (TradeItem.DeliveryDocument.LineID Is Nothing) Then TradeItem.DeliveryDocument.LineID = ""
                If (TradeItem.DeliveryDocument.Document_Date Is Nothing) Then TradeItem.DeliveryDocument.Document_Date = ""
                If (TradeItem.DeliveryDocument.Document_DateFormat Is Nothing) Then TradeItem.DeliveryDocument.Document_DateFormat = ""

                DeliveryNoteReferencedDocument = xmlDoc.CreateElement(PrefixRAM, "DeliveryNoteReferencedDocument", PrefixRAMURI)
                Dim tmpElement As XmlElement = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                ' Always the first child of the reference, before the optional LineID and date.
                tmpElement.InnerText = Trim(TradeItem.DeliveryDocument.IssuerAssignedID.Trim)
                DeliveryNoteReferencedDocument.AppendChild(tmpElement)
                If (Trim(TradeItem.DeliveryDocument.LineID) <> "") Then
                    tmpElement = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                    tmpElement.InnerText = Trim(TradeItem.DeliveryDocument.LineID)
                    DeliveryNoteReferencedDocument.AppendChild(tmpElement)
                End If
                If (Trim(TradeItem.DeliveryDocument.Document_Date) <> "") Then
                    FormattedIssueDateTime = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                    Dim DateTimeString2 As XmlElement = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")
                    ' A blank format is filled from DateFormat, given the date and "102", and the
                    ' result is kept in TradeItem for later reads.
                    If (Trim(TradeItem.DeliveryDocument.Document_DateFormat) = "") Then TradeItem.DeliveryDocument.Document_DateFormat = DateFormat(TradeItem.DeliveryDocument.Document_Date, "102")
                    DateTimeString2.SetAttribute("format", Trim(TradeItem.DeliveryDocument.Document_DateFormat))
                    DateTimeString2.InnerText = Trim(TradeItem.DeliveryDocument.Document_Date)
                    FormattedIssueDateTime.AppendChild(DateTimeString2)
                    DeliveryNoteReferencedDocument.AppendChild(FormattedIssueDateTime)
                End If
                ' Appended last, after the actual delivery event when one exists.
                SpecifiedSupplyChainTradeDelivery.AppendChild(DeliveryNoteReferencedDocument)
            End If

            ' Err is shared state, so clearing it keeps errors skipped here from being seen by the
            ' caller after the property returns.
            Err.Clear()
            ' Returns Nothing when no section created the element, so callers must handle an
            ' absent delivery block.
            Return SpecifiedSupplyChainTradeDelivery
        End Get
    End Property

End Class
End Namespace
