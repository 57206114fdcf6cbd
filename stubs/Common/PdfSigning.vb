' STAND-IN support: the PDF signing shared by the stand-ins of the outside PDF engines
' (JalroMex.NET.PDF.SignPDF and the form engine's signing), which are not in the code and not
' served as a package. It really signs: an approval signature (adbe.pkcs7.detached, PKCS#7 made
' with iTextSharp's PdfPkcs7) over the byte ranges of the PDF, with reason, location, contact and
' an optional visible appearance (text and/or image) on one page.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Module StubPdfSigning

    ''' <summary>
    ''' Hash name for the engines' integer hash codes: 1 SHA-1, 2 SHA-256, 3 SHA-384, 5 SHA-512,
    ''' anything else SHA-256.
    ''' </summary>
    Public Function HashName(SignatureHashtype As Integer) As String
        Select Case SignatureHashtype
            Case 1 : Return "SHA-1"
            Case 3 : Return "SHA-384"
            Case 5 : Return "SHA-512"
            Case Else : Return "SHA-256"
        End Select
    End Function

    ''' <summary>
    ''' The certificate with that serial number (spaces ignored, any case) and a private key from
    ''' the current user's personal store (for an empty serial the first one there with a private
    ''' key: the default certificate), or Nothing.
    ''' </summary>
    Public Function FindCertificateBySerial(SerialNumber As String) As X509Certificate2
        Dim serial As String = If(SerialNumber, "").Replace(" ", "").ToUpperInvariant()
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Try
            For Each c As X509Certificate2 In store.Certificates
                If (serial = "" OrElse c.SerialNumber.ToUpperInvariant().TrimStart("0"c) = serial.TrimStart("0"c)) AndAlso c.HasPrivateKey Then Return c
            Next
        Finally
            store.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>Signs the PDF file at InputPath; see the other overload.</summary>
    Public Function Sign(InputPath As String, OutputPath As String, Certificate As X509Certificate2,
                         Optional Reason As String = "", Optional Location As String = "", Optional Contact As String = "",
                         Optional VisibleText As String = "", Optional ImagePath As String = "", Optional Page As Integer = 1,
                         Optional Left As Double = 0, Optional Top As Double = 0, Optional Width As Double = 0, Optional Height As Double = 0,
                         Optional SizeIsPercent As Boolean = False, Optional RenderOnImage As Boolean = False,
                         Optional HashAlgorithm As String = "SHA-256", Optional Password As String = "",
                         Optional SignatureLength As Integer = 30000, Optional ByRef LastError As String = "") As Boolean
        If InputPath Is Nothing OrElse Not File.Exists(InputPath) Then
            LastError = "Input file not found: " & InputPath
            Return False
        End If
        Return Sign(File.ReadAllBytes(InputPath), OutputPath, Certificate, Reason, Location, Contact, VisibleText, ImagePath, Page,
                    Left, Top, Width, Height, SizeIsPercent, RenderOnImage, HashAlgorithm, Password, SignatureLength, LastError)
    End Function

    ''' <summary>
    ''' Signs the PDF in InputPDF with Certificate (which must hold an RSA private key) and writes
    ''' the signed PDF to OutputPath (which may be the input file). The signature is visible when
    ''' VisibleText or ImagePath is given or Width and Height are above 0: a box on Page (clamped to
    ''' the document) at Left/Top from the page's top-left corner, Width x Height, in points or, with
    ''' SizeIsPercent, in percent of the page size (default box 200 x 60). Text and image share the
    ''' box, the image on top and the text below, or with RenderOnImage the text over the image.
    ''' Without text but visible, the box shows signer, date and reason. HashAlgorithm: "SHA-1",
    ''' "SHA-256", "SHA-384" or "SHA-512". Password opens an encrypted input. SignatureLength is the
    ''' room reserved for the PKCS#7 (bytes). Returns False with LastError set on any failure.
    ''' </summary>
    Public Function Sign(InputPDF As Byte(), OutputPath As String, Certificate As X509Certificate2,
                         Optional Reason As String = "", Optional Location As String = "", Optional Contact As String = "",
                         Optional VisibleText As String = "", Optional ImagePath As String = "", Optional Page As Integer = 1,
                         Optional Left As Double = 0, Optional Top As Double = 0, Optional Width As Double = 0, Optional Height As Double = 0,
                         Optional SizeIsPercent As Boolean = False, Optional RenderOnImage As Boolean = False,
                         Optional HashAlgorithm As String = "SHA-256", Optional Password As String = "",
                         Optional SignatureLength As Integer = 30000, Optional ByRef LastError As String = "") As Boolean
        LastError = ""
        If InputPDF Is Nothing OrElse InputPDF.Length = 0 Then LastError = "No input PDF" : Return False
        If String.IsNullOrEmpty(OutputPath) Then LastError = "No output path" : Return False
        If Certificate Is Nothing OrElse Not Certificate.HasPrivateKey Then LastError = "No certificate with a private key" : Return False
        Dim rsa As RSA = Certificate.GetRSAPrivateKey()
        If rsa Is Nothing Then LastError = "The certificate has no RSA private key" : Return False

        Try
            Dim hashAlg As New HashAlgorithmName(Replace(If(HashAlgorithm, "SHA-256"), "-", "").ToUpperInvariant())
            Dim reader As PdfReader
            If String.IsNullOrEmpty(Password) Then
                reader = New PdfReader(InputPDF)
            Else
                reader = New PdfReader(InputPDF, System.Text.Encoding.UTF8.GetBytes(Password))
            End If
            Dim chain() As Org.BouncyCastle.X509.X509Certificate = {New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(Certificate.RawData)}
            Dim signer As String = Certificate.GetNameInfo(X509NameType.SimpleName, False)
            Dim signed() As Byte

            Using output As New MemoryStream()
                Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, output, ControlChars.NullChar, Nothing, reader.AcroFields.GetSignatureNames().Count > 0)
                Dim sap As PdfSignatureAppearance = stamper.SignatureAppearance
                sap.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.SelfSigned)
                sap.Acro6Layers = True
                sap.Reason = Reason
                sap.Location = Location
                sap.Contact = Contact

                If (VisibleText & "") <> "" OrElse (ImagePath & "") <> "" OrElse (Width > 0 AndAlso Height > 0) Then
                    Dim pg As Integer = Math.Max(1, Math.Min(Page, reader.NumberOfPages))
                    Dim box As Rectangle = reader.GetPageSizeWithRotation(pg)
                    Dim l As Double = Left, t As Double = Top, w As Double = Width, h As Double = Height
                    If SizeIsPercent Then l = box.Width * l / 100 : t = box.Height * t / 100 : w = box.Width * w / 100 : h = box.Height * h / 100
                    If w <= 0 OrElse h <= 0 Then w = 200 : h = 60
                    If l = 0 AndAlso t = 0 Then l = 36 : t = box.Height - 36 - h
                    sap.SetVisibleSignature(New Rectangle(CSng(l), CSng(box.Height - t - h), CSng(l + w), CSng(box.Height - t)), pg, Nothing)
                    DrawAppearance(sap.GetLayer(2), CSng(w), CSng(h), VisibleText, ImagePath, RenderOnImage,
                                   "Digitally signed by " & signer & vbLf & "Date: " & sap.SignDate.ToString("yyyy-MM-dd HH:mm:ss zzz") & If((Reason & "") <> "", vbLf & "Reason: " & Reason, ""))
                End If

                Dim dic As New PdfSignature(PdfName.AdobePpklite, PdfName.AdbePkcs7Detached)
                dic.Date = New PdfDate(sap.SignDate)
                dic.Name = signer
                If (Reason & "") <> "" Then dic.Reason = Reason
                If (Location & "") <> "" Then dic.Location = Location
                If (Contact & "") <> "" Then dic.Contact = Contact
                sap.CryptoDictionary = dic

                Dim room As Integer = If(SignatureLength < 5000, 30000, SignatureLength)
                Dim exclusions As New System.util.NullValueDictionary(Of PdfName, Integer)()
                exclusions(PdfName.Contents) = room * 2 + 2
                sap.PreClose(exclusions)

                Dim ranges As Stream = sap.RangeStream
                Dim all As New MemoryStream()
                Dim buf(8191) As Byte
                Dim n As Integer = ranges.Read(buf, 0, buf.Length)
                While n > 0
                    all.Write(buf, 0, n)
                    n = ranges.Read(buf, 0, buf.Length)
                End While
                Dim digest() As Byte = System.Security.Cryptography.HashAlgorithm.Create(hashAlg.Name).ComputeHash(all.ToArray())

                Dim pkcs7 As New PdfPkcs7(Nothing, chain, Nothing, HashAlgorithm, False)
                Dim signTime As DateTime = sap.SignDate
                Dim attributes() As Byte = PdfPkcs7.GetAuthenticatedAttributeBytes(digest, signTime, Nothing)
                pkcs7.SetExternalDigest(rsa.SignData(attributes, hashAlg, RSASignaturePadding.Pkcs1), Nothing, "RSA")
                Dim encoded() As Byte = pkcs7.GetEncodedPkcs7(digest, signTime)
                If encoded.Length > room Then Throw New InvalidOperationException("SignatureLength " & room & " is too small (" & encoded.Length & " bytes needed)")

                Dim contents(room - 1) As Byte
                Array.Copy(encoded, contents, encoded.Length)
                Dim update As New PdfDictionary()
                update.Put(PdfName.Contents, New PdfString(contents).SetHexWriting(True))
                sap.Close(update)
                signed = output.ToArray()
            End Using
            reader.Close()

            File.WriteAllBytes(OutputPath, signed)
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    Private Sub DrawAppearance(layer As PdfTemplate, w As Single, h As Single, text As String, imagePath As String, onImage As Boolean, defaultText As String)
        Dim hasImage As Boolean = (imagePath & "") <> "" AndAlso File.Exists(imagePath)
        If (text & "") = "" AndAlso Not hasImage Then text = defaultText
        Dim hasText As Boolean = (text & "") <> ""
        Dim textBox As New Rectangle(2, 2, w - 2, h - 2)

        If hasImage Then
            Dim img As Image = Image.GetInstance(File.ReadAllBytes(imagePath))
            Dim imgBox As New Rectangle(0, 0, w, h)
            If hasText AndAlso Not onImage Then
                imgBox = New Rectangle(0, h / 2, w, h)
                textBox = New Rectangle(2, 2, w - 2, h / 2 - 2)
            End If
            img.ScaleToFit(imgBox.Width, imgBox.Height)
            img.SetAbsolutePosition(imgBox.Left + (imgBox.Width - img.ScaledWidth) / 2, imgBox.Bottom + (imgBox.Height - img.ScaledHeight) / 2)
            layer.AddImage(img)
        End If

        If hasText Then
            Dim font As New Font(BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.WINANSI, False), 0)
            font.Size = PdfSignatureAppearance.FitText(font, text, textBox, 12, PdfWriter.RUN_DIRECTION_DEFAULT)
            Dim ct As New ColumnText(layer)
            ct.SetSimpleColumn(New Phrase(text, font), textBox.Left, textBox.Bottom, textBox.Right, textBox.Top, font.Size, Element.ALIGN_LEFT)
            ct.Go()
        End If
    End Sub

End Module
