' Reads the XML metadata stored in PDF files through the JalroMex.NET.PDF component, derives
' ZUGFeRD or Factur-X invoice details from it, lists embedded file attachments, and writes the
' embedded invoice XML to disk. PDFMetaData_STR is the single source of metadata text:
' PDFMetaData_XML parses it into an XmlDocument and PDFAMetaProperties searches it for tag text.
' The licensed members first resolve a key from the argument, the instance LicenseString and
' PlainHelper.DotNetLicenseKey, writing it back to whichever store is empty. Failures are not
' thrown; they surface through Last_Error, Last_Error_Code and empty, Nothing or False results.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Xml
Imports System.Text
Imports System.Web.HttpServerUtility
Imports AlviNia.LicKey
Imports System.Runtime.InteropServices

Namespace AlviNia
Partial Public Class XML

    Implements IDisposable

    Public ReadOnly Property PDFMetaData_STR(ByVal InputPDF As String, Optional ByVal Licensekey As String = "") As String
        Get
            ' With Resume Next, a failing statement is skipped and execution continues, so success
            ' is judged by Err.Number and by the content of the returned text rather than by
            ' exceptions.
            On Error Resume Next
            Dim xPDF As JalroMex.NET.PDF = Nothing
            Dim retStr As String = ""

            Dim ret_metadata As String = ""

            ' Key lookup order is the argument, then the instance LicenseString, then the shared
            ' PlainHelper key; the next two lines copy a found key into whichever store is still
            ' blank so later calls can find it.
            If Trim(Licensekey) = "" Then Licensekey = LicenseString
            If Trim(Licensekey) = "" Then Licensekey = PlainHelper.DotNetLicenseKey
            If Trim(PlainHelper.DotNetLicenseKey) = "" And Licensekey <> "" Then PlainHelper.DotNetLicenseKey = Licensekey
            If Trim(LicenseString) = "" And Licensekey <> "" Then LicenseString = Licensekey

            ' Validation is attempted only while the instance is unlicensed, and the branch below
            ' tests _licensed rather than the return value of Me.Licensed.
            If _licensed = False Then
                If Licensekey <> "" Then
                    If Me.Licensed(Licensekey) Then
                        LicenseString = Licensekey
                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If
            End If
            If _licensed Then

                ' Clearing here means Err.Number on the next check reflects only the PDF
                ' component's construction.
                Err.Clear()

                xPDF = New JalroMex.NET.PDF(False, "")
                If Err.Number = 0 Then
                    ' VB's Or does not short-circuit, so xPDF.Licensed is called even when
                    ' _licensed is already True.
                    If xPDF.Licensed(LicenseString) Or _licensed Then

                        ' Licensekey may differ from LicenseString here, since it holds the
                        ' resolved fallback while LicenseString is only written when it was blank
                        ' or validation succeeded.
                        ret_metadata = xPDF.PDF_Metadata(InputPDF, Licensekey)
                        ' Text without a "<" is treated as no metadata, and an empty string is
                        ' returned; Last_Error is only set when blank, so an earlier message is
                        ' kept.
                        If InStr(ret_metadata, "<", CompareMethod.Binary) > 0 Then
                            retStr = ret_metadata
                        Else
                            If Me.Last_Error = "" Then Last_Error = "Did not find Metadata"
                        End If
                    End If
                Else
                    ' Err.Description here comes from the failed JalroMex.NET.PDF constructor.
                    If Me.Last_Error = "" Then Last_Error = Err.Description
                End If
                xPDF = Nothing

            Else

                If Me.Last_Error = "" Then Last_Error = "License Problem"

            End If

            Err.Clear()
            Return retStr
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when version, file name and conformance level are all found in the
    ''' metadata text; document type is filled when present but is not required.
    ''' </summary>
    Public Function PDFAMetaProperties(ByVal InputPDF As String, ByRef ZUGFeRD_Version As String, ByRef ZUGFeRD_Level As String, ByRef ZUGFeRD_FileName As String,
                                       Optional ByVal Licensekey As String = "", Optional ByRef ZUGFeRD_DocumentType As String = "",
                                       Optional ByRef XMLMetaDataSTR As String = "") As Boolean
        'does not use xpath, because getting ZUGFeRD namespaces from xml is unreliable
        'the INVOICE namespace changes with every XML type -> see ZUGFeRD for the different types

        On Error Resume Next
        ' Under Resume Next a failing lookup leaves the outputs empty, so the final check on the
        ' three values decides the result.
        Dim retResult As Boolean = False
        'result is assumed to be false until XML parsing has been successfull
        Dim retStr As String = ""

        ' xp is the namespace prefix tried first and fp the alternate prefix used when the text
        ' after the xp match is blank.
        Dim xp As String = "zf"
        Dim fp As String = "fx"
        Dim retPart As String = ""

        ' Every ByRef output is cleared first, so a False result never carries values from the
        ' caller.
        ZUGFeRD_Level = ""
        ZUGFeRD_FileName = ""
        ZUGFeRD_Version = ""
        ZUGFeRD_DocumentType = ""


        If ZUGFeRD_Version.StartsWith("2") Then
            xp = "fx"
            fp = "zf"
        Else
            xp = "zf"
            fp = "fx"
        End If

        ' A blank path or missing file skips all parsing, leaving the outputs empty and the result
        ' False.
        If InputPDF <> "" Then
            If IO.File.Exists(InputPDF) Then
                retStr = PDFMetaData_STR(InputPDF, Licensekey)
                ' ZUGFeRD 2 and Factur-X name their tags fx:, so fx: is searched when zf: is absent.
                If InStr(LCase(retStr), "zf:documentfilename", CompareMethod.Binary) = 0 Then xp = "fx" : fp = "zf"

                If retStr <> "" Then

                    ' Both angle brackets must be present, because each value is cut out by
                    ' splitting on ">" and "<".
                    If InStr(retStr, "<", CompareMethod.Binary) > 0 And InStr(retStr, ">", CompareMethod.Binary) > 0 Then
                        If Err.Number = 0 Then
                            'search for Filename 
                            If InStr(LCase(retStr), LCase(xp & ":DocumentFileName"), CompareMethod.Binary) > 0 Then
                                ' InStr gives the 1-based start p of the match, and Right keeps
                                ' everything after position p. For "<zf:Version>1.0</zf:Version>"
                                ' (28 characters), p is 2, Right keeps 26 characters
                                ' "f:Version>1.0</zf:Version>", splitting on ">" takes
                                ' "1.0</zf:Version", and splitting on "<" leaves "1.0".
                                retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(xp & ":DocumentFileName"), CompareMethod.Binary)))
                                If retPart Is Nothing Then retPart = ""
                                If retPart.Trim() = "" Then
                                    retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(fp & ":DocumentFileName"), CompareMethod.Binary)))
                                    If retPart Is Nothing Then retPart = ""
                                End If
                                retPart = Trim(Split(retPart, ">")(1))
                                retPart = Trim(Split(retPart, "<")(0))

                                ' The file name is only accepted when it contains ".xml", so a
                                ' non-XML value leaves ZUGFeRD_FileName empty and the result
                                ' False.
                                If InStr(LCase(retPart), ".xml", CompareMethod.Binary) > 0 Then ZUGFeRD_FileName = retPart
                            End If

                            'search for ConformanceLevel

                            If InStr(LCase(retStr), LCase(xp & ":ConformanceLevel"), CompareMethod.Binary) > 0 Then
                                retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(xp & ":ConformanceLevel"), CompareMethod.Binary)))
                                If retPart Is Nothing Then retPart = ""
                                If retPart.Trim() = "" Then
                                    retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(fp & ":ConformanceLevel"), CompareMethod.Binary)))
                                    If retPart Is Nothing Then retPart = ""
                                End If
                                retPart = Trim(Split(retPart, ">")(1))
                                retPart = Trim(Split(retPart, "<")(0))

                                ' The level is stored as found, with no check against a list of
                                ' known levels.
                                ZUGFeRD_Level = retPart
                            End If

                            'search for Documenttype

                            If InStr(LCase(retStr), LCase(xp & ":DocumentType"), CompareMethod.Binary) > 0 Then
                                retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(xp & ":DocumentType"), CompareMethod.Binary)))
                                If retPart Is Nothing Then retPart = ""
                                If retPart.Trim() = "" Then
                                    retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(fp & ":DocumentType"), CompareMethod.Binary)))
                                    If retPart Is Nothing Then retPart = ""
                                End If
                                retPart = Trim(Split(retPart, ">")(1))
                                retPart = Trim(Split(retPart, "<")(0))

                                ZUGFeRD_DocumentType = retPart
                            End If

                            'serach for Version

                            If InStr(LCase(retStr), LCase(xp & ":Version"), CompareMethod.Binary) > 0 Then
                                retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(xp & ":Version"), CompareMethod.Binary)))
                                If retPart Is Nothing Then retPart = ""
                                If retPart.Trim() = "" Then
                                    retPart = Trim(Right(retStr, Len(retStr) - InStr(LCase(retStr), LCase(fp & ":Version"), CompareMethod.Binary)))
                                    If retPart Is Nothing Then retPart = ""
                                End If
                                retPart = Trim(Split(retPart, ">")(1))
                                retPart = Trim(Split(retPart, "<")(0))

                                ZUGFeRD_Version = retPart
                            End If

                        End If
                    End If



                End If
            End If
        End If
        ' Each of the three values is trimmed before testing, so a whitespace-only value counts as
        ' not found.
        If Trim(ZUGFeRD_Version) <> "" And Trim(ZUGFeRD_FileName) <> "" And Trim(ZUGFeRD_Level) <> "" Then
            retResult = True
            'now we can assume that we have a valid ZUGFeRD-PDFA document
            'if version, filename and level could be found and there were no serious XML parsing errors
        End If
        Err.Clear()
        Return retResult
    End Function

    ''' <summary>
    ''' Returns the metadata as a parsed XmlDocument, or Nothing when unlicensed, when the text
    ''' lacks angle brackets, or when LoadXml fails.
    ''' </summary>
    Public ReadOnly Property PDFMetaData_XML(ByVal InputPDF As String, Optional ByVal Licensekey As String = "") As XmlDocument
        Get
            On Error Resume Next
            Dim xmlMetaDataStr As String = ""
            Dim retXML As XmlDocument
            Dim xmlMetaDataXml As XmlDocument = Nothing

            ' Uses the same key resolution as PDFMetaData_STR. That property repeats the license
            ' check with the key passed on.
            If Trim(Licensekey) = "" Then Licensekey = LicenseString
            If Trim(Licensekey) = "" Then Licensekey = PlainHelper.DotNetLicenseKey
            If Trim(PlainHelper.DotNetLicenseKey) = "" And Licensekey <> "" Then PlainHelper.DotNetLicenseKey = Licensekey
            If Trim(LicenseString) = "" And Licensekey <> "" Then LicenseString = Licensekey


            retXML = Nothing
            If _licensed = False Then
                If Licensekey <> "" Then
                    If Me.Licensed(Licensekey) Then
                        LicenseString = Licensekey
                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If
            End If
            If _licensed Then
                xmlMetaDataStr = PDFMetaData_STR(InputPDF, Licensekey)

                If InStr(xmlMetaDataStr, "<", CompareMethod.Binary) > 0 And InStr(xmlMetaDataStr, ">", CompareMethod.Binary) > 0 Then

                    ' Cleared so that Err.Number after LoadXml reflects only parsing, and a
                    ' malformed document is not returned half-loaded.
                    Err.Clear()

                    xmlMetaDataXml = New XmlDocument

                    xmlMetaDataXml.LoadXml(xmlMetaDataStr)
                    If Err.Number = 0 Then
                        retXML = xmlMetaDataXml
                    End If
                End If
            Else
                If Me.Last_Error = "" Then Last_Error = "License Problem"
            End If

            Err.Clear()
            Return retXML
        End Get
    End Property

    ''' <summary>
    ''' Returns the embedded attachments reported by JalroMex.NET.PDF, or Nothing when no license is
    ''' found.
    ''' </summary>
    Public Function FileAttachments(ByVal InputPDF As String, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False, Optional ByVal Licensekey As String = "") As JalroMex.NET.PDF.File_Attachment()
        On Error Resume Next
        ' Lowercased name of the calling executable, matched below against several application
        ' names.
        Dim i As String = LCase(Trim(LicKey.Calling_exe))

        Dim retF() As JalroMex.NET.PDF.File_Attachment

        Dim xPDF As JalroMex.NET.PDF = Nothing

        ' The PDF object is created before licensing is settled because its own Licensed check is
        ' also consulted below.
        xPDF = New JalroMex.NET.PDF(False, "")

        If Trim(Licensekey) = "" Then Licensekey = LicenseString
        If Trim(Licensekey) = "" Then Licensekey = PlainHelper.DotNetLicenseKey
        If Trim(PlainHelper.DotNetLicenseKey) = "" And Licensekey <> "" Then PlainHelper.DotNetLicenseKey = Licensekey
        If Trim(LicenseString) = "" And Licensekey <> "" Then LicenseString = Licensekey


        ' When no key is found in memory, the registry is queried in order for the ZUGFeRD,
        ' ZUGFeRDsdk and PDFViewer products. The first non-blank result stops the chain and is
        ' stored in both key stores.
        If Trim(Licensekey) = "" Then
            Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
            If Trim(Licensekey) <> "" Then
                LicenseString = Licensekey
                PlainHelper.DotNetLicenseKey = Licensekey
            End If
        End If

        If Trim(Licensekey) = "" Then
            Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(Licensekey) <> "" Then
                LicenseString = Licensekey
                PlainHelper.DotNetLicenseKey = Licensekey
            End If
        End If

        If Trim(Licensekey) = "" Then
            Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)
            If Trim(Licensekey) <> "" Then
                LicenseString = Licensekey
                PlainHelper.DotNetLicenseKey = Licensekey
            End If
        End If

        If _licensed = False Then
            If Licensekey <> "" Then
                If Me.Licensed(Licensekey) Then
                    LicenseString = Licensekey
                    PlainHelper.DotNetLicenseKey = Licensekey
                End If
            End If
        End If

        ' Each match of the calling executable name against these substrings sets _licensed
        ' directly, regardless of the key checks above.
        If InStr(LCase(i), "convert2pdfa") > 0 Then
            _licensed = True
        End If

        If InStr(LCase(i), LCase("JalroMexViewer")) > 0 Then
            _licensed = True
        End If

        If InStr(LCase(i), LCase("JalroMexEditor")) > 0 Then
            _licensed = True
        End If
        If InStr(LCase(i), LCase("JalroMexEdit")) > 0 Then
            _licensed = True
        End If

        If InStr(LCase(i), LCase("PDFViewer")) > 0 Then
            _licensed = True
        End If

        If xPDF.Licensed(LicenseString) Or _licensed Then

            ' The resolved Licensekey, not LicenseString, is passed to the component.
            retF = xPDF.FileAttachments(InputPDF, OwnwerPass, ForceLiveCycleMode, Licensekey, True)

            ' Errors from the component are copied to this instance so callers can read them from
            ' Me.Last_Error and Me.Last_Error_Code.
            If xPDF.Last_Error <> "" Then
                Me.Last_Error = xPDF.Last_Error
                Me.Last_Error_Code = xPDF.Last_Error_Code
            End If
        Else
            retF = Nothing
            If Me.Last_Error = "" Then Last_Error = "License Problem"
        End If

        If xPDF Is Nothing = False Then
            ' UnloadAll runs before the reference is dropped, and GC.Collect follows so the
            ' component's resources are reclaimed promptly.
            xPDF.UnloadAll()
        End If
        If xPDF Is Nothing = False Then
            xPDF = Nothing
        End If

        Err.Clear()


        System.GC.Collect()

        Err.Clear()
        Return retF
    End Function


    ''' <summary>
    ''' Writes the embedded invoice XML to OutputXMLPath and returns True only when the file exists
    ''' afterwards. Error codes are 22 for missing parameters, 23 for a missing input, 24 for an
    ''' existing output without overwrite, 25 for failed extraction and 26 for a failed save.
    ''' </summary>
    Public Function ExportZUGFeRDXML2Disk(ByVal InputPDFPath As String, ByVal OutputXMLPath As String, Optional ByVal Licensekey As String = "", Optional ByVal DoOverwrite As Boolean = False) As Boolean Implements iXML.ExportZUGFeRDXML2Disk
        On Error Resume Next
        Dim retBool As Boolean = False

        ' Nothing is normalized to an empty string so the parameter check below treats both the
        ' same way.
        If InputPDFPath Is Nothing Then InputPDFPath = ""
        If OutputXMLPath Is Nothing Then OutputXMLPath = ""


        If OutputXMLPath <> "" And InputPDFPath <> "" Then
            If IO.File.Exists(InputPDFPath) Then
                If DoOverwrite Then
                    ' With overwrite on, an existing output is deleted before extraction, so a
                    ' later extraction failure leaves no file at that path.
                    If IO.File.Exists(OutputXMLPath) Then IO.File.Delete(OutputXMLPath)
                End If

                If DoOverwrite = False And IO.File.Exists(OutputXMLPath) Then
                    Me.Last_Error = "XML File already exists"
                    Me.Last_Error_Code = 24
                Else
                    Dim retData() As Byte = Nothing
                    Dim LengtZUGFeRD_XMLfromPDF As Integer = 0


                    retData = Me.GetZUGFeRD_XMLfromPDF(InputPDFPath, Licensekey, LengtZUGFeRD_XMLfromPDF)

                    If retData Is Nothing Then
                        Me.Last_Error = "Could not extract XML"
                        Me.Last_Error_Code = 25
                    Else
                        If retData.Length > 0 Then
                            'write the binary data directly to disk
                            System.IO.File.WriteAllBytes(OutputXMLPath, retData)
                            ' Under Resume Next a failed WriteAllBytes does not throw, so whether
                            ' the file exists decides success.
                            If IO.File.Exists(OutputXMLPath) Then
                                retBool = True
                            Else
                                Me.Last_Error = "Could not save XML"
                                Me.Last_Error_Code = 26
                            End If

                        Else
                            Me.Last_Error = "Could not extract XML"
                            Me.Last_Error_Code = 25
                        End If
                    End If
                End If
            Else
                Me.Last_Error = "Input file not found"
                Me.Last_Error_Code = 23
            End If
        Else
            Me.Last_Error = "Input parameter missing"
            Me.Last_Error_Code = 22
        End If

        Err.Clear()
        Return retBool
    End Function

    ''' <summary>
    ''' Reports the byte count of the most recent GetZUGFeRD_XMLfromPDF call, which is reset to 0 at
    ''' the start of each call and stays 0 on empty or failed extraction.
    ''' </summary>
    Public ReadOnly Property ZUGFeRD_XMLfromPDFReadLength() As Integer
        Get
            Return Me.LastGetZUGFeRD_XMLfromPDFLength
        End Get
    End Property


    ''' <summary>
    ''' Never returns Nothing: a Nothing result, an empty result or an exception from
    ''' GetZUGFeRD_XMLfromPDF_old all give an empty array with length 0. A non-empty result sets its
    ''' length in both DataLenght and LastGetZUGFeRD_XMLfromPDFLength.
    ''' </summary>
    Public Overloads Function GetZUGFeRD_XMLfromPDF(ByVal InputPDF As String, Optional ByVal Licensekey As String = "", Optional ByRef DataLenght As Integer = 0) As Byte() Implements iXML.GetZUGFeRD_XMLfromPDF
        Dim retArray() As Byte = New Byte() {}

        DataLenght = 0

        Me.LastGetZUGFeRD_XMLfromPDFLength = 0
        ' Try/Catch is used here instead of Resume Next, so any exception resets both outputs in
        ' the Catch block.
        Try
            'byte.ToString() has a problem with encoding sometimes - we will use the older method
            retArray = GetZUGFeRD_XMLfromPDF_old(InputPDF, Licensekey) 'get XML from PDF

            If Not retArray Is Nothing Then
                If retArray.Length > 0 Then
                    DataLenght = retArray.Length
                    Me.LastGetZUGFeRD_XMLfromPDFLength = DataLenght
                Else
                    DataLenght = 0
                    retArray = New Byte() {}
                End If

            Else
                DataLenght = 0
                retArray = New Byte() {}
            End If

        Catch ex As Exception
            DataLenght = 0
            retArray = New Byte() {}
        End Try
        Return retArray
    End Function



End Class
End Namespace
