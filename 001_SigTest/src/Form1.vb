Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Any runtime error, including one raised inside SignPDF, skips ahead rather than ending
        ' the handler.
        On Error Resume Next

        OpenFileDialog1.Filter = "PDF Files|*.pdf"
        OpenFileDialog1.Title = "Select a PDF File"

        ' Show the Dialog.

        Dim userClickedOK As DialogResult

        userClickedOK = OpenFileDialog1.ShowDialog()

        If userClickedOK = Windows.Forms.DialogResult.OK Then

            Dim strFileName As String

            strFileName = OpenFileDialog1.FileName

            If System.IO.File.Exists(strFileName) = True Then
                SignPDF(strFileName)
            End If

        End If

        ' Resets Err so an error swallowed above does not linger after the click.
        Err.Clear()

    End Sub
    ''' <summary>
    ''' Signs the same input twice, once per library interface, and shows one message box per
    ''' attempt whether the other succeeded or not.
    ''' </summary>
    Private Sub SignPDF(ByRef InputPath As String)
        Dim InputFile As String = InputPath
        ' Outputs sit next to the input with a suffix appended, e.g. "C:\a.pdf" gives
        ' "C:\a.pdf.1.pdf" and "C:\a.pdf.2.pdf".
        Dim OutputPath As String = InputPath + ".1.pdf"
        Dim OutputPath2 As String = InputPath + ".2.pdf"
        Dim Password As String = ""
        Dim RequiredLicenseKey As String = "YOUR-LICENSE-KEY"
        Dim Page As Long = 0

        Dim ObjZUGFeRD As AlviNia.XML
        Dim PDFAFile As String
        Dim result As Boolean
        Dim result2 As Boolean

        Dim InsertString As String = ""
        Dim ImageTempFileName As String = ""
        Dim Reason As String = ""
        Dim ImageFile As String = ""

        Dim Xpos As Double = 0
        Dim Ypos As Double = 0
        Dim Width As Double = 0
        Dim Height As Double = 0
        Dim FontSize As Long = 0

        Dim Certificate As String = ""
        Dim DisplaySign As Boolean = False
        Dim ErrString As String = ""
        Dim ErrDescription As String = ""
        Dim DisplaySignTime As Boolean = False
        Dim CheckSignature As Boolean = False
        Dim PDFAConformity As String = ""
        Dim FormFieldsText As String = ""
        Dim FormFields(-1) As String
        Dim InsertPDFAxmp As Boolean = False

        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        Dim CheckSignatureIsValid As Boolean = False

        ' Each line ends with vbNewLine; this text goes only to the first call, as the second
        ' takes no form-field argument.
        FormFieldsText += "Hello World" + vbNewLine
        FormFieldsText += "Hallo Welt" + vbNewLine
        FormFieldsText += "Wie geht es?" + vbNewLine

        ObjZUGFeRD = New AlviNia.XML

        ImageFile = "c:\image.jpg"
        RequiredLicenseKey = "YOUR-LICENSE-KEY"
        InsertString = "I have seen this document"
        Reason = ""
        DisplaySign = True
        CheckSignature = True
        DisplaySignTime = True
        FontSize = 1
        Width = 100
        Height = 50
        Xpos = 50
        Ypos = 400
        Password = ""
        Password = ""
        PDFAFile = ""
        Page = 2
        result = False
        result2 = False

        result = ObjZUGFeRD.SignPDF(InputFile, RequiredLicenseKey, Password, Page, InsertString, "", Reason, OutputPath, ImageFile, Xpos, Ypos, Width, Height, FontSize, Certificate, DisplaySign, ErrString, 30000, False, True, True, ErrDescription, DisplaySignTime, CheckSignature, PDFAFile, PDFAConformity, FormFieldsText, CheckSignatureIsValid, InsertPDFAxmp, cert)

        If result = True Then
            MsgBox("Signed pdf is: " + OutputPath, MsgBoxStyle.OkOnly)
        Else
            ' The leading "1" or "2" tells which of the two calls failed.
            Dim ErrMessage As String = "1" + vbCrLf + ErrDescription
            If Err.Number <> 0 Then
                ErrMessage = ErrMessage + vbCrLf + Err.Description
            End If
            MsgBox(ErrMessage, MsgBoxStyle.OkOnly)
        End If

        ' Reads InputFile, not the first output, so the second copy carries a single signature of
        ' its own and does not use ObjZUGFeRD.
        result2 = AlviNia.PDF.Sign_PDF(InputFile, RequiredLicenseKey, Password, Page, InsertString, "", Reason, OutputPath2, ImageFile, Xpos, Ypos, Width, Height, FontSize, Certificate, DisplaySign, ErrString, 30000, False, True, True, ErrDescription, DisplaySignTime, CheckSignature, PDFAFile, PDFAConformity, cert)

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
