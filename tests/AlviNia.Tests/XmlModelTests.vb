Imports AlviNia

' The in-memory jobs of class XML: build an invoice through its members and
' read it back.
Public Class XmlModelTests

    Private Shared Function Invoice() As XML
        Dim x As New XML(iXML.ZUGFeRDProfile.comfort)
        x.CreateInvoice("R-1", "Hello", "20240131", "102", "", "de", " eur ")
        Return x
    End Function

    <Fact>
    Public Sub ConstructorsChooseStandardAndProfile()
        Dim x As New XML()
        Assert.True(x.isKOSIT)
        Assert.Equal(iXML.ZUGFeRDVersion.xInvoice, x.ZUGfeRDStandard)
        x.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
        Assert.False(x.isKOSIT)

        Dim v As iXML.ZUGFeRDVersion = iXML.ZUGFeRDVersion.ZUGFeRD
        Dim k As New XML(" KoSIT ", v)
        Assert.Equal(iXML.ZUGFeRDVersion.xInvoice, v)
        Assert.True(k.isKOSIT)

        Dim p As New XML(iXML.ZUGFeRDProfile.comfort, True)
        Assert.Equal(iXML.ZUGFeRDProfile.comfort, p.ZUGFeRD_Profile)
        Assert.True(p.ZUGFeRD_TestIndikator)
    End Sub

    <Fact>
    Public Sub HeaderNotesAndBillingPeriod()
        Dim x = Invoice()
        x.AddDocumentNote("Second", "AAI")
        x.WriteBillingPeriod("20240101", "20240131")
        Assert.Equal("R-1", x.Document_ID)
        Assert.Equal("EUR", x.InvoiceCurrencyCode)
        Assert.Equal("R-1", x.PaymentReference)
        Assert.Equal("102", x.ZUGFeRD_Structure.HeaderExchangedDocument.Document_DateFormat)
        Assert.Equal(2, x.DocumentNotesCount)
        Dim content As String = "", contentCode As String = "", subject As String = ""
        x.getDocumentNote(1, content, contentCode, subject)
        Assert.Equal("Second", content)
        Assert.Equal("AAI", subject)
        Dim s As String = "", e As String = ""
        x.GetBillingPeriod(s, e)
        Assert.Equal("20240101", s)
        Assert.Equal("20240131", e)
    End Sub

    <Fact>
    Public Sub Parties()
        Dim x = Invoice()
        x.WriteSeller("S GmbH", "10115", "Berlin", "Hauptstr. 1", "", "DE", "DE123456789")
        x.WriteBuyer("B AG", "80331", "Muenchen", "Marienplatz 2", "", "DE", "K-7", "", "04011000-1234-56")
        x.AddBuyerTAX("DE987654321", "VA")
        x.WriteShipFromTradeParty("Lager", "20095", "Hamburg", "Kai 3")
        x.LeitwegID = "991-1234-44"
        Assert.Equal("S GmbH", x.SellerName)
        Assert.Equal("DE123456789", x.VATNumber(False))
        Assert.Equal("DE987654321", x.VATNumber(True))
        Assert.Equal("B AG", x.BuyerName)
        Assert.Equal("Lager", x.ShipFromName)
        Assert.Equal("991-1234-44", x.ZUGFeRD_Structure.Buyer.BuyerReference)
    End Sub

    <Fact>
    Public Sub LineItems()
        Dim x = Invoice()
        Assert.Equal(0, x.AddProduct_Basic("2", "C62", "Widget", "", "10.00", "10.00", "1", "EUR"))
        Assert.Equal(1, x.AddProduct_Basic("1", "H87", "Gadget", "Blue", "4,00", "4,00", "1", "EUR"))
        x.TradeProductBuyerAssignedID(1) = "B-9"
        Assert.Equal(2, x.TradeItemsCount)
        Dim items = x.Invoice_TradeItems
        Assert.Equal(2, items.ItemCount)
        Assert.Equal("Gadget", items.Item(1).TradeProductName)
        Assert.Equal("B-9", items.Item(1).TradeProductBuyerAssignedID)
        Dim item As iXML.TradeItem = x.GetTradeItemAsObject(0)
        Assert.Equal("2", item.TradeDelivery.BilledQuantity.BasisQuantity)
        ' the rate is one value under ApplicablePercent and RateApplicablePercent
        x.WriteItemTradeTax(0, "19", "S")
        Dim rate As String = "", amount As String = "", type As String = "", category As String = "", reason As String = ""
        x.TradeItemTaxValues(0, rate, amount, type, category, reason)
        Assert.Equal("19", rate)
        ' the first item's IDs and first note line
        x.ItemBuyerID(0) = "B-1"
        x.ItemSellerID(0) = "S-1"
        Assert.Equal("B-1", x.ItemBuyerID(0))
        Assert.Equal("S-1", x.ItemSellerID(0))
        x.TradeItemNoteLine(0, 1) = "Second note"
        Assert.Equal("Second note", x.TradeItemNoteLine(0, 1))
    End Sub

    <Fact>
    Public Sub TaxesAllowancesAndTotals()
        Dim x = Invoice()
        x.AddTradeTax("19", "EUR", "100", "EUR", "VAT", "S", "19")
        x.AddTradeAllowanceCharge(False, "100", "EUR", "5", "EUR", "VAT", "S", "19", "Rabatt")
        x.AddMonetarySummation("119", iXML.SummationType.GrandTotalAmount)
        Assert.Equal("119.00", x.GetMonetarySummation(iXML.SummationType.GrandTotalAmount))
        ' a zero grand total is worked out from net, allowances, charges and tax
        x.WriteTotals(100.0, 0.0, 0.0, 100.0, 19.0, 10.0, 0.0, 0.0, 5.0)
        Assert.Equal("114.00", x.GetMonetarySummation(iXML.SummationType.GrandTotalAmount))
        Assert.Equal("114.00", x.GetMonetarySummation(iXML.SummationType.DuePayableAmount))
        Assert.Equal(1, x.TradeTaxes)
        Assert.Equal("S", x.TradeTaxCategory(0))
        Assert.Equal(1, x.TradeAllowanceCharges)
        Assert.Equal("Rabatt", x.TradeAllowanceChargeItem(0).Reason)
        ' a logistics charge hands back its tax type with the other values
        x.AddLogisticsServiceCharge("Fracht", "10", "EUR", "VAT", "S", "19")
        Dim typeCode As String = ""
        x.GetLogisticsServiceCharge(0, "", "", "", typeCode, "", "")
        Assert.Equal("VAT", typeCode)
    End Sub

    <Fact>
    Public Sub PaymentMeansAndTerms()
        Dim x = Invoice()
        x.AddPaymentMeans("58", "SEPA", "DE02120300000000202051")
        x.AddTradePaymentTerms("30 Tage netto", "20240301", "102")
        Assert.Equal(1, x.InvoicePaymentMeansCount)
        Assert.Equal("DE02120300000000202051", x.InvoicePaymentMeansIBAN(0, True))
        Assert.Equal(1, x.TradePaymentTermsCount)
        Assert.Equal("30 Tage netto", x.PaymentTermsDescription(0))
    End Sub

    <Fact>
    Public Sub ReferencedDocumentsAndFiles()
        ' The library takes only paths that hold a backslash.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "t"))
        Dim file As String = dir & "/t\a.txt"
        System.IO.File.WriteAllText(file, "hello world")
        Dim x = Invoice()
        x.AddBuyerOrderReferencedDocument("PO-7", "20240115", "102", "PO-7")
        Assert.True(x.Add_AdditionalReferencedFile(file, "DOC-1", "", "916", "", "", "", "", "text/plain"))
        Assert.Equal("PO-7", x.OrderNumber(True))
        Assert.Equal(1, x.AdditionalReferencedFileCount)
        ' a document without ID or type code is not added and overwrites none
        x.AddAdditionalReferencedDocument("", "", "20240101", "102")
        Assert.Equal(1, x.AdditionalReferencedDocumentCount())
        Dim docId As String = "", docUri As String = ""
        x.ReadAdditionalReferencedDocument(0, docId, docUri)
        Assert.Equal("DOC-1", docId)
        ' an item's file reads back as soon as it is added
        x.AddProduct_Basic("1", "H87", "Widget", "", "1.00", "1.00", "1", "EUR")
        Assert.True(x.Add_ReferencedFile(iXML.WhichReferencedFile.LineItem_AdditionalReferencedDocument, 0, file, "L-1", "", "", "916", MimeType:="text/plain"))
        Dim uri As String = "", name As String = "", mime As String = "", id As String = ""
        Assert.Equal("hello world", Text.Encoding.UTF8.GetString(x.GetLineItemReferencedDocument(0, uri, name, mime, id)))
        Assert.Equal("L-1", id)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub DeliveryData()
        Dim x = Invoice()
        x.ActualDeliveryDate_102 = "20240130"
        x.AddDeliveryNote("LS-1", "20240129", "")
        Assert.Equal("20240130", x.ActualDeliveryDate_102)
        Dim dateRead As String = "", fmt As String = ""
        Assert.Equal("LS-1", x.getDeliveryNoteReferencedDocument(dateRead, fmt))
        Assert.Equal("20240129", dateRead)
        Assert.Equal("102", fmt)
        Assert.Equal(iXML.ZUGFeRDProfile.extended, x.ZUGFeRD_Profile)
    End Sub

    <Fact>
    Public Sub WholeStructureMovesBetweenInstances()
        Dim x = Invoice()
        x.SellerName = "S GmbH"
        Dim y As New XML()
        y.ZUGFeRD_Structure = x.ZUGFeRD_Structure
        Assert.Equal("R-1", y.Document_ID)
        Assert.Equal("S GmbH", y.SellerName)
    End Sub

    <Fact>
    Public Sub BasicComplianceNamesTheMissingBuyer()
        Dim x = Invoice()
        x.SellerName = "S GmbH"
        x.AddMonetarySummation("100", iXML.SummationType.GrandTotalAmount)
        x.AddMonetarySummation("100", iXML.SummationType.LineTotalAmount)
        Assert.False(x.IsBasicCompliant)
        Assert.Equal("Buyer.Name is missing (BT-44)", x.LastError)
        x.BuyerName = "B AG"
        Assert.True(x.IsBasicCompliant)
    End Sub

    <Fact>
    Public Sub CodeListDateAndTextHelpers()
        Dim x As New XML()
        Assert.Equal(iXML.GlobalIDSchemas.GLN, x.GlobalIDFromString("0088"))
        Assert.Equal("0088", x.GlobalID2String(iXML.GlobalIDSchemas.GLN))
        Assert.Equal("S", x.VatCategoryCode(iXML.VAT_Category.StandardRate))
        Assert.Equal(iXML.VAT_Category.VATReverseCharge, x.GetVatTypeByCategoryCode("AE"))
        Assert.Equal("VATEX-EU-AE", x.TaxExemptionReasonCodeStr(iXML.TaxExemptionReasonCodes.VATEX_EU_AE))
        Assert.Equal("610", x.DateFormat("202401"))
        Assert.Equal("20240131", x.convertFormsdateToCII("31.01.2024"))
        Assert.Equal("Mueller Cafe", x.ReplaceUmlautsWithAscii("Müller Café"))
    End Sub

End Class
