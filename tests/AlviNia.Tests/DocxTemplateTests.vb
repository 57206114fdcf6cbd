Imports System.Reflection

''' <summary>The library's built-in DOCX template (My.Resources.template) filled through the LorbeLio
''' stand-in the way CreateDocFromXML fills it (XML.67-XML.70), saved as DOCX and as PDF.</summary>
Public Class DocxTemplateTests

    <Fact>
    Public Sub BuiltInTemplateTakesInvoiceValuesAndItemRows()
        Dim dir As String = DocxFiles.NewFolder()
        Dim resources As Type = Assembly.Load("AlviNia").GetType("My.Resources.Resources", True)
        Dim template As String = Path.Combine(dir, "t.docx")
        File.WriteAllBytes(template, CType(resources.GetProperty("template", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), Byte()))

        Dim doc As New LorbeLio.docx(template, "", True)
        doc.ReplaceText("[Document_ID]", "R-1")
        doc.ReplaceText("[Seller.Name]", "Muster GmbH")
        doc.ReplaceInTable("[Product.LineID]", {"1", "2"}, True)
        doc.ReplaceInTable("[Product.Name]", {"Apple", "Pear"}, True)
        Assert.True(doc.Save(Path.Combine(dir, "o.docx"), True, ""))
        Assert.True(doc.Save(Path.Combine(dir, "o.pdf"), True, ""))

        Dim text As String = DocxFiles.DocxText(Path.Combine(dir, "o.docx"))
        Assert.Contains("Invoice number: R-1", text)
        Assert.Contains("Muster GmbH", text)
        Assert.Contains("|1|Apple", text)
        Assert.Contains("|2|Pear", text)
        Assert.DoesNotContain("[Product.Name]", text)
        DocxFiles.AssertInOrder(DocxFiles.PdfText(Path.Combine(dir, "o.pdf")), "R-1", "Muster GmbH", "Apple", "Pear")
    End Sub

End Class
