Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms

' SigTest's job: Form1.SignPDF signs the chosen PDF through AlviNia.XML.SignPDF (<in>.1.pdf) and
' the Shared AlviNia.PDF.Sign_PDF (<in>.2.pdf), one message box each. Form1 names no certificate,
' so the default one of CurrentUser\My signs. Behind the licence checks as in PdfTests.
<Collection("LicenceState")>
Public Class SigTestTests

    <Fact>
    Public Sub SignsThePdfBothWays()
        Dim work As String = PdfFixtures.NewFolder()
        Dim input As String = PdfFixtures.MakePdf(Path.Combine(work, "in.pdf"), "Hello")
        Dim cert As X509Certificate2 = PdfFixtures.MakeCertificate("CN=SigTest")
        ' MsgBox is a modal form under Mono: a timer on this thread closes each one that opens.
        Dim boxes As Integer = 0
        Dim closer As New Timer() With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If Not TypeOf f Is SigTest.Form1 Then boxes += 1 : f.Close()
                                    Next
                                End Sub
        PdfFixtures.AddToStore(cert)
        PdfFixtures.SetLicensed(True)
        Try
            closer.Start()
            Using form As New SigTest.Form1()
                GetType(SigTest.Form1).GetMethod("SignPDF", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {input})
            End Using
        Finally
            closer.Stop()
            PdfFixtures.SetLicensed(False)
            PdfFixtures.RemoveFromStore(cert)
        End Try

        Assert.Equal(2, boxes)
        PdfFixtures.OnlySignature(input & ".1.pdf")
        PdfFixtures.OnlySignature(input & ".2.pdf")
        Directory.Delete(work, True)
    End Sub

End Class
