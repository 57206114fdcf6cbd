' Builds the line-level trade agreement XML element for one invoice line item from the price data
' in a TradeItem. It runs only when the item has a net or gross charge amount; otherwise it
' returns Nothing. The element is filled in a fixed order: optional referenced documents from
' ReferencedDocument and ReferencedFile (looked up when ItemNo is not negative), the gross price
' with its allowance/charge entries, the net price with basis quantity and included tax, and
' finally the ultimate customer order reference. Element names, namespaces and whether currencyID
' attributes are written depend on the class members ZUGfeRDStandard, PrefixRAM/PrefixRAMURI and
' PrefixUDT/PrefixUDTURI. Values are cleaned (Nothing becomes "", defaults are filled in, decimal
' commas become dots) by writing them back into TradeItem fields before they are read again, and
' On Error Resume Next lets errors skip single statements instead of ending the build.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Namespace AlviNia
Partial Public Class XML
    Implements iXML
#Region "Writing"
    ''' <summary>
    ''' Read-only parameterized property used like a function. xmlDoc only supplies the owner
    ''' document for the new elements; the returned element is not attached to it, so the caller
    ''' must append it. ItemNo defaults to -1, which turns off all referenced-document lookups for
    ''' the line.
    ''' </summary>
    Public ReadOnly Property SpecifiedSupplyChainTradeAgreement(ByVal xmlDoc As XmlDocument, ByVal TradeItem As iXML.TradeItem, Optional ByVal ItemNo As Long = -1) As XmlElement
        Get
            ' With Resume Next, an error raised in an If condition continues at the first
            ' statement inside that If, so blocks that must not run after a failed condition check
            ' Err.Number first (see the ItemCharge and allowance checks below).
            On Error Resume Next
            Dim xmlSpecifiedLineTradeAgreement As XmlElement = Nothing
            Dim xmlGrossPriceChargeAmount As XmlElement = Nothing
            Dim xmlAppliedTradeAllowanceCharge_Reason As XmlElement = Nothing
            Dim xmlAppliedTradeAllowanceCharge_ReasonCode As XmlElement = Nothing
            Dim xmlNetPriceProductTradePrice As XmlElement = Nothing
            xmlNetPriceProductTradePrice = Nothing
            Dim xmlNetPriceChargeAmount As XmlElement = Nothing
            Dim xmlGrossPriceProductTradePrice As XmlElement = Nothing
            Dim xmlBasisQuantity As XmlElement = Nothing
            ' Set once a gross price element has been built; it gates appending that element to
            ' the agreement.
            Dim foundPrice As Boolean = False
            Dim xmlBuyerOrderReferencedDocument As XmlElement = Nothing
            Dim xmlQuotationReferencedDocument As XmlElement = Nothing
            Dim xmlContractReferencedDocument As XmlElement = Nothing
            Dim xmlAdditionalReferencedDocument As XmlElement = Nothing

            Dim xmlUltimateCustomerOrderReferencedDocument As XmlElement = Nothing
            ' True only when at least one of the net or gross charge amounts is non-blank and
            ' reading them raised no error; everything else in the getter depends on it.
            Dim ItemCharge As Boolean
            xmlAdditionalReferencedDocument = Nothing
            ItemCharge = False
            ' Clears any earlier error so the Err.Number test below reflects only the evaluation
            ' of this condition.
            Err.Clear()
            ' VB Trim turns Nothing into "", so a missing amount counts as blank. Or evaluates
            ' both sides. Example: net "" and gross "12,50" gives True, so the line still gets an
            ' agreement element.
            If Not Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f) = "" Or Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f) = "" Then
                ' If reading the nested fields threw, Resume Next still lands here, so this check
                ' keeps ItemCharge False for unreadable data.
                If Err.Number = 0 Then
                    ItemCharge = True
                End If
            End If

            If ItemCharge Then
                ' Only a real item index (0 or more) looks up referenced documents; each lookup
                ' can return Nothing, and only non-Nothing results are appended below.
                If ItemNo > -1 Then
                    xmlBuyerOrderReferencedDocument = Me.ReferencedDocument(xmlDoc, ItemNo, iXML.WhichReferencedDocument.BuyerOrderReferencedDocument)
                    xmlQuotationReferencedDocument = Me.ReferencedDocument(xmlDoc, ItemNo, iXML.WhichReferencedDocument.QuotationReferencedDocument)
                    xmlContractReferencedDocument = Me.ReferencedDocument(xmlDoc, ItemNo, iXML.WhichReferencedDocument.ContractReferencedDocument)
                    xmlUltimateCustomerOrderReferencedDocument = Me.ReferencedDocument(xmlDoc, ItemNo, iXML.WhichReferencedDocument.UltimateCustomerOrderReferencedDocument)
                    xmlAdditionalReferencedDocument = Me.ReferencedFile(xmlDoc, iXML.WhichReferencedFile.LineItem_AdditionalReferencedDocument, ItemNo)
                    ' Drops errors from the lookups so they cannot be mistaken for failures in the
                    ' later Err.Number check on the allowance array.
                    Err.Clear()
                End If
                ' The net amount is normalized here, before the agreement element is created. It
                ' is normalized again when the net price element is built.
                AddDoubleAfterdigits(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f)
                NormalizeAmount(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f, 4)
                ' The xInvoice standard uses the element name SpecifiedLineTradeAgreement; every
                ' other standard value uses SpecifiedSupplyChainTradeAgreement. Both are in the
                ' RAM namespace.
                If ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice Then
                    xmlSpecifiedLineTradeAgreement = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLineTradeAgreement", PrefixRAMURI)
                Else
                    xmlSpecifiedLineTradeAgreement = xmlDoc.CreateElement(PrefixRAM, "SpecifiedSupplyChainTradeAgreement", PrefixRAMURI)
                End If

                ' The order of the appends sets the child order in the output: buyer order,
                ' quotation, contract, additional document, gross price, net price, and last the
                ' ultimate customer order reference.
                If Not xmlBuyerOrderReferencedDocument Is Nothing Then
                    xmlSpecifiedLineTradeAgreement.AppendChild(xmlBuyerOrderReferencedDocument)
                End If
                If Not xmlQuotationReferencedDocument Is Nothing Then
                    xmlSpecifiedLineTradeAgreement.AppendChild(xmlQuotationReferencedDocument)
                End If
                If Not xmlContractReferencedDocument Is Nothing Then
                    xmlSpecifiedLineTradeAgreement.AppendChild(xmlContractReferencedDocument)
                End If

                If Not xmlAdditionalReferencedDocument Is Nothing Then
                    xmlSpecifiedLineTradeAgreement.AppendChild(xmlAdditionalReferencedDocument)
                End If

                ' Replaces Nothing with "" because the String.Trim method used further down would
                ' throw on Nothing, unlike the VB Trim function.
                If TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f Is Nothing Then
                    TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f = ""
                End If
                If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f) = "" Then
                    AddDoubleAfterdigits(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f)
                    NormalizeAmount(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f, 4)
                    xmlGrossPriceProductTradePrice = xmlDoc.CreateElement(PrefixRAM, "GrossPriceProductTradePrice", PrefixRAMURI)
                    xmlGrossPriceChargeAmount = xmlDoc.CreateElement(PrefixRAM, "ChargeAmount", PrefixRAMURI)

                    ' The currencyID attribute on the gross amount is written only for the ZUGFeRD
                    ' standard. Unlike the other currencies here, it is also upper-cased.
                    If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                        If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.CurrencyID) = "" Then
                            xmlGrossPriceChargeAmount.SetAttribute("currencyID", UCase(Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.CurrencyID)))
                        End If
                    End If
                    ' Decimal commas are converted for XML output, e.g. "12,50" becomes "12.50".
                    xmlGrossPriceChargeAmount.InnerText = TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f.Trim.Replace(",", ".")
                    ' The ChargeAmount child is added only when it received text; the gross price
                    ' element itself is still kept for its allowance entries.
                    If Not xmlGrossPriceChargeAmount.InnerXml = "" Then
                        xmlGrossPriceProductTradePrice.AppendChild(xmlGrossPriceChargeAmount)
                    End If
                    ' Marks the gross price as built whether or not ChargeAmount was appended; the
                    ' empty-content check further down decides whether it is attached.
                    foundPrice = True

                    Dim foundAppliedTradeAllowanceCharge As Boolean = False
                    ' Resets Err so the Err.Number check after the array test only sees errors
                    ' from reading the allowance array.
                    Err.Clear()

                    '' AppliedTradeAllowanceCharge
                    If Not TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge Is Nothing Then
                        ' Requires at least one entry. The Err.Number test that follows guards
                        ' against Resume Next entering this block after a failed read.
                        If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length > 0 And Not TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge Is Nothing Then
                            If Err.Number = 0 Then
                                foundAppliedTradeAllowanceCharge = True
                                ' Each allowance/charge entry becomes its own
                                ' AppliedTradeAllowanceCharge element, built from scratch on every
                                ' pass.
                                For x As Integer = LBound(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge) To UBound(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge)
                                    Dim foundActualAmount As Boolean = False
                                    Dim xmlAppliedTradeAllowanceCharge As XmlElement = Nothing
                                    Dim xmlAppliedTradeAllowanceCharge_ChargeIndicator As XmlElement = Nothing

                                    Dim xmlitemChargeBasisQuantity As XmlElement = Nothing

                                    Dim xmlCalculationPercent As XmlElement
                                    Dim xmlItemBasisAmount As XmlElement = Nothing
                                    Dim xmlitemChargeIndicator As XmlElement = Nothing
                                    Dim xmlitemActualAmount As XmlElement = Nothing


                                    xmlAppliedTradeAllowanceCharge = xmlDoc.CreateElement(PrefixRAM, "AppliedTradeAllowanceCharge", PrefixRAMURI)

                                    xmlAppliedTradeAllowanceCharge_ChargeIndicator = xmlDoc.CreateElement(PrefixRAM, "ChargeIndicator", PrefixRAMURI)
                                    xmlitemChargeIndicator = xmlDoc.CreateElement(PrefixUDT, "Indicator", PrefixUDTURI)
                                    ' The Boolean is written as the XML literals "false" or "true"
                                    ' inside a udt:Indicator, which is wrapped in ChargeIndicator.
                                    If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ChargeIndicator = False Then
                                        xmlitemChargeIndicator.InnerText = "false"
                                    Else
                                        xmlitemChargeIndicator.InnerText = "true"
                                    End If
                                    If Not xmlitemChargeIndicator.InnerXml = "" Then
                                        xmlAppliedTradeAllowanceCharge_ChargeIndicator.AppendChild(xmlitemChargeIndicator)
                                        xmlAppliedTradeAllowanceCharge.AppendChild(xmlAppliedTradeAllowanceCharge_ChargeIndicator)
                                    End If

                                    ' BasisQuantity is emitted only when a quantity is given. A
                                    ' blank unit code is first filled in from the net price's
                                    ' basis quantity unit, and that value is written back to the
                                    ' entry.
                                    If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisQuantity.BasisQuantity) = "" Then
                                        xmlitemChargeBasisQuantity = xmlDoc.CreateElement(PrefixRAM, "BasisQuantity", PrefixRAMURI)
                                        If Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisQuantity.UnitCode) = "" Then
                                            TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisQuantity.UnitCode = TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode
                                        End If
                                        If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisQuantity.UnitCode) = "" Then
                                            xmlitemChargeBasisQuantity.SetAttribute("unitCode", Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisQuantity.UnitCode))
                                        End If
                                        xmlitemChargeBasisQuantity.InnerText = Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisQuantity.BasisQuantity.Replace(",", "."))
                                        If Not xmlitemChargeBasisQuantity.InnerXml = "" Then
                                            xmlAppliedTradeAllowanceCharge.AppendChild(xmlitemChargeBasisQuantity)
                                        End If
                                    End If

                                    ' Each optional text field that is still Nothing is set to ""
                                    ' so that the String methods (Replace, Trim) used below can be
                                    ' called on it.
                                    If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f Is Nothing Then
                                        TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f = ""
                                    End If
                                    If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).CalculationPercent Is Nothing Then
                                        TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).CalculationPercent = ""
                                    End If
                                    If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.CurrencyID Is Nothing Then
                                        TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.CurrencyID = ""
                                    End If
                                    If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).Reason Is Nothing Then
                                        TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).Reason = ""
                                    End If
                                    If TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ReasonCode Is Nothing Then
                                        TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ReasonCode = ""
                                    End If
                                    ' Percent, basis amount, actual amount and reason are written
                                    ' only when ActualAmount is non-blank. Otherwise
                                    ' foundActualAmount stays False and the whole entry is
                                    ' dropped. For example, an entry with only Reason set produces
                                    ' no output.
                                    If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f) = "" Then
                                        NormalizeAmount(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f, 4)
                                        ' CalculationPercent is placed before BasisAmount and
                                        ' ActualAmount in the entry, with a decimal comma turned
                                        ' into a dot.
                                        If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).CalculationPercent) = "" Then
                                            xmlCalculationPercent = xmlDoc.CreateElement(PrefixRAM, "CalculationPercent", PrefixRAMURI)
                                            xmlCalculationPercent.InnerText = Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).CalculationPercent.Replace(",", "."))
                                            xmlAppliedTradeAllowanceCharge.AppendChild(xmlCalculationPercent)
                                            foundActualAmount = True
                                        End If
                                        ' BasisAmount is always created in this branch but is
                                        ' appended only if it ends up with text.
                                        xmlItemBasisAmount = xmlDoc.CreateElement(PrefixRAM, "BasisAmount", PrefixRAMURI)
                                        If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                            ' For ZUGFeRD, a blank BasisAmount currency falls back
                                            ' to the net price's currency. The fallback is written
                                            ' back into the entry.
                                            If Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.CurrencyID) = "" Then
                                                TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.CurrencyID = TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID
                                            End If
                                            If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.CurrencyID) = "" Then
                                                xmlItemBasisAmount.SetAttribute("currencyID", Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.CurrencyID))
                                            End If
                                        End If
                                        AddDoubleAfterdigits(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.f)
                                        NormalizeAmount(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.f, 4)
                                        xmlItemBasisAmount.InnerText = Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).BasisAmount.f.Replace(",", "."))
                                        If Not xmlItemBasisAmount.InnerXml = "" Then
                                            xmlAppliedTradeAllowanceCharge.AppendChild(xmlItemBasisAmount)
                                        End If
                                        ' An entry with an actual amount is always kept, even if
                                        ' the percent was blank.
                                        foundActualAmount = True
                                        xmlitemActualAmount = xmlDoc.CreateElement(PrefixRAM, "ActualAmount", PrefixRAMURI)

                                        If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                                            ' Same fallback as for BasisAmount: a blank
                                            ' ActualAmount currency takes the net price currency.
                                            ' The net price can later read this value back through
                                            ' entry 0.
                                            If Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.CurrencyID) = "" Then
                                                TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.CurrencyID = TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID
                                            End If
                                            If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.CurrencyID) = "" Then
                                                xmlitemActualAmount.SetAttribute("currencyID", Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.CurrencyID))
                                            End If
                                        End If

                                        AddDoubleAfterdigits(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f)
                                        NormalizeAmount(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f, 4)
                                        xmlitemActualAmount.InnerText = Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ActualAmount.f.Replace(",", "."))
                                        If Not xmlitemActualAmount.InnerXml = "" Then
                                            xmlAppliedTradeAllowanceCharge.AppendChild(xmlitemActualAmount)
                                        End If

                                        ' Reason and ReasonCode come after ActualAmount, and only
                                        ' for entries that passed the ActualAmount check.
                                        If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).Reason) = "" Then
                                            xmlAppliedTradeAllowanceCharge_Reason = xmlDoc.CreateElement(PrefixRAM, "Reason", PrefixRAMURI)
                                            xmlAppliedTradeAllowanceCharge_Reason.InnerText = Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).Reason)
                                            xmlAppliedTradeAllowanceCharge.AppendChild(xmlAppliedTradeAllowanceCharge_Reason)
                                        End If
                                        If Not Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ReasonCode) = "" Then
                                            xmlAppliedTradeAllowanceCharge_ReasonCode = xmlDoc.CreateElement(PrefixRAM, "ReasonCode", PrefixRAMURI)
                                            xmlAppliedTradeAllowanceCharge_ReasonCode.InnerText = Trim(TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(x).ReasonCode)
                                            xmlAppliedTradeAllowanceCharge.AppendChild(xmlAppliedTradeAllowanceCharge_ReasonCode)
                                        End If

                                    End If
                                    ' The ChargeIndicator child is always added, so InnerXml is
                                    ' never empty here. In practice foundActualAmount decides
                                    ' whether the entry is attached to the gross price.
                                    If Not xmlAppliedTradeAllowanceCharge.InnerXml = "" And foundActualAmount Then
                                        xmlGrossPriceProductTradePrice.AppendChild(xmlAppliedTradeAllowanceCharge)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' The gross price is attached after the referenced documents and before the
                    ' net price, and only if it has at least one child.
                    If foundPrice Then
                        If Not xmlGrossPriceProductTradePrice.InnerXml = "" Then
                            xmlSpecifiedLineTradeAgreement.AppendChild(xmlGrossPriceProductTradePrice)
                        End If
                    End If

                End If
                ' The net price is built on its own whenever its amount is non-blank, whether or
                ' not a gross price exists.
                If Not Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f) = "" Then
                    AddDoubleAfterdigits(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f)
                    NormalizeAmount(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f, 4)
                    xmlNetPriceProductTradePrice = xmlDoc.CreateElement(PrefixRAM, "NetPriceProductTradePrice", PrefixRAMURI)
                    xmlNetPriceChargeAmount = xmlDoc.CreateElement(PrefixRAM, "ChargeAmount", PrefixRAMURI)
                    ' ZUGFeRD currency fallback chain: the net price's own currency, then the
                    ' first allowance entry's ActualAmount currency, then the invoice currency in
                    ' ZUGFeRDData.TradeSettlement. If there are no allowance entries, indexing
                    ' entry 0 raises an error that Resume Next skips, so the invoice currency is
                    ' used.
                    If ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                        If Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID) = "" Then
                            TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID = TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).ActualAmount.CurrencyID
                        End If
                        If Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID) = "" Then
                            TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID = ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode
                        End If
                        If Not Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID) = "" Then
                            xmlNetPriceChargeAmount.SetAttribute("currencyID", Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.CurrencyID))
                        End If
                    End If

                    ' The amount is normalized again just before it is written, and the
                    ' comma-to-dot conversion happens only in the output text.
                    AddDoubleAfterdigits(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f)
                    NormalizeAmount(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f, 4)
                    xmlNetPriceChargeAmount.InnerText = Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f.Replace(",", "."))
                    If Not xmlNetPriceChargeAmount.InnerXml = "" Then
                        xmlNetPriceProductTradePrice.AppendChild(xmlNetPriceChargeAmount)
                    End If
                    ' A blank unit code is taken from the first allowance entry's basis quantity.
                    ' If that entry does not exist, the lookup error is skipped and the unitCode
                    ' attribute is left out.
                    If Not Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity) = "" Then
                        xmlBasisQuantity = xmlDoc.CreateElement(PrefixRAM, "BasisQuantity", PrefixRAMURI)
                        If Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode) = "" Then
                            TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode = TradeItem.TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode
                        End If
                        If Not Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode) = "" Then
                            xmlBasisQuantity.SetAttribute("unitCode", Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode))
                        End If
                        xmlBasisQuantity.InnerText = Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity.Replace(",", "."))
                        ' Unlike the amounts, BasisQuantity is appended without checking whether
                        ' it has content.
                        xmlNetPriceProductTradePrice.AppendChild(xmlBasisQuantity)
                    End If

                    ' Replaces Nothing with "" so the String.Trim call on the next condition does
                    ' not throw.
                    If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f Is Nothing Then
                        TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f = ""
                    End If
                    If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f.Trim = "" Then
                        Dim xmlCalculatedAmount As XmlElement = Nothing
                        Dim xmlTypeCode As XmlElement = Nothing
                        Dim xmlExemptionReason As XmlElement = Nothing
                        Dim xmlCategoryCode As XmlElement = Nothing
                        Dim xmlExemptionReasonCode As XmlElement = Nothing
                        Dim xmlRateApplicablePercent As XmlElement = Nothing
                        Dim xmlIncludedTradeTaxNet As XmlElement = Nothing
                        If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f Is Nothing Then
                            If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f.Trim = "" Then
                                xmlIncludedTradeTaxNet = xmlDoc.CreateElement(PrefixRAM, "IncludedTradeTax", PrefixRAMURI)
                                AddDoubleAfterdigits(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f)
                                ' This is the only normalization call here with an extra True
                                ' argument. The result is written back with dots before the
                                ' element text is set.
                                NormalizeAmount(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f, 4, True)
                                TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f.Replace(",", ".")
                                xmlCalculatedAmount = xmlDoc.CreateElement(PrefixRAM, "CalculatedAmount", PrefixRAMURI)

                                ' The tax amount's currencyID is written whenever one is given,
                                ' regardless of ZUGfeRDStandard, unlike the price amounts above.
                                If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.CurrencyID Is Nothing Then
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.CurrencyID = ""
                                End If
                                If Not Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.CurrencyID) = "" Then
                                    xmlCalculatedAmount.SetAttribute("currencyID", Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.CurrencyID))
                                End If
                                xmlCalculatedAmount.InnerText = Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CalculatedAmount.f.Replace(",", "."))
                                xmlIncludedTradeTaxNet.AppendChild(xmlCalculatedAmount)

                                ' Each optional tax field follows the same steps: Nothing becomes
                                ' "", and a non-blank trimmed value becomes a child. The child
                                ' order is CalculatedAmount, TypeCode, ExemptionReason,
                                ' CategoryCode, ExemptionReasonCode, RateApplicablePercent.
                                If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.TypeCode Is Nothing Then
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.TypeCode = ""
                                End If
                                If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.TypeCode.Trim = "" Then
                                    xmlTypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                                    ' The type code and category code are upper-cased. The
                                    ' exemption reason texts are only trimmed.
                                    xmlTypeCode.InnerText = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.TypeCode.Trim.ToUpper
                                    xmlIncludedTradeTaxNet.AppendChild(xmlTypeCode)
                                End If

                                If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReason Is Nothing Then
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReason = ""
                                End If
                                If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReason.Trim = "" Then
                                    xmlExemptionReason = xmlDoc.CreateElement(PrefixRAM, "ExemptionReason", PrefixRAMURI)
                                    xmlExemptionReason.InnerText = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReason.Trim
                                    xmlIncludedTradeTaxNet.AppendChild(xmlExemptionReason)
                                End If

                                If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CategoryCode Is Nothing Then
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CategoryCode = ""
                                End If
                                If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CategoryCode.Trim = "" Then
                                    xmlCategoryCode = xmlDoc.CreateElement(PrefixRAM, "CategoryCode", PrefixRAMURI)
                                    xmlCategoryCode.InnerText = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.CategoryCode.Trim.ToUpper
                                    xmlIncludedTradeTaxNet.AppendChild(xmlCategoryCode)
                                End If

                                If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReasonCode Is Nothing Then
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReasonCode = ""
                                End If
                                If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReasonCode.Trim = "" Then
                                    xmlExemptionReasonCode = xmlDoc.CreateElement(PrefixRAM, "ExemptionReasonCode", PrefixRAMURI)
                                    xmlExemptionReasonCode.InnerText = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.ExemptionReasonCode.Trim
                                    xmlIncludedTradeTaxNet.AppendChild(xmlExemptionReasonCode)
                                End If

                                If TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent Is Nothing Then
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent = ""
                                End If
                                If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent.Trim = "" Then
                                    AddDoubleAfterdigits(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent)
                                    ' The rate is normalized with argument 2, not the 4 used for
                                    ' amounts, then stored with a dot decimal separator.
                                    NormalizeAmount(TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent, 2)
                                    TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent.Replace(",", ".")
                                    xmlRateApplicablePercent = xmlDoc.CreateElement(PrefixRAM, "RateApplicablePercent", PrefixRAMURI)
                                    xmlRateApplicablePercent.InnerText = TradeItem.TradeAgreement.NetPriceProductTradePrice.IncludedTradeTax.RateApplicablePercent.Trim
                                    xmlIncludedTradeTaxNet.AppendChild(xmlRateApplicablePercent)

                                End If
                                ' IncludedTradeTax follows ChargeAmount and BasisQuantity inside
                                ' the net price. It is attached whenever a calculated tax amount
                                ' exists, even if no other tax field was given.
                                xmlNetPriceProductTradePrice.AppendChild(xmlIncludedTradeTaxNet)
                            End If
                        End If
                    End If
                    ' The net price is attached only when it has at least one child. It then sits
                    ' after the gross price and before the ultimate customer order reference.
                    If Not xmlNetPriceProductTradePrice.InnerXml = "" Then
                        xmlSpecifiedLineTradeAgreement.AppendChild(xmlNetPriceProductTradePrice)
                    End If
                End If
                ' The ultimate customer order reference is appended last, after both price
                ' elements, even though it was looked up together with the other documents.
                If Not xmlUltimateCustomerOrderReferencedDocument Is Nothing Then
                    xmlSpecifiedLineTradeAgreement.AppendChild(xmlUltimateCustomerOrderReferencedDocument)
                End If
            End If

            ' Clears any error left by skipped statements so the caller does not see a stale Err
            ' state from this getter.
            Err.Clear()
            ' Returns Nothing when neither a net nor a gross charge amount was present. Otherwise
            ' it returns the filled agreement element, which is not yet attached to xmlDoc.
            Return xmlSpecifiedLineTradeAgreement
        End Get
    End Property
#End Region
End Class
End Namespace
