Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports iTextSharp.text.pdf

' Invoice and PDF jobs through class XML (the engine's own jobs are in PdfEngineJobTests, the
' re-hash in PdfTests), on a PDF and a CII invoice made here. Each test begins
' behind the licence check: it sets the instance's private _licensed and, through
' PdfFixtures.SetLicensed, the engine stand-in's flag. Paths use backslashes as the code expects
' (tests run with MONO_IOMAP=all).
<Collection("LicenceState")>
Public Class XmlPdfJobsTests
    Inherits LicenceStateTests

    Private ReadOnly W As String = Work.Replace("/", "\") & "\"
    Private ReadOnly Pdf As String = PdfFixtures.MakePdf(W & "in.pdf", "Invoice R-1")
    Private ReadOnly Inv As String = W & "inv.xml"

    Public Sub New()
        File.WriteAllText(Inv, "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<rsm:CrossIndustryInvoice xmlns:rsm=""urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"" " &
            "xmlns:ram=""urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"">" &
            "<rsm:ExchangedDocument><ram:ID>R-1</ram:ID><ram:TypeCode>380</ram:TypeCode></rsm:ExchangedDocument>" &
            "</rsm:CrossIndustryInvoice>")
    End Sub


    ''' <summary>in.pdf with inv.xml embedded, as hybrid.pdf.</summary>
    Private Function Hybrid() As String
        Assert.True(LicensedXml().MergeXMLIntoPDF(Inv, Pdf, W & "hybrid.pdf", True))
        Return W & "hybrid.pdf"
    End Function

    <Fact>
    Public Sub MergeXMLIntoPDF_EmbedsTheInvoiceWithItsXmp()
        Dim x As AlviNia.XML = LicensedXml()
        File.WriteAllText(W & "a.txt", "note")
        x.AddFile2Attach(W & "a.txt")
        Assert.True(x.MergeXMLIntoPDF(Inv, Pdf, W & "out.pdf", True), x.Last_Error)
        Assert.Empty(x.Files2Attach)
        Dim r As New PdfReader(W & "out.pdf")
        Assert.Contains("DocumentFileName>zugferd-invoice.xml<", Encoding.UTF8.GetString(r.Metadata))
        Assert.Equal("Invoice: R-1", r.Info("Title"))
        Assert.Equal(2, CType(r.Catalog.Get(New PdfName("AF")), PdfArray).Size)
        Assert.True(x.MergeXMLIntoPDFWait4PDF(Inv, Pdf, W & "wait.pdf", True, 200), x.Last_Error)
        Assert.True(File.Exists(W & "wait.pdf"))
        Dim output As Stream = Nothing
        Assert.True(x.MergeXMLStreamIntoPDFStream(File.OpenRead(Inv), File.OpenRead(Pdf), output), x.Last_Error)
        Assert.Equal(File.ReadAllBytes(Inv), x.GetZUGFeRD_XMLfromPDFStream(output))
    End Sub

    <Fact>
    Public Sub TheEmbeddedInvoiceComesBackOut()
        Dim h As String = Hybrid()
        Dim x As AlviNia.XML = LicensedXml()
        Dim length As Integer
        Assert.Equal(File.ReadAllBytes(Inv), x.GetZUGFeRD_XMLfromPDF(h, "", length))
        Assert.Equal(New FileInfo(Inv).Length, length)
        Assert.Equal(length, x.ZUGFeRD_XMLfromPDFReadLength)
        Assert.Equal(File.ReadAllBytes(Inv), x.GetZUGFeRD_XMLfromPDFStream(File.OpenRead(h)))
        Assert.Equal(File.ReadAllText(Inv), x.ExtractXML(h))
        Assert.True(x.ExportZUGFeRDXML2Disk(h, W & "x.xml", "", True), x.Last_Error)
        Assert.Equal(File.ReadAllBytes(Inv), File.ReadAllBytes(W & "x.xml"))
        ' a PDF without an invoice: an empty array, and code 25 from the export
        Assert.Empty(x.GetZUGFeRD_XMLfromPDF(Pdf))
        Assert.False(x.ExportZUGFeRDXML2Disk(Pdf, W & "y.xml", "", True))
        Assert.Equal(25, x.Last_Error_Code)
    End Sub

    <Fact>
    Public Sub MetadataNamesTheInvoiceFile()
        Dim h As String = Hybrid()
        Dim x As AlviNia.XML = LicensedXml()
        Assert.Contains("<fx:DocumentType>INVOICE<", x.PDFMetaData_STR(h))
        Dim version As String = "", level As String = "", name As String = "", type As String = ""
        Assert.True(x.PDFAMetaProperties(h, version, level, name, "", type))
        Assert.Equal({"2p0", "EN 16931", "zugferd-invoice.xml", "INVOICE"}, {version, level, name, type})
    End Sub

    <Fact>
    Public Sub AttachmentsAreListedReadAndSaved()
        Dim h As String = Hybrid()
        Dim x As AlviNia.XML = LicensedXml()
        Assert.Equal(1, x.AttachmentCount(h))
        Assert.Equal("zugferd-invoice.xml", x.AttachmentName(0))
        Assert.Equal(File.ReadAllBytes(Inv), x.AttachmentBytes(0))
        Directory.CreateDirectory(Work & "/dir")
        Assert.True(x.SaveAttachment(W & "dir\", 0, True))
        Assert.Equal(File.ReadAllBytes(Inv), File.ReadAllBytes(W & "dir\zugferd-invoice.xml"))
        Assert.Equal("", x.AttachmentName(5))
        x.CloseAll()
        Assert.Empty(x.AttachmentBytes(0))
        Assert.True(x.LoadPDF2Mem(h))
        Assert.Equal("zugferd-invoice.xml", x.FileAttachments(h)(0).FileName)
        Assert.Equal("zugferd-invoice.xml", x.PDFAttachments(h)(0).FileName)
    End Sub

    <Fact>
    Public Sub AddAttachments2PDF_EmbedsTheFiles()
        File.WriteAllText(W & "a.txt", "note")
        Dim x As AlviNia.XML = LicensedXml()
        Assert.True(x.AddAttachments2PDF(Pdf, {W & "a.txt"}, W & "o.pdf", True, ""), x.Last_Error)
        Assert.Equal("a.txt", x.PDFAttachments(W & "o.pdf")(0).FileName)
    End Sub

    <Fact>
    Public Sub Sign_XML_SignsWithTheCertificateFoundByItsHash()
        Dim cert As X509Certificate2 = PdfFixtures.MakeCertificate("CN=XML Test Signer")
        PdfFixtures.AddToStore(cert)
        Try
            Dim x As AlviNia.XML = LicensedXml()
            Assert.True(x.Sign_XML(Inv, W & "s.xml", cert.Thumbprint, True))
            Dim element As XmlElement = Nothing
            Assert.NotNull(x.SignXML(Inv, cert.Thumbprint, element))
            Assert.Equal("Signature", element.LocalName)
        Finally
            PdfFixtures.RemoveFromStore(cert)
        End Try
        Dim doc As New XmlDocument() With {.PreserveWhitespace = True}
        doc.Load(W & "s.xml")
        Dim signed As New SignedXml(doc)
        signed.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Assert.True(signed.CheckSignature(cert, True))
    End Sub

    <Fact>
    Public Sub SignPDF_SignsWithTheCertificateFoundBySerial()
        Dim cert As X509Certificate2 = PdfFixtures.MakeCertificate("CN=XML PDF Signer")
        Dim err As String = ""
        PdfFixtures.AddToStore(cert)
        Try
            Assert.True(LicensedXml().SignPDF(Pdf, "", cert.SerialNumber, OutputPDFPath:=W & "s.pdf", LastErrorSTR:=err), err)
            Assert.False(LicensedXml().SignPDF(Pdf, "", "0BAD", OutputPDFPath:=W & "t.pdf", StopIfCertNotFound:=True, LastErrorSTR:=err))
            Assert.StartsWith("Could not find certificate: 0BAD", err)
        Finally
            PdfFixtures.RemoveFromStore(cert)
        End Try
        Assert.Equal("I have seen this document", PdfFixtures.OnlySignature(W & "s.pdf").Reason)
    End Sub

    <Fact>
    Public Sub NoCardGivesNoCertificate()
        ' Mono keeps the key it makes for the card's provider in its key store: removed again here.
        Dim keys As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "keypairs")
        Dim before() As String = If(Directory.Exists(keys), Directory.GetFiles(keys), {})
        Assert.Null(New AlviNia.PDF().GetDefaultCertificateStoredOnTheCard())
        For Each f As String In If(Directory.Exists(keys), Directory.GetFiles(keys), {}).Except(before)
            If File.ReadAllText(f).Contains("Smart Card Crypto Provider") Then File.Delete(f)
        Next
    End Sub

    <Fact>
    Public Sub Unlicensed_EachJobAnswersAsItsCodeSays()
        Dim h As String = Hybrid()
        PdfFixtures.SetLicensed(False)
        Dim x As New AlviNia.XML()
        Assert.False(x.MergeXMLIntoPDF(Inv, Pdf, W & "out.pdf", True))
        Assert.Equal({"License Problem", "2"}, {x.Last_Error, CStr(x.Last_Error_Code)})
        Assert.False(File.Exists(W & "out.pdf"))
        Assert.Empty(x.GetZUGFeRD_XMLfromPDF(h))
        Assert.Equal("", x.ExtractXML(h))
        Assert.False(x.ExportZUGFeRDXML2Disk(h, W & "x.xml"))
        Assert.Equal(25, x.Last_Error_Code)
        Assert.Equal("", x.PDFMetaData_STR(h))
        Assert.False(x.PDFAMetaProperties(h, "", "", ""))
        Assert.Null(x.FileAttachments(h))
        Assert.False(x.LoadPDF2Mem(h))
        Assert.Equal(0, x.AttachmentCount(h))
        Assert.False(x.AddAttachments2PDF(Pdf, {Inv}, W & "o.pdf", True, ""))
        x.Last_Error = ""
        Assert.Null(x.SignXML(Inv, "00"))
        Assert.False(x.Sign_XML(Inv, W & "s.xml", "00", True))
        Assert.Equal("License Problem", x.Last_Error)
        Assert.False(x.SignPDF(Pdf, "", OutputPDFPath:=W & "s.pdf"))
        Assert.Equal({"hybrid.pdf", "in.pdf", "inv.xml"}, Directory.GetFiles(Work).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
    End Sub

End Class
