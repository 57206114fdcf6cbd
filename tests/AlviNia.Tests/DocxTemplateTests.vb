Imports System.Reflection
Imports DocumentFormat.OpenXml.Packaging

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

''' <summary>Makes and reads the small DOCX and PDF files of the DOCX tests.</summary>
Friend Module DocxFiles

    Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "docx-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>The document's text; each table row starts a line and each cell starts with "|".</summary>
    Function DocxText(docxPath As String) As String
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(docxPath, False)
            Dim sb As New System.Text.StringBuilder()
            For Each e As DocumentFormat.OpenXml.OpenXmlElement In doc.MainDocumentPart.Document.Body.Descendants()
                If TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.TableRow Then sb.Append(vbLf)
                If TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.TableCell Then sb.Append("|")
                If TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.Text Then sb.Append(CType(e, DocumentFormat.OpenXml.Wordprocessing.Text).Text)
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>The text strings drawn on the PDF's pages (standard fonts write them as plain strings).</summary>
    Function PdfText(pdfPath As String) As String
        Dim reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
        Dim sb As New System.Text.StringBuilder()
        For page As Integer = 1 To reader.NumberOfPages
            Dim content As String = System.Text.Encoding.GetEncoding(1252).GetString(reader.GetPageContent(page))
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(content, "\((.*?)(?<!\\)\)\s*Tj")
                sb.Append(m.Groups(1).Value).Append(vbLf)
            Next
        Next
        reader.Close()
        Return sb.ToString()
    End Function

    Sub AssertInOrder(text As String, ParamArray parts As String())
        Dim at As Integer = 0
        For Each part As String In parts
            at = text.IndexOf(part, at, StringComparison.Ordinal)
            Assert.True(at >= 0, part & " missing or out of order in: " & text)
        Next
    End Sub

End Module
