Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports AlviNia
Imports EldeRia.EldeRia
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

' PDF forms through AlviNia.PDFForms, on a form each test makes (text fields
' "Name" and "City", radio group "Pay" with "Cash" and "Card", and an XMP packet holding one
' ftx:ControlData element).
Public Class PDFFormsTests
    Implements IDisposable

    Private Const XMP As String = "<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>" &
        "<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" &
        "<rdf:Description rdf:about="""" xmlns:ftx=""urn:test:ftx"" xmlns:control=""urn:test:control"">" &
        "<ftx:ControlData><control:Total>5</control:Total></ftx:ControlData></rdf:Description></rdf:RDF></x:xmpmeta>" &
        "<?xpacket end=""w""?>"

    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "forms_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub

    Private Function MakeForm() As String
        Directory.CreateDirectory(Dir)
        Dim file As String = Path.Combine(Dir, "form.pdf")
        Dim doc As New Document(PageSize.A4)
        Using fs As FileStream = System.IO.File.Create(file)
            Dim w As PdfWriter = PdfWriter.GetInstance(doc, fs)
            w.XmpMetadata = Encoding.UTF8.GetBytes(XMP)
            doc.Open()
            doc.Add(New Paragraph("Order"))
            Dim names() As String = {"Name", "City"}
            For i As Integer = 0 To 1
                Dim tf As New TextField(w, New Rectangle(100, 700 - i * 40, 300, 720 - i * 40), names(i))
                tf.Text = If(i = 0, "Bob", "Bonn")
                w.AddAnnotation(tf.GetTextField())
            Next
            Dim radio As PdfFormField = PdfFormField.CreateRadioButton(w, True)
            radio.FieldName = "Pay"
            radio.ValueAsName = "Cash"
            Dim opts() As String = {"Cash", "Card"}
            For j As Integer = 0 To 1
                Dim rf As New RadioCheckField(w, New Rectangle(100 + j * 50, 600, 115 + j * 50, 615), Nothing, opts(j))
                rf.Checked = (j = 0)
                radio.AddKid(rf.RadioField)
            Next
            w.AddAnnotation(radio)
            doc.Close()
        End Using
        Return file
    End Function

    ' Tests begin behind the licence check: the instance's and the engine's private flags.
    Private Shared Sub License(f As PDFForms)
        GetType(PDFForms).GetField("_Licensed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, True)
        GetType(JalroMexNewLib).GetField("_Licensed", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
    End Sub

    <Fact>
    Public Sub ReadsFieldListValueAndType()
        Dim f As New PDFForms(MakeForm())
        Assert.Equal({"Name", "City", "Pay"}, f.FormFieldNames)
        Dim type As Integer
        Assert.Equal("Bonn", f.ReadDataFromFormField("City", type))
        Assert.Equal(CInt(FormFieldTypes.Text), type)
        Assert.Equal("Cash", f.ReadDataFromFormField("Pay", type))
        Assert.Equal(CInt(FormFieldTypes.Radio), type)
    End Sub

    <Fact>
    Public Sub WritesReadOnlyFieldAndSaves()
        Dim f As New PDFForms(MakeForm())
        License(f)
        Dim out As String = Path.Combine(Dir, "out.pdf")
        Assert.Equal("Name", f.WriteData2FormField("Name", "Alice", True, 14.0))
        Assert.Equal("Pay", f.WriteData2FormField("Pay", "Card"))
        Assert.True(f.Save(out))

        Dim again As New PDFForms(out)
        Assert.Equal("Alice", again.ReadDataFromFormField("Name"))
        Assert.Equal("Card", again.ReadDataFromFormField("Pay"))
        Dim reader As New PdfReader(out)
        Dim flags As PdfNumber = reader.AcroFields.GetFieldItem("Name").GetMerged(0).GetAsNumber(PdfName.Ff)
        Assert.Equal(PdfFormField.FF_READ_ONLY, flags.IntValue And PdfFormField.FF_READ_ONLY)
        reader.Close()
    End Sub

    <Fact>
    Public Sub WritesAndReadsXmpFormData()
        Dim f As New PDFForms(MakeForm())
        License(f)
        Dim out As String = Path.Combine(Dir, "xmp.pdf")
        f.LoadPDF2Mem()
        Assert.Equal("5", f.DataFromXMPField("Total"))
        f.WriteData2XMPField("Total", "9")
        Assert.True(f.Save(out))
        Dim again As New PDFForms(out)
        again.LoadPDF2Mem()
        Assert.Equal("9", again.DataFromXMPField("Total"))
    End Sub

    <Fact>
    Public Sub SealsAndFlattensIntoNewFile()
        Dim form As String = MakeForm()
        Dim f As New PDFForms()
        License(f)
        Dim out As String = Path.Combine(Dir, "flat.pdf")
        Assert.True(f.SealAndFlatten(out, True, form))

        Dim reader As New PdfReader(out)
        Assert.Equal(0, reader.AcroFields.Fields.Count)
        ' The values are drawn by the forms that page 1 itself uses.
        Dim text As New StringBuilder()
        Dim forms As PdfDictionary = reader.GetPageN(1).GetAsDict(PdfName.Resources).GetAsDict(PdfName.Xobject)
        For Each key As PdfName In forms.Keys
            text.Append(Encoding.ASCII.GetString(PdfReader.GetStreamBytes(CType(PdfReader.GetPdfObject(forms.Get(key)), PrStream))))
        Next
        reader.Close()
        Assert.Contains("(Bonn)", text.ToString())
    End Sub

    <Fact>
    Public Sub SignsAndSaves()
        Dim f As New PDFForms(MakeForm())
        License(f)
        Dim out As String = Path.Combine(Dir, "signed.pdf")
        Dim cert As X509Certificate2 = SelfSigned()
        Dim err As String = ""
        Dim used As Object = Nothing
        Assert.True(f.Sign_And_Save("", out, True, Sign_x509:=cert, LastSignError:=err, Usedx509:=used), err)
        Assert.Equal(cert.SerialNumber, f.LastSignatureSerial)

        Dim reader As New PdfReader(out)
        Dim names As IList(Of String) = reader.AcroFields.GetSignatureNames()
        Assert.Equal(1, names.Count)
        Assert.True(reader.AcroFields.VerifySignature(names(0)).Verify())
        reader.Close()
    End Sub

    ' Mono has no CertificateRequest: the self-made certificate comes from BouncyCastle.
    Private Shared Function SelfSigned() As X509Certificate2
        Dim gen As New RsaKeyPairGenerator()
        gen.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Dim keys As AsymmetricCipherKeyPair = gen.GenerateKeyPair()
        Dim cg As New X509V3CertificateGenerator()
        cg.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(4711))
        cg.SetIssuerDN(New X509Name("CN=Forms Test"))
        cg.SetSubjectDN(New X509Name("CN=Forms Test"))
        cg.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        cg.SetNotAfter(DateTime.UtcNow.AddDays(1))
        cg.SetPublicKey(keys.Public)
        Dim made As Org.BouncyCastle.X509.X509Certificate = cg.Generate(New Asn1SignatureFactory("SHA256WITHRSA", keys.Private))
        Dim store As Pkcs12Store = New Pkcs12StoreBuilder().Build()
        store.SetKeyEntry("key", New AsymmetricKeyEntry(keys.Private), {New X509CertificateEntry(made)})
        Using ms As New MemoryStream()
            store.Save(ms, "pw".ToCharArray(), New SecureRandom())
            Return New X509Certificate2(ms.ToArray(), "pw", X509KeyStorageFlags.Exportable)
        End Using
    End Function

    <Fact>
    Public Sub UnknownFieldGivesEmptyAnswer()
        Dim f As New PDFForms(MakeForm())
        Dim type As Integer = -1
        Assert.Equal("", f.ReadDataFromFormField("Street", type))
        Assert.Equal(-1, type)
        Assert.Equal("", f.WriteData2FormField("Street", "Main St"))
    End Sub

    <Fact>
    Public Sub UnlicensedSaveAndSignRefuse()
        Dim f As New PDFForms(MakeForm(), "", False, "ABCD-1234")
        Dim out As String = Path.Combine(Dir, "no.pdf")
        Assert.False(f.Save(out))
        Dim err As String = ""
        Assert.False(f.SignAndSave("", out, True, LastSignError:=err))
        Assert.Equal("Not licensed. Contact info@vendor.example", err)
        Assert.False(New PDFForms(MakeForm()).SignAndSave("", out, True, LastSignError:=err))
        Assert.Equal("No license specified. Contact info@vendor.example", err)
        Assert.False(File.Exists(out))
    End Sub

End Class
