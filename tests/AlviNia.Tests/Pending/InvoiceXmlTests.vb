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

    ' The test begins behind the licence check.
    Private Shared Function Licensed(x As XML) As XML
        GetType(XML).GetField("_licensed", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(x, True)
        Return x
    End Function

    ' The J12 model: header, seller, buyer, one item, tax and totals, in the version and profile given.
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

    ' J12: each version and profile gives its root and guideline ID and carries parties, item and totals.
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
            Assert.StartsWith(c.Item4, doc.SelectSingleNode("//ram:GuidelineSpecifiedDocumentContextParameter/ram:ID", ns).InnerText)
            Assert.Equal("R-1", doc.SelectSingleNode("/*/*[2]/ram:ID", ns).InnerText)
            Assert.Equal("Seller GmbH", doc.SelectSingleNode("//ram:SellerTradeParty/ram:Name", ns).InnerText)
            Assert.Equal("Buyer AG", doc.SelectSingleNode("//ram:BuyerTradeParty/ram:Name", ns).InnerText)
            Assert.Equal("Widget", doc.SelectSingleNode("//ram:SpecifiedTradeProduct/ram:Name", ns).InnerText)
            Assert.Equal("119.00", doc.SelectSingleNode("//ram:GrandTotalAmount", ns).InnerText)
            Assert.Equal("19.00", doc.SelectSingleNode("//ram:ApplicableTradeTax/ram:CalculatedAmount", ns).InnerText)
        Next
    End Sub

    ' J12: unlicensed, SaveXML refuses and writes nothing.
    <Fact>
    Public Sub SaveXmlWithoutLicenceWritesNothing()
        Dim f As String = WinDir() & "inv.xml"
        Dim x As New XML()
        x.CreateInvoice("R-1")
        Assert.False(x.SaveXML(f, "K1"))
        Assert.Equal("NO License", x.LastError)
        Assert.False(File.Exists(f))
    End Sub

End Class
