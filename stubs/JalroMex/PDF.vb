' STAND-IN: a small working replacement for the outside PDF engine "JalroMex.NET.PDF", which is not
' in the code and not served as a package. Only the members the library calls, written from its
' calls; the work is done with iTextSharp (iTextSharp.LGPLv2.Core): file attachments are really
' listed, read and embedded, the invoice XML is embedded with the XMP metadata of an e-invoice PDF,
' PDFs are really signed (StubPdfSigning), text is really set into a PDF. Converting to PDF/A and
' printing are renderer/device work: the stand-in writes a plain readable PDF from the input
' (it claims PDF/A-3B in the XMP but does not convert colours or fonts) and, for printing, only
' reports what it would print. Licensed answers "not licensed" for every key; the work members
' check no licence of their own but SignPDF, which XML.SignPDF calls without a gate.
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace JalroMex.NET

    Public Class PDF

        ''' <summary>The engine's licence state. No key and no member sets it.</summary>
        Private Shared _licensed As Boolean = False

        Private _LastError As String = ""
        Private _LastErrorCode As Integer = 0

        ''' <summary>One embedded file as read from a PDF.</summary>
        Public Structure File_Attachment
            Public FileName As String
            Public FileBytes As Byte()
        End Structure

        ''' <summary>One file to embed into a PDF.</summary>
        Public Structure FileAttachment
            Public FileCompletePath As String
        End Structure

        ''' <summary>The callers pass (False, "" or their key); the stand-in keeps neither.</summary>
        Public Sub New(Flag As Boolean, LicenseKey As String)
        End Sub

        ''' <summary>Not licensed, whatever the key.</summary>
        Public Function Licensed(LicenseKey As String) As Boolean
            Return _licensed
        End Function

        Public ReadOnly Property LastError As String
            Get
                Return _LastError
            End Get
        End Property

        Public ReadOnly Property Last_Error As String
            Get
                Return _LastError
            End Get
        End Property

        ''' <summary>0 no error, 1 input missing, 2 not licensed, 3 output not allowed, 4 PDF work failed, 5 no certificate.</summary>
        Public ReadOnly Property Last_Error_Code As Integer
            Get
                Return _LastErrorCode
            End Get
        End Property

        Private Function Fail(Code As Integer, Message As String) As Boolean
            _LastErrorCode = Code
            _LastError = Message
            Return False
        End Function

        Private Sub ClearError()
            _LastError = ""
            _LastErrorCode = 0
        End Sub

        Private Shared Function OpenReader(Path As String, Password As String) As PdfReader
            If String.IsNullOrEmpty(Password) Then Return New PdfReader(File.ReadAllBytes(Path))
            Return New PdfReader(File.ReadAllBytes(Path), Encoding.UTF8.GetBytes(Password))
        End Function

        ''' <summary>Loads the standard fonts once, so that the first job does not pay for it.</summary>
        Public Sub DoStartupWork()
            BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.WINANSI, False)
            BaseFont.CreateFont(BaseFont.COURIER, BaseFont.WINANSI, False)
        End Sub

        ''' <summary>The stand-in holds no open document between calls; clears the last error.</summary>
        Public Sub UnloadAll()
            ClearError()
        End Sub

#Region "Attachments"
        ''' <summary>
        ''' The embedded files of the PDF (document-level EmbeddedFiles name tree, then file
        ''' attachment annotations). With ReadFileBytes False only the names are filled. Returns an
        ''' empty array when the PDF holds none or cannot be read (LastError tells).
        ''' ForceLiveCycleMode is not used.
        ''' </summary>
        Public Function FileAttachments(InputPDF As String, OwnerPass As String, ForceLiveCycleMode As Boolean, LicenseKey As String, ReadFileBytes As Boolean) As File_Attachment()
            ClearError()
            Dim result As New List(Of File_Attachment)()
            If String.IsNullOrEmpty(InputPDF) OrElse Not File.Exists(InputPDF) Then
                Fail(1, "PDF file not found: " & InputPDF)
                Return result.ToArray()
            End If
            Try
                Dim reader As PdfReader = OpenReader(InputPDF, OwnerPass)
                Dim names As PdfDictionary = TryCast(PdfReader.GetPdfObject(reader.Catalog.Get(PdfName.Names)), PdfDictionary)
                If names IsNot Nothing Then
                    Dim tree As PdfDictionary = TryCast(PdfReader.GetPdfObject(names.Get(PdfName.Embeddedfiles)), PdfDictionary)
                    If tree IsNot Nothing Then ReadNameTree(tree, result, ReadFileBytes)
                End If
                For p As Integer = 1 To reader.NumberOfPages
                    Dim annots As PdfArray = TryCast(PdfReader.GetPdfObject(reader.GetPageN(p).Get(PdfName.Annots)), PdfArray)
                    If annots Is Nothing Then Continue For
                    For Each a As PdfObject In annots.ArrayList
                        Dim annot As PdfDictionary = TryCast(PdfReader.GetPdfObject(a), PdfDictionary)
                        If annot IsNot Nothing AndAlso PdfName.Fileattachment.Equals(annot.Get(PdfName.Subtype)) Then
                            AddFileSpec(TryCast(PdfReader.GetPdfObject(annot.Get(PdfName.Fs)), PdfDictionary), result, ReadFileBytes)
                        End If
                    Next
                Next
                reader.Close()
            Catch ex As Exception
                Fail(4, ex.Message)
            End Try
            Return result.ToArray()
        End Function

        Private Shared Sub ReadNameTree(node As PdfDictionary, result As List(Of File_Attachment), readBytes As Boolean)
            Dim pairs As PdfArray = TryCast(PdfReader.GetPdfObject(node.Get(PdfName.Names)), PdfArray)
            If pairs IsNot Nothing Then
                For i As Integer = 1 To pairs.Size - 1 Step 2
                    AddFileSpec(TryCast(PdfReader.GetPdfObject(pairs(i)), PdfDictionary), result, readBytes)
                Next
            End If
            Dim kids As PdfArray = TryCast(PdfReader.GetPdfObject(node.Get(PdfName.Kids)), PdfArray)
            If kids IsNot Nothing Then
                For Each k As PdfObject In kids.ArrayList
                    Dim kid As PdfDictionary = TryCast(PdfReader.GetPdfObject(k), PdfDictionary)
                    If kid IsNot Nothing Then ReadNameTree(kid, result, readBytes)
                Next
            End If
        End Sub

        Private Shared Sub AddFileSpec(spec As PdfDictionary, result As List(Of File_Attachment), readBytes As Boolean)
            If spec Is Nothing Then Return
            Dim one As New File_Attachment()
            Dim name As PdfString = TryCast(PdfReader.GetPdfObject(spec.Get(PdfName.Uf)), PdfString)
            If name Is Nothing Then name = TryCast(PdfReader.GetPdfObject(spec.Get(PdfName.F)), PdfString)
            one.FileName = If(name Is Nothing, "", name.ToUnicodeString())
            one.FileBytes = New Byte() {}
            Dim ef As PdfDictionary = TryCast(PdfReader.GetPdfObject(spec.Get(New PdfName("EF"))), PdfDictionary)
            If ef IsNot Nothing AndAlso readBytes Then
                Dim stream As PrStream = TryCast(PdfReader.GetPdfObject(If(ef.Get(PdfName.Uf), ef.Get(PdfName.F))), PrStream)
                If stream IsNot Nothing Then one.FileBytes = PdfReader.GetStreamBytes(stream)
            End If
            result.Add(one)
        End Sub

        ''' <summary>
        ''' Embeds the files into InputPDF and writes OutputPDF (may be the input file; an other,
        ''' existing output needs DoOverWrite). The callers pass ("", False, -1, "1p0", Nothing) for
        ''' Password, ReservedFlag, ZUGFeRDProfile, ZUGFeRDVersion and KOSIT: a Password opens an
        ''' encrypted input, the others are not used. Non-empty Author..Producer set the document
        ''' information.
        ''' </summary>
        Public Function AddAttachments2PDF(InputPDF As String, Attachments() As FileAttachment, OutputPDF As String, DoOverWrite As Boolean,
                                           Password As String, ReservedFlag As Boolean, ZUGFeRDProfile As Long, ZUGFeRDVersion As String, KOSIT As Object,
                                           Author As String, Title As String, Subject As String, Keywords As String, Creator As String, Producer As String) As Boolean
            ClearError()
            If Not CheckInOut(InputPDF, OutputPDF, DoOverWrite) Then Return False
            Try
                Dim reader As PdfReader = OpenReader(InputPDF, Password)
                Dim output As New MemoryStream()
                Dim stamper As New PdfStamper(reader, output)
                For Each a As FileAttachment In If(Attachments, New FileAttachment() {})
                    If String.IsNullOrEmpty(a.FileCompletePath) OrElse Not File.Exists(a.FileCompletePath) Then Continue For
                    AssociatedFiles(reader).Add(Embed(stamper, File.ReadAllBytes(a.FileCompletePath), Path.GetFileName(a.FileCompletePath), "Unspecified", MimeOf(a.FileCompletePath)))
                Next
                SetInfo(stamper, reader, Author, Title, Subject, Keywords, Creator, Producer)
                stamper.Close()
                reader.Close()
                File.WriteAllBytes(OutputPath(InputPDF, OutputPDF), output.ToArray())
                Return True
            Catch ex As Exception
                Return Fail(4, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Embeds the invoice XML (and AdditionalFile / AdditionalFiles as supplements) into the PDF
        ''' as an e-invoice: file spec with AFRelationship Alternative, MIME text/xml, catalog /AF,
        ''' and XMP metadata with pdfaid (part 3, B), the PDF/A extension schema and the invoice
        ''' schema (DocumentType INVOICE, DocumentFileName, Version, ConformanceLevel).
        ''' ZUGFeRDVersion "1p0" gives ZUGFeRD 1.0 (ZUGFeRD-invoice.xml, urn:ferd), "2p0" ZUGFeRD 2.0
        ''' (zugferd-invoice.xml), any other Factur-X 1.0 (factur-x.xml); ZUGFeRDProfile 0 BASIC,
        ''' 1 COMFORT / EN 16931, 2 EXTENDED. Password opens an encrypted input; ReservedFlag and
        ''' KOSIT (the caller's XML object) are not used.
        ''' </summary>
        Public Function AddZUGFeRD2PDF(InputPDF As String, XMLPath As String, OutputPDF As String, ZUGFeRDProfile As Long, ZUGFeRDVersion As String,
                                       DoOverWrite As Boolean, Password As String, ReservedFlag As Boolean, AdditionalFile As String, AdditionalFiles() As String,
                                       KOSIT As Object, Author As String, Title As String, Subject As String, Keywords As String, Creator As String, Producer As String) As Boolean
            ClearError()
            If String.IsNullOrEmpty(XMLPath) OrElse Not File.Exists(XMLPath) Then Return Fail(1, "XML file not found: " & XMLPath)
            If Not CheckInOut(InputPDF, OutputPDF, DoOverWrite) Then Return False

            Dim version As String = LCase(Trim(If(ZUGFeRDVersion, "")))
            Dim ns As String, prefix As String, fileName As String, schemaVersion As String, schemaName As String
            Dim level As String
            Select Case ZUGFeRDProfile
                Case 0 : level = "BASIC"
                Case 2 : level = "EXTENDED"
                Case Else : level = If(version = "1p0", "COMFORT", "EN 16931")
            End Select
            If version = "1p0" Then
                ns = "urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#" : prefix = "zf" : fileName = "ZUGFeRD-invoice.xml" : schemaVersion = "1.0" : schemaName = "ZUGFeRD PDFA Extension Schema"
            ElseIf version = "2p0" Then
                ns = "urn:zugferd:pdfa:CrossIndustryDocument:invoice:2p0#" : prefix = "fx" : fileName = "zugferd-invoice.xml" : schemaVersion = "2p0" : schemaName = "ZUGFeRD PDFA Extension Schema"
            Else
                ns = "urn:factur-x:pdfa:CrossIndustryDocument:invoice:1p0#" : prefix = "fx" : fileName = "factur-x.xml" : schemaVersion = "1.0" : schemaName = "Factur-X PDFA Extension Schema"
            End If

            Try
                Dim reader As PdfReader = OpenReader(InputPDF, Password)
                Dim output As New MemoryStream()
                Dim stamper As New PdfStamper(reader, output)
                Dim af As PdfArray = AssociatedFiles(reader)
                af.Add(Embed(stamper, File.ReadAllBytes(XMLPath), fileName, "Alternative", "text/xml"))
                Dim extra As New List(Of String)(If(AdditionalFiles, New String() {}))
                If Not String.IsNullOrEmpty(AdditionalFile) Then extra.Insert(0, AdditionalFile)
                For Each f As String In extra
                    If Not String.IsNullOrEmpty(f) AndAlso File.Exists(f) Then af.Add(Embed(stamper, File.ReadAllBytes(f), Path.GetFileName(f), "Supplement", MimeOf(f)))
                Next
                Dim info As IDictionary(Of String, String) = SetInfo(stamper, reader, Author, Title, Subject, Keywords, Creator, Producer)
                Dim invoiceSchema As String =
                    "<rdf:Description rdf:about="""" xmlns:" & prefix & "=""" & ns & """>" &
                    "<" & prefix & ":DocumentType>INVOICE</" & prefix & ":DocumentType>" &
                    "<" & prefix & ":DocumentFileName>" & fileName & "</" & prefix & ":DocumentFileName>" &
                    "<" & prefix & ":Version>" & schemaVersion & "</" & prefix & ":Version>" &
                    "<" & prefix & ":ConformanceLevel>" & level & "</" & prefix & ":ConformanceLevel>" &
                    "</rdf:Description>" & ExtensionSchema(schemaName, ns, prefix)
                stamper.XmpMetadata = Xmp(info, invoiceSchema)
                stamper.Close()
                reader.Close()
                File.WriteAllBytes(OutputPath(InputPDF, OutputPDF), output.ToArray())
                Return True
            Catch ex As Exception
                Return Fail(4, ex.Message)
            End Try
        End Function

        ''' <summary>Embeds one file (document level) and returns its file specification reference.</summary>
        Private Shared Function Embed(stamper As PdfStamper, bytes As Byte(), name As String, relationship As String, mime As String) As PdfIndirectReference
            Dim params As New PdfDictionary()
            params.Put(PdfName.Moddate, New PdfDate(DateTime.Now))
            params.Put(New PdfName("Size"), New PdfNumber(bytes.Length))
            Dim spec As PdfFileSpecification = PdfFileSpecification.FileEmbedded(stamper.Writer, name, name, bytes, mime, params, PdfStream.BEST_COMPRESSION)
            spec.Put(PdfName.Uf, New PdfString(name, PdfObject.TEXT_UNICODE))
            spec.Put(New PdfName("AFRelationship"), New PdfName(relationship))
            stamper.AddFileAttachment(name, spec)
            Return spec.Reference
        End Function

        ''' <summary>The catalog's /AF array (associated files), made when missing.</summary>
        Private Shared Function AssociatedFiles(reader As PdfReader) As PdfArray
            Dim af As PdfArray = TryCast(PdfReader.GetPdfObject(reader.Catalog.Get(New PdfName("AF"))), PdfArray)
            If af Is Nothing Then
                af = New PdfArray()
                reader.Catalog.Put(New PdfName("AF"), af)
            End If
            Return af
        End Function

        Private Shared Function MimeOf(path As String) As String
            Select Case LCase(IO.Path.GetExtension(path))
                Case ".xml" : Return "text/xml"
                Case ".pdf" : Return "application/pdf"
                Case ".txt", ".csv" : Return "text/plain"
                Case ".png" : Return "image/png"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case Else : Return "application/octet-stream"
            End Select
        End Function
#End Region

#Region "Metadata and PDF/A"
        ''' <summary>The XMP metadata of the PDF as text, "" when it has none (LastError tells why).</summary>
        Public Function PDF_Metadata(InputPDF As String, LicenseKey As String) As String
            ClearError()
            If String.IsNullOrEmpty(InputPDF) OrElse Not File.Exists(InputPDF) Then Fail(1, "PDF file not found: " & InputPDF) : Return ""
            Try
                Dim reader As PdfReader = OpenReader(InputPDF, "")
                Dim xmp() As Byte = reader.Metadata
                reader.Close()
                If xmp Is Nothing OrElse xmp.Length = 0 Then Fail(4, "The PDF has no XMP metadata") : Return ""
                Return Encoding.UTF8.GetString(xmp).TrimStart(ChrW(&HFEFF))
            Catch ex As Exception
                Fail(4, ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the PDF with PDF/A-3B identification in its XMP metadata (no colour or font
        ''' conversion). The callers pass six empty strings; non-empty ones set author, title,
        ''' subject, keywords, creator and producer.
        ''' </summary>
        Public Function ConvertPDF2PDFA(InputPDF As String, OutputPDF As String, LicenseKey As String,
                                        Author As String, Title As String, Subject As String, Keywords As String, Creator As String, Producer As String) As Boolean
            ClearError()
            If Not CheckInOut(InputPDF, OutputPDF, True) Then Return False
            Try
                Dim reader As PdfReader = OpenReader(InputPDF, "")
                Dim output As New MemoryStream()
                Dim stamper As New PdfStamper(reader, output)
                stamper.XmpMetadata = Xmp(SetInfo(stamper, reader, Author, Title, Subject, Keywords, Creator, Producer), "")
                stamper.Close()
                reader.Close()
                File.WriteAllBytes(OutputPath(InputPDF, OutputPDF), output.ToArray())
                Return True
            Catch ex As Exception
                Return Fail(4, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Writes the image (every page of a multi-page TIFF) into a PDF, one page per image at its
        ''' own size, with PDF/A-3B identification when ForcePDFA.
        ''' </summary>
        Public Function ConvertIMG2PDFA(InputIMG As String, OutputPDF As String, LicenseKey As String, ForcePDFA As Boolean) As Boolean
            ClearError()
            If String.IsNullOrEmpty(InputIMG) OrElse Not File.Exists(InputIMG) Then Return Fail(1, "Image file not found: " & InputIMG)
            If String.IsNullOrEmpty(OutputPDF) Then Return Fail(3, "No output file")
            Try
                Dim bytes() As Byte = File.ReadAllBytes(InputIMG)
                Dim images As New List(Of Image)()
                Dim ext As String = LCase(Path.GetExtension(InputIMG))
                If ext = ".tif" OrElse ext = ".tiff" Then
                    Dim ra As New RandomAccessFileOrArray(bytes)
                    For i As Integer = 1 To iTextSharp.text.pdf.codec.TiffImage.GetNumberOfPages(ra)
                        images.Add(iTextSharp.text.pdf.codec.TiffImage.GetTiffImage(ra, i))
                    Next
                Else
                    images.Add(Image.GetInstance(bytes))
                End If
                Dim output As New MemoryStream()
                Dim doc As New Document()
                Dim writer As PdfWriter = PdfWriter.GetInstance(doc, output)
                doc.SetMargins(0, 0, 0, 0)
                For Each img As Image In images
                    doc.SetPageSize(New Rectangle(img.ScaledWidth, img.ScaledHeight))
                    If Not doc.IsOpen() Then doc.Open() Else doc.NewPage()
                    img.SetAbsolutePosition(0, 0)
                    doc.Add(img)
                Next
                doc.AddTitle(Path.GetFileName(InputIMG))
                If ForcePDFA Then writer.XmpMetadata = Xmp(Nothing, "", Path.GetFileName(InputIMG))
                doc.Close()
                File.WriteAllBytes(OutputPDF, output.ToArray())
                Return True
            Catch ex As Exception
                Return Fail(4, ex.Message)
            End Try
        End Function

        ''' <summary>Sets the non-empty values into the document information; returns the whole of it.</summary>
        Private Shared Function SetInfo(stamper As PdfStamper, reader As PdfReader, Author As String, Title As String, Subject As String, Keywords As String, Creator As String, Producer As String) As IDictionary(Of String, String)
            Dim info As New System.util.NullValueDictionary(Of String, String)()
            If reader.Info IsNot Nothing Then
                For Each kv In reader.Info
                    info(kv.Key) = kv.Value
                Next
            End If
            If Not String.IsNullOrEmpty(Author) Then info("Author") = Author
            If Not String.IsNullOrEmpty(Title) Then info("Title") = Title
            If Not String.IsNullOrEmpty(Subject) Then info("Subject") = Subject
            If Not String.IsNullOrEmpty(Keywords) Then info("Keywords") = Keywords
            If Not String.IsNullOrEmpty(Creator) Then info("Creator") = Creator
            If Not String.IsNullOrEmpty(Producer) Then info("Producer") = Producer
            stamper.MoreInfo = info
            Return info
        End Function

        Private Shared Function XmlText(s As String) As String
            Return System.Security.SecurityElement.Escape(If(s, ""))
        End Function

        ''' <summary>XMP packet with PDF/A-3B identification, document information and Extra descriptions.</summary>
        Private Shared Function Xmp(info As IDictionary(Of String, String), extra As String, Optional fallbackTitle As String = "") As Byte()
            Dim get1 = Function(k As String) As String
                           Dim v As String = Nothing
                           If info IsNot Nothing AndAlso info.TryGetValue(k, v) Then Return v
                           Return ""
                       End Function
            Dim title As String = get1("Title")
            If title = "" Then title = fallbackTitle
            Dim now As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
            Dim sb As New StringBuilder()
            sb.Append("<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>")
            sb.Append("<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">")
            sb.Append("<rdf:Description rdf:about="""" xmlns:pdfaid=""http://www.aiim.org/pdfa/ns/id/""><pdfaid:part>3</pdfaid:part><pdfaid:conformance>B</pdfaid:conformance></rdf:Description>")
            sb.Append("<rdf:Description rdf:about="""" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:format>application/pdf</dc:format>")
            sb.Append("<dc:title><rdf:Alt><rdf:li xml:lang=""x-default"">" & XmlText(title) & "</rdf:li></rdf:Alt></dc:title>")
            If get1("Author") <> "" Then sb.Append("<dc:creator><rdf:Seq><rdf:li>" & XmlText(get1("Author")) & "</rdf:li></rdf:Seq></dc:creator>")
            If get1("Subject") <> "" Then sb.Append("<dc:description><rdf:Alt><rdf:li xml:lang=""x-default"">" & XmlText(get1("Subject")) & "</rdf:li></rdf:Alt></dc:description>")
            sb.Append("</rdf:Description>")
            sb.Append("<rdf:Description rdf:about="""" xmlns:pdf=""http://ns.adobe.com/pdf/1.3/""><pdf:Producer>" & XmlText(If(get1("Producer") <> "", get1("Producer"), "JalroMex.NET.PDF stand-in")) & "</pdf:Producer>")
            If get1("Keywords") <> "" Then sb.Append("<pdf:Keywords>" & XmlText(get1("Keywords")) & "</pdf:Keywords>")
            sb.Append("</rdf:Description>")
            sb.Append("<rdf:Description rdf:about="""" xmlns:xmp=""http://ns.adobe.com/xap/1.0/""><xmp:CreateDate>" & now & "</xmp:CreateDate><xmp:ModifyDate>" & now & "</xmp:ModifyDate><xmp:MetadataDate>" & now & "</xmp:MetadataDate>")
            If get1("Creator") <> "" Then sb.Append("<xmp:CreatorTool>" & XmlText(get1("Creator")) & "</xmp:CreatorTool>")
            sb.Append("</rdf:Description>")
            sb.Append(extra)
            sb.Append("</rdf:RDF></x:xmpmeta><?xpacket end=""w""?>")
            Return Encoding.UTF8.GetBytes(sb.ToString())
        End Function

        ''' <summary>The PDF/A extension schema description that declares the invoice schema.</summary>
        Private Shared Function ExtensionSchema(name As String, ns As String, prefix As String) As String
            Dim prop = Function(n As String, d As String) "<rdf:li rdf:parseType=""Resource""><pdfaProperty:name>" & n & "</pdfaProperty:name><pdfaProperty:valueType>Text</pdfaProperty:valueType><pdfaProperty:category>external</pdfaProperty:category><pdfaProperty:description>" & d & "</pdfaProperty:description></rdf:li>"
            Return "<rdf:Description rdf:about="""" xmlns:pdfaExtension=""http://www.aiim.org/pdfa/ns/extension/"" xmlns:pdfaSchema=""http://www.aiim.org/pdfa/ns/schema#"" xmlns:pdfaProperty=""http://www.aiim.org/pdfa/ns/property#"">" &
                "<pdfaExtension:schemas><rdf:Bag><rdf:li rdf:parseType=""Resource"">" &
                "<pdfaSchema:schema>" & name & "</pdfaSchema:schema><pdfaSchema:namespaceURI>" & ns & "</pdfaSchema:namespaceURI><pdfaSchema:prefix>" & prefix & "</pdfaSchema:prefix>" &
                "<pdfaSchema:property><rdf:Seq>" &
                prop("DocumentFileName", "name of the embedded XML invoice file") & prop("DocumentType", "INVOICE") &
                prop("Version", "The actual version of the standard applying to the embedded XML document") & prop("ConformanceLevel", "The conformance level of the embedded XML document") &
                "</rdf:Seq></pdfaSchema:property></rdf:li></rdf:Bag></pdfaExtension:schemas></rdf:Description>"
        End Function
#End Region

#Region "Text, print, hash"
        ''' <summary>
        ''' Sets the text into a PDF (A4, 2 cm margins) and writes OutputFile. Font_name picks one of
        ''' the standard fonts (Courier, the default, Helvetica/Arial, Times); Font_Size defaults to
        ''' 10 pt, Line_Distance (the leading, pt) to 1.2 x size. A letterhead PDF is laid under the
        ''' first page, or under every page unless LetterheadOnFirstPageOnly.
        ''' </summary>
        Public Function Ascii2PDF(AsciiText As String, OutputFile As String, Font_name As String, Font_Size As Double, Line_Distance As Double,
                                  LetterHeadPath As String, LetterheadOnFirstPageOnly As Boolean) As Boolean
            ClearError()
            If String.IsNullOrEmpty(OutputFile) Then Return Fail(3, "No output file")
            Try
                Dim size As Single = CSng(If(Font_Size > 0, Font_Size, 10))
                Dim fontName As String = BaseFont.COURIER
                Dim lname As String = LCase(If(Font_name, ""))
                If lname.Contains("helvetica") OrElse lname.Contains("arial") Then fontName = BaseFont.HELVETICA
                If lname.Contains("times") Then fontName = BaseFont.TIMES_ROMAN
                Dim font As New Font(BaseFont.CreateFont(fontName, BaseFont.WINANSI, False), size)

                Dim output As New MemoryStream()
                Dim doc As New Document(PageSize.A4, 56.7F, 56.7F, 56.7F, 56.7F)
                Dim writer As PdfWriter = PdfWriter.GetInstance(doc, output)
                Dim letterhead As PdfReader = Nothing
                If Not String.IsNullOrEmpty(LetterHeadPath) AndAlso File.Exists(LetterHeadPath) Then
                    letterhead = New PdfReader(File.ReadAllBytes(LetterHeadPath))
                    writer.PageEvent = New Letterhead(writer.GetImportedPage(letterhead, 1), LetterheadOnFirstPageOnly)
                End If
                doc.Open()
                Dim leading As Single = CSng(If(Line_Distance > 0, Line_Distance, size * 1.2))
                For Each line As String In Replace(If(AsciiText, ""), vbCrLf, vbLf).Split(ControlChars.Lf)
                    doc.Add(New Paragraph(leading, If(line = "", " ", line), font))
                Next
                doc.Close()
                If letterhead IsNot Nothing Then letterhead.Close()
                File.WriteAllBytes(OutputFile, output.ToArray())
                Return True
            Catch ex As Exception
                Return Fail(4, ex.Message)
            End Try
        End Function

        Private Class Letterhead
            Inherits PdfPageEventHelper
            Private ReadOnly _page As PdfImportedPage
            Private ReadOnly _firstOnly As Boolean
            Public Sub New(page As PdfImportedPage, firstOnly As Boolean)
                _page = page
                _firstOnly = firstOnly
            End Sub
            Public Overrides Sub OnEndPage(writer As PdfWriter, document As Document)
                If _firstOnly AndAlso writer.PageNumber > 1 Then Return
                writer.DirectContentUnder.AddTemplate(_page, 0, 0)
            End Sub
        End Class

        ''' <summary>
        ''' No printer is driven: checks that the PDF opens and the page range fits, fills
        ''' PrinterName (when empty) and PrintTitle, and tells in LastError what it would have
        ''' printed. StartPage/EndPage -1 mean first/last page. AutoRotate and AutoScaling are not used.
        ''' </summary>
        Public Function PrintPDFDocument(FileName As String, LicenseKey As String, ByRef PrinterName As String, AutoRotate As Boolean, AutoScaling As Boolean,
                                         ByRef PrintTitle As String, Password As String, StartPage As Integer, EndPage As Integer) As Boolean
            ClearError()
            If String.IsNullOrEmpty(FileName) OrElse Not File.Exists(FileName) Then Return Fail(1, "PDF file not found: " & FileName)
            Try
                Dim reader As PdfReader = OpenReader(FileName, Password)
                Dim pages As Integer = reader.NumberOfPages
                If reader.Info IsNot Nothing AndAlso reader.Info.ContainsKey("Title") Then PrintTitle = reader.Info("Title")
                reader.Close()
                If String.IsNullOrEmpty(PrintTitle) Then PrintTitle = Path.GetFileName(FileName)
                If String.IsNullOrEmpty(PrinterName) Then PrinterName = "(default printer)"
                Dim first As Integer = If(StartPage < 1, 1, StartPage)
                Dim last As Integer = If(EndPage < 1, pages, EndPage)
                If first > pages OrElse last < first OrElse last > pages Then Return Fail(4, "Page range " & first & "-" & last & " is outside 1-" & pages)
                _LastError = "Stand-in: nothing printed; would print pages " & first & "-" & last & " of """ & PrintTitle & """ on " & PrinterName
                Return True
            Catch ex As Exception
                Return Fail(4, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' The same PDF rewritten with a new modification date and a new file ID, so that its
        ''' bytes and hash differ. Nothing when it cannot be read.
        ''' </summary>
        Public Function ChangePDF_hashFingerPrint(InputBytes() As Byte, PDFPassword As String, LicenseKey As String) As Byte()
            ClearError()
            If InputBytes Is Nothing OrElse InputBytes.Length = 0 Then Fail(1, "No input") : Return Nothing
            Try
                Dim reader As PdfReader = If(String.IsNullOrEmpty(PDFPassword), New PdfReader(InputBytes), New PdfReader(InputBytes, Encoding.UTF8.GetBytes(PDFPassword)))
                reader.Trailer.Remove(PdfName.Id)
                Dim output As New MemoryStream()
                Dim stamper As New PdfStamper(reader, output)
                Dim info As New System.util.NullValueDictionary(Of String, String)()
                info("ModDate") = New PdfDate(DateTime.Now).ToString()
                info("JalroMexFingerPrint") = Guid.NewGuid().ToString("N")
                stamper.MoreInfo = info
                stamper.Close()
                reader.Close()
                Return output.ToArray()
            Catch ex As Exception
                Fail(4, ex.Message)
                Return Nothing
            End Try
        End Function
#End Region

#Region "Signing"
        ''' <summary>
        ''' Not licensed, nothing is signed. Signs InputPDFPath into OutputPDFPath (empty: the input
        ''' file) through StubPdfSigning with x509, or else the certificate with
        ''' CertificateSerialNumber (empty: the default one) in the current user's personal store.
        ''' Hash: SignatureHashtype 1 SHA-1, 2 SHA-256, 3 SHA-384, 5 SHA-512. The signature is
        ''' visible with an image, RenderText or a size (see StubPdfSigning.Sign).
        ''' Usedx509 and CertificateEmailAddress return the certificate used. Not used by the
        ''' stand-in: TSAURL (no time-stamp server is reached), ForceSettingsGUI, DoCAdES,
        ''' IncludeCRL, PIN (no card), StichOnTopOfEachOther (text goes under the image anyway).
        ''' </summary>
        Public Function SignPDF(InputPDFPath As String, LicenseKey As String, CertificateSerialNumber As String, SignatureHashtype As Integer,
                                SignReason As String, SignContact As String, SignLocation As String, OutputPDFPath As String, SignatureImagePath As String,
                                SignatureLeft As Double, SignatureTop As Double, SignatureWidth As Double, SignatureHeight As Double, SignPage As Integer,
                                InputPDFPassword As String, DoOverWrite As Boolean, TSAURL As String, signatureLength As Integer, SizeIsPercent As Boolean,
                                ForceSettingsGUI As Boolean, StopIfCertNotFound As Boolean, x509 As X509Certificate2, ByRef LastErrorSTR As String,
                                DoCAdES As Boolean, IncludeCRL As Boolean, PIN As String, ByRef CertificateEmailAddress As String, RenderText As String,
                                RenderOnImage As Boolean, StichOnTopOfEachOther As Boolean, ByRef Usedx509 As X509Certificate2) As Boolean
            ClearError()
            ' The library's XML.SignPDF has no gate of its own: the engine checks the key it is given.
            If Not Licensed(LicenseKey) Then LastErrorSTR = "Not licensed" : Return Fail(2, LastErrorSTR)
            If String.IsNullOrEmpty(OutputPDFPath) Then OutputPDFPath = InputPDFPath
            If Not CheckInOut(InputPDFPath, OutputPDFPath, DoOverWrite) Then LastErrorSTR = _LastError : Return False

            Dim cert As X509Certificate2 = x509
            If cert Is Nothing Then cert = StubPdfSigning.FindCertificateBySerial(CertificateSerialNumber)
            If cert Is Nothing Then
                Fail(5, "Could not find certificate: " & CertificateSerialNumber & " in store or certificate does not have private key")
                LastErrorSTR = _LastError
                Return False
            End If

            Dim err As String = ""
            If Not StubPdfSigning.Sign(InputPDFPath, OutputPDFPath, cert, SignReason, SignLocation, SignContact, RenderText, SignatureImagePath, SignPage,
                                       SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, SizeIsPercent, RenderOnImage,
                                       StubPdfSigning.HashName(SignatureHashtype), InputPDFPassword, signatureLength, err) Then
                Fail(4, err)
                LastErrorSTR = _LastError
                Return False
            End If
            Usedx509 = cert
            CertificateEmailAddress = cert.GetNameInfo(X509NameType.EmailName, False)
            LastErrorSTR = ""
            Return True
        End Function
#End Region

        ''' <summary>Input must exist; an output other than the input must not exist unless DoOverWrite.</summary>
        Private Function CheckInOut(InputPDF As String, OutputPDF As String, DoOverWrite As Boolean) As Boolean
            If String.IsNullOrEmpty(InputPDF) OrElse Not File.Exists(InputPDF) Then Return Fail(1, "PDF file not found: " & InputPDF)
            Dim target As String = OutputPath(InputPDF, OutputPDF)
            If Not DoOverWrite AndAlso File.Exists(target) AndAlso Not String.Equals(Path.GetFullPath(target), Path.GetFullPath(InputPDF), StringComparison.OrdinalIgnoreCase) Then
                Return Fail(3, target & " already exists and DoOverWrite is False")
            End If
            Return True
        End Function

        Private Shared Function OutputPath(InputPDF As String, OutputPDF As String) As String
            Return If(String.IsNullOrEmpty(OutputPDF), InputPDF, OutputPDF)
        End Function

    End Class

End Namespace
