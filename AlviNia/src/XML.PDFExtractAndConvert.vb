Option Compare Binary
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.IO
Imports AlviNia.PlainHelper
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.Serialization
Namespace AlviNia
    Partial Public Class XML
        Implements iXML
        Implements System.Runtime.Serialization.ISerializable
        Implements IDisposable

#Region "private Vars"

#End Region
#Region " Define Events for this Class "

#End Region
#Region "public Properties"

#End Region
#Region "private Functions"

        ''' <summary>
        ''' deprecated for XSD Serializer
        ''' </summary>
        ''' <param name="InputPDF"></param>
        ''' <param name="Licensekey"></param>
        ''' <returns>byte array with XML file info</returns>
        ''' <remarks></remarks>
        Private Function GetZUGFeRD_XMLfromPDF_old(ByVal InputPDF As String, Optional ByVal Licensekey As String = "") As Byte()
            On Error Resume Next
            ''' <remarks>
            ''' OBSOLETE
            ''' </remarks>

            Dim IsZUGFeRD_XML_Found As Boolean = False
            Dim OneFileAttachment As JalroMex.NET.PDF.File_Attachment = Nothing
            Dim FileAttachments As JalroMex.NET.PDF.File_Attachment() = Me.FileAttachments(InputPDF, "", False, Licensekey)
            Dim tmpBytes As Byte() = Nothing
            Dim tmpPDFAMeta_StringProperties As String = ""
            Dim tmpPDFAMetaAF As String = ""     'File name for PDF/A-3 PDF/A-2f compliant invoices
            Dim tmpZUGFeRD_XMP As String = ""

            If InputPDF Is Nothing Or InputPDF = "" Then
                Me.Last_Error = "InputFile parameter empty"
                Me.Last_Error_Code = 127
            ElseIf File.Exists(InputPDF) = False Then
                Me.Last_Error = "file does not exist: " & InputPDF
                Me.Last_Error_Code = 128
            ElseIf FileAttachments Is Nothing Then
                If Last_Error Is Nothing Then Last_Error = ""
                If Trim(Last_Error) = "" Then
                    Last_Error = "Could not extract PDF File Attachments (1)"
                    Last_Error_Code = 27
                End If
            Else
                Licensekey = Trim(Replace(Licensekey, " ", "")).ToUpper()
                If Trim(Licensekey) = "" Then
                    Licensekey = Me.LicenseString
                End If
                If Trim(Licensekey) = "" Then
                    Licensekey = PlainHelper.DotNetLicenseKey
                End If
                If Trim(Licensekey) = "" Then
                    Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
                    If Trim(Licensekey) <> "" Then
                        Me.LicenseString = Licensekey
                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If
                If Trim(Licensekey) = "" Then
                    Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
                    If Trim(Licensekey) <> "" Then
                        Me.LicenseString = Licensekey
                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If
                If Trim(Licensekey) = "" Then
                    Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)
                    If Trim(Licensekey) <> "" Then
                        Me.LicenseString = Licensekey
                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If

                If Me._licensed = False Then
                    Licensekey = Trim(Replace(Licensekey, " ", "")).ToUpper()
                    If Trim(Licensekey) = "" Then
                        Licensekey = Me.LicenseString
                    End If
                    If Trim(Licensekey) = "" Then
                        Licensekey = PlainHelper.DotNetLicenseKey
                    End If
                    If Licensekey <> "" Then
                        If Me.Licensed(Licensekey) Then
                            Me.LicenseString = Licensekey
                            PlainHelper.DotNetLicenseKey = Licensekey
                        End If
                    End If
                End If

                Err.Clear()
                If FileAttachments.Length > 0 Then
                    If Err.Number = 0 Then
                        IsZUGFeRD_XML_Found = False
                        Dim tmpEncodingHalf As String
                        Dim tmpEncodingAcii As String
                        Dim tmpEncodingUnicode As String
                        Dim tmpProducer As String = ""
                        Dim tmpPDFAMetaAF_PDFA3B As String = ""

                        'first the file name that the PDF/A metadata names
                        If Me.PDFAMetaProperties(InputPDF, tmpZUGFeRD_XMP, tmpPDFAMeta_StringProperties, tmpPDFAMetaAF, Licensekey, tmpProducer, tmpPDFAMetaAF_PDFA3B) Then
                            If Trim(tmpPDFAMetaAF) <> "" Then
                                For Each OneFileAttachment In FileAttachments
                                    If OneFileAttachment.FileBytes.Length > 0 Then
                                        If Trim(LCase(OneFileAttachment.FileName)) = Trim(LCase(tmpPDFAMetaAF)) Then
                                            tmpBytes = OneFileAttachment.FileBytes
                                            IsZUGFeRD_XML_Found = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        Err.Clear()

                        'known invoice file names
                        If Not IsZUGFeRD_XML_Found Then
                            For Each OneFileAttachment In FileAttachments
                                If OneFileAttachment.FileBytes.Length > 0 Then
                                    If Trim(LCase(OneFileAttachment.FileName)) = Trim(LCase("ZUGFeRD-invoice.xml")) Or Trim(LCase(OneFileAttachment.FileName)) = Trim(LCase("factur-x.xml")) Or Trim(LCase(OneFileAttachment.FileName)) = Trim(LCase("xrechnung.xml")) Then
                                        tmpBytes = OneFileAttachment.FileBytes
                                        IsZUGFeRD_XML_Found = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        Err.Clear()

                        If Not IsZUGFeRD_XML_Found Then
                            For Each OneFileAttachment In FileAttachments
                                If OneFileAttachment.FileBytes.Length > 0 Then
                                    If OneFileAttachment.FileName Is Nothing Then OneFileAttachment.FileName = ""
                                    If OneFileAttachment.FileName.ToLower().Contains("zugferd") Or OneFileAttachment.FileName.ToLower().Contains("factur") Or OneFileAttachment.FileName.ToLower().Contains("xrechnung") Then
                                        tmpBytes = OneFileAttachment.FileBytes
                                        IsZUGFeRD_XML_Found = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        Err.Clear()

                        'any XML attachment
                        If Not IsZUGFeRD_XML_Found Then
                            For Each OneFileAttachment In FileAttachments
                                If OneFileAttachment.FileBytes.Length > 0 Then
                                    If Right(Trim(LCase(OneFileAttachment.FileName)), 4) = ".xml" Then
                                        tmpBytes = OneFileAttachment.FileBytes
                                        IsZUGFeRD_XML_Found = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        Err.Clear()

                        'content of the attachment in several encodings
                        If Not IsZUGFeRD_XML_Found Then
                            For Each OneFileAttachment In FileAttachments
                                If OneFileAttachment.FileBytes.Length > 0 Then
                                    tmpEncodingHalf = System.Text.Encoding.UTF8.GetString(OneFileAttachment.FileBytes)
                                    If tmpEncodingHalf Is Nothing Then tmpEncodingHalf = ""
                                    If tmpEncodingHalf <> "" Then
                                        If tmpEncodingHalf.Contains("CrossIndustryInvoice") Then
                                            tmpBytes = OneFileAttachment.FileBytes
                                            IsZUGFeRD_XML_Found = True
                                            If OneFileAttachment.FileName Is Nothing Then OneFileAttachment.FileName = ""
                                            If OneFileAttachment.FileName.ToLower().Trim().EndsWith(".xml") Then
                                                Exit For
                                            End If
                                            Exit For
                                        End If
                                    End If

                                    If Not IsZUGFeRD_XML_Found Then
                                        tmpEncodingHalf = ""
                                        tmpEncodingAcii = System.Text.Encoding.ASCII.GetString(OneFileAttachment.FileBytes)
                                        If tmpEncodingAcii Is Nothing Then tmpEncodingAcii = ""
                                        If tmpEncodingAcii <> "" Then
                                            If tmpEncodingAcii.Contains("CrossIndustryInvoice") Then
                                                tmpBytes = OneFileAttachment.FileBytes
                                                IsZUGFeRD_XML_Found = True
                                                If OneFileAttachment.FileName Is Nothing Then OneFileAttachment.FileName = ""
                                                If OneFileAttachment.FileName.ToLower().Trim().EndsWith(".xml") Then
                                                    Exit For
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    End If

                                    If Not IsZUGFeRD_XML_Found Then
                                        tmpEncodingHalf = ""
                                        tmpEncodingUnicode = System.Text.Encoding.Unicode.GetString(OneFileAttachment.FileBytes)
                                        If tmpEncodingUnicode Is Nothing Then tmpEncodingUnicode = ""
                                        If tmpEncodingUnicode <> "" Then
                                            If tmpEncodingUnicode.Contains("CrossIndustryInvoice") Then
                                                tmpBytes = OneFileAttachment.FileBytes
                                                IsZUGFeRD_XML_Found = True
                                                If OneFileAttachment.FileName Is Nothing Then OneFileAttachment.FileName = ""
                                                If OneFileAttachment.FileName.ToLower().Trim().EndsWith(".xml") Then
                                                    Exit For
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    'no file attachments
                    If Last_Error Is Nothing Then Last_Error = ""
                    If Trim(Last_Error) = "" Then
                        Last_Error = "Could not extract PDF File Attachments (2)"
                        Last_Error_Code = 27
                    End If
                End If

            End If

CleanUpAndExit:
            Err.Clear()
            Return tmpBytes
        End Function

        Private ReadOnly Property Calling_exe As String
            Get
                Return LicKey.Calling_exe
            End Get
        End Property

#End Region
#Region "public Functions"

        Public Function ConvertPDF2PDFA(ByVal InputPDF As String, ByVal OutputPDF As String, ByVal Licensekey As String, Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean Implements iXML.ConvertPDF2PDFA
            On Error Resume Next
            Dim pyretval As Boolean = False

            Dim TMPfN As String = LCase(Trim(Me.Calling_exe))
            Dim tmpInputFile As String = InputPDF

            If InputPDF Is Nothing Then InputPDF = ""
            If OutputPDF Is Nothing Then OutputPDF = ""
            If Licensekey Is Nothing Then Licensekey = ""

            If Right(LCase(InputPDF), 5) = ".docx" Then
                'special case if input file is DOCX
                If InputPDF <> "" And OutputPDF <> "" And Licensekey <> "" And LCase(OutputPDF) <> LCase(InputPDF) Then
                    If (File.Exists(InputPDF)) Then
                        If Me.ConvertDOCX2PDF(InputPDF, OutputPDF, True, Licensekey, ConverDecimalDot2Comma) Then
                            pyretval = System.IO.File.Exists(OutputPDF)
                        End If
                    End If
                End If
            End If

            If pyretval = False Then
                'normal case
                If InStr(LCase(InputPDF), ".pdf") > 0 And InStr(LCase(OutputPDF), ".pdf") > 0 Then
                    If InputPDF <> "" And OutputPDF <> "" And Licensekey <> "" And LCase(OutputPDF) <> LCase(InputPDF) Then
                        If (File.Exists(InputPDF)) Then
                            If Me._licensed = False Then
                                Licensekey = Trim(Replace(Licensekey, " ", "")).ToUpper()
                                If Trim(Licensekey) = "" Then
                                    Licensekey = Me.LicenseString
                                End If
                                If Trim(Licensekey) = "" Then
                                    Licensekey = PlainHelper.DotNetLicenseKey
                                End If

                                If Licensekey <> "" Then
                                    If Me.Licensed(Licensekey) Then
                                        Me.LicenseString = Licensekey
                                        PlainHelper.DotNetLicenseKey = Licensekey
                                    End If
                                End If
                            End If

                            If Me._licensed = False Then
                                If Me.Last_Error = "" Then
                                    Me.Last_Error = "License Problem"
                                End If
                            End If

                            If Me._licensed = False Then
                                If InStr(LCase(TMPfN), "convert2pdfa") > 0 Then Me._licensed = True
                                If InStr(LCase(TMPfN), LCase("JalroMexViewer")) > 0 Then Me._licensed = True
                                If InStr(LCase(TMPfN), LCase("JalroMexEditor")) > 0 Then Me._licensed = True
                                If InStr(LCase(TMPfN), LCase("JalroMexEdit")) > 0 Then Me._licensed = True
                                If InStr(LCase(TMPfN), LCase("PDFViewer")) > 0 Then Me._licensed = True
                            End If

                            If Me._licensed = True Then

                                Dim tmpPDF As JalroMex.NET.PDF = Nothing
                                tmpPDF = New JalroMex.NET.PDF(False, "")
                                If tmpPDF Is Nothing Then
                                    Me.Last_Error = "could not create JalroMex.NET.PDF"
                                Else
                                    If Me.LicenseString Is Nothing Then
                                        Me.LicenseString = ""
                                    End If
                                    If Me.LicenseString = "" Then
                                        Me.LicenseString = Licensekey
                                    End If
                                    If tmpPDF.Licensed(Me.LicenseString) Or Me._licensed Then
                                        pyretval = tmpPDF.ConvertPDF2PDFA(InputPDF, OutputPDF, Licensekey, "", "", "", "", "", "")
                                        If pyretval Then
                                            pyretval = System.IO.File.Exists(OutputPDF)
                                        End If
                                        If pyretval = False Then
                                            If Me.Last_Error Is Nothing Then Me.Last_Error = ""
                                            If Me.Last_Error = "" Then Me.Last_Error = tmpPDF.LastError
                                            If Me.Last_Error = "" Then Me.Last_Error = "ConvertPDF2PDFA did not return a PDF"
                                        End If
                                    Else
                                        Me.Last_Error = "Not Licensed"
                                    End If
                                End If

                            Else
                                Me.Last_Error = "Not Licensed"
                            End If

                        End If
                    End If
                End If
            End If

            'no clear cause error handling in development
            Err.Clear()
            Return pyretval
        End Function

        Public Function AddAttachments2PDF(ByVal InputPDF As String, ByVal AttachmentFileList() As String, _
                                           ByVal OutPutPDF As String, ByVal DoOverWrite As Boolean, ByVal Licensekey As String) As Boolean Implements iXML.AddAttachments2PDF
            On Error Resume Next
            Dim tmpPDF As JalroMex.NET.PDF = Nothing
            Dim AttachFiles(-1) As JalroMex.NET.PDF.FileAttachment
            Dim i As Integer = 0
            Dim tmpAttachmentFN As String

            AddAttachments2PDF = False

            If Trim(InputPDF) <> "" Then
                If File.Exists(InputPDF) Then

                    If Trim(OutPutPDF) = "" Then OutPutPDF = InputPDF
                    If OutPutPDF <> "" And LCase(Trim(OutPutPDF)) = LCase(Trim(InputPDF)) And Not DoOverWrite Then
                        If Me.Last_Error = "" Then Me.Last_Error = "Input = Output and overwrite not allowed"
                    Else
                        If Me._licensed = False Then
                            Licensekey = Trim(Replace(Licensekey, " ", "")).ToUpper()
                            If Trim(Licensekey) = "" Then
                                Licensekey = Me.LicenseString
                            End If
                            If Trim(Licensekey) = "" Then
                                Licensekey = PlainHelper.DotNetLicenseKey
                            End If

                            If Licensekey <> "" Then
                                If Me.Licensed(Licensekey) Then
                                    Me.LicenseString = Licensekey
                                    PlainHelper.DotNetLicenseKey = Licensekey
                                End If
                            End If
                        End If
                        If Me._licensed = False Then
                            If Me.Last_Error = "" Then
                                Me.Last_Error = "License Problem"
                            End If
                        End If

                        If Me._licensed = True Then
                            tmpPDF = New JalroMex.NET.PDF(False, "")
                            If tmpPDF.Licensed(Me.LicenseString) Then

                                Array.Resize(AttachFiles, 0)

                                'zero based array !!!
                                i = 0
                                For Each tmpAttachmentFN In AttachmentFileList
                                    If tmpAttachmentFN <> "" Then
                                        If System.IO.File.Exists(tmpAttachmentFN) Then
                                            Array.Resize(AttachFiles, i + 1)
                                            AttachFiles(i).FileCompletePath = tmpAttachmentFN
                                            i += 1
                                        End If
                                    End If
                                Next

                                If DoOverWrite Then
                                    If System.IO.File.Exists(OutPutPDF) Then
                                        If Trim(LCase(OutPutPDF)) <> Trim(LCase(InputPDF)) Then
                                            System.IO.File.Delete(OutPutPDF)
                                        End If
                                    End If
                                End If

                                If tmpPDF.AddAttachments2PDF(InputPDF, AttachFiles, OutPutPDF, DoOverWrite, "", False, -1, "1p0", Nothing, "", "", "", "", "", "") Then
                                    AddAttachments2PDF = System.IO.File.Exists(OutPutPDF)
                                End If

                            Else
                                If Me.Last_Error = "" Then
                                    Me.Last_Error = "License Problem"
                                End If
                            End If
                        End If
                    End If
                Else
                    If Me.Last_Error = "" Then
                        Me.Last_Error = "Inputdoes not exist"
                    End If
                End If
            Else
                If Me.Last_Error = "" Then
                    Me.Last_Error = "Input not specified"
                End If
            End If

            'no clear cause error handling in development
            Err.Clear()
            Return AddAttachments2PDF
        End Function

        ''' <summary>
        ''' Deprecated
        ''' </summary>
        ''' <param name="InputPDFStream"></param>
        ''' <param name="Licensekey"></param>
        ''' <returns>byte array</returns>
        ''' <remarks>use GetZUGFeRD_XMLStreamfromPDFStream</remarks>
        Public Function GetZUGFeRD_XMLfromPDFStream(ByVal InputPDFStream As IO.Stream, Optional ByVal Licensekey As String = "") As Byte() Implements iXML.GetZUGFeRD_XMLfromPDFStream
            On Error Resume Next
            ''' <remarks>
            ''' OBSOLETE
            ''' </remarks>

            Dim OutputBytes As Byte() = New Byte() {}

            'use newer method
            Dim tmpInputPDF As String = PlainHelper.TempFolder
            If tmpInputPDF <> "" Then
                If Right(tmpInputPDF, 1) <> "\" Then
                    tmpInputPDF = tmpInputPDF & "\"
                End If
                tmpInputPDF = tmpInputPDF & Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "") & ".pdf"

                File.WriteAllBytes(tmpInputPDF, PlainHelper.GetStreamAsByteArray(InputPDFStream, False))

                OutputBytes = Me.GetZUGFeRD_XMLfromPDF(tmpInputPDF, Licensekey, 0)

            End If
            If File.Exists(tmpInputPDF) Then
                File.Delete(tmpInputPDF)
            End If

CleanUpAndExit:
            GetZUGFeRD_XMLfromPDFStream = OutputBytes
            'no clear cause error handling in development
            Err.Clear()
            Return OutputBytes
        End Function

        Public Function GetFileAsMemoryStream(ByRef FileName As String) As IO.MemoryStream Implements iXML.GetFileAsMemoryStream
            On Error Resume Next

            Dim ret As IO.MemoryStream = PlainHelper.GetFileAsMemoryStream(FileName)

            GetFileAsMemoryStream = ret
            'no clear cause error handling in development
            Err.Clear()
            Return ret
        End Function
        Public Function GetStreamAsByteArray(ByRef InputStream As Stream) As Byte() Implements iXML.GetStreamAsByteArray
            On Error Resume Next
            GetStreamAsByteArray = PlainHelper.GetStreamAsByteArray(InputStream, False)
            'no clear cause error handling in development
            Err.Clear()
        End Function

        Public Function GetZUGFeRD_XMLStreamfromPDFStream(ByVal InputPDFStream As IO.Stream, Optional ByVal Licensekey As String = "") As IO.Stream Implements iXML.GetZUGFeRD_XMLStreamfromPDFStream
            On Error Resume Next
            ''' <remarks>
            ''' OBSOLETE
            ''' </remarks>

            Dim OutputBytes As Byte() = New Byte() {}

            'use newer method
            Dim tmpInputPDF As String = PlainHelper.TempFolder
            If tmpInputPDF <> "" Then
                If Right(tmpInputPDF, 1) <> "\" Then
                    tmpInputPDF = tmpInputPDF & "\"
                End If
                tmpInputPDF = tmpInputPDF & Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "") & ".pdf"

                File.WriteAllBytes(tmpInputPDF, PlainHelper.GetStreamAsByteArray(InputPDFStream, False))

                OutputBytes = Me.GetZUGFeRD_XMLfromPDF(tmpInputPDF, Licensekey, 0)

            End If
            If File.Exists(tmpInputPDF) Then
                File.Delete(tmpInputPDF)
            End If

            Return New MemoryStream(OutputBytes)

CleanUpAndExit:
            'no clear cause error handling in development
            Err.Clear()
            Return GetZUGFeRD_XMLStreamfromPDFStream
        End Function

#End Region

    End Class
End Namespace
