Imports AlviNia

Public Class IXmlTests

    ' Builds an invoice in memory through class XML and reads it back through the interface.
    <Fact>
    Public Sub InvoiceBuiltInMemoryReadsBackThroughIXml()
        Dim inv As iXML = New XML(iXML.ZUGFeRDProfile.comfort)
        inv.WriteSeller("Seller GmbH", "10115", "Berlin", "Hauptstr. 1", "", "DE", "DE123456789")
        inv.WriteBuyer("Buyer AG", "80331", "Muenchen", "Marienplatz 2", "", "DE", "K-7")
        Assert.Equal(0, inv.AddProduct_Basic("2", "H87", "Widget", "", "10,50", "10,50", "1", "EUR"))
        Assert.Equal(1, inv.AddProduct_Basic("1", "C62", "Gadget", "Blue", "4.00", "4.00", "1", "EUR"))

        Dim data As iXML.ZUGFeRD = inv.ZUGFeRD_Structure
        Assert.Equal(2, inv.TradeItemsCount)
        Assert.Equal("Seller GmbH", data.Seller.Name)
        Assert.Equal("Buyer AG", inv.BuyerName)
        Assert.Equal("DE123456789", inv.VATNumber(False))
        Assert.Equal("EUR", data.TradeSettlement.InvoiceCurrencyCode)
        Assert.Equal("Gadget", data.TradeItems(1).TradeProduct.Name.Value)
        Assert.Equal("2", data.TradeItems(0).TradeDelivery.BilledQuantity.BasisQuantity)
        Assert.Equal(iXML.ZUGFeRDProfile.comfort, inv.ZUGFeRD_Profile)
    End Sub

End Class
