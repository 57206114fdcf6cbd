
' Loads invoice XML, extracts the embedded invoice XML from PDFs, and fills the shared ZUGFeRDData
' structure from either CII-style or UBL-style root elements; date helpers convert dates to the
' compact yyyyMMdd form. Reading goes through FillZUGFeRD_Structure, which pings and then runs the
' older parser. That parser resolves a license key, gets an XmlDocument from a PDF or through
' LoadXML, normalizes it, hands the root's children to ParseUBLNodes or ParseMasterNodes, then
' runs FixUpStuff and an optional CSV export. Results live in class fields such as ZUGFeRDData,
' isUBL, LicenseString and Last_Error, which callers read after the call, for example through
' ZUGFeRDStructure.
Imports AlviNia.sXML

Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Text
Imports System.Web
Imports ZUGFeRD
Imports System.Xml.Serialization

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

Namespace AlviNia
Partial Public Class XML
    Implements IDisposable
    Implements iXML

    ''' <summary>
    ''' Returns an empty XmlDocument rather than Nothing when no license check passes, the file is
    ''' missing, or every parse attempt fails, so callers must check its ChildNodes instead of
    ''' testing for Nothing.
    ''' </summary>
    Public Function LoadXML(XMLPath As String, Optional LicenseKey As String = "") As XmlDocument Implements iXML.LoadXML
        Dim ret As New XmlDocument
        ' With no resolver, external DTDs and entities referenced by the file are not fetched
        ' while loading.
        ret.XmlResolver = Nothing
        Dim content_copy As Boolean
        content_copy = _licensed
        Try
            ' Key lookup order: the explicit argument first, then the stored LicenseString, and
            ' later DotNetLicenseKey; each step is wrapped on its own so one failing lookup does
            ' not stop the next.
            If Trim(LicenseKey) = "" Then LicenseKey = LicenseString
        Catch ex As Exception
        End Try

        Try
            If Trim(LicenseKey) <> "" Then
                ' The first non-empty key seen is remembered in LicenseString for later calls when
                ' none was stored yet.
                If Trim(LicenseString) = "" Then LicenseString = LicenseKey
            End If
        Catch ex As Exception
        End Try

        Try
            SendPing(LicenseKey)
        Catch ex As Exception

        End Try


        Try
            If Trim(LicenseKey) = "" Then LicenseKey = DotNetLicenseKey
        Catch ex As Exception

        End Try


        Try
            ' Licensed is only consulted when the class is not already licensed; a key that passes
            ' becomes the stored LicenseString.
            If content_copy = False And Trim(LicenseKey) <> "" Then
                content_copy = Licensed(LicenseKey)
                If content_copy = True Then LicenseString = LicenseKey
            End If
        Catch ex As Exception

        End Try

        Try
            If content_copy = False Then content_copy = TimeLicensed
        Catch ex As Exception

        End Try

        Try
            If content_copy = False Then
                ' Last fallbacks: any positive LicensedHighestCount or a stored key accepted by
                ' SimpleLicenseValid also unlocks loading.
                If LicensedHighestCount > 0 Then content_copy = True
                If SimpleLicenseValid(LicenseString) Then content_copy = True
            End If
        Catch ex As Exception

        End Try


        Try
            If content_copy = False Then
                ' Without a license the caller gets an empty document and the reason in
                ' Last_Error; no exception is raised.
                Last_Error = "NO License"
                Return ret
            End If

            XmlDocumentWalkerLocker = 0
            ' A missing file is not an error here: the document simply stays empty and nothing is
            ' logged.
            If File.Exists(XMLPath) Then
                ret.Load(XMLPath)
            End If
        Catch ex As Exception
            Dim err As String = ex.Message
            If err <> "" Then
                xtrace(0, _
                   "XML.LoadXML_2", _
                   Nothing, _
                   "Error loading XMLFile: " & err)
            End If
            ' Fallback when XmlDocument.Load fails: the raw bytes are decoded by hand and parsed
            ' from a string, so a file whose declared encoding does not match its bytes can still
            ' load.
            Dim bytes() As Byte
            Try
                bytes = File.ReadAllBytes(XMLPath)
            Catch ex_r As Exception
                ' If the file cannot even be read, the still-empty document is returned.
                Return ret
            End Try
            Dim encodedString As String = Encoding.UTF8.GetString( _
                  bytes)
            Try
                ' German umlauts and ß are spelled out in ASCII before parsing, e.g. "Grüße"
                ' becomes "Gruesse".
                encodedString = encodedString.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue")
                encodedString = encodedString.Replace("Ä", "Ae").Replace("Ö", "Oe").Replace("Ü", "Ue")
                encodedString = encodedString.Replace("ß", "ss")
                ret.LoadXml(encodedString)
            Catch ex_1 As Exception
                Dim err_1 As String = ex_1.Message
                If err_1 <> "" Then
                    xtrace(0, _
                       "XML.LoadXML_2", _
                       Nothing, _
                       "Error loading XMLFile: " & err_1)
                End If
                ' Second attempt decodes the same bytes as ASCII; Encoding.ASCII turns every byte
                ' above 127 into '?'.
                Dim encodedString_2 As String = Encoding.ASCII.GetString( _
                       bytes)
                Try
                    encodedString_2 = encodedString_2.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue")
                    encodedString_2 = encodedString_2.Replace("Ä", "Ae").Replace("Ö", "Oe").Replace("Ü", "Ue")
                    encodedString_2 = encodedString_2.Replace("ß", "ss")
                    ret.LoadXml(encodedString_2)
                Catch ex_2 As Exception
                    Dim err_2 As String = ex_2.Message
                    If err_2 <> "" Then ' Log error message.
                        ' The _Final tag marks the log entry written when all three load attempts
                        ' have failed.
                        xtrace(0, _
                               "XML.LoadXML_2_Final", _
                               Nothing, _
                               "Error loading XMLFile: " & err_2)
                    End If
                End Try
            End Try

        End Try
        '==================================
        ' Return the filled XmlDocument.
        '==================================
        Return ret
    End Function


    ''' <summary>
    ''' Produces ASCII-friendly text in two stages: German letters are first spelled out, then FormD
    ''' decomposition splits other accented letters into a base letter plus combining marks, which
    ''' the loop drops. Example: "Grüße à" becomes "Gruesse a".
    ''' </summary>
    Public Function ReplaceUmlautsWithAscii(input As String) As String
        Dim umlautFree As String = input.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue")
        umlautFree = umlautFree.Replace("Ä", "Ae").Replace("Ö", "Oe").Replace("Ü", "Ue").Replace("ß", "ss")
        Dim normalizedString As String = umlautFree.Normalize(System.Text.NormalizationForm.FormD)
        Dim stringBuilder As New System.Text.StringBuilder()

        For Each c As Char In normalizedString
            ' Only non-spacing marks (combining accents) are removed; base letters, digits and
            ' punctuation pass through unchanged.
            If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark Then
                stringBuilder.Append(c)
            End If
        Next

        Dim finalString As String = stringBuilder.ToString()
        finalString = finalString.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue")
        finalString = finalString.Replace("Ä", "Ae").Replace("Ö", "Oe").Replace("Ü", "Ue")
        finalString = finalString.Replace("ß", "ss")

        Return finalString
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty path, a missing file, or a failed fill; otherwise it returns
    ''' ZUGFeRDData as filled by FillZUGFeRD_Structure with no key.
    ''' </summary>
    Public ReadOnly Property ZUGFeRDStructure(InputFile As String) As iXML.ZUGFeRD
        Get
            ' Any runtime error inside the getter is swallowed, so the property never throws.
            On Error Resume Next
            Dim ret As iXML.ZUGFeRD
            ret = Nothing
            If InputFile <> "" Then
                If File.Exists(InputFile) Then
                    If FillZUGFeRD_Structure(InputFile, "") Then
                        ret = ZUGFeRDData
                    End If
                End If
            End If
            Err.Clear()
            GC.Collect()
            Err.Clear()
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Writes a CSV export beside the input only when the EnableXero setting is "1". The setting is
    ''' cached in XeroCache and otherwise read from the HKCU registry key, then from HKLM. If
    ''' neither holds "0" or "1", "0" is written to both keys, so the export stays off by default.
    ''' </summary>
    Private Sub CreateXero(Outputpath As String)
        Try
            Dim xeroSetting As String = XeroCache
            If xeroSetting <> "1" And xeroSetting <> "0" Then
                Try
                    xeroSetting = RegistryRW_STR("HKCU\Software\Selravio\ZUGFeRD\EnableXero", False, False)
                    If xeroSetting Is Nothing Then xeroSetting = ""
                    If xeroSetting <> "1" And xeroSetting <> "0" Then
                        xeroSetting = RegistryRW_STR("HKLM\Software\Selravio\ZUGFeRD\EnableXero", True, False)
                    End If
                    If xeroSetting Is Nothing Then xeroSetting = ""
                    If xeroSetting <> "1" And xeroSetting <> "0" Then
                        xeroSetting = "0"
                        RegistryRW_STR("HKLM\Software\Selravio\ZUGFeRD\EnableXero", True, False) = xeroSetting
                        RegistryRW_STR("HKCU\Software\Selravio\ZUGFeRD\EnableXero", False, False) = xeroSetting
                    End If
                    If xeroSetting = "1" Or xeroSetting = "0" Then
                        XeroCache = xeroSetting
                    End If
                Catch ex As Exception
                End Try
            End If
            If xeroSetting = "1" Then
                If Outputpath Is Nothing Then Outputpath = ""
                ' Paths with leading or trailing spaces, and empty paths, are skipped.
                If Outputpath = Outputpath.Trim() AndAlso Outputpath <> "" Then
                    If Not Outputpath.ToLower().EndsWith(".csv") And Not Outputpath.ToLower().EndsWith(".txt") Then
                        ' The whole path is lowercased and ".xml"/".pdf" are removed wherever they
                        ' appear, e.g. "Invoice.PDF" becomes "invoice.xero.csv".
                        Outputpath = Outputpath.ToLower().Replace(".xml", "").Replace(".pdf", "") & ".xero.csv"
                    End If
                    SaveAsXeroCSV(Outputpath, True)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets both KOSIT flags, pings, and delegates to the older parser. Each step is isolated, so
    ''' an exception in the parser yields False rather than propagating.
    ''' </summary>
    Public Function FillZUGFeRD_Structure(XMLPath As String, Optional Licensekey As String = "") As Boolean Implements iXML.FillZUGFeRD_Structure
        Dim ret As Boolean = False
        Try
            is_KOSIT = False
            isKOSIT = False
        Catch ex As Exception
        End Try
        Try
            SendPing(Licensekey)
        Catch ex As Exception
        End Try
        Try
            ret = FillZUGFeRD_Structure_old(XMLPath, Licensekey)
        Catch ex As Exception
        End Try
        Try
            GC.Collect()
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Because of On Error Resume Next, any failing statement is skipped and execution continues;
    ''' the Err.Clear calls before each Err.Number test ensure the test only sees errors raised
    ''' after that point.
    ''' </summary>
    Private Function FillZUGFeRD_Structure_old(XMLPath As String, Optional Licensekey As String = "") As Boolean
        On Error Resume Next
        Dim rootNode As XmlNode
        Dim rootNodes() As XmlNode
        Dim pdfXml() As Byte
        Dim found As Boolean
        Dim i, j As Integer
        Dim hasLicense As Boolean
        Dim doc As New XmlDocument
        Dim emptyData As iXML.ZUGFeRD
        emptyData = Nothing
        rootNodes = Nothing
        rootNode = Nothing
        pdfXml = Nothing
        Dim childNode As XmlNode
        Dim childNodes() As XmlNode = Nothing
        childNode = Nothing
        hasLicense = _licensed
        i = 0
        j = 0
        Err.Clear()
        ' Same key fallback as LoadXML: argument, then LicenseString, then DotNetLicenseKey; a key
        ' that passes Licensed is stored in LicenseString.
        If Licensekey Is Nothing Then Licensekey = ""
        If Trim(Licensekey) = "" Then Licensekey = LicenseString
        If Trim(Licensekey) = "" Then Licensekey = DotNetLicenseKey
        If hasLicense = False And Trim(Licensekey) <> "" Then
            hasLicense = Licensed(Licensekey)
            If hasLicense = True Then LicenseString = Licensekey
        End If
        If hasLicense = False Then hasLicense = TimeLicensed
        If hasLicense = False Then
            If LicensedHighestCount > 0 Then hasLicense = True
            If SimpleLicenseValid(LicenseString) Then hasLicense = True
        End If
        Err.Clear()
        XmlDocumentWalkerLocker = 0
        found = False
        If File.Exists(XMLPath) Then
            ' Files ending in ".pdf" (case-insensitive) have their embedded invoice XML extracted;
            ' payloads of 10 bytes or fewer are ignored and leave doc empty.
            If LCase(Trim(Right(XMLPath, 4))) = ".pdf" Then
                pdfXml = GetZUGFeRD_XMLfromPDF(XMLPath, "", 0)
                If pdfXml IsNot Nothing Then
                    Err.Clear()
                    If pdfXml.Length > 10 Then
                        If Err.Number = 0 Then
                            doc = XMP.XMLFromBArray(pdfXml)
                        End If
                    End If
                End If
            Else
                ' Non-PDF input goes through LoadXML, which runs its own license check and returns
                ' an empty document when that fails.
                doc = LoadXML(XMLPath, "")
            End If
            Err.Clear()
            ZugferdInPlacePatch.Normalize(doc)
            ' Clearing ZUGFeRDData first means a failed parse leaves no data from a previous file.
            ZUGFeRDData = Nothing
            ZUGFeRDData = emptyData
            Err.Clear()
            If doc.ChildNodes IsNot Nothing Then
                If doc.ChildNodes.Count > 0 Then
                    If Err.Number = 0 Then
                        ReDim rootNodes(doc.ChildNodes.Count - 1)
                        i = 0
                        For Each rootNode In doc.ChildNodes
                            rootNodes(i) = rootNode
                            i = i + 1
                            ' "invoice" is matched as a substring, so it also covers
                            ' CrossIndustryInvoice roots; only the exact names ubl:invoice,
                            ' ns0:invoice and invoice switch to UBL parsing.
                            If InStr(LCase(rootNode.Name), LCase("CrossIndustryDocument")) > 0 Or InStr(LCase(rootNode.Name), LCase("CrossIndustryInvoice")) > 0 Or InStr(LCase(rootNode.Name), LCase("Invoice")) > 0 Then
                                If rootNode.Name.ToLower() = "ubl:invoice" Or rootNode.Name.ToLower() = "ns0:invoice" Or rootNode.Name.ToLower() = "invoice" Then
                                    isUBL = True
                                End If
                                XmlDocumentWalkerLocker = 0
                                Err.Clear()
                                If rootNode.ChildNodes IsNot Nothing Then
                                    If rootNode.ChildNodes.Count > 0 Then
                                        If Err.Number = 0 Then
                                            j = 0
                                            ' If more than one top-level node matches, childNodes
                                            ' ends up holding the children of the last match only.
                                            ReDim childNodes(rootNode.ChildNodes.Count - 1)
                                            For Each childNode In rootNode.ChildNodes
                                                childNodes(j) = childNode
                                                j = j + 1
                                                ' found becomes True only when a matching root has
                                                ' at least one child; this is the function's result.
                                                found = True
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' isUBL is only ever set to True here, so a value left from an earlier
                        ' call also routes this document to ParseUBLNodes; childNodes is Nothing
                        ' when no root matched.
                        If isUBL Then
                            ParseUBLNodes(childNodes)
                        Else
                            ParseMasterNodes(childNodes)
                        End If
                    End If
                End If
            End If
        Else
            Last_Error = "File does not exist: " & XMLPath
            ' Code 27 signals a missing input file to callers reading Last_Error_Code.
            Last_Error_Code = 27
        End If
        ' FixUpStuff and the CSV export run even when the file was missing or nothing was parsed.
        FixUpStuff()
        Err.Clear()
        CreateXero(XMLPath)
        Err.Clear()
        FillZUGFeRD_Structure_old = found
    End Function

    ''' <summary>
    ''' Parses with DateTime.Parse under the current culture. Unparseable text leaves parsedDate at
    ''' DateTime's default value, so the result is "00010101" rather than an empty string.
    ''' </summary>
    Public Function convertUBLdateToCII(UBLDate As String) As String
        On Error Resume Next
        Dim parsedDate As DateTime = Nothing
        Dim result As String = ""
        parsedDate = DateTime.Parse(UBLDate)
        result = parsedDate.ToString("yyyyMMdd")
        If result Is Nothing Then result = ""
        Err.Clear()
        Return result
    End Function

    ''' <summary>
    ''' Tries the strict dd.MM.yyyy form first, so "05.11.2023" becomes "20231105"; any other text
    ''' falls back to the culture-based parse in convertUBLdateToCII.
    ''' </summary>
    Public Function convertFormsdateToCII(FormDate As String) As String
        On Error Resume Next
        Dim parsedDate As DateTime = Nothing
        Dim result As String = ""
        If DateTime.TryParseExact(FormDate, "dd.MM.yyyy", Nothing, DateTimeStyles.None, parsedDate) Then
            result = parsedDate.ToString("yyyyMMdd")
        Else
            result = convertUBLdateToCII(FormDate)
        End If
        If result Is Nothing Then result = ""
        Err.Clear()
        Return result
    End Function

End Class
End Namespace
