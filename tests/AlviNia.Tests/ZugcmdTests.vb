Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The six jobs of zugcmd, each run the way the program is run: as a process with switches,
''' because the converter reads them from Environment.GetCommandLineArgs. Without a key zugcmd.exe
''' ends in its "not licensed" answer; behind the licence check the tests start ZugcmdHost.exe
''' (tests/ZugcmdHost), which sets the licensed state in its own process and runs zugcmd's Main.
''' The converter and the library take only paths with a backslash, so paths are passed with
''' backslashes; MONO_IOMAP=all maps them (it is set for the child processes here, and the README's
''' test command sets it for this process, where MakeInvoiceXml reads such paths too).
''' AlviNia.Tests references zugcmd and ZugcmdHost, so both exes lie beside the tests.
''' In PdfTests' collection: both put certificates into the current user's store.
''' </summary>
<Collection("LicenceState")>
Public Class ZugcmdTests
    Implements IDisposable

    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "zugcmd_" & Guid.NewGuid().ToString("N"))
    Private Output As String = ""

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "in"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Dir, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>A file of the test folder as the converter takes it: with backslashes.</summary>
    Private Function W(name As String) As String
        Return Path.Combine(Dir, name).Replace("/", "\")
    End Function

    ''' <summary>The same file as this process reads it.</summary>
    Private Function R(name As String) As String
        Return Path.Combine(Dir, name.Replace("\", "/"))
    End Function

    Private Function Run(licensed As Boolean, ParamArray args As String()) As Integer
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(licensed, "ZugcmdHost.exe", "zugcmd.exe"))
        Dim quoted As String = String.Join(" ", args.Select(Function(a) """" & a & """"))
        Dim start As New ProcessStartInfo(exe, quoted)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            start = New ProcessStartInfo("mono", """" & exe & """ " & quoted)
        End If
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using proc As Process = Process.Start(start)
            Output = proc.StandardOutput.ReadToEnd()
            Assert.True(proc.WaitForExit(120000), "zugcmd did not end")
            Return proc.ExitCode
        End Using
    End Function

    Private Sub MakePdf(name As String)
        Using fs As New FileStream(R(name), FileMode.Create)
            Dim doc As New iTextSharp.text.Document()
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph("Invoice R-1001"))
            doc.Close()
        End Using
    End Sub

    ''' <summary>Seller.csv, Buyer.csv, Items.csv and Totals.csv of one invoice, in the given folder.</summary>
    Private Sub MakeCsv(Optional folder As String = "")
        File.WriteAllText(R(folder & "Seller.csv"), "name,street1,postcode,city,country,vat,email,iban" & vbCrLf &
                          "Muster GmbH,Hauptstr. 1,10115,Berlin,DE,DE123456789,billing@muster.example,DE02120300000000202051")
        File.WriteAllText(R(folder & "Buyer.csv"), "name,street1,postcode,city,country,email" & vbCrLf &
                          "Kunde AG,Ringweg 5,80331,Muenchen,DE,ap@kunde.example")
        File.WriteAllText(R(folder & "Items.csv"), "AssignedID,productname,description,quantity,unit,netprice,totalamount,taxcategorycode,taxpercent" & vbCrLf &
                          "A-1,Widget,Blue widget,2,H87,30.00,60.00,S,19" & vbCrLf &
                          "A-2,Gadget,Grey gadget,1,H87,40.00,40.00,S,19")
        File.WriteAllText(R(folder & "Totals.csv"), "invoiceid,invoicedate,currency,BuyerReference,PaymentTerms,LineTotalAmount,TaxBasisTotalAmount,TaxTotalAmount,GrandTotalAmount,DuePayableAmount,TAXCategoryCode,TAXRateApplicablePercent,TAXBasisAmount,TAXCalculatedAmount" & vbCrLf &
                          "R-1001,20250131,EUR,04011000-12345-34,Net 30 days,100.00,100.00,19.00,119.00,119.00,S,19,100.00,19.00")
    End Sub

    ''' <summary>
    ''' invoice.xml, written by the library itself behind its licence check (the instance's
    ''' _licensed field), from CSV files in the sub-folder "in" so that no default CSV name lies
    ''' beside it.
    ''' </summary>
    Private Sub MakeInvoiceXml()
        MakeCsv("in/")
        Dim invoice As AlviNia.XML = PdfFixtures.Licensed(New AlviNia.XML(""))
        invoice.ImportCSV(W("in\Seller.csv"), W("in\Buyer.csv"), W("in\Items.csv"), W("in\Totals.csv"), "", ",", "utf8")
        Assert.True(invoice.SaveXML(W("invoice.xml")), invoice.Last_Error)
    End Sub

    Private Shared Function HasAttachment(pdf As String) As Boolean
        Dim reader As New iTextSharp.text.pdf.PdfReader(pdf)
        Try
            Dim names As iTextSharp.text.pdf.PdfDictionary = reader.Catalog.GetAsDict(iTextSharp.text.pdf.PdfName.Names)
            Return names IsNot Nothing AndAlso names.GetAsDict(iTextSharp.text.pdf.PdfName.Embeddedfiles) IsNot Nothing
        Finally
            reader.Close()
        End Try
    End Function

    <Fact>
    Public Sub EmbedsInvoiceXmlIntoPdf()
        MakeInvoiceXml()
        MakePdf("in.pdf")
        Dim args As String() = {"-x", W("invoice.xml"), "-i", W("in.pdf"), "-o", W("out.pdf")}

        Assert.Equal(2, Run(False, args))
        Assert.Contains("Product not licensed", Output)
        Assert.False(File.Exists(R("out.pdf")))

        Assert.Equal(0, Run(True, args))
        Assert.True(HasAttachment(R("out.pdf")))

        ' With the invoice XML missing, the merge mode is not chosen and the render/merge step refuses it.
        Assert.Equal(4, Run(True, "-x", W("missing.xml"), "-i", W("in.pdf"), "-o", W("out2.pdf")))
        Assert.Contains("Filename wrong", Output)
        Assert.False(File.Exists(R("out2.pdf")))
        ' A switch without a value at the end, such as -silent, is dropped and the work is done.
        Assert.Equal(0, Run(True, "-x", W("invoice.xml"), "-i", W("in.pdf"), "-o", W("out3.pdf"), "-silent"))
        Assert.True(HasAttachment(R("out3.pdf")))
    End Sub

    <Fact>
    Public Sub ExportsInvoiceToCsv()
        MakeInvoiceXml()
        Dim args As String() = {"-r", W("invoice.xml"), "-s", W("Seller.csv"), "-b", W("Buyer.csv"), "-p", W("Items.csv"), "-t", W("Totals.csv"), "-z", W("Allowances.csv"), "-y", ";"}

        Assert.Equal(2, Run(False, args))
        Assert.Contains("Product not licensed", Output)
        Assert.False(File.Exists(R("Items.csv")))

        Assert.Equal(0, Run(True, args))
        Assert.Contains("Muster GmbH", File.ReadAllText(R("Seller.csv")))
        Assert.Contains("Kunde AG", File.ReadAllText(R("Buyer.csv")))
        Dim items As String = File.ReadAllText(R("Items.csv"))
        Assert.Contains("productname;", items)
        Assert.Contains("Widget", items)
        Assert.Contains("R-1001", File.ReadAllText(R("Totals.csv")))
    End Sub

    <Fact>
    Public Sub BuildsInvoiceXmlFromCsvAndEmbedsIt()
        MakeCsv()
        MakePdf("in.pdf")
        Dim args As String() = {"-s", W("Seller.csv"), "-b", W("Buyer.csv"), "-p", W("Items.csv"), "-t", W("Totals.csv"), "-x", W("out.xml"), "-v", W("out.docx"), "-i", W("in.pdf"), "-o", W("out.pdf")}

        Assert.Equal(2, Run(False, args))
        Assert.Contains("Product not licensed", Output)
        Assert.False(File.Exists(R("out.xml")))

        Assert.Equal(0, Run(True, args))
        Dim xml As String = File.ReadAllText(R("out.xml"))
        Assert.Contains("R-1001", xml)
        Assert.Contains("Widget", xml)
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(R("out.docx"), False)
            Assert.Contains("R-1001", doc.MainDocumentPart.Document.Body.InnerText)
        End Using
        Assert.True(HasAttachment(R("out.pdf")))
        ' without an input PDF the PDF step is skipped and the XML alone is a success
        Assert.Equal(0, Run(True, "-s", W("Seller.csv"), "-b", W("Buyer.csv"), "-p", W("Items.csv"), "-t", W("Totals.csv"), "-x", W("plain.xml")))
        Assert.Contains("R-1001", File.ReadAllText(R("plain.xml")))
    End Sub

    <Fact>
    Public Sub SignsPdf()
        MakePdf("in.pdf")
        Dim cert As X509Certificate2 = PdfFixtures.MakeCertificate("CN=zugcmd Test Signer")
        PdfFixtures.AddToStore(cert)
        Try
            Dim args As String() = {"-cert", cert.SerialNumber, "-i", W("in.pdf"), "-o", W("signed.pdf"), "-reason", "Approved", "-contact", "billing@muster.example", "-location", "Berlin"}

            Assert.Equal(1, Run(False, args))
            Assert.Contains("This function was not licensed", Output)
            Assert.False(File.Exists(R("signed.pdf")))

            Assert.Equal(0, Run(True, args))
            Assert.Equal(cert.SerialNumber, PdfFixtures.Signatures(R("signed.pdf")).Single().SigningCertificate.SerialNumber.ToString(16).ToUpperInvariant().PadLeft(cert.SerialNumber.Length, "0"c))
        Finally
            PdfFixtures.RemoveFromStore(cert)
        End Try
    End Sub

    <Fact>
    Public Sub ImportsTextFileThroughSap()
        ' The columns of the zugcmd resources stammdaten and posten.
        File.WriteAllText(R("order.txt"),
            "R-1001;20250131;EUR;04011000-12345-34;Net 30 days;100.00;100.00;19.00;119.00;119.00;S;19;100.00;19.00;" &
            "Muster GmbH;Hauptstr. 1;10115;Berlin;DE;DE123456789;billing@muster.example;DE02120300000000202051;" &
            "Kunde AG;Ringweg 5;80331;Muenchen;DE;ap@kunde.example" & vbCrLf &
            "A-1;Widget;Blue widget;2;H87;30.00;60.00;S;19" & vbCrLf &
            "A-2;""Gadget; large"";Grey gadget;1;H87;40.00;40.00;S;19" & vbCrLf)
        MakePdf("in.pdf")
        Dim args As String() = {"-a", W("order.txt"), "-i", W("in.pdf"), "-o", W("out.pdf"), "-x", W("out.xml")}

        Assert.Equal(1, Run(False, args))
        Assert.Contains("NO License", Output)
        Assert.False(File.Exists(R("out.pdf")))

        Assert.Equal(0, Run(True, args))
        Dim xml As String = File.ReadAllText(R("out.xml"))
        Assert.Contains("R-1001", xml)
        Assert.Contains("Muster GmbH", xml)
        Assert.Contains("Gadget; large", xml)
        Assert.True(HasAttachment(R("out.pdf")))

        ' A text file without line items is refused by SAP, which says why.
        File.WriteAllText(R("head.txt"), File.ReadAllLines(R("order.txt"))(0))
        Assert.Equal(1, Run(True, "-a", W("head.txt"), "-i", W("in.pdf"), "-o", W("out2.pdf"), "-x", W("out2.xml")))
        Assert.Contains("at least one line-item record", Output)
        Assert.False(File.Exists(R("out2.xml")))
    End Sub

    <Fact>
    Public Sub RendersInvoiceXmlWithWordTemplate()
        MakeInvoiceXml()
        Using doc As WordprocessingDocument = WordprocessingDocument.Create(R("template.docx"), DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New Document(New Body(New Paragraph(New Run(New Text("Invoice [Document_ID]")))))
        End Using
        Dim args As String() = {"-x", W("invoice.xml"), "-w", W("template.docx"), "-o", W("out.docx")}

        ' 12345; a process exit code on Unix keeps only its low byte.
        Assert.Equal(If(Environment.OSVersion.Platform = PlatformID.Unix, 12345 And 255, 12345), Run(False, args))
        Assert.False(File.Exists(R("out.docx")))

        Assert.Equal(0, Run(True, args))
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(R("out.docx"), False)
            Assert.Contains("Invoice R-1001", doc.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub

End Class
