Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports AlviNia
Imports iTextSharp.text.pdf

' Jobs of class PDF (attachments, conversion, signing, folder signing, re-hash).
' Each test begins behind the licence check: it sets the licensed state itself by reflection
' (PDF's private _Licensed, ZUGFeRDCache.SomethingIsLicensed, the engine stand-in's _licensed).
' The collection keeps these process-wide flags away from tests running in parallel.
<Collection("LicenceState")>
Public Class PdfTests
    Inherits LicenceStateTests

    Private Shared ReadOnly Cert As X509Certificate2 = PdfFixtures.MakeCertificate("CN=PDF Test Signer, OU=" & Guid.NewGuid().ToString("N"))

    <Fact>
    Public Sub Sign_PDF_SignsWithTheCertificateFoundInTheStoreBySerial()
        PdfFixtures.SetLicensed(True)
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "in.pdf"), "Hello")
        Dim output As String = Path.Combine(Work, "signed.pdf")
        Dim err As String = ""
        PdfFixtures.AddToStore(Cert)
        Try
            Assert.True(AlviNia.PDF.Sign_PDF(input, "", Cert.SerialNumber, 2, "Approved", "me", "Berlin", output, LastErrorSTR:=err), err)
            Assert.False(AlviNia.PDF.Sign_PDF(Path.Combine(Work, "missing.pdf"), "", Cert.SerialNumber, 2, "x", "", "", Path.Combine(Work, "m.pdf"), LastErrorSTR:=err))
            Assert.Contains("missing.pdf", err)
            Assert.False(AlviNia.PDF.Sign_PDF(input, "", "0BAD", 2, "x", "", "", Path.Combine(Work, "u.pdf"), StopIfCertNotFound:=True, LastErrorSTR:=err))
            Assert.StartsWith("Could not find certificate: 0BAD", err)
            Assert.False(File.Exists(Path.Combine(Work, "u.pdf")))
        Finally
            PdfFixtures.RemoveFromStore(Cert)
        End Try
        Dim sig As PdfPkcs7 = PdfFixtures.OnlySignature(output)
        Assert.Equal("Approved", sig.Reason)
        Assert.Equal(Cert.SerialNumber, sig.SigningCertificate.SerialNumber.ToString(16).ToUpperInvariant().PadLeft(Cert.SerialNumber.Length, "0"c))
    End Sub

    <Fact>
    Public Sub SignPDF_SignsWithThePassedCertificateAndAVisibleText()
        PdfFixtures.SetLicensed(True)
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "in.pdf"), "Hello")
        Dim output As String = Path.Combine(Work, "signed.pdf")
        Dim err As String = "", mail As String = ""
        Dim used As X509Certificate2 = Cert
        Dim p As New AlviNia.PDF()
        Assert.True(p.SignPDF(input, "", "", 2, "Seen", "", "Here", output, "", 50, 50, 200, 60, 1, "",
                              LastErrorSTR:=err, CertificateEmailAddress:=mail, RenderText:="Signed by the test", Usedx509:=used), err)
        Assert.Equal("Here", PdfFixtures.OnlySignature(output).Location)
        Assert.Same(Cert, used)
    End Sub

    <Fact>
    Public Sub Attachments_AreCountedNamedReadAndSaved()
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "att.pdf"), "Invoice", "a.txt", "alpha", "b.xml", "<b/>")
        Dim p As New AlviNia.PDF()
        GetType(AlviNia.PDF).GetField("_Licensed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(p, True)

        Assert.Equal(2, p.AttachmentCount(input))
        Assert.Equal("b.xml", p.AttachmentName(1))
        Assert.Equal("alpha", System.Text.Encoding.ASCII.GetString(p.AttachmentBytes(0)))
        Assert.True(p.SaveAttachment(Path.Combine(Work, "copy.xml"), 1, True))
        Assert.Equal("<b/>", File.ReadAllText(Path.Combine(Work, "copy.xml")))

        Assert.Equal("", p.AttachmentName(2))
        Assert.Empty(p.AttachmentBytes(-1))
        Assert.False(p.SaveAttachment(Path.Combine(Work, "none.txt"), 7, True))
    End Sub

    <Fact>
    Public Sub Sign_PDF_in_Folder_SignsIntoDoneAndKeepsTheOriginalInOrg()
        PdfFixtures.SetLicensed(True)
        Dim folder As String = Path.Combine(Work, "batch")
        Directory.CreateDirectory(folder)
        PdfFixtures.MakePdf(Path.Combine(folder, "a.pdf"), "A")
        File.WriteAllText(Path.Combine(folder, "bad.pdf"), "no PDF")
        File.WriteAllText(Path.Combine(folder, "settings.ini"), "[Certificate]" & vbCrLf & "Serialnumber=" & Cert.SerialNumber & vbCrLf & "[Settings]" & vbCrLf & "SignReason=Batch" & vbCrLf)
        Dim err As String = ""
        PdfFixtures.AddToStore(Cert)
        Try
            Assert.True(AlviNia.PDF.Sign_PDF_in_Folder(folder, 5, "", "", 30000, err), err)
        Finally
            PdfFixtures.RemoveFromStore(Cert)
        End Try
        Assert.Equal("Batch", PdfFixtures.OnlySignature(Path.Combine(folder, "done", "a.pdf")).Reason)
        Assert.True(File.Exists(Path.Combine(folder, "org", "a.pdf")))
        Assert.False(File.Exists(Path.Combine(folder, "a.pdf")))
        ' the failed file is named in the [Error] section of the folder's settings.ini
        Assert.Equal("bad.pdf", New AlviNia.INIDatei(Path.Combine(folder, "settings.ini")).WertLesen("Error", "LastSignErrorFile"))
    End Sub

    <Fact>
    Public Sub StartSigning_WatchesTheSubfoldersUntilStopSigning()
        PdfFixtures.SetLicensed(True)
        ' One watched subfolder, named by the certificate's serial (its settings.ini names none).
        Dim watched As String = Path.Combine(Work, Cert.SerialNumber)
        Directory.CreateDirectory(watched)
        PdfFixtures.MakePdf(Path.Combine(watched, "job.pdf"), "Job")
        Dim p As New AlviNia.PDF()
        p.PDF_SignFolder = Work
        Dim stopped As Boolean = False
        AddHandler p.SigningStopped, Sub() stopped = True
        Dim err As String = ""
        PdfFixtures.AddToStore(Cert)
        Try
            p.StartSigning(err)
            Dim signed As String = Path.Combine(watched, "done", "job.pdf")
            Dim deadline As Date = Now.AddSeconds(30)
            While Not File.Exists(Path.Combine(watched, "org", "job.pdf")) AndAlso Now < deadline
                Thread.Sleep(200)
            End While
            Dim workers() As Thread = CType(GetType(AlviNia.PDF).GetField("SignThreads", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p), Thread()).Clone()
            p.StopSigning()
            Assert.True(stopped, err)
            ' the stop reaches each worker: its thread ends
            Assert.All(workers, Sub(t) Assert.True(t Is Nothing OrElse t.Join(3000)))
            Assert.Single(PdfFixtures.Signatures(signed))
        Finally
            PdfFixtures.RemoveFromStore(Cert)
        End Try
    End Sub

    <Fact>
    Public Sub ConvertDOC2PDFA_ConvertsAnImageAndRefusesOtherTypes()
        PdfFixtures.SetLicensed(True)
        Dim p As New AlviNia.PDF()
        GetType(AlviNia.PDF).GetField("_Licensed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(p, True)
        Dim jpg As String = Path.Combine(Work, "scan.jpg")
        Using bmp As New System.Drawing.Bitmap(60, 40)
            bmp.Save(jpg, System.Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim err As String = ""
        Assert.True(p.ConvertDOC2PDFA(jpg, Path.Combine(Work, "scan.pdf"), "", err), p.LastError)
        Assert.Equal(1, New PdfReader(Path.Combine(Work, "scan.pdf")).NumberOfPages)
        ' the .docx route, through an inner XML that takes this object's licence state
        Dim docx As String = DocxFiles.MakeDocx(Path.Combine(Work, "offer.docx"))
        Assert.True(p.ConvertDOC2PDFA(docx, Path.Combine(Work, "offer.pdf"), "", err), p.LastError)
        Assert.Contains("Offer 7", DocxFiles.PdfText(Path.Combine(Work, "offer.pdf")))

        File.WriteAllText(Path.Combine(Work, "note.rtf"), "{\rtf1 x}")
        Assert.False(p.ConvertDOC2PDFA(Path.Combine(Work, "note.rtf"), Path.Combine(Work, "note.pdf"), "", err))
        Assert.Equal("File if of incorrect file type", p.LastError)
    End Sub

    <Fact>
    Public Sub ChangePDF_hashFingerPrint_GivesTheSamePdfWithOtherBytes()
        Dim input() As Byte = File.ReadAllBytes(PdfFixtures.MakePdf(Path.Combine(Work, "in.pdf"), "Hash me"))
        Dim output() As Byte = AlviNia.PDF.ChangePDF_hashFingerPrint(input)
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(output, 0, 4))
        Assert.NotEqual(Convert.ToBase64String(SHA256.Create().ComputeHash(input)), Convert.ToBase64String(SHA256.Create().ComputeHash(output)))
        Assert.Equal(1, New PdfReader(output).NumberOfPages)
    End Sub

    <Fact>
    Public Sub Unlicensed_EachJobAnswersNotLicensed()
        PdfFixtures.SetLicensed(False)
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "in.pdf"), "Hello", "a.txt", "alpha")
        Dim err As String = ""
        Assert.False(AlviNia.PDF.Sign_PDF(input, "", Cert.SerialNumber, OutputPDFPath:=Path.Combine(Work, "s.pdf"), LastErrorSTR:=err, Usedx509:=Cert))
        Assert.Equal("This function was not licensed", err)

        Dim p As New AlviNia.PDF()
        Assert.False(p.SignPDF(input, "", OutputPDFPath:=Path.Combine(Work, "s.pdf"), LastErrorSTR:=err, Usedx509:=Cert))
        Assert.Equal("License Problem", err)
        Assert.False(File.Exists(Path.Combine(Work, "s.pdf")))

        Assert.Equal(0, p.AttachmentCount(input))
        Assert.Equal("Not Licensed", p.LastError)

        Assert.False(AlviNia.PDF.Sign_PDF_in_Folder(Work, 1, "", Cert.SerialNumber, 30000, err))
        Assert.Equal("This function was not licensed", err)
        p.PDF_SignFolder = Work
        p.StartSigning(err)
        Assert.Equal("This function was not licensed", err)

        Assert.False(AlviNia.PDF.DOC2PDFA(input, Path.Combine(Work, "a.pdf"), "", err))
        Assert.Equal("not licensed", err)
    End Sub

End Class

''' <summary>
''' Tests that begin behind the licence check, each in a fresh folder: afterwards the licensed
''' flags are cleared and the folder is deleted.
''' </summary>
Public MustInherit Class LicenceStateTests
    Implements IDisposable

    Protected ReadOnly Work As String = PdfFixtures.NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        PdfFixtures.SetLicensed(False)
        Try
            Directory.Delete(Work, True)
        Catch
        End Try
    End Sub

    ''' <summary>A new XML and the engines, licensed the way a test may.</summary>
    Protected Shared Function LicensedXml() As AlviNia.XML
        PdfFixtures.SetLicensed(True)
        Return PdfFixtures.Licensed(New AlviNia.XML())
    End Function

End Class

''' <summary>Inputs for the PDF tests, made on the fly.</summary>
Friend Module PdfFixtures

    ''' <summary>Sets or clears every licensed state the PDF jobs look at (tests only).</summary>
    Sub SetLicensed(value As Boolean)
        GetType(AlviNia.PDF).Assembly.GetType("AlviNia.ZUGFeRDCache").GetField("SomethingIsLicensed").SetValue(Nothing, value)
        GetType(JalroMex.NET.PDF).GetField("_licensed", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ''' <summary>The instance, licensed the way a test may: its private flag.</summary>
    Function Licensed(x As AlviNia.XML) As AlviNia.XML
        GetType(AlviNia.XML).GetField("_licensed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(x, True)
        Return x
    End Function

    Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "pdftest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>A one-page PDF with the text and, from name/content pairs, embedded files.</summary>
    Function MakePdf(file As String, content As String, ParamArray attachments() As String) As String
        Using fs As New FileStream(file, FileMode.Create)
            Dim doc As New iTextSharp.text.Document()
            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph(content))
            For i As Integer = 0 To attachments.Length - 2 Step 2
                writer.AddFileAttachment(attachments(i), System.Text.Encoding.UTF8.GetBytes(attachments(i + 1)), attachments(i), attachments(i))
            Next
            doc.Close()
        End Using
        Return file
    End Function

    ''' <summary>A self-signed RSA certificate with its private key (BouncyCastle; Mono has no CertificateRequest).</summary>
    Function MakeCertificate(subject As String) As X509Certificate2
        Dim gen As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        gen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 2048))
        ' Mono's store drops the private key when a private part is a byte shorter than its full
        ' length (the exponent as the modulus, the CRT parts as a prime); such a key is drawn again.
        Dim keys = gen.GenerateKeyPair()
        Dim k = CType(keys.Private, Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters)
        While k.Exponent.BitLength <= 2040 OrElse {k.P, k.Q, k.DP, k.DQ, k.QInv}.Any(Function(v) v.BitLength <= 1016)
            keys = gen.GenerateKeyPair()
            k = CType(keys.Private, Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters)
        End While
        Dim name As New Org.BouncyCastle.Asn1.X509.X509Name(subject)
        Dim cg As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        cg.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(Date.UtcNow.Ticks))
        cg.SetIssuerDN(name)
        cg.SetSubjectDN(name)
        cg.SetNotBefore(Date.UtcNow.AddDays(-1))
        cg.SetNotAfter(Date.UtcNow.AddDays(30))
        cg.SetPublicKey(keys.Public)
        Dim bc = cg.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", keys.Private))
        Dim p12 = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build()
        p12.SetKeyEntry("key", New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(keys.Private), {New Org.BouncyCastle.Pkcs.X509CertificateEntry(bc)})
        Using ms As New MemoryStream()
            p12.Save(ms, "pw".ToCharArray(), New Org.BouncyCastle.Security.SecureRandom())
            Return New X509Certificate2(ms.ToArray(), "pw", X509KeyStorageFlags.Exportable)
        End Using
    End Function

    ' Mono's store keeps private keys apart, in a key container named by the hex hash of the
    ' certificate's to-be-signed part (SHA-256 here); Windows ignores the extra container.
    Private Function KeyContainer(cert As X509Certificate2) As CspParameters
        Dim tbs() As Byte = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(cert.RawData).GetTbsCertificate()
        Return New CspParameters() With {.KeyContainerName = BitConverter.ToString(SHA256.Create().ComputeHash(tbs)).Replace("-", "")}
    End Function

    ''' <summary>Puts the certificate with its private key into CurrentUser\My.</summary>
    Sub AddToStore(cert As X509Certificate2)
        Dim rsa As New RSACryptoServiceProvider(KeyContainer(cert))
        rsa.ImportParameters(cert.GetRSAPrivateKey().ExportParameters(True))
        rsa.PersistKeyInCsp = True
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        store.Add(cert)
        store.Close()
    End Sub

    Sub RemoveFromStore(cert As X509Certificate2)
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        store.Remove(cert)
        store.Close()
        Dim rsa As New RSACryptoServiceProvider(KeyContainer(cert))
        rsa.PersistKeyInCsp = False
        rsa.Clear()
    End Sub

    ''' <summary>The verified signatures of the PDF, each covering the whole document.</summary>
    Function Signatures(file As String) As List(Of PdfPkcs7)
        Dim result As New List(Of PdfPkcs7)()
        Dim fields As AcroFields = New PdfReader(file).AcroFields
        For Each name As String In fields.GetSignatureNames()
            Assert.True(fields.SignatureCoversWholeDocument(name))
            Dim pk As PdfPkcs7 = fields.VerifySignature(name)
            Assert.True(pk.Verify())
            result.Add(pk)
        Next
        Return result
    End Function

    Function OnlySignature(file As String) As PdfPkcs7
        Return Assert.Single(Signatures(file))
    End Function

End Module
