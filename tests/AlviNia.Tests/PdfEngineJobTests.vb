Imports System.Reflection
Imports AlviNia
Imports iTextSharp.text.pdf

' Jobs of class XML that hand their work to the PDF engine (PDF to PDF/A, text to PDF,
' print). Each begins behind the licence check: XML's private _licensed and the engine
' stand-in's flag are set by reflection (PdfFixtures.SetLicensed).
<Collection("LicenceState")>
Public Class PdfEngineJobTests
    Inherits LicenceStateTests

    <Fact>
    Public Sub Ascii2PDF_SetsTheTextIntoAPdf()
        Dim output As String = Path.Combine(Work, "text.pdf")
        Assert.True(LicensedXml().Ascii2PDF("Hello" & vbLf & "World", output))
        Dim reader As New PdfReader(output)
        Assert.Equal(1, reader.NumberOfPages)
        Assert.Contains("(Hello)", System.Text.Encoding.ASCII.GetString(reader.GetPageContent(1)))
    End Sub

    <Fact>
    Public Sub ConvertPDF2PDFA_WritesAPdfAMarkedCopyButNotOverItsInput()
        Dim x As XML = LicensedXml()
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "in.pdf"), "Hello")
        Dim output As String = Path.Combine(Work, "a.pdf")
        ' The code wants a key argument; behind the check any text will do.
        Assert.True(x.ConvertPDF2PDFA(input, output, "K1"), x.Last_Error)
        Assert.Contains("<pdfaid:part>3</pdfaid:part>", System.Text.Encoding.UTF8.GetString(New PdfReader(output).Metadata))
        Assert.False(x.ConvertPDF2PDFA(input, input, "K1"))
    End Sub

    <Fact>
    Public Sub PrintPDFDocument_ReportsWhatItPrints()
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "print.pdf"), "Print me")
        Dim printer As String = "", title As String = ""
        Assert.True(LicensedXml().PrintPDFDocument(input, "", printer, True, True, title))
        Assert.Equal("print.pdf", title)
        Assert.NotEqual("", printer)
    End Sub

    <Fact>
    Public Sub Unlicensed_EachJobAnswersItsLicenceError()
        PdfFixtures.SetLicensed(False)
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(Work, "in.pdf"), "Hello")
        Dim x As New XML()
        Assert.False(x.Ascii2PDF("Hello", Path.Combine(Work, "t.pdf")))
        Assert.Equal("License Problem", x.Last_Error)

        x = New XML()
        Assert.False(x.PrintPDFDocument(input, ""))
        Assert.Equal(2, x.Last_Error_Code)

        x = New XML()
        Assert.False(x.ConvertPDF2PDFA(input, Path.Combine(Work, "a.pdf"), "K1"))
        Assert.Equal("Not Licensed", x.Last_Error)
        Assert.False(File.Exists(Path.Combine(Work, "a.pdf")))
    End Sub

End Class
