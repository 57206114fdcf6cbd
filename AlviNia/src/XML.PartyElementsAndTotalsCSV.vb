' Members of class XML that its partial files call but no file declares: the line-item reader
' Trade_Item, the totals CSV export, the payee tax parser, two party properties and the XML
' writers of the invoicee, payee, ship-from and line-level ship-to parties and of the line-level
' settlement. They read and write the same ZUGFeRDData fields as their sibling members.
Imports System.Xml

Namespace AlviNia
Partial Public Class XML

    ''' <summary>
    ''' The line item at Index (0-based). An index outside the list gives an empty item.
    ''' </summary>
    Private Function Trade_Item(ByVal Index As Integer) As iXML.TradeItem
        If ZUGFeRDData.TradeItems IsNot Nothing Then
            If Index >= 0 And Index < ZUGFeRDData.TradeItems.Length Then Return ZUGFeRDData.TradeItems(Index)
        End If
        Return New iXML.TradeItem
    End Function

    ''' <summary>
    ''' The totals export of CreateCSV: a header line and one value line, with the column names
    ''' the CSV import reads (AddTotals). Returns "" when the invoice has no ID, currency or total.
    ''' </summary>
    Private Function ReadTotalsCSV(Optional ByVal Seperator_Char As String = ",") As String
        On Error Resume Next
        If Seperator_Char Is Nothing Then Seperator_Char = ","
        If Seperator_Char.Trim = "" Then Seperator_Char = ","

        Dim names As New List(Of String)
        Dim values As New List(Of String)
        names.AddRange({"invoiceid", "invoicedate", "currency", "PaymentReference", "BuyerReference"})
        values.AddRange({Document_ID, Document_Date, InvoiceCurrencyCode, PaymentReference, BuyerReference})
        Dim sums() As iXML.SummationType = {iXML.SummationType.LineTotalAmount, iXML.SummationType.ChargeTotalAmount,
            iXML.SummationType.AllowanceTotalAmount, iXML.SummationType.TaxBasisTotalAmount, iXML.SummationType.TaxTotalAmount,
            iXML.SummationType.RoundingAmount, iXML.SummationType.GrandTotalAmount, iXML.SummationType.TotalPrepaidAmount,
            iXML.SummationType.DuePayableAmount}
        For Each s As iXML.SummationType In sums
            names.Add(s.ToString())
            values.Add(GetMonetarySummation(s))
        Next
        ' Header taxes under the names the import reads: the first without a number, the next
        ' ones numbered from 1.
        For t As Integer = 0 To TradeTaxes - 1
            Dim no As String = If(t = 0, "", CStr(t))
            names.AddRange({"TAXTypeCode" & no, "TAXCategoryCode" & no, "TAXRateApplicablePercent" & no, "TAXBasisAmount" & no, "TAXCalculatedAmount" & no})
            values.AddRange({TradeTaxType(t), TradeTaxCategory(t), TradeTaxPercent(t), TradeTaxBasisAmount(t), TradeTaxAmount(t)})
        Next

        Dim core As Integer = values.Count
        ' Header values the totals import reads: type, language, notes (the first without a
        ' number, the next ones numbered from 1), payment terms, due date, billing period, delivery
        ' date and creditor reference.
        names.AddRange({"type", "LanguageID", "PaymentTerms", "DueDate", "DeliveryDate", "CreditorReferenceID"})
        values.AddRange({CStr(Document_TypeINT), Document_Language, PaymentTermsDescription(0), PaymentTermsDate(0), ActualDeliveryDate_102, CreditorReferenceID})
        Dim periodStart As String = "", periodEnd As String = ""
        GetBillingPeriod(periodStart, periodEnd)
        names.AddRange({"BillingPeriodStart", "BillingPeriodEnd"})
        values.AddRange({periodStart, periodEnd})
        For n As Integer = 0 To DocumentNotesCount - 1
            Dim content As String = "", contentCode As String = "", subjectCode As String = ""
            getDocumentNote(n, content, contentCode, subjectCode)
            names.AddRange({"InvoiceNote" & If(n = 0, "", CStr(n)), "InvoiceNoteCode" & If(n = 0, "", CStr(n))})
            values.AddRange({content, subjectCode})
        Next

        Dim any As Boolean = False
        For i As Integer = 0 To values.Count - 1
            If values(i) Is Nothing Then values(i) = ""
            values(i) = values(i).Trim
            If values(i) <> "" AndAlso i < core Then any = True
        Next
        Err.Clear()
        If Not any Then Return ""
        Return String.Join(Seperator_Char, names) & vbCrLf & String.Join(Seperator_Char, values)
    End Function

    ''' <summary>
    ''' Fills PayeeTradeParty.TAX from the registration nodes, as Parse_ShipFromTradePartyTAX
    ''' does for the ship-from party: the ID text as TAXNumber, its schemeID as TAXType.
    ''' </summary>
    Private Sub Parse_PayeeTAX(ByVal Nodes As XmlNodeList)
        On Error Resume Next
        Dim SchemeName As String = ""
        Dim TaxNumber As String = ""
        Dim i As Integer = 0
        If Nodes Is Nothing Then Exit Sub
        If Nodes.Count < 1 Then Exit Sub
        ReDim ZUGFeRDData.TradeSettlement.PayeeTradeParty.TAX(Nodes.Count - 1)
        For Each TaxNode As XmlNode In Nodes
            SchemeName = ""
            TaxNumber = GetXMLValue("ram:ID", TaxNode, "", "schemeID", SchemeName)
            If Trim(TaxNumber) = "" Then TaxNumber = GetXMLValue("ID", TaxNode, "", "schemeID", SchemeName)
            If Not TaxNumber = "" Then
                If Not SchemeName = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.TAX(i).TAXType = SchemeName
                ZUGFeRDData.TradeSettlement.PayeeTradeParty.TAX(i).TAXNumber = TaxNumber
                i = i + 1
            End If
        Next
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The electronic address (BT-34/BT-49) of the seller (Seller = True) or buyer. Reading gives
    ''' the URI when its scheme is SchemeID, else "". Writing stores the URI with that scheme.
    ''' </summary>
    Public Property URIUniversalCommunication(ByVal SchemeID As String, ByVal Seller As Boolean) As String
        Get
            Dim com As iXML.UniversalCommunication = If(Seller, ZUGFeRDData.Seller.URIUniversalCommunication, ZUGFeRDData.Buyer.URIUniversalCommunication)
            If Trim(com.schemeID) <> Trim(SchemeID) Or com.URIID Is Nothing Then Return ""
            Return com.URIID
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If SchemeID Is Nothing Then SchemeID = ""
            If Seller Then
                ZUGFeRDData.Seller.URIUniversalCommunication.URIID = value.Trim
                ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = SchemeID.Trim
            Else
                ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = value.Trim
                ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = SchemeID.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Leitweg-ID, held as the buyer's reference (the DOCX template reads [LeitwegID] from
    ''' Buyer.BuyerReference).
    ''' </summary>
    Public Property LeitwegID As String
        Get
            If ZUGFeRDData.Buyer.BuyerReference Is Nothing Then Return ""
            Return ZUGFeRDData.Buyer.BuyerReference
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.BuyerReference = value.Trim
        End Set
    End Property

    Private ReadOnly Property InvoiceeTradeParty(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            Return TradePartyElement(xmlDoc, "InvoiceeTradeParty", ZUGFeRDData.TradeSettlement.InvoiceeTradeParty)
        End Get
    End Property

    Private ReadOnly Property PayeeTradeParty(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            Return TradePartyElement(xmlDoc, "PayeeTradeParty", ZUGFeRDData.TradeSettlement.PayeeTradeParty)
        End Get
    End Property

    Private ReadOnly Property ShipFromTradeParty(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            Return TradePartyElement(xmlDoc, "ShipFromTradeParty", ZUGFeRDData.SupplyChain.ShipFromTradeParty)
        End Get
    End Property

    ''' <summary>
    ''' The ship-to party of line item ItemNo. HasContent tells whether the element holds
    ''' anything; an item number outside the list gives Nothing.
    ''' </summary>
    Private Function ShipToTradePartyItem(ByVal xmlDoc As XmlDocument, ByVal ItemNo As Long, ByRef HasContent As Boolean) As XmlElement
        HasContent = False
        If ZUGFeRDData.TradeItems Is Nothing Then Return Nothing
        If ItemNo < 0 Or ItemNo >= ZUGFeRDData.TradeItems.Length Then Return Nothing
        Dim ret As XmlElement = TradePartyElement(xmlDoc, "ShipToTradeParty", ZUGFeRDData.TradeItems(ItemNo).TradeDelivery.ShipToTradeParty)
        HasContent = ret.HasChildNodes
        Return ret
    End Function

    ''' <summary>
    ''' Builds a party element named ElementName from Party, in the order of ShipToTradeParty
    ''' (XML.BuildShipTo.vb): ID, GlobalID, Name, legal organisation, contact, postal address, electronic
    ''' address (xInvoice only), tax registrations. Only non-blank, trimmed fields are written.
    ''' </summary>
    Private Function TradePartyElement(ByVal xmlDoc As XmlDocument, ByVal ElementName As String, ByVal Party As iXML.TradeParty) As XmlElement
        Dim ret As XmlElement = xmlDoc.CreateElement(PrefixRAM, ElementName, PrefixRAMURI)
        AddRamText(xmlDoc, ret, "ID", Party.ID)
        If Trim(Party.GlobalID.Value) <> "" And Trim(Party.GlobalID.Type) <> "" Then
            AddRamText(xmlDoc, ret, "GlobalID", Party.GlobalID.Value).SetAttribute("schemeID", Trim(Party.GlobalID.Type))
        End If
        AddRamText(xmlDoc, ret, "Name", Party.Name)
        If Trim(Party.LegalID.Value) <> "" Then
            Dim legal As XmlElement = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLegalOrganization", PrefixRAMURI)
            Dim legalID As XmlElement = AddRamText(xmlDoc, legal, "ID", Party.LegalID.Value)
            If Trim(Party.LegalID.Schema) <> "" Then legalID.SetAttribute("schemeID", Trim(Party.LegalID.Schema))
            ret.AppendChild(legal)
        End If

        Dim contact As XmlElement = xmlDoc.CreateElement(PrefixRAM, "DefinedTradeContact", PrefixRAMURI)
        AddRamText(xmlDoc, contact, "PersonName", Party.PersonName)
        AddRamText(xmlDoc, contact, "DepartmentName", Party.Department)
        If Trim(Party.Telephone) <> "" Then AddRamText(xmlDoc, xmlDoc.CreateElement(PrefixRAM, "TelephoneUniversalCommunication", PrefixRAMURI), "CompleteNumber", Party.Telephone, contact)
        If Trim(Party.FAX) <> "" Then AddRamText(xmlDoc, xmlDoc.CreateElement(PrefixRAM, "FaxUniversalCommunication", PrefixRAMURI), "CompleteNumber", Party.FAX, contact)
        If Trim(Party.email) <> "" Then AddRamText(xmlDoc, xmlDoc.CreateElement(PrefixRAM, "EmailURIUniversalCommunication", PrefixRAMURI), "URIID", Party.email, contact)
        If contact.HasChildNodes Then ret.AppendChild(contact)

        Dim address As XmlElement = xmlDoc.CreateElement(PrefixRAM, "PostalTradeAddress", PrefixRAMURI)
        AddRamText(xmlDoc, address, "PostcodeCode", Party.PostCode)
        AddRamText(xmlDoc, address, "LineOne", Party.AddressLine1)
        AddRamText(xmlDoc, address, "LineTwo", Party.AddressLine2)
        AddRamText(xmlDoc, address, "LineThree", Party.AddressLine3)
        AddRamText(xmlDoc, address, "CityName", Party.City)
        AddRamText(xmlDoc, address, "CountryID", Party.Country)
        AddRamText(xmlDoc, address, "CountrySubDivisionName", Party.CountrySubDivisionName)
        If address.HasChildNodes Then ret.AppendChild(address)

        If ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice And Trim(Party.URIUniversalCommunication.URIID) <> "" Then
            Dim uri As XmlElement = xmlDoc.CreateElement(PrefixRAM, "URIUniversalCommunication", PrefixRAMURI)
            Dim uriID As XmlElement = AddRamText(xmlDoc, uri, "URIID", Party.URIUniversalCommunication.URIID)
            If Trim(Party.URIUniversalCommunication.schemeID) <> "" Then uriID.SetAttribute("schemeID", Trim(Party.URIUniversalCommunication.schemeID))
            ret.AppendChild(uri)
        End If

        If Party.TAX IsNot Nothing Then
            For Each TAX As iXML.TAX In Party.TAX
                If Trim(TAX.TAXType) <> "" And Trim(TAX.TAXNumber) <> "" Then
                    Dim reg As XmlElement = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTaxRegistration", PrefixRAMURI)
                    AddRamText(xmlDoc, reg, "ID", TAX.TAXNumber).SetAttribute("schemeID", Trim(TAX.TAXType))
                    ret.AppendChild(reg)
                End If
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The settlement block of one line item: tax, billing period, allowances and charges, the
    ''' line total, the invoice and additional references and the accounting accounts. The
    ''' xInvoice version names it SpecifiedLineTradeSettlement (with a line monetary summation),
    ''' the others SpecifiedSupplyChainTradeSettlement.
    ''' </summary>
    Private ReadOnly Property SpecifiedSupplyChainTradeSettlement(ByVal xmlDoc As XmlDocument, ByVal TradeItem As iXML.TradeItem) As XmlElement
        Get
            Dim isX As Boolean = (ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice)
            Dim ret As XmlElement = xmlDoc.CreateElement(PrefixRAM, If(isX, "SpecifiedLineTradeSettlement", "SpecifiedSupplyChainTradeSettlement"), PrefixRAMURI)
            Dim s As iXML.TradeItemSettlement = TradeItem.TradeSettlement

            If Trim(s.TradeTax.TypeCode) <> "" Or Trim(s.TradeTax.CategoryCode) <> "" Then
                Dim tax As XmlElement = xmlDoc.CreateElement(PrefixRAM, "ApplicableTradeTax", PrefixRAMURI)
                If Not isX Then AddRamText(xmlDoc, tax, "CalculatedAmount", s.TradeTax.CalculatedAmount)
                AddRamText(xmlDoc, tax, "TypeCode", s.TradeTax.TypeCode)
                AddRamText(xmlDoc, tax, "ExemptionReason", s.TradeTax.Reason)
                AddRamText(xmlDoc, tax, "CategoryCode", s.TradeTax.CategoryCode)
                AddRamText(xmlDoc, tax, "ExemptionReasonCode", s.TradeTax.ExemptionReasonCode)
                Dim percent As String = If(Trim(s.TradeTax.RateApplicablePercent) <> "", s.TradeTax.RateApplicablePercent, s.TradeTax.ApplicablePercent)
                If Trim(percent) <> "" Then
                    NormalizeAmount(percent, 2, False)
                    AddRamText(xmlDoc, tax, If(isX, "RateApplicablePercent", "ApplicablePercent"), percent)
                End If
                ret.AppendChild(tax)
            End If

            If Trim(TradeItem.BillingSpecifiedPeriod.StartDateTime.Document_Date) <> "" And Trim(TradeItem.BillingSpecifiedPeriod.EndDateTime.Document_Date) <> "" Then
                Dim period As XmlElement = xmlDoc.CreateElement(PrefixRAM, "BillingSpecifiedPeriod", PrefixRAMURI)
                AddDateTime(xmlDoc, period, "StartDateTime", "DateTimeString", TradeItem.BillingSpecifiedPeriod.StartDateTime)
                AddDateTime(xmlDoc, period, "EndDateTime", "DateTimeString", TradeItem.BillingSpecifiedPeriod.EndDateTime)
                ret.AppendChild(period)
            End If

            If s.AppliedTradeAllowanceCharge IsNot Nothing Then
                For Each ac As iXML.AppliedTradeAllowanceCharge In s.AppliedTradeAllowanceCharge
                    Dim actual As String = AmountText(ac.ActualAmount)
                    If actual = "" Then Continue For
                    Dim e As XmlElement = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTradeAllowanceCharge", PrefixRAMURI)
                    AddText(xmlDoc, xmlDoc.CreateElement(PrefixRAM, "ChargeIndicator", PrefixRAMURI), PrefixUDT, PrefixUDTURI, "Indicator", LCase(CStr(ac.ChargeIndicator)), e)
                    AddRamText(xmlDoc, e, "CalculationPercent", ac.CalculationPercent)
                    AddRamText(xmlDoc, e, "BasisAmount", AmountText(ac.BasisAmount))
                    AddRamText(xmlDoc, e, "ActualAmount", actual)
                    AddRamText(xmlDoc, e, "ReasonCode", ac.ReasonCode)
                    AddRamText(xmlDoc, e, "Reason", ac.Reason)
                    ret.AppendChild(e)
                Next
            End If

            Dim lineTotal As String = AmountText(s.Monetary_Summation.LineTotalAmount)
            If lineTotal <> "" Then
                NormalizeAmount(lineTotal, 2, False)
                Dim sum As XmlElement = xmlDoc.CreateElement(PrefixRAM, If(isX, "SpecifiedTradeSettlementLineMonetarySummation", "SpecifiedTradeSettlementMonetarySummation"), PrefixRAMURI)
                Dim amount As XmlElement = AddRamText(xmlDoc, sum, "LineTotalAmount", lineTotal)
                If Not isX And Trim(s.Monetary_Summation.LineTotalAmount.CurrencyID) <> "" Then amount.SetAttribute("currencyID", Trim(s.Monetary_Summation.LineTotalAmount.CurrencyID))
                ret.AppendChild(sum)
            End If

            If Trim(s.InvoiceReferencedDocument.IssuerAssignedID) <> "" Then
                ret.AppendChild(ItemReferencedDocumentElement(xmlDoc, "InvoiceReferencedDocument", s.InvoiceReferencedDocument))
            End If
            If s.AdditionalReferencedDocuments IsNot Nothing Then
                For Each d As iXML.ItemReferencedDocument In s.AdditionalReferencedDocuments
                    If Trim(d.IssuerAssignedID) <> "" Then ret.AppendChild(ItemReferencedDocumentElement(xmlDoc, "AdditionalReferencedDocument", d))
                Next
            End If
            If s.ReceivableSpecifiedTradeAccountingAccount IsNot Nothing Then
                For Each a As iXML.ReceivableSpecifiedTradeAccountingAccount In s.ReceivableSpecifiedTradeAccountingAccount
                    If Trim(a.ID) = "" Then Continue For
                    Dim e As XmlElement = xmlDoc.CreateElement(PrefixRAM, "ReceivableSpecifiedTradeAccountingAccount", PrefixRAMURI)
                    AddRamText(xmlDoc, e, "ID", a.ID)
                    AddRamText(xmlDoc, e, "TypeCode", a.TypeCode)
                    ret.AppendChild(e)
                Next
            End If
            Return ret
        End Get
    End Property

    Private Function ItemReferencedDocumentElement(ByVal xmlDoc As XmlDocument, ByVal ElementName As String, ByVal d As iXML.ItemReferencedDocument) As XmlElement
        Dim e As XmlElement = xmlDoc.CreateElement(PrefixRAM, ElementName, PrefixRAMURI)
        AddRamText(xmlDoc, e, "IssuerAssignedID", d.IssuerAssignedID)
        AddRamText(xmlDoc, e, "TypeCode", d.TypeCode)
        AddRamText(xmlDoc, e, "ReferenceTypeCode", d.ReferenceTypeCode)
        If Trim(d.Document_Date) <> "" Then
            Dim dt As iXML.DocumentDate
            dt.Document_Date = d.Document_Date
            dt.Document_DateFormat = d.Document_DateFormat
            AddDateTime(xmlDoc, e, "FormattedIssueDateTime", "DateTimeString", dt, PrefixQDT, PrefixQDTURI2)
        End If
        Return e
    End Function

    ''' <summary>First non-blank of the amount fields the writers (f) and the reader (Amount) use.</summary>
    Private Shared Function AmountText(ByVal a As iXML.Amount) As String
        For Each v As String In {a.f, a.Amount, a.FormatedAmount, a.Value}
            If Trim(v) <> "" Then Return Trim(v).Replace(",", ".")
        Next
        Return ""
    End Function

    ''' <summary>Appends Parent/Name with the trimmed Text when Text is not blank; returns the new element or Nothing.</summary>
    Private Function AddRamText(ByVal xmlDoc As XmlDocument, ByVal Parent As XmlElement, ByVal Name As String, ByVal Text As String, Optional ByVal AppendParentTo As XmlElement = Nothing) As XmlElement
        Return AddText(xmlDoc, Parent, PrefixRAM, PrefixRAMURI, Name, Text, AppendParentTo)
    End Function

    Private Shared Function AddText(ByVal xmlDoc As XmlDocument, ByVal Parent As XmlElement, ByVal Prefix As String, ByVal URI As String, ByVal Name As String, ByVal Text As String, Optional ByVal AppendParentTo As XmlElement = Nothing) As XmlElement
        If Trim(Text) = "" Then Return Nothing
        Dim e As XmlElement = xmlDoc.CreateElement(Prefix, Name, URI)
        e.InnerText = Trim(Text)
        Parent.AppendChild(e)
        If AppendParentTo IsNot Nothing Then AppendParentTo.AppendChild(Parent)
        Return e
    End Function

    Private Sub AddDateTime(ByVal xmlDoc As XmlDocument, ByVal Parent As XmlElement, ByVal Name As String, ByVal ValueName As String, ByVal d As iXML.DocumentDate, Optional ByVal Prefix As String = Nothing, Optional ByVal URI As String = Nothing)
        Dim e As XmlElement = xmlDoc.CreateElement(PrefixRAM, Name, PrefixRAMURI)
        Dim v As XmlElement = AddText(xmlDoc, e, If(Prefix, PrefixUDT), If(URI, PrefixUDTURI), ValueName, d.Document_Date)
        If v Is Nothing Then Exit Sub
        v.SetAttribute("format", If(Trim(d.Document_DateFormat) = "", DateFormat(d.Document_Date), Trim(d.Document_DateFormat)))
        Parent.AppendChild(e)
    End Sub

End Class
End Namespace
