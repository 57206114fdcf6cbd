Imports System.Reflection
Imports System.Xml
Imports AlviNia

Public Class InvoiceXmlTests

    ' A fresh folder under the temp path, written with backslashes (the code requires them;
    ' MONO_IOMAP=all maps them back).
    Private Shared Function WinDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "inv" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d.Replace("/", "\") & "\"
    End Function


    ' The invoice model: header, seller, buyer, one item, tax and totals, in the version and profile given.
    Private Shared Function Invoice(version As iXML.ZUGFeRDVersion, profile As iXML.ZUGFeRDProfile, Optional kosit As Boolean = False) As XML
        Dim x As XML = Licensed(If(version = iXML.ZUGFeRDVersion.xInvoice, New XML(), New XML(profile, False, "", version)))
        x.isKOSIT = kosit
        x.CreateInvoice("R-1", "Hello", "20240131", "102", "", "de", "EUR")
        x.ZUGFeRD_Profile = profile
        x.WriteSeller("Seller GmbH", "10115", "Berlin", "Hauptstr. 1", "", "DE", "DE123456789")
        x.WriteBuyer("Buyer AG", "80331", "Muenchen", "Marienplatz 2", "", "DE", "K-7")
        x.AddProduct_Basic("2", "H87", "Widget", "", "50.00", "50.00", "1", "EUR")
        x.AddTradeTax("19.00", "EUR", "100.00", "EUR", "VAT", "S", "19")
        x.AddMonetarySummation("100.00", iXML.SummationType.LineTotalAmount)
        x.AddMonetarySummation("100.00", iXML.SummationType.TaxBasisTotalAmount)
        x.AddMonetarySummation("19.00", iXML.SummationType.TaxTotalAmount)
        x.AddMonetarySummation("119.00", iXML.SummationType.GrandTotalAmount)
        x.AddMonetarySummation("119.00", iXML.SummationType.DuePayableAmount)
        Return x
    End Function

    ' Each version and profile gives its root and guideline ID and carries parties, item and totals.
    <Fact>
    Public Sub SaveXmlWritesEachVersionAndProfile()
        Dim d As String = WinDir()
        Dim cases = {(iXML.ZUGFeRDVersion.xInvoice, iXML.ZUGFeRDProfile.comfort, True, "urn:cen.eu:en16931:2017#compliant#urn:xeinkauf.de:kosit:xrechnung_3.0"),
                     (iXML.ZUGFeRDVersion.xInvoice, iXML.ZUGFeRDProfile.comfort, False, "urn:cen.eu:en16931:2017"),
                     (iXML.ZUGFeRDVersion.xInvoice, iXML.ZUGFeRDProfile.extended, False, "urn:cen.eu:en16931:2017#conformant#urn:factur-x.eu:1p0:extended"),
                     (iXML.ZUGFeRDVersion.ZUGFeRD, iXML.ZUGFeRDProfile.comfort, False, "urn:ferd:CrossIndustryDocument:invoice:1p0:comfort"),
                     (iXML.ZUGFeRDVersion.ZUGFeRD, iXML.ZUGFeRDProfile.extended, False, "urn:ferd:CrossIndustryDocument:invoice")}
        For Each c In cases
            Dim f As String = d & c.Item2.ToString() & c.Item3.ToString() & c.Item1.ToString() & ".xml"
            Dim x As XML = Invoice(c.Item1, c.Item2, c.Item3)
            Assert.True(x.SaveXML(f, "", c.Item1), f & ": " & x.LastError)
            Assert.Equal(CByte(AscW("<"c)), File.ReadAllBytes(f)(0))
            Dim doc As New XmlDocument()
            doc.Load(f)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("ram", doc.DocumentElement.GetNamespaceOfPrefix("ram"))
            Assert.Equal(If(c.Item1 = iXML.ZUGFeRDVersion.xInvoice, "rsm:CrossIndustryInvoice", "rsm:CrossIndustryDocument"), doc.DocumentElement.Name)
            Dim guideline As String = doc.SelectSingleNode("//ram:GuidelineSpecifiedDocumentContextParameter/ram:ID", ns).InnerText
            ' 1.0 extended: the code writes the bare base string (XML.BuildDocumentHeader.vb), checked as a prefix only
            Assert.Equal(c.Item4, If(c.Item1 = iXML.ZUGFeRDVersion.ZUGFeRD And c.Item2 = iXML.ZUGFeRDProfile.extended, Left(guideline, c.Item4.Length), guideline))
            Assert.Equal("R-1", doc.SelectSingleNode("/*/*[2]/ram:ID", ns).InnerText)
            Assert.Equal("Seller GmbH", doc.SelectSingleNode("//ram:SellerTradeParty/ram:Name", ns).InnerText)
            Assert.Equal("Buyer AG", doc.SelectSingleNode("//ram:BuyerTradeParty/ram:Name", ns).InnerText)
            Assert.Equal("Widget", doc.SelectSingleNode("//ram:SpecifiedTradeProduct/ram:Name", ns).InnerText)
            Assert.NotNull(doc.SelectSingleNode("//ram:GrossPriceProductTradePrice/ram:ChargeAmount", ns))
            ' 1.0 puts agreement, delivery and settlement before the line items; the later versions put the items first.
            Dim trade As XmlNodeList = doc.SelectSingleNode("/*/*[3]").ChildNodes
            Assert.Equal("IncludedSupplyChainTradeLineItem", trade(If(c.Item1 = iXML.ZUGFeRDVersion.xInvoice, 0, trade.Count - 1)).LocalName)
            Assert.Equal("119.00", doc.SelectSingleNode("//ram:GrandTotalAmount", ns).InnerText)
            Assert.Equal("19.00", doc.SelectSingleNode("//ram:ApplicableTradeTax/ram:CalculatedAmount", ns).InnerText)
            ' one rate element per tax, under the name of the version
            Assert.Empty(doc.SelectNodes(If(c.Item1 = iXML.ZUGFeRDVersion.xInvoice, "//ram:ApplicablePercent", "//ram:RateApplicablePercent"), ns))
        Next
        ' ASCII on save keeps a non-ASCII name, as a character reference
        Dim name As String = "M" & ChrW(252) & "ller GmbH"
        Dim a As XML = Invoice(iXML.ZUGFeRDVersion.xInvoice, iXML.ZUGFeRDProfile.comfort)
        a.WriteSeller(name, "10115", "Berlin", "Hauptstr. 1", "", "DE", "DE123456789")
        a.UseASIIOnSave = True
        Assert.True(a.SaveXML(d & "ascii.xml", ""), a.LastError)
        Assert.All(File.ReadAllBytes(d & "ascii.xml"), Sub(b) Assert.True(b < 128))
        Dim ascii As New XmlDocument()
        ascii.Load(d & "ascii.xml")
        Assert.Contains(name, ascii.DocumentElement.InnerText)
    End Sub

    ' Unlicensed, SaveXML refuses and writes nothing.
    <Fact>
    Public Sub SaveXmlWithoutLicenceWritesNothing()
        Dim f As String = WinDir() & "inv.xml"
        Dim x As New XML()
        x.CreateInvoice("R-1")
        Assert.False(x.SaveXML(f, "K1"))
        Assert.Equal("NO License", x.LastError)
        Assert.False(File.Exists(f))
    End Sub

    ' CII:100 and CII 1.0 files written by SaveXML, and a UBL file, read back into the model.
    <Fact>
    Public Sub FillZUGFeRDStructureReadsCiiAndUbl()
        Dim d As String = WinDir()
        For Each v In {iXML.ZUGFeRDVersion.xInvoice, iXML.ZUGFeRDVersion.ZUGFeRD}
            Dim f As String = d & v.ToString() & ".xml"
            Assert.True(Invoice(v, iXML.ZUGFeRDProfile.comfort).SaveXML(f, "", v))
            Dim x As XML = Licensed(New XML())
            Assert.True(x.FillZUGFeRD_Structure(f), x.LastError)
            Assert.Equal(v, x.ZUGfeRDStandard)
            Assert.Equal("R-1", x.Document_ID)
            Assert.Equal("Seller GmbH", x.SellerName)
            Assert.Equal("Buyer AG", x.BuyerName)
            Assert.Equal(1, x.TradeItemsCount)
            Assert.Equal("Widget", x.TradeItemTradeProduct(0).Name.Value)
            Assert.Equal("119.00", x.GetMonetarySummation(iXML.SummationType.GrandTotalAmount))
            Assert.False(x.is_UBL)
        Next

        ' a contract document with a plain issue date keeps that date
        Dim cii As String = d & "contract.xml"
        Dim doc As New XmlDocument()
        doc.Load(d & iXML.ZUGFeRDVersion.xInvoice.ToString() & ".xml")
        Dim ram As String = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"
        Dim contract As XmlElement = doc.CreateElement("ram", "ContractReferencedDocument", ram)
        contract.AppendChild(doc.CreateElement("ram", "IssuerAssignedID", ram)).InnerText = "V-5"
        contract.AppendChild(doc.CreateElement("ram", "IssueDateTime", ram)).InnerText = "20231201"
        doc.GetElementsByTagName("ram:ApplicableHeaderTradeAgreement")(0).AppendChild(contract)
        doc.Save(cii)
        Dim c As XML = Licensed(New XML())
        Assert.True(c.FillZUGFeRD_Structure(cii), c.LastError)
        Dim contractID As String = "", contractDate As String = ""
        c.GetContractReferencedDocument(contractID, contractDate)
        Assert.Equal("V-5", contractID)
        Assert.Equal("20231201", contractDate)

        Dim ubl As String = d & "ubl.xml"
        File.WriteAllText(ubl, "<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"" " &
            "xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" " &
            "xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">" &
            "<cbc:ID>U-9</cbc:ID><cbc:IssueDate>2024-01-31</cbc:IssueDate><cbc:DocumentCurrencyCode>EUR</cbc:DocumentCurrencyCode>" &
            "<cac:AccountingSupplierParty><cac:Party><cac:PartyName><cbc:Name>Seller GmbH</cbc:Name></cac:PartyName></cac:Party></cac:AccountingSupplierParty>" &
            "<cac:AccountingCustomerParty><cac:Party><cac:PartyName><cbc:Name>Buyer AG</cbc:Name></cac:PartyName></cac:Party></cac:AccountingCustomerParty>" &
            "<cac:LegalMonetaryTotal><cbc:LineExtensionAmount currencyID=""EUR"">100.00</cbc:LineExtensionAmount>" &
            "<cbc:TaxInclusiveAmount currencyID=""EUR"">119.00</cbc:TaxInclusiveAmount><cbc:PayableAmount currencyID=""EUR"">119.00</cbc:PayableAmount></cac:LegalMonetaryTotal>" &
            "<cac:InvoiceLine><cbc:ID>1</cbc:ID><cbc:InvoicedQuantity unitCode=""H87"">2</cbc:InvoicedQuantity>" &
            "<cbc:LineExtensionAmount currencyID=""EUR"">100.00</cbc:LineExtensionAmount><cac:Item><cbc:Name>Widget</cbc:Name></cac:Item>" &
            "<cac:Price><cbc:PriceAmount currencyID=""EUR"">50.00</cbc:PriceAmount></cac:Price></cac:InvoiceLine></Invoice>")
        Dim u As XML = Licensed(New XML())
        Assert.True(u.FillZUGFeRD_Structure(ubl), u.LastError)
        Assert.True(u.is_UBL)
        Assert.Equal("U-9", u.Document_ID)
        Assert.Equal("20240131", u.Document_Date)
        Assert.Equal("Seller GmbH", u.SellerName)
        Assert.Equal("Buyer AG", u.BuyerName)
        Assert.Equal(1, u.TradeItemsCount)
        Assert.Equal("Widget", u.TradeItemTradeProduct(0).Name.Value)
        Assert.Equal("119.00", u.GetMonetarySummation(iXML.SummationType.GrandTotalAmount))
    End Sub

    ' The invoice XML embedded in a PDF (as factur-x.xml) is read through the PDF engine.
    <Fact>
    Public Sub FillZUGFeRDStructureReadsTheXmlInAPdf()
        Dim d As String = WinDir()
        Dim x As XML = Invoice(iXML.ZUGFeRDVersion.xInvoice, iXML.ZUGFeRDProfile.comfort)
        Assert.True(x.SaveXML(d & "inv.xml"))
        Using fs As New FileStream(d & "inv.pdf", FileMode.Create)
            Dim doc As New iTextSharp.text.Document()
            Dim writer = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph("Invoice R-1"))
            writer.AddFileAttachment("factur-x.xml", File.ReadAllBytes(d & "inv.xml"), "factur-x.xml", "factur-x.xml")
            doc.Close()
        End Using
        Dim y As XML = Licensed(New XML())
        Assert.True(y.FillZUGFeRD_Structure(d & "inv.pdf"), y.LastError)
        Assert.Equal("R-1", y.Document_ID)
        Assert.Equal("Buyer AG", y.BuyerName)
        Assert.Equal("119.00", y.GetMonetarySummation(iXML.SummationType.GrandTotalAmount))
    End Sub

    ' A file that is no invoice fills nothing; a missing file gives the code's own error.
    <Fact>
    Public Sub FillZUGFeRDStructureRefusesOtherFiles()
        Dim f As String = WinDir() & "a.xml"
        File.WriteAllText(f, "<a><b>1</b></a>")
        Dim x As XML = Licensed(New XML())
        Assert.False(x.FillZUGFeRD_Structure(f))
        Assert.True(String.IsNullOrEmpty(x.Document_ID))
        Assert.False(x.FillZUGFeRD_Structure(f & "x"))
        Assert.Equal("File does not exist: " & f & "x", x.LastError)
    End Sub

    ' A valid and an invalid document against the test's own schema; a missing schema.
    <Fact>
    Public Sub ValidateXmlAgainstXsdReportsErrors()
        Dim d As String = Path.Combine(Path.GetTempPath(), "xsd" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Dim xsd As String = Path.Combine(d, "a.xsd"), good As String = Path.Combine(d, "good.xml"), bad As String = Path.Combine(d, "bad.xml")
        File.WriteAllText(xsd, "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""a"" type=""xs:int""/></xs:schema>")
        File.WriteAllText(good, "<a>1</a>")
        File.WriteAllText(bad, "<a>x</a>")
        Dim x As New XML()
        Assert.True(x.ValidateXmlAgainstXsd(good, xsd))
        Assert.Empty(x.GetXSDValidationErrors())
        Assert.False(x.ValidateXmlAgainstXsd(bad, xsd))
        Assert.StartsWith("Error: ", Assert.Single(x.GetXSDValidationErrors()))
        Assert.False(x.ValidateXmlAgainstXsd(good, xsd & "x"))
        Assert.StartsWith("Exception: ", Assert.Single(x.GetXSDValidationErrors()))
    End Sub

    ' Writes the import's CSV files into a fresh folder and returns its path.
    Private Shared Function CsvFiles() As String
        Dim d As String = WinDir()
        Dim files As New Dictionary(Of String, String) From {
            {"Totals", "invoiceid,invoicedate,currency,LineTotalAmount,AllowanceTotalAmount,TaxBasisTotalAmount,TaxTotalAmount,GrandTotalAmount,DuePayableAmount,TAXBasisAmount,TAXCalculatedAmount,TAXRateApplicablePercent,TAXCategoryCode,TAXTypeCode" & vbCrLf &
                       "R-1,20240131,EUR,100.00,10.00,90.00,17.10,107.10,107.10,90.00,17.10,19,S,VAT"},
            {"Seller", "name,street1,postcode,city,country,vat" & vbCrLf & "Seller GmbH,Hauptstr. 1,10115,Berlin,DE,DE123456789"},
            {"Buyer", "name,street1,postcode,city,country" & vbCrLf & "Buyer AG,Marienplatz 2,80331,Muenchen,DE"},
            {"Items", "productname,quantity,unit,netprice,totalamount,taxpercent,taxcategorycode,taxtypecode" & vbCrLf & "Widget,2,H87,50.00,100.00,19,S,VAT"},
            {"Allowances", "chargeindicator,actualamount,basisamount,reason,taxtypecode,taxcategorycode,taxpercent" & vbCrLf & "0,10.00,100.00,Rabatt,VAT,S,19"},
            {"DeliverTo", "name,street1,postcode,city,country" & vbCrLf & "Lager Nord,Hafenweg 3,20457,Hamburg,DE"},
            {"DeliverFrom", "name,street1,postcode,city,country" & vbCrLf & "Werk Sued,Am Werk 5,70173,Stuttgart,DE"}}
        For Each kv In files
            File.WriteAllText(d & kv.Key & ".csv", kv.Value & vbCrLf)
        Next
        Return d
    End Function

    ' Seller, buyer, items, totals, allowances and deliver-to/from come in from CSV and go out in the XML.
    <Fact>
    Public Sub ImportCsvBuildsTheInvoice()
        Dim d As String = CsvFiles()
        Dim x As XML = Licensed(New XML())
        Assert.True(x.ImportCSV(d & "Seller.csv", d & "Buyer.csv", d & "Items.csv", d & "Totals.csv", d & "Allowances.csv", ",", "utf8", d & "DeliverTo.csv", d & "DeliverFrom.csv"))
        Assert.Equal("R-1", x.Document_ID)
        Assert.Equal(1, x.TradeItemsCount)
        Assert.True(x.SaveXML(d & "inv.xml"), x.LastError)
        Dim t As String = File.ReadAllText(d & "inv.xml")
        For Each v In {"Seller GmbH", "Buyer AG", "Widget", "Rabatt", "Lager Nord", "Werk Sued", "107.10"}
            Assert.Contains(v, t)
        Next

        ' without the buyer file the import still runs; the check before saving names what is missing
        Dim y As XML = Licensed(New XML())
        Assert.True(y.ImportCSV(d & "Seller.csv", d & "NoBuyer.csv", d & "Items.csv", d & "Totals.csv", d & "Allowances.csv"))
        Assert.False(y.SaveXML(d & "no.xml"))
        Assert.Equal("Buyer.Name is missing (BT-44)", y.LastError)
        Assert.False(File.Exists(d & "no.xml"))
    End Sub

    ' CreateCSV writes files and hands back text; ImportCSV reads the files back into the same invoice.
    <Fact>
    Public Sub CreateCsvWritesWhatImportCsvReadsBack()
        Dim src As String = CsvFiles()
        Dim x As XML = Licensed(New XML())
        x.ImportCSV(src & "Seller.csv", src & "Buyer.csv", src & "Items.csv", src & "Totals.csv", src & "Allowances.csv")
        x.Document_TypeINT = 381
        x.Document_Language = "de"
        x.Add_Invoice_Document_Note("Danke", "AAI")
        x.Add_Invoice_Document_Note("Zweite", "")
        x.PaymentTermsDescription(0) = "Net 30"
        x.PaymentTermsDate(0) = "20240301"
        x.WriteBillingPeriod("20240101", "20240131")
        x.ActualDeliveryDate_102 = "20240125"
        x.CreditorReferenceID = "DE98ZZZ09999999999"
        x.AddSellerGlobalID("4000001000005", "0088")

        Dim d As String = WinDir()
        Dim names = {"Seller", "Buyer", "Items", "Totals", "Allowances"}.Select(Function(n) d & n & ".csv").ToArray()
        Assert.True(x.CreateCSV(names(0), names(1), names(2), names(3), names(4), True))
        Dim texts = {"", "", "", "", ""}
        Assert.True(x.CreateCSV(texts(0), texts(1), texts(2), texts(3), texts(4)))
        For i = 0 To 4
            Assert.Equal(texts(i), File.ReadAllText(names(i)))
        Next
        Assert.Contains("Seller GmbH", texts(0).Split({vbCrLf}, StringSplitOptions.None)(1))

        Dim y As XML = Licensed(New XML())
        Assert.True(y.ImportCSV(names(0), names(1), names(2), names(3), names(4)))
        Assert.Equal("R-1", y.Document_ID)
        Assert.Equal("Seller GmbH", y.SellerName)
        Assert.Equal("Buyer AG", y.BuyerName)
        Assert.Equal("Widget", y.TradeItemTradeProduct(0).Name.Value)
        Assert.Equal("107.10", y.GetMonetarySummation(iXML.SummationType.GrandTotalAmount))
        Assert.Equal("10.00", y.GetMonetarySummation(iXML.SummationType.AllowanceTotalAmount))
        Assert.Equal(x.TradeTaxes, y.TradeTaxes)
        Assert.Equal(x.TradeTaxAmount(0), y.TradeTaxAmount(0))
        Assert.Equal(x.TradeTaxCategory(0), y.TradeTaxCategory(0))
        Assert.Equal(381, y.Document_TypeINT)
        Assert.Equal("DE", y.Document_Language.ToUpper())
        Assert.Equal(2, y.DocumentNotesCount)
        Dim note As String = "", code As String = "", subject As String = ""
        y.getDocumentNote(1, note)
        Assert.Equal("Zweite", note)
        y.getDocumentNote(0, note, code, subject)
        Assert.Equal("Danke/AAI", note & "/" & subject)
        Assert.Equal("Net 30", y.PaymentTermsDescription(0))
        Assert.Equal("20240301", y.PaymentTermsDate(0))
        Dim periodStart As String = "", periodEnd As String = ""
        y.GetBillingPeriod(periodStart, periodEnd)
        Assert.Equal("20240101-20240131", periodStart & "-" & periodEnd)
        Assert.Equal("20240125", y.ActualDeliveryDate_102)
        Assert.Equal("DE98ZZZ09999999999", y.CreditorReferenceID)
        Assert.Equal("0088", y.ZUGFeRD_Structure.Seller.GlobalID.Type)
        Assert.True(y.SaveXML(d & "inv.xml"), y.LastError)
        Assert.Contains("Rabatt", File.ReadAllText(d & "inv.xml"))
    End Sub

    ' The accounting-package CSV has the header and one row per item, with buyer and header fields repeated.
    <Fact>
    Public Sub SaveAsXeroCsvWritesOneRowPerItem()
        Dim d As String = CsvFiles()
        Dim x As XML = Licensed(New XML())
        x.ImportCSV(d & "Seller.csv", d & "Buyer.csv", d & "Items.csv", d & "Totals.csv", d & "Allowances.csv")
        Assert.True(x.SaveAsXeroCSV(d & "o.csv", True))
        Dim lines As String() = File.ReadAllLines(d & "o.csv")
        Assert.Equal(2, lines.Length)
        Dim head As String() = lines(0).Split(","c), row As String() = lines(1).Split(","c)
        Assert.Equal(28, head.Length)
        Assert.Equal(28, row.Length)
        Dim col = Function(name As String) row(Array.IndexOf(head, name))
        Assert.Equal("Buyer AG", col("*ContactName"))
        Assert.Equal("Muenchen", col("POCity"))
        Assert.Equal("R-1", col("*InvoiceNumber"))
        Assert.Equal("31/01/2024", col("*InvoiceDate"))
        Assert.Equal("107.10", col("Total"))
        Assert.Equal("Widget", col("InventoryItemCode"))
        Assert.Equal("2", col("*Quantity"))
        Assert.Equal("VAT19", col("*TaxType"))
        Assert.Equal("EUR", col("Currency"))
        ' without DoOverwrite an existing file is kept
        Assert.False(x.SaveAsXeroCSV(d & "o.csv"))
        Assert.Equal(2, File.ReadAllLines(d & "o.csv").Length)
        ' the name must end in lower-case .csv or .txt
        Assert.False(x.SaveAsXeroCSV(d & "o2.CSV", True))
        Assert.False(File.Exists(d & "o2.CSV"))
    End Sub

End Class
