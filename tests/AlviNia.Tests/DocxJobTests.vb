Imports System.Reflection
Imports AlviNia

''' <summary>CreateDocFromXML and ConvertDOCX2PDF (XML.Word*.vb), begun behind the licence check.</summary>
Public Class DocxJobTests

    Private Const Invoice As String =
"<?xml version=""1.0"" encoding=""UTF-8""?>
<rsm:CrossIndustryInvoice xmlns:rsm=""urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"" xmlns:ram=""urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"" xmlns:udt=""urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100"">
 <rsm:ExchangedDocumentContext><ram:GuidelineSpecifiedDocumentContextParameter><ram:ID>urn:cen.eu:en16931:2017</ram:ID></ram:GuidelineSpecifiedDocumentContextParameter></rsm:ExchangedDocumentContext>
 <rsm:ExchangedDocument><ram:ID>R-1</ram:ID><ram:TypeCode>380</ram:TypeCode><ram:IssueDateTime><udt:DateTimeString format=""102"">20261215</udt:DateTimeString></ram:IssueDateTime></rsm:ExchangedDocument>
 <rsm:SupplyChainTradeTransaction>{0}{1}
  <ram:ApplicableHeaderTradeAgreement><ram:SellerTradeParty><ram:Name>Muster GmbH</ram:Name></ram:SellerTradeParty><ram:BuyerTradeParty><ram:Name>Kunde AG</ram:Name></ram:BuyerTradeParty></ram:ApplicableHeaderTradeAgreement>
  <ram:ApplicableHeaderTradeDelivery/>
  <ram:ApplicableHeaderTradeSettlement><ram:InvoiceCurrencyCode>EUR</ram:InvoiceCurrencyCode></ram:ApplicableHeaderTradeSettlement>
 </rsm:SupplyChainTradeTransaction>
</rsm:CrossIndustryInvoice>"

    Private Const Item As String =
"  <ram:IncludedSupplyChainTradeLineItem><ram:AssociatedDocumentLineDocument><ram:LineID>{0}</ram:LineID></ram:AssociatedDocumentLineDocument><ram:SpecifiedTradeProduct><ram:Name>{1}</ram:Name></ram:SpecifiedTradeProduct>
   <ram:SpecifiedLineTradeAgreement><ram:NetPriceProductTradePrice><ram:ChargeAmount>2.00</ram:ChargeAmount></ram:NetPriceProductTradePrice></ram:SpecifiedLineTradeAgreement>
   <ram:SpecifiedLineTradeDelivery><ram:BilledQuantity unitCode=""C62"">3</ram:BilledQuantity></ram:SpecifiedLineTradeDelivery>
   <ram:SpecifiedLineTradeSettlement><ram:SpecifiedTradeSettlementLineMonetarySummation><ram:LineTotalAmount>6.00</ram:LineTotalAmount></ram:SpecifiedTradeSettlementLineMonetarySummation></ram:SpecifiedLineTradeSettlement></ram:IncludedSupplyChainTradeLineItem>"

    Private ReadOnly dir As String = PdfFixtures.NewFolder()

    Private Function InvoiceFile() As String
        Dim file As String = Path.Combine(dir, "inv.xml")
        IO.File.WriteAllText(file, String.Format(Invoice, String.Format(Item, "1", "Apple"), String.Format(Item, "2", "Pear")))
        Return file
    End Function

    Private Function DocxFile() As String
        Return DocxFiles.MakeDocx(Path.Combine(dir, "a.docx"))
    End Function

    ' Tests begin behind the licence check: the instance's private flag (and the PDF engine's, for PDF output).
    Private Shared Function LicensedXml() As XML
        Return PdfFixtures.Licensed(New XML())
    End Function

    <Fact>
    Public Sub CreateDocFromXMLFillsTheBuiltInTemplate()
        Dim x As XML = LicensedXml()
        Dim output As String = Path.Combine(dir, "o.docx")
        Assert.True(x.CreateDocFromXML(InvoiceFile(), output, ""), x.Last_Error)

        Dim text As String = DocxFiles.DocxText(output)
        Assert.Contains("Invoice number: R-1  Invoice date: 15.12.2026", text)
        Assert.Contains("Muster GmbH", text)
        Assert.Contains("|1|Apple", text)
        Assert.Contains("|2|Pear", text)
    End Sub

    <Fact>
    Public Sub CreateDocFromXMLWritesAPdf()
        Dim x As XML = LicensedXml()
        Type.GetType("JalroMex.NET.PDF, Stubs", True).GetField("_licensed", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
        Dim output As String = Path.Combine(dir, "o.pdf")
        Assert.True(x.CreateDocFromXML(InvoiceFile(), output, ""), x.Last_Error)
        DocxFiles.AssertInOrder(DocxFiles.PdfText(output), "R-1", "15.12.2026", "Muster GmbH", "Apple", "Pear")
    End Sub

    <Fact>
    Public Sub ConvertDOCX2PDFWritesThePdfBesideTheInput()
        Dim x As XML = LicensedXml()
        Dim input As String = DocxFile()
        Dim output As String = ""
        Assert.True(x.ConvertDOCX2PDF(input, output), x.Last_Error)
        Assert.Equal(input & ".pdf", output)
        DocxFiles.AssertInOrder(DocxFiles.PdfText(output), "Offer 7", "Total 12.50 EUR")
    End Sub

    <Fact>
    Public Sub MissingInputGivesTheOwnError()
        Dim x As XML = LicensedXml()
        Assert.False(x.CreateDocFromXML(Path.Combine(dir, "none.xml"), Path.Combine(dir, "o.docx"), ""))
        Assert.Equal("Could not load Data from XML", x.Last_Error)

        x = LicensedXml()
        Assert.False(x.ConvertDOCX2PDF(Path.Combine(dir, "none.docx"), ""))
        Assert.Equal("Input not specified", x.Last_Error)
    End Sub

    ' Unlicensed, the fresh instance that loads the invoice refuses (XML.WordTemplate.vb), so CreateDocFromXML
    ' answers with its load error; ConvertDOCX2PDF answers "Not licensed". Neither writes a file.
    <Fact>
    Public Sub UnlicensedCallersAreRefused()
        Dim x As New XML()
        Assert.False(x.CreateDocFromXML(InvoiceFile(), Path.Combine(dir, "o.docx"), ""))
        Assert.Equal("Could not load Data from XML", x.Last_Error)

        x = New XML()
        Assert.False(x.ConvertDOCX2PDF(DocxFile(), ""))
        Assert.Equal("Not licensed", x.Last_Error)
        Assert.Equal({"a.docx", "inv.xml"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

End Class
