' Builds the XML element for one invoice line item in the RAM namespace by assembling it from
' child sections that helper properties produce. IncludedSupplyChainTradeLineItems is the entry
' point. It gives the item a line ID if it has none, normalizes its price and line-total strings,
' and then appends the associated-document, product, agreement, delivery and settlement sections,
' skipping any that come back empty. SpecifiedTradeProduct builds the product section and calls
' ApplicableProductCharacteristics and DesignatedProductClassification once per array index. Every
' member runs under On Error Resume Next, so a failing step leaves its element Nothing and that
' element is skipped. LineIDCounter and LineIDs are instance state shared across calls, so line
' IDs carry over from one item to the next.
Option Explicit On
Option Strict Off
Imports System.Xml
Imports System.Web
Imports System.Security.Cryptography
Imports System.Runtime.Serialization

Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements IDisposable
    Implements ISerializable

    ''' <summary>
    ''' Changes the amount string in place (ByRef). Each comma becomes a dot, and ".00" is appended
    ''' when the value still has no dot. For example, "12" becomes "12.00", "19,9" becomes "19.9",
    ''' and "7.5" is left as it is. A blank or whitespace-only value is left unchanged.
    ''' </summary>
    Private Sub AddDoubleAfterdigits(ByRef amount As String)
        On Error Resume Next
        Err.Clear()
        ' Turns Nothing into "" so the Trim call below cannot fail, and the caller also gets ""
        ' back because the parameter is ByRef.
        If amount Is Nothing Then amount = ""
        If amount.Trim() <> "" Then
            amount = amount.Replace(",", ".")
            If Not amount.Contains(".") Then
                amount = amount & ".00"
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns one IncludedSupplyChainTradeLineItem element for TradeItem, or Nothing when the
    ''' document has no trade items. ItemNo is not used here and is only passed on to the agreement
    ''' and delivery builders. Its default of -1 is passed through unchanged when the caller gives
    ''' no index.
    ''' </summary>
    Private ReadOnly Property IncludedSupplyChainTradeLineItems(ByVal xmlDoc As XmlDocument, ByVal TradeItem As AlviNia.iXML.TradeItem, Optional ByVal ItemNo As Long = -1) As XmlElement
        Get
            On Error Resume Next
            Dim includedSupplyChainTradeLineItemsNode, tAssociatedDocumentLineDocument, tSpecifiedSupplyChainTradeAgreement As XmlElement
            Dim tSpecifiedSupplyChainTradeDelivery, tSpecifiedTradeProduct, tSpecifiedSupplyChainTradeSettlement As XmlElement
            Err.Clear()
            includedSupplyChainTradeLineItemsNode = Nothing
            tAssociatedDocumentLineDocument = Nothing
            tSpecifiedSupplyChainTradeAgreement = Nothing
            tSpecifiedSupplyChainTradeDelivery = Nothing
            tSpecifiedTradeProduct = Nothing
            tSpecifiedSupplyChainTradeSettlement = Nothing
            Err.Clear()
            ' The check is on the whole document's TradeItems array, not on this item. If reading
            ' Length raises an error, Resume Next carries on into the block, which is why
            ' Err.Number is tested on the next line before any element is created.
            If ZUGFeRDData.TradeItems.Length > 0 Then
                If Err.Number = 0 Then
                    includedSupplyChainTradeLineItemsNode = xmlDoc.CreateElement(PrefixRAM, "IncludedSupplyChainTradeLineItem", PrefixRAMURI)

                    If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "Profile: " & iXML.ZUGFeRDProfile.Basic
                    If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "PositionNumber_LineID: " & Trim(TradeItem.PositionNumber_LineID)
                    Err.Clear()

                    ' A blank line ID is replaced with the next counter value that is not already
                    ' in LineIDs. The search tries at most 100000 values. Because LineIDCounter is
                    ' never reset here, numbering goes on across items. For example, with the
                    ' counter at 0 and "1" and "2" already registered, the loop tries 1 and 2,
                    ' then assigns 3.
                    If TradeItem.PositionNumber_LineID Is Nothing Then TradeItem.PositionNumber_LineID = ""
                    If TradeItem.PositionNumber_LineID.Trim() = "" Then
                        For i As Integer = 1 To 100000
                            LineIDCounter += 1
                            If Not LineIDs.Contains(LineIDCounter) Then
                                ' The numeric counter is assigned to a string property, which
                                ' works through implicit conversion under Option Strict Off.
                                TradeItem.PositionNumber_LineID = LineIDCounter
                                Exit For
                            End If
                        Next
                    End If
                    ' Each non-blank ID, whether given or generated, is registered once so that
                    ' later generated IDs skip it. The Contains check keeps the same key from
                    ' being added twice.
                    If TradeItem.PositionNumber_LineID.Trim() <> "" Then
                        If Not LineIDs.Contains(TradeItem.PositionNumber_LineID) Then
                            LineIDs.Add(TradeItem.PositionNumber_LineID, TradeItem.PositionNumber_LineID)
                        End If
                    End If

                    Err.Clear()

                    '<!-- ################## -->
                    '<!-- AssociatedDocument -->
                    '<!-- ================== -->
                    If Not (ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.Basic) Or Not (Trim(TradeItem.PositionNumber_LineID) = "") Then
                        ' The associated-document section is skipped only when the profile is
                        ' Basic and the line ID is still blank. Since a blank ID was just replaced
                        ' above, under Basic it is normally emitted whenever ID generation
                        ' succeeded.
                        tAssociatedDocumentLineDocument = AssociatedDocumentLineDocument(xmlDoc, TradeItem)
                        If tAssociatedDocumentLineDocument Is Nothing Then
                            If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "tAssociatedDocumentLineDocument is nothing"
                        Else
                            Err.Clear()
                            ' Only a section with real content is appended. Err is cleared first,
                            ' so Err.Number reflects only the InnerXml read.
                            If Trim(tAssociatedDocumentLineDocument.InnerXml) <> "" Then
                                If Err.Number = 0 Then
                                    includedSupplyChainTradeLineItemsNode.AppendChild(tAssociatedDocumentLineDocument)
                                End If
                            End If
                        End If
                    End If


                    '<ChargeAmount>
                    '<!-- ##### -->
                    '<!-- price -->
                    '<!-- ///// -->
                    If Not TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f Is Nothing Then
                        ' The gross price is normalized only when it has text.
                        ' AddDoubleAfterdigits runs first so NormalizeAmount receives a
                        ' dot-separated value, for example "4,5" arrives as "4.5". NormalizeAmount
                        ' is passed 4 here, where the line total further down passes 2.
                        If TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f.Trim <> "" Then
                            AddDoubleAfterdigits(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f)
                            NormalizeAmount(TradeItem.TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f, 4, False)
                        End If
                    End If
                    If Not TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f Is Nothing Then
                        ' Same normalization for the net price. The agreement condition below
                        ' tests the result, so this must run before that condition is evaluated.
                        If TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f.Trim <> "" Then
                            AddDoubleAfterdigits(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f)
                            NormalizeAmount(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f, 4, False)
                        End If
                    End If
                    If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "ChargeAmount.Amount: " & Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f)
                    Err.Clear()

                    '<!-- ############ -->
                    '<!-- TradeProduct -->
                    '<!-- ############ -->
                    tSpecifiedTradeProduct = SpecifiedTradeProduct(xmlDoc, TradeItem)
                    ' The product section is attempted whatever the profile. A Nothing result only
                    ' adds a debug note and the other sections still follow.
                    If tSpecifiedTradeProduct Is Nothing Then
                        If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "tSpecifiedTradeProduct is nothing"
                    Else
                        Err.Clear()
                        If Trim(tSpecifiedTradeProduct.InnerXml) <> "" Then
                            If Err.Number = 0 Then
                                includedSupplyChainTradeLineItemsNode.AppendChild(tSpecifiedTradeProduct)
                            End If
                        End If
                    End If

                    Err.Clear()

                    '<!-- ################# -->
                    '<!-- TradeAgreement -->
                    '<!-- ================= -->
                    If Not (ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.Basic) Or Not (Trim(TradeItem.TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f) = "") Then
                        Err.Clear()
                        ' The agreement section is skipped only under the Basic profile when the
                        ' normalized net price is blank. ItemNo is passed on to the builder.
                        tSpecifiedSupplyChainTradeAgreement = SpecifiedSupplyChainTradeAgreement(xmlDoc, TradeItem, ItemNo)
                        If tSpecifiedSupplyChainTradeAgreement Is Nothing Then
                            If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "tSpecifiedSupplyChainTradeAgreement is nothing"
                        Else
                            Err.Clear()
                            If Trim(tSpecifiedSupplyChainTradeAgreement.InnerXml) <> "" Then
                                If Err.Number = 0 Then
                                    includedSupplyChainTradeLineItemsNode.AppendChild(tSpecifiedSupplyChainTradeAgreement)
                                End If
                            End If
                        End If
                    End If

                    '<!-- ################## -->
                    '<!-- TradeDelivery    -->
                    '<!-- ================== -->
                    Err.Clear()
                    ' The delivery section has no profile condition, so it is built for every line
                    ' item and appended if it has content.
                    tSpecifiedSupplyChainTradeDelivery = SpecifiedSupplyChainTradeDelivery(xmlDoc, TradeItem, ItemNo)
                    If tSpecifiedSupplyChainTradeDelivery Is Nothing Then
                        If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "tSpecifiedSupplyChainTradeDelivery is nothing"
                    Else
                        Err.Clear()
                        If Trim(tSpecifiedSupplyChainTradeDelivery.InnerXml) <> "" Then
                            If Err.Number = 0 Then
                                includedSupplyChainTradeLineItemsNode.AppendChild(tSpecifiedSupplyChainTradeDelivery)
                            End If
                        End If
                    End If
                    '<ram:LineTotalAmount>350.53</ram:LineTotalAmount>
                    NormalizeAmount(TradeItem.TradeSettlement.Monetary_Summation.LineTotalAmount.f, 2, False)
                    ' The line total was normalized just above without a comma-to-dot step, so
                    ' whatever separator it arrives with goes to NormalizeAmount as is.
                    If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "LineTotalAmount.Amount: " & Trim(TradeItem.TradeSettlement.Monetary_Summation.LineTotalAmount.f)

                    '<!-- ################### -->
                    '<!-- SpecifiedSupplyChainTradeSettlement -->
                    '<!-- =================== -->
                    If Not (ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.Basic) Or Not (Trim(TradeItem.TradeSettlement.Monetary_Summation.LineTotalAmount.f) = "") Then
                        Err.Clear()
                        ' The settlement section is skipped only under the Basic profile when the
                        ' normalized line total is blank. Otherwise it is appended when non-empty.
                        tSpecifiedSupplyChainTradeSettlement = SpecifiedSupplyChainTradeSettlement(xmlDoc, TradeItem)
                        If tSpecifiedSupplyChainTradeSettlement Is Nothing Then
                            If Me.DoSaveDebug Then SaveDebugStr = SaveDebugStr & vbCrLf & "tSpecifiedSupplyChainTradeSettlement is nothing"
                        Else
                            Err.Clear()
                            If Trim(tSpecifiedSupplyChainTradeSettlement.InnerXml) <> "" Then
                                If Err.Number = 0 Then
                                    Err.Clear()
                                    ' Child sections are appended in the order agreement-free line
                                    ' document, product, agreement, delivery, settlement. Moving
                                    ' any block changes where that section appears in the output.
                                    includedSupplyChainTradeLineItemsNode.AppendChild(tSpecifiedSupplyChainTradeSettlement)
                                End If
                            End If
                        End If
                    End If

                    Err.Clear()
                End If
            End If
            Err.Clear()
            ' The result is Nothing when the document has no trade items or when the element could
            ' not be created. Callers must handle that case.
            IncludedSupplyChainTradeLineItems = includedSupplyChainTradeLineItemsNode
        End Get
    End Property

    ''' <summary>
    ''' Builds one ApplicableProductCharacteristic element for the entry at
    ''' ProductCharacteristIndex. It returns Nothing when the array is missing or empty, or when the
    ''' entry's description, value and type code are all blank.
    ''' </summary>
    Private ReadOnly Property ApplicableProductCharacteristics(ByVal xmlDoc As XmlDocument, ByVal TradeItem As AlviNia.iXML.TradeItem, ByVal ProductCharacteristIndex As Integer) As XmlElement
        Get
            On Error Resume Next
            Dim ApplicableProductCharacteristic As XmlElement = Nothing
            Dim Description As XmlElement = Nothing
            Dim Value As XmlElement = Nothing
            Dim TypeCode As XmlElement = Nothing
            Dim ValueMeasure As XmlElement = Nothing
            Dim v As Integer = 0
            v = ProductCharacteristIndex
            If Not (TradeItem.TradeProduct.ApplicableProductCharacteristics Is Nothing) Then
                If TradeItem.TradeProduct.ApplicableProductCharacteristics.Length > 0 Then
                    ' Missing strings are written back into the array entry as "", so later Trim
                    ' comparisons treat them as blank, and the entry stays changed after the call.
                    If TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description Is Nothing Then TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description = ""
                    If TradeItem.TradeProduct.ApplicableProductCharacteristics(v).CharacteristicsValue Is Nothing Then TradeItem.TradeProduct.ApplicableProductCharacteristics(v).CharacteristicsValue = ""

                    ' Only these three fields decide whether the element is created. An entry that
                    ' has only a ValueMeasure therefore produces no element. Children are appended
                    ' in the order TypeCode, Description, ValueMeasure, Value.
                    If Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description) <> "" Or Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).CharacteristicsValue) <> "" Or Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).TypeCode) <> "" Then
                        ApplicableProductCharacteristic = xmlDoc.CreateElement(PrefixRAM, "ApplicableProductCharacteristic", PrefixRAMURI)
                        If Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).TypeCode) <> "" Then
                            TypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                            TypeCode.InnerText = Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).TypeCode)
                            ApplicableProductCharacteristic.AppendChild(TypeCode)
                        End If
                        If TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description Is Nothing Then TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description = ""
                        If Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description) <> "" Then
                            Description = xmlDoc.CreateElement(PrefixRAM, "Description", PrefixRAMURI)
                            Description.InnerText = Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).Description)
                            ApplicableProductCharacteristic.AppendChild(Description)
                        End If
                        If TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure Is Nothing Then TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure = ""
                        ' ValueMeasure gets a unitCode attribute taken from ValueMeasureUnitCode
                        ' whenever the measure text is non-blank. For example, a measure of "2" is
                        ' written as that text with the entry's unit code as its attribute.
                        If Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure) <> "" Then
                            ValueMeasure = xmlDoc.CreateElement(PrefixRAM, "ValueMeasure", PrefixRAMURI)
                            If TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure Is Nothing Then TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure = ""
                            ValueMeasure.InnerText = Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure)
                            If TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasure.Trim <> "" Then
                                ValueMeasure.SetAttribute("unitCode", Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).ValueMeasureUnitCode))
                            End If
                            ApplicableProductCharacteristic.AppendChild(ValueMeasure)
                        End If
                        ' CharacteristicsValue is written as a Value child, after the measure,
                        ' using the text that the earlier Nothing-to-"" step made safe to trim.
                        If Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).CharacteristicsValue) <> "" Then
                            Value = xmlDoc.CreateElement(PrefixRAM, "Value", PrefixRAMURI)
                            Value.InnerText = Trim(TradeItem.TradeProduct.ApplicableProductCharacteristics(v).CharacteristicsValue)
                            ApplicableProductCharacteristic.AppendChild(Value)
                        End If
                    End If
                End If
            End If
            ApplicableProductCharacteristics = ApplicableProductCharacteristic
        End Get
    End Property

    ''' <summary>
    ''' Builds one DesignatedProductClassification element for the entry at
    ''' ProductCharacteristIndex. It returns Nothing when the array is missing or empty, or when
    ''' both ClassCode and ClassName are blank.
    ''' </summary>
    Private ReadOnly Property DesignatedProductClassification(ByVal xmlDoc As XmlDocument, ByVal TradeItem As AlviNia.iXML.TradeItem, ByVal ProductCharacteristIndex As Integer) As XmlElement
        Get
            On Error Resume Next
            Dim DesignatedProductClassificationNode As XmlElement = Nothing
            Dim ClassCode As XmlElement = Nothing
            Dim ClassName As XmlElement = Nothing
            Dim v As Integer = 0
            v = ProductCharacteristIndex
            If Not (TradeItem.TradeProduct.DesignatedProductClassification Is Nothing) Then
                If TradeItem.TradeProduct.DesignatedProductClassification.Length > 0 Then
                    ' All four string fields are set from Nothing to "" in the array entry itself.
                    ' This lets the .Trim method calls below on listID and listVersionID run
                    ' without raising.
                    If TradeItem.TradeProduct.DesignatedProductClassification(v).ClassCode Is Nothing Then TradeItem.TradeProduct.DesignatedProductClassification(v).ClassCode = ""
                    If TradeItem.TradeProduct.DesignatedProductClassification(v).ClassName Is Nothing Then TradeItem.TradeProduct.DesignatedProductClassification(v).ClassName = ""
                    If TradeItem.TradeProduct.DesignatedProductClassification(v).listID Is Nothing Then TradeItem.TradeProduct.DesignatedProductClassification(v).listID = ""
                    If TradeItem.TradeProduct.DesignatedProductClassification(v).listVersionID Is Nothing Then TradeItem.TradeProduct.DesignatedProductClassification(v).listVersionID = ""
                    If Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).ClassCode) <> "" Or Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).ClassName) <> "" Then
                        DesignatedProductClassificationNode = xmlDoc.CreateElement(PrefixRAM, "DesignatedProductClassification", PrefixRAMURI)
                        If Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).ClassCode) <> "" Then
                            ClassCode = xmlDoc.CreateElement(PrefixRAM, "ClassCode", PrefixRAMURI)
                            ClassCode.InnerText = Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).ClassCode)
                            ' The list attributes are attached only to ClassCode, and only when
                            ' they are non-blank. For example, ClassCode "A1" with listID "L" and
                            ' a blank listVersionID gives a ClassCode element with text "A1" and
                            ' only a listID attribute. If ClassCode is blank, both attributes are
                            ' dropped even when they are set.
                            If TradeItem.TradeProduct.DesignatedProductClassification(v).listID.Trim <> "" Then
                                ClassCode.SetAttribute("listID", Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).listID))
                            End If
                            If TradeItem.TradeProduct.DesignatedProductClassification(v).listVersionID.Trim <> "" Then
                                ClassCode.SetAttribute("listVersionID", Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).listVersionID))
                            End If
                            DesignatedProductClassificationNode.AppendChild(ClassCode)
                        End If
                        ' ClassName is appended after ClassCode, so an entry with only a name
                        ' gives a classification that contains just ClassName.
                        If Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).ClassName) <> "" Then
                            ClassName = xmlDoc.CreateElement(PrefixRAM, "ClassName", PrefixRAMURI)
                            ClassName.InnerText = Trim(TradeItem.TradeProduct.DesignatedProductClassification(v).ClassName)
                            DesignatedProductClassificationNode.AppendChild(ClassName)
                        End If
                    End If
                End If
            End If
            DesignatedProductClassification = DesignatedProductClassificationNode
        End Get
    End Property

    ''' <summary>
    ''' Builds the SpecifiedTradeProduct element for a line item, or returns Nothing when Name,
    ''' Description and SellerAssignedID are all blank. Name is tested twice in the condition. A
    ''' GlobalID, BuyerAssignedID, characteristics or classifications on their own do not cause the
    ''' element to be created.
    ''' </summary>
    Public ReadOnly Property SpecifiedTradeProduct(ByVal xmlDoc As XmlDocument, ByVal TradeItem As AlviNia.iXML.TradeItem) As XmlElement
        Get
            On Error Resume Next
            Dim i As Integer = 0
            Dim SpecifiedTradeProductNode As XmlElement = Nothing
            Dim GlobalID, SellerAssignedID, BuyerAssignedID, tName, tDescription As XmlElement

            SpecifiedTradeProductNode = Nothing
            GlobalID = Nothing
            SellerAssignedID = Nothing
            BuyerAssignedID = Nothing
            tName = Nothing
            tDescription = Nothing
            If Trim(TradeItem.TradeProduct.Name.Value) <> "" Or Trim(TradeItem.TradeProduct.Description.Value) <> "" Or Trim(TradeItem.TradeProduct.SellerAssignedID) <> "" Or Trim(TradeItem.TradeProduct.Name.Value) <> "" Then
                SpecifiedTradeProductNode = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradeProduct", PrefixRAMURI)

                ' GlobalID is written only when it has text. Its schemeID attribute is added only
                ' when a scheme is given.
                If Trim(TradeItem.TradeProduct.GlobalID.GlobalID) <> "" Then
                    GlobalID = xmlDoc.CreateElement(PrefixRAM, "GlobalID", PrefixRAMURI)
                    If Trim(TradeItem.TradeProduct.GlobalID.GlobalID_schemeID) <> "" Then
                        GlobalID.SetAttribute("schemeID", Trim(TradeItem.TradeProduct.GlobalID.GlobalID_schemeID))
                    End If
                    GlobalID.InnerText = Trim(TradeItem.TradeProduct.GlobalID.GlobalID)
                    SpecifiedTradeProductNode.AppendChild(GlobalID)
                End If

                ' The remaining identity fields follow in a fixed order: SellerAssignedID,
                ' BuyerAssignedID, Name, Description. Each is appended only when it is non-blank
                ' after trimming.
                If Trim(TradeItem.TradeProduct.SellerAssignedID) <> "" Then
                    SellerAssignedID = xmlDoc.CreateElement(PrefixRAM, "SellerAssignedID", PrefixRAMURI)
                    SellerAssignedID.InnerText = Trim(TradeItem.TradeProduct.SellerAssignedID)
                    SpecifiedTradeProductNode.AppendChild(SellerAssignedID)
                End If
                If Trim(TradeItem.TradeProduct.BuyerAssignedID) <> "" Then
                    BuyerAssignedID = xmlDoc.CreateElement(PrefixRAM, "BuyerAssignedID", PrefixRAMURI)
                    BuyerAssignedID.InnerText = Trim(TradeItem.TradeProduct.BuyerAssignedID)
                    SpecifiedTradeProductNode.AppendChild(BuyerAssignedID)
                End If
                If Trim(TradeItem.TradeProduct.Name.Value) <> "" Then
                    tName = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                    tName.InnerText = Trim(TradeItem.TradeProduct.Name.Value)
                    SpecifiedTradeProductNode.AppendChild(tName)
                End If
                If Trim(TradeItem.TradeProduct.Description.Value) <> "" Then
                    tDescription = xmlDoc.CreateElement(PrefixRAM, "Description", PrefixRAMURI)
                    tDescription.InnerText = Trim(TradeItem.TradeProduct.Description.Value)
                    SpecifiedTradeProductNode.AppendChild(tDescription)
                End If
                If Not (TradeItem.TradeProduct.ApplicableProductCharacteristics Is Nothing) Then
                    If TradeItem.TradeProduct.ApplicableProductCharacteristics.Length > 0 Then
                        ' Calls the characteristic builder once per index and skips the entries it
                        ' returns as Nothing, so the output can hold fewer elements than the
                        ' array. For example, three entries with a fully blank middle one give two
                        ' elements.
                        For i = 0 To TradeItem.TradeProduct.ApplicableProductCharacteristics.Length - 1
                            Dim tApplicableProductCharacteristic As XmlElement = ApplicableProductCharacteristics(xmlDoc, TradeItem, i)
                            If Not (tApplicableProductCharacteristic Is Nothing) Then
                                SpecifiedTradeProductNode.AppendChild(tApplicableProductCharacteristic)
                            End If
                        Next
                    End If
                End If
                If Not (TradeItem.TradeProduct.DesignatedProductClassification Is Nothing) Then
                    If TradeItem.TradeProduct.DesignatedProductClassification.Length > 0 Then
                        ' Classifications are handled the same way as characteristics and are
                        ' appended after all of them. Blank entries return Nothing and are left
                        ' out.
                        For i = 0 To TradeItem.TradeProduct.DesignatedProductClassification.Length - 1
                            Dim tDesignatedProductClassification As XmlElement = DesignatedProductClassification(xmlDoc, TradeItem, i)
                            If Not (tDesignatedProductClassification Is Nothing) Then
                                SpecifiedTradeProductNode.AppendChild(tDesignatedProductClassification)
                            End If
                        Next
                    End If
                End If

                '<ram:OriginTradeCountry>
                '	<ram:ID>DE</ram:ID>
                '</ram:OriginTradeCountry>
                If Trim(TradeItem.TradeProduct.OriginTradeCountry) <> "" Then
                    ' The country code is wrapped in an ID child of OriginTradeCountry. It is
                    ' appended last, after the classifications.
                    Dim OriginTradeCountry, OriginTradeCountry_ID As XmlElement
                    OriginTradeCountry = xmlDoc.CreateElement(PrefixRAM, "OriginTradeCountry", PrefixRAMURI)
                    OriginTradeCountry_ID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                    OriginTradeCountry_ID.InnerText = Trim(TradeItem.TradeProduct.OriginTradeCountry)
                    OriginTradeCountry.AppendChild(OriginTradeCountry_ID)
                    SpecifiedTradeProductNode.AppendChild(OriginTradeCountry)
                End If
            End If
            ' Clears any error left by the steps above before the element, or Nothing, is returned
            ' to the caller.
            Err.Clear()
            SpecifiedTradeProduct = SpecifiedTradeProductNode
        End Get
    End Property

End Class
End Namespace
