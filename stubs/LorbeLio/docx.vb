' STAND-IN: a small working replacement for the outside DOCX template library "LorbeLio.docx", which
' is not in the code and not served as a package. It holds only the members class XML calls
' (XML.Word*.vb): fill a Word template's [placeholders] and table rows through DocumentFormat.OpenXml,
' save it as DOCX, and write a plain PDF of the document's text in reading order (iTextSharp) in place
' of a real DOCX renderer. It checks no licence key: the calling XML class gates every job.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Namespace LorbeLio

    Public Class docx

        Private _stream As MemoryStream
        Private _doc As WordprocessingDocument

        Public Property LastError As String = ""

        ''' <summary>Only converts (ConvertDOCX2PDF); holds no document.</summary>
        Public Sub New(LicenseKey As String)
        End Sub

        ''' <summary>Loads a copy of the template into memory; the template file is never changed.</summary>
        Public Sub New(TemplatePath As String, LicenseKey As String, FromTemplate As Boolean)
            Try
                _stream = New MemoryStream()
                Dim bytes As Byte() = File.ReadAllBytes(TemplatePath)
                _stream.Write(bytes, 0, bytes.Length)
                _doc = WordprocessingDocument.Open(_stream, True)
            Catch ex As Exception
                _doc = Nothing
                LastError = "Could not open template: " & ex.Message
            End Try
        End Sub

        ''' <summary>Replaces every Placeholder in body, headers and footers, also where Word split it
        ''' over several runs. Line breaks in Value become breaks in the document.</summary>
        Public Sub ReplaceText(Placeholder As String, Value As String)
            If _doc Is Nothing OrElse String.IsNullOrEmpty(Placeholder) Then Exit Sub
            For Each part As OpenXmlPart In Parts()
                ReplaceIn(part.RootElement, Placeholder, Value)
            Next
        End Sub

        ''' <summary>Puts Values(i) into the i-th table row holding Placeholder. With AddRows the rows
        ''' are made one per value: the last such row is copied, or surplus rows are dropped. Without
        ''' it only existing rows are filled and rows left over get "".</summary>
        Public Sub ReplaceInTable(Placeholder As String, Values As String(), AddRows As Boolean)
            If _doc Is Nothing OrElse String.IsNullOrEmpty(Placeholder) Then Exit Sub
            If Values Is Nothing Then Values = New String() {}
            For Each part As OpenXmlPart In Parts()
                For Each tbl As Table In part.RootElement.Descendants(Of Table)().ToList()
                    Dim rows As List(Of TableRow) = tbl.Elements(Of TableRow)().Where(Function(r) r.InnerText.Contains(Placeholder)).ToList()
                    If rows.Count = 0 Then Continue For
                    If AddRows Then
                        Do While rows.Count < Values.Length
                            Dim copy As TableRow = CType(rows.Last().CloneNode(True), TableRow)
                            rows.Last().InsertAfterSelf(copy)
                            rows.Add(copy)
                        Loop
                        Do While rows.Count > Values.Length
                            rows.Last().Remove()
                            rows.RemoveAt(rows.Count - 1)
                        Loop
                    End If
                    For i As Integer = 0 To rows.Count - 1
                        ReplaceIn(rows(i), Placeholder, If(i < Values.Length, Values(i), ""))
                    Next
                Next
            Next
        End Sub

        ''' <summary>Writes the filled document to OutputPath: a DOCX, or a PDF where Path ends in .pdf.</summary>
        Public Function Save(OutputPath As String, Overwrite As Boolean, LicenseKey As String) As Boolean
            Try
                If _doc Is Nothing Then
                    If LastError = "" Then LastError = "No document loaded"
                    Return False
                End If
                If File.Exists(OutputPath) Then
                    If Not Overwrite Then
                        LastError = "Output exists already"
                        Return False
                    End If
                    File.Delete(OutputPath)
                End If
                If OutputPath.ToLower().EndsWith(".pdf") Then
                    WritePDF(_doc, OutputPath)
                Else
                    For Each part As OpenXmlPart In Parts()
                        part.RootElement.Save()
                    Next
                    _doc.Save()
                    File.WriteAllBytes(OutputPath, _stream.ToArray())
                End If
                Return File.Exists(OutputPath)
            Catch ex As Exception
                LastError = "Could not save: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Writes a PDF holding the text of the DOCX at DocxPath, in reading order.</summary>
        Public Function ConvertDOCX2PDF(DocxPath As String, PdfPath As String, Overwrite As Boolean, LicenseKey As String) As Boolean
            Try
                If Not File.Exists(DocxPath) Then
                    LastError = "Input not found"
                    Return False
                End If
                If File.Exists(PdfPath) Then
                    If Not Overwrite Then
                        LastError = "Output exists already"
                        Return False
                    End If
                    File.Delete(PdfPath)
                End If
                Using ms As New MemoryStream(File.ReadAllBytes(DocxPath)), doc As WordprocessingDocument = WordprocessingDocument.Open(ms, False)
                    WritePDF(doc, PdfPath)
                End Using
                Return File.Exists(PdfPath)
            Catch ex As Exception
                LastError = "Could not convert: " & ex.Message
                Return False
            End Try
        End Function

        Private Function Parts() As List(Of OpenXmlPart)
            Dim main As MainDocumentPart = _doc.MainDocumentPart
            Dim list As New List(Of OpenXmlPart) From {main}
            list.AddRange(main.HeaderParts)
            list.AddRange(main.FooterParts)
            Return list
        End Function

        ' Replaces Placeholder in each paragraph under root. The paragraph's text is read over all its
        ' runs; the value goes where the placeholder starts and the rest of it is cut from later runs.
        Private Shared Sub ReplaceIn(root As OpenXmlElement, Placeholder As String, Value As String)
            If Value Is Nothing Then Value = ""
            Dim paras As List(Of Paragraph) = root.Descendants(Of Paragraph)().ToList()
            If TypeOf root Is Paragraph Then paras.Add(CType(root, Paragraph))
            For Each p As Paragraph In paras
                Dim from As Integer = 0
                Do
                    Dim texts As List(Of Text) = p.Descendants(Of Text)().Where(Function(t) t.Ancestors(Of Paragraph)().First() Is p).ToList()
                    Dim whole As String = String.Concat(texts.Select(Function(t) t.Text))
                    Dim pos As Integer = whole.IndexOf(Placeholder, from, StringComparison.Ordinal)
                    If pos < 0 Then Exit Do
                    Dim i As Integer = 0
                    Dim start As Integer = 0
                    Do While start + texts(i).Text.Length <= pos
                        start += texts(i).Text.Length
                        i += 1
                    Loop
                    Dim first As Text = texts(i)
                    Dim offset As Integer = pos - start
                    Dim take As Integer = System.Math.Min(Placeholder.Length, first.Text.Length - offset)
                    Dim left As Integer = Placeholder.Length - take
                    first.Text = first.Text.Substring(0, offset) & Value & first.Text.Substring(offset + take)
                    first.Space = SpaceProcessingModeValues.Preserve
                    Do While left > 0
                        i += 1
                        take = System.Math.Min(left, texts(i).Text.Length)
                        texts(i).Text = texts(i).Text.Substring(take)
                        left -= take
                    Loop
                    SplitLines(first)
                    from = pos + Value.Replace(vbCr, "").Replace(vbLf, "").Length
                Loop
            Next
        End Sub

        ' A text holding line breaks becomes text, break, text, ... in the same run.
        Private Shared Sub SplitLines(t As Text)
            If Not t.Text.Contains(vbLf) AndAlso Not t.Text.Contains(vbCr) Then Exit Sub
            Dim lines As String() = t.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            t.Text = lines(0)
            Dim last As OpenXmlElement = t
            For k As Integer = 1 To lines.Length - 1
                Dim br As New Break()
                last.InsertAfterSelf(br)
                last = br.InsertAfterSelf(New Text(lines(k)) With {.Space = SpaceProcessingModeValues.Preserve})
            Next
        End Sub

        ' The plain rendering: headers, body paragraphs and tables (as PDF tables), footers, in order.
        Private Shared Sub WritePDF(doc As WordprocessingDocument, PdfPath As String)
            Dim main As MainDocumentPart = doc.MainDocumentPart
            Dim font As New iTextSharp.text.Font(iTextSharp.text.pdf.BaseFont.CreateFont(iTextSharp.text.pdf.BaseFont.HELVETICA, iTextSharp.text.pdf.BaseFont.CP1252, iTextSharp.text.pdf.BaseFont.NOT_EMBEDDED), 10)
            Using fs As New FileStream(PdfPath, FileMode.Create)
                Dim pdf As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 50, 50, 50, 50)
                Dim writer As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(pdf, fs)
                pdf.Open()
                Dim blocks As New List(Of OpenXmlElement)
                For Each h As HeaderPart In main.HeaderParts
                    blocks.AddRange(h.RootElement.Elements())
                Next
                blocks.AddRange(main.Document.Body.Elements())
                For Each f As FooterPart In main.FooterParts
                    blocks.AddRange(f.RootElement.Elements())
                Next
                For Each block As OpenXmlElement In blocks
                    If TypeOf block Is Paragraph Then
                        pdf.Add(New iTextSharp.text.Paragraph(ParagraphText(block), font))
                    ElseIf TypeOf block Is Table Then
                        Dim rows As List(Of TableRow) = block.Elements(Of TableRow)().ToList()
                        Dim cols As Integer = System.Math.Max(1, rows.Select(Function(r) r.Elements(Of TableCell)().Count()).DefaultIfEmpty(1).Max())
                        Dim ptable As New iTextSharp.text.pdf.PdfPTable(cols) With {.WidthPercentage = 100}
                        For Each r As TableRow In rows
                            Dim cells As List(Of TableCell) = r.Elements(Of TableCell)().ToList()
                            For c As Integer = 0 To cols - 1
                                Dim txt As String = If(c < cells.Count, String.Join(vbLf, cells(c).Elements(Of Paragraph)().Select(Function(p) ParagraphText(p))), "")
                                ptable.AddCell(New iTextSharp.text.Phrase(txt, font))
                            Next
                        Next
                        pdf.Add(ptable)
                    End If
                Next
                If blocks.Count = 0 Then pdf.Add(New iTextSharp.text.Paragraph(" ", font))
                pdf.Close()
                writer.Close()
            End Using
        End Sub

        Private Shared Function ParagraphText(p As OpenXmlElement) As String
            Dim sb As New System.Text.StringBuilder()
            For Each e As OpenXmlElement In p.Descendants()
                If TypeOf e Is Text Then
                    sb.Append(CType(e, Text).Text)
                ElseIf TypeOf e Is Break OrElse TypeOf e Is CarriageReturn Then
                    sb.Append(vbLf)
                ElseIf TypeOf e Is TabChar Then
                    sb.Append(vbTab)
                End If
            Next
            Return If(sb.Length = 0, " ", sb.ToString())
        End Function

    End Class

End Namespace
