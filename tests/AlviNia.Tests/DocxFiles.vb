Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>Makes and reads the small DOCX and PDF files of the DOCX tests.</summary>
Friend Module DocxFiles

    ''' <summary>A Word document of two paragraphs, "Offer 7" and "Total 12.50 EUR".</summary>
    Function MakeDocx(file As String) As String
        Using doc As WordprocessingDocument = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New Document(New Body(New Paragraph(New Run(New Text("Offer 7"))), New Paragraph(New Run(New Text("Total 12.50 EUR")))))
        End Using
        Return file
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
