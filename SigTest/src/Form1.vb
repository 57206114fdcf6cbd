''' <summary>
''' A form whose button lets the user pick a PDF and then signs it twice with the AlviNia library.
''' The first signing goes through an AlviNia.XML instance and the second through
''' AlviNia.PDF.Sign_PDF, called on the type. The outputs are written next to the input with
''' ".1.pdf" and ".2.pdf" appended. Button1_Click passes SignPDF a path only if the file still
''' exists. SignPDF sets fixed signing options, makes both calls in order and reports each result in
''' a message box. Both methods run under On Error Resume Next, so runtime errors never stop them.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Errors from the dialog or the file check are skipped rather than raised, so a failure
        ' here ends quietly.
        On Error Resume Next

        OpenFileDialog1.Filter = "PDF Files|*.pdf"
        OpenFileDialog1.Title = "Select a PDF File"

        ' Show the Dialog.

        Dim userClickedOK As DialogResult

        userClickedOK = OpenFileDialog1.ShowDialog()

        If userClickedOK = Windows.Forms.DialogResult.OK Then

            Dim strFileName As String

            strFileName = OpenFileDialog1.FileName

            ' If the chosen file is gone by this point, nothing is signed and no message is shown.
            If System.IO.File.Exists(strFileName) = True Then
                SignPDF(strFileName)
            End If

        End If

        Err.Clear()

    End Sub
    Private Sub SignPDF(ByRef InputPath As String)
        On Error Resume Next
        Dim InputFile As String = InputPath
        ' The output names extend the full input name: C:\a.pdf gives C:\a.pdf.1.pdf and
        ' C:\a.pdf.2.pdf.
        Dim OutputPath As String = InputPath + ".1.pdf"
        Dim OutputPath2 As String = InputPath + ".2.pdf"
        Dim CertificateSerialNumber As String = ""
        Dim RequiredLicenseKey As String = "YOUR-LICENSE-KEY"
        Dim SignatureHashtype As Long = 0

        Dim ObjZUGFeRD As AlviNia.XML
        Dim PIN As String
        Dim result As Boolean
        Dim result2 As Boolean

        Dim SignReason As String = ""
        Dim SignLocation As String = ""
        Dim ImageFile As String = ""

        Dim Xpos As Double = 0
        Dim Ypos As Double = 0
        Dim Width As Double = 0
        Dim Height As Double = 0
        Dim SignPage As Long = 0

        Dim InputPDFPassword As String = ""
        Dim DoOverWrite As Boolean = False
        Dim TSAURL As String = ""
        Dim ErrDescription As String = ""
        Dim DoCAdES As Boolean = False
        Dim IncludeCRL As Boolean = False
        Dim CertificateEmailAddress As String = ""
        Dim RenderText As String = ""
        Dim StichOnTopOfEachOther As Boolean = False

        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        Dim RenderOnImage As Boolean = False

        ' Each line ends with vbNewLine; this text goes only to the first call, as the second
        ' takes no RenderText argument.
        RenderText += "Hello World" + vbNewLine
        RenderText += "Hallo Welt" + vbNewLine
        RenderText += "Wie geht es?" + vbNewLine

        ObjZUGFeRD = New AlviNia.XML

        ImageFile = "c:\image.jpg"
        RequiredLicenseKey = "YOUR-LICENSE-KEY"
        SignReason = "I have seen this document"
        SignLocation = ""
        DoOverWrite = True
        IncludeCRL = True
        DoCAdES = True
        SignPage = 1
        Width = 100
        Height = 50
        Xpos = 50
        Ypos = 400
        CertificateSerialNumber = ""
        CertificateSerialNumber = ""
        PIN = ""
        SignatureHashtype = 2
        result = False
        result2 = False

        ' Arguments are positional. This call also takes RenderText, RenderOnImage and
        ' StichOnTopOfEachOther, which the second call lacks.
        result = ObjZUGFeRD.SignPDF(InputFile, RequiredLicenseKey, CertificateSerialNumber, SignatureHashtype, SignReason, "", SignLocation, OutputPath, ImageFile, Xpos, Ypos, Width, Height, SignPage, InputPDFPassword, DoOverWrite, TSAURL, 30000, False, True, True, ErrDescription, DoCAdES, IncludeCRL, PIN, CertificateEmailAddress, RenderText, RenderOnImage, StichOnTopOfEachOther, cert)

        If result = True Then
            MsgBox("Signed pdf is: " + OutputPath, MsgBoxStyle.OkOnly)
        Else
            ' The "1" or "2" prefix shows which call failed. Err.Number is still set here because
            ' Resume Next carried on past the failing call.
            Dim ErrMessage As String = "1" + vbCrLf + ErrDescription
            If Err.Number <> 0 Then
                ErrMessage = ErrMessage + vbCrLf + Err.Description
            End If
            MsgBox(ErrMessage, MsgBoxStyle.OkOnly)
        End If
        ' Clearing Err here keeps an error from the first call out of the second call's failure
        ' message.
        Err.Clear()

        ' ErrDescription is passed again without being reset.
        result2 = AlviNia.PDF.Sign_PDF(InputFile, RequiredLicenseKey, CertificateSerialNumber, SignatureHashtype, SignReason, "", SignLocation, OutputPath2, ImageFile, Xpos, Ypos, Width, Height, SignPage, InputPDFPassword, DoOverWrite, TSAURL, 30000, False, True, True, ErrDescription, DoCAdES, IncludeCRL, PIN, CertificateEmailAddress, cert)

        If result2 = True Then
            MsgBox("Signed pdf is: " + OutputPath2, MsgBoxStyle.OkOnly)
        Else
            Dim ErrMessage2 As String = "2" + vbCrLf + ErrDescription
            If Err.Number <> 0 Then
                ErrMessage2 = ErrMessage2 + vbCrLf + Err.Description
            End If
            MsgBox(ErrMessage2, MsgBoxStyle.OkOnly)
        End If

        ObjZUGFeRD = Nothing

    End Sub

End Class
