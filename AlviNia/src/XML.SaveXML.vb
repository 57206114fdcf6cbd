' Writes the invoice held in this object as a ZUGFeRD XML file and reports the outcome through a
' Boolean result and the shared Last_Error field. SaveXML first resolves a license key and a
' licensing state. It then builds an XmlDocument holding a declaration, a banner of comments and a
' root element, and fills the root from SpecifiedExchangedDocumentContext, HeaderExchangedDocument
' and SpecifiedSupplyChainTradeTransaction. After saving, it reads the file back, can rewrite it
' as ASCII or without a byte order mark, and keeps the text in LastSavedXML. Nearly every step has
' its own Try, so a failure is recorded rather than thrown, and Last_Error mostly keeps the
' earliest message.
Imports System.Runtime.Serialization
Imports System.Xml


Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable

#Region "Subs and Functions"

    ''' <summary>
    ''' Returns True only when a license was found, the path passed the checks, the file was written
    ''' and verified, and neither the header node nor the trade transaction node failed. LicenseKey
    ''' may be blank; stored keys and registry keys are then tried in turn. A ZUGFeRDInvoiceStandard
    ''' other than auto is stored in ZUGfeRDStandard, and auto leaves the stored standard as it is.
    ''' On False the caller reads Last_Error for the reason, and SaveDebugStr holds a trace when
    ''' tracing was requested.
    ''' </summary>
    Public Function SaveXML(ByVal XMLPath As String, Optional ByVal LicenseKey As String = "", Optional ByRef ZUGFeRDInvoiceStandard As iXML.ZUGFeRDVersion = iXML.ZUGFeRDVersion.xInvoice) As Boolean Implements iXML.SaveXML

        Dim xmlDoc As System.Xml.XmlDocument = Nothing
        ' Cleared first because the catches below write Last_Error only while it is blank, so the
        ' message that survives is normally the earliest failure of this call.
        Last_Error = ""
        Dim xmlDecl As System.Xml.XmlDeclaration = Nothing
        Dim xmlElemRoot As System.Xml.XmlElement = Nothing
        Dim ByteArray As Byte() = {}
        Dim XMLUTF8_String = ""
        Dim fs As IO.StreamWriter = Nothing
        ' Starts from the cached license state; the checks below can only raise it to True, never
        ' lower it.
        Dim IsLicensed As Boolean = _Licensed
        Dim success = False
        Dim NodeError As String = ""
        ' Captured so the block at the end can put the garbage collector back into the mode the
        ' caller had.
        Dim OldLatencyMode As System.Runtime.GCLatencyMode = System.Runtime.GCSettings.LatencyMode

        Try
            ' Low latency mode is held for the whole save and restored at the end; if the platform
            ' refuses the setting, that is ignored.
            System.Runtime.GCSettings.LatencyMode = Runtime.GCLatencyMode.LowLatency
        Catch ex As Exception

        End Try
        Try
            ' Called with the key exactly as passed in, before the fallbacks below fill it in; any
            ' failure is swallowed so it cannot stop the save.
            SendPing(LicenseKey)
        Catch ex As Exception

        End Try


        Try
            ' Runs before any node is built; its exceptions are swallowed, so the save goes on
            ' with the data as it stands.
            FixUpStuff()
        Catch ex As Exception

        End Try

        Try
            ' auto keeps whatever standard is already set; any other value, e.g. xInvoice, is
            ' stored in ZUGfeRDStandard before the checks below.
            If ZUGFeRDInvoiceStandard <> iXML.ZUGFeRDVersion.auto Then
                ZUGfeRDStandard = ZUGFeRDInvoiceStandard
            End If
        Catch ex As Exception

        End Try

        Try
            ' Line ID bookkeeping is reset for each save, so a second save of the same object
            ' starts its counter from zero again.
            LineIDs = New Collection
            LineIDCounter = 0
        Catch ex As Exception

        End Try


        Try
            ' A caller turns on tracing by putting "1" or "true" (any case, surrounding spaces
            ' ignored) into SaveDebugStr before the call. The field is then emptied and collects
            ' the trace lines this call appends, so afterwards it holds the log, not the flag.
            If LCase(Trim(SaveDebugStr)) = "1" Or LCase(Trim(SaveDebugStr)) = "true" Then
                DoSaveDebug = True
            Else
                DoSaveDebug = False
            End If
            SaveDebugStr = ""
        Catch ex As Exception

        End Try

        ' The key is looked up in this order: the argument, LicenseString,
        ' PlainHelper.DotNetLicenseKey, then the registry entries for three products. Each step
        ' runs only while the key is still blank, so the first non-blank source wins.
        Try
            If Trim(LicenseKey) = "" Then
                LicenseKey = LicenseString
            End If
        Catch ex As Exception

        End Try
        Try
            If Trim(LicenseKey) = "" Then
                LicenseKey = PlainHelper.DotNetLicenseKey
            End If
        Catch ex As Exception

        End Try
        Try
            If Trim(LicenseKey) = "" Then
                ' A key found in the registry is cached in both LicenseString and
                ' PlainHelper.DotNetLicenseKey, so later calls stop at the earlier steps and skip
                ' the registry.
                LicenseKey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
                If Trim(LicenseKey) <> "" Then
                    LicenseString = LicenseKey
                    PlainHelper.DotNetLicenseKey = LicenseKey
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            If Trim(LicenseKey) = "" Then
                LicenseKey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
                If Trim(LicenseKey) <> "" Then
                    LicenseString = LicenseKey
                    PlainHelper.DotNetLicenseKey = LicenseKey
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            If Trim(LicenseKey) = "" Then
                LicenseKey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)
                If Trim(LicenseKey) <> "" Then
                    LicenseString = LicenseKey
                    PlainHelper.DotNetLicenseKey = LicenseKey
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            ' Only an object that is not yet licensed and has a key validates that key; a key that
            ' passes is stored in LicenseString. An exception from the check is recorded, and
            ' licensing falls through to the tests below.
            If IsLicensed = False And Trim(LicenseKey) <> "" Then
                IsLicensed = [Licensed](LicenseKey)
                If IsLicensed Then
                    LicenseString = LicenseKey
                End If
            End If
        Catch ex As Exception
            If Last_Error.Trim = "" Then
                Last_Error = "Islicensed: " & ex.Message
            End If
        End Try
        Try
            If IsLicensed = False Then
                IsLicensed = PlainHelper.TimeLicensed
            End If
        Catch ex As Exception
            If Last_Error.Trim = "" Then
                Last_Error = "Islicensed1: " & ex.Message
            End If
        End Try
        Try
            ' Last fallbacks are a time-based license, a positive LicensedHighestCount, or
            ' SimpleLicenseValid. SimpleLicenseValid tests LicenseString, not the local key, and
            ' the two differ when a key came from the argument and failed the check above.
            If IsLicensed = False Then
                If PlainHelper.TimeLicensed = True Then
                    IsLicensed = True
                Else
                    If PlainHelper.LicensedHighestCount > 0 Then
                        IsLicensed = True
                    End If
                    If PlainHelper.SimpleLicenseValid(LicenseString) Then IsLicensed = True
                End If
            End If
        Catch ex As Exception
            If Last_Error.Trim = "" Then
                Last_Error = "Islicensed2: " & ex.Message
            End If
        End Try

        ' Each trace entry is appended with a leading newline, so the log begins with an empty
        ' line.
        If DoSaveDebug Then SaveDebugStr &= vbNewLine & "Licensed: " & IsLicensed

        ' Without a license nothing is built or written; success stays False, and Last_Error is
        ' overwritten with "NO License" whatever it held before.
        If Not IsLicensed Then
            Last_Error = "NO License"
            If DoSaveDebug Then SaveDebugStr &= vbNewLine & Last_Error
        Else


            Dim Result = False

            Try
                ' A basic-compliance failure is only recorded here; the write itself is blocked by
                ' the same test in the path condition further down.
                If IsBasicCompliant = False Then
                    If Trim(Last_Error) = "" Then
                        Last_Error = "Data is not even basic compliant"
                        If DoSaveDebug Then SaveDebugStr &= vbNewLine & Last_Error
                    End If
                End If
            Catch ex As Exception
                If Last_Error.Trim = "" Then
                    Last_Error = "IsBasicCompliant: " & ex.Message
                End If
            End Try
            Try
                ' An empty path is only recorded here; the write is skipped by the XMLPath <> ""
                ' test further down. In this VB comparison a Nothing path also counts as empty.
                If XMLPath = "" Then
                    If Trim(Last_Error) = "" Then
                        Last_Error = "XML Path not specified"
                        If DoSaveDebug Then SaveDebugStr &= vbNewLine & Last_Error
                    End If
                End If
            Catch ex As Exception
                If Last_Error.Trim = "" Then
                    Last_Error = "XML Path not specified"
                End If
            End Try
            Try
                ' For the xInvoice version with the extended profile, the document context
                ' parameter is emptied. The data is then flagged as XRechnung rather than KOSIT,
                ' both on the version properties and on the two class-level flags.
                If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                    If ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended Then
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = ""
                        ZUGFeRDData.VersionProperties.IsKosit = False
                        ZUGFeRDData.VersionProperties.IsXRechnung = True
                        is_KOSIT = False
                        isKOSIT = False
                    End If
                End If
            Catch ex As Exception
                If Last_Error.Trim = "" Then
                    Last_Error = "ZUGFeRD_Version: " & ex.Message
                End If
            End Try
            Try
                ' Called before any element is created; if it fails, the failure is recorded and
                ' building still continues.
                SetXMLAttributeValues(ZUGFeRD_Version)
            Catch ex As Exception
                If Last_Error.Trim = "" Then
                    Last_Error = "SetXMLAttributeValues: " & ex.Message
                End If
            End Try

            ' The path must end in ".xml" in any case and must contain a backslash. For example
            ' "C:\out\inv.XML" passes, while "inv.xml" and "C:/out/inv.xml" fail and get "Invalid
            ' XML Path specified", which replaces any earlier message.
            If XMLPath <> "" And IsBasicCompliant Then
                If Right(LCase(XMLPath), 4) = ".xml" And InStr(XMLPath, "\") > 0 Then
                Else
                    Last_Error = "Invalid XML Path specified"
                    If DoSaveDebug Then SaveDebugStr &= vbNewLine & Last_Error
                End If
                ' Repeats the path test so that only a valid path builds the document; an invalid
                ' one falls through with nothing written and success False.
                If Right(LCase(XMLPath), 4) = ".xml" And InStr(XMLPath, "\") > 0 Then

                    xmlDoc = New System.Xml.XmlDocument
                    Try
                        ' The declaration names UTF-8, and the read-back below decodes the saved
                        ' bytes as UTF-8.
                        xmlDecl = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", String.Empty)
                        xmlDecl.Encoding = "UTF-8"
                        xmlDoc.AppendChild(xmlDecl)
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "xmldecl: " & ex.Message
                        End If
                    End Try
                    Try
                        ' The banner is a run of separate comment nodes placed before the root
                        ' element, one per line, so each appears as its own comment line in the
                        ' file.
                        Dim strHeadComment As String = "******************************************************************************"
                        Dim xmlComment As XmlComment = xmlDoc.CreateComment(strHeadComment)
                        xmlDoc.AppendChild(xmlComment)

                        Dim strHeadComment2 As String = "*                                                                            *"
                        Dim xmlComment2 As XmlComment = xmlDoc.CreateComment(strHeadComment2)
                        xmlDoc.AppendChild(xmlComment2)

                        Dim strHeadComment7 As String = "*   Dieses ZUGFeRD XML wurde vom Selravio ZUGFeRD SDK erstellt                 *"
                        Dim xmlComment7 As XmlComment = xmlDoc.CreateComment(strHeadComment7)
                        xmlDoc.AppendChild(xmlComment7)

                        Dim ass = AssemblyVersion()
                        If ass Is Nothing Then ass = ""
                        If ass <> "" Then
                            Dim strHeadComment8 = "*   AssemblyVersion: " & ass
                            ' Pads the version line with spaces so it is exactly as long as the
                            ' line before it, keeping the closing asterisks aligned. If that line
                            ' has L characters and the text has 30, then 30 + (L − 31) spaces +
                            ' "*" gives L. A text longer than L − 1 makes the count negative, New
                            ' String throws, and the catch records "xmlDoc:" and skips the rest of
                            ' the banner.
                            strHeadComment8 = strHeadComment8 & New String(" "c, xmlComment7.Length - strHeadComment8.Length - 1) & "*"
                            Dim xmlComment8 As XmlComment = xmlDoc.CreateComment(strHeadComment8)
                            xmlDoc.AppendChild(xmlComment8)


                            Dim strHeadComment9 = ""
                            If Not LicenseKey Is Nothing Then
                                If LicenseKey <> "" Then
                                    ' The key is trimmed, lowercased and stripped of spaces before
                                    ' it goes to GenerateMD5_ASciiHEX, so " AB C" and "abc" give
                                    ' the same token. This line is written only when an assembly
                                    ' version was found.
                                    strHeadComment9 = "*   AssemblyToken: " & PlainHelper.GenerateMD5_ASciiHEX(LicenseKey.Trim.ToLower().Replace(" ", ""))
                                    ' Padded the same way as the version line, reusing
                                    ' strHeadComment8 to hold the result.
                                    strHeadComment8 = strHeadComment9 & New String(" "c, xmlComment7.Length - strHeadComment9.Length - 1) & "*"
                                    Dim xmlComment9 As XmlComment = xmlDoc.CreateComment(strHeadComment8)
                                    xmlDoc.AppendChild(xmlComment9)
                                End If
                            End If
                        End If

                        Dim strHeadComment3 As String = "*   Erstellen und Auslesen per .NET, COM, CSV, Commandline oder Webservice   *"
                        Dim xmlComment3 As XmlComment = xmlDoc.CreateComment(strHeadComment3)
                        xmlDoc.AppendChild(xmlComment3)

                        Dim strHeadComment6 As String = "*   Mehr Informationen auf https://www.invoice-sdk.example                   *"
                        Dim xmlComment6 As XmlComment = xmlDoc.CreateComment(strHeadComment6)
                        xmlDoc.AppendChild(xmlComment6)

                        Dim strHeadComment4 As String = "*                                                                            *"
                        Dim xmlComment4 As XmlComment = xmlDoc.CreateComment(strHeadComment4)
                        xmlDoc.AppendChild(xmlComment4)

                        Dim strHeadComment5 As String = "******************************************************************************"
                        Dim xmlComment5 As XmlComment = xmlDoc.CreateComment(strHeadComment5)
                        xmlDoc.AppendChild(xmlComment5)
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "xmlDoc: " & ex.Message
                        End If
                    End Try

                    Try
                        If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                            ' xInvoice gets the CrossIndustryInvoice root and every other version
                            ' gets CrossIndustryDocument; both use Prefix and PrefixURI for the
                            ' element's own namespace.
                            xmlElemRoot = xmlDoc.CreateElement(Prefix, "CrossIndustryInvoice", PrefixURI)
                        Else
                            xmlElemRoot = xmlDoc.CreateElement(Prefix, "CrossIndustryDocument", PrefixURI)
                        End If
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "CreateElement1: " & ex.Message
                        End If
                    End Try
                    Try
                        If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                            ' Namespace declarations are added as plain xmlns attributes, and the
                            ' set depends on the version. Only the xInvoice branch declares qdt,
                            ' xs and the extra "a" prefix, and only the other branch declares xsi.
                            ' If the root was not created, this throws and is recorded as
                            ' "SetAttribute:".
                            xmlElemRoot.SetAttribute("xmlns:a", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")


                            xmlElemRoot.SetAttribute("xmlns:rsm", PrefixURI2)
                            xmlElemRoot.SetAttribute("xmlns:qdt", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                            xmlElemRoot.SetAttribute("xmlns:ram", PrefixRAMURI2)
                            xmlElemRoot.SetAttribute("xmlns:xs", PrefixxsURI2)
                            xmlElemRoot.SetAttribute("xmlns:udt", PrefixUDTURI2)
                        Else
                            xmlElemRoot.SetAttribute("xmlns:xsi", PrefixxsURI1)
                            xmlElemRoot.SetAttribute("xmlns:rsm", PrefixURI1)
                            xmlElemRoot.SetAttribute("xmlns:ram", PrefixRAMURI1)
                            xmlElemRoot.SetAttribute("xmlns:udt", PrefixUDTURI1)
                        End If
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "SetAttribute: " & ex.Message
                        End If
                    End Try


                    Try
                        ' Missing seller names are replaced by empty strings in the data itself,
                        ' so the concatenation is never Nothing. The counter is bumped only when
                        ' at least one of the two names is non-empty.
                        If ZUGFeRDData.Seller.TradingBusinessName Is Nothing Then ZUGFeRDData.Seller.TradingBusinessName = ""
                        If ZUGFeRDData.Seller.Name Is Nothing Then ZUGFeRDData.Seller.Name = ""
                        Dim s = ZUGFeRDData.Seller.Name & ZUGFeRDData.Seller.TradingBusinessName
                        If s <> "" Then IncreaseSellerHashCounter(s)
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "IncreaseSellerHashCounter: " & ex.Message
                        End If
                    End Try

                    If DoSaveDebug Then SaveDebugStr &= vbNewLine & "Going to create: SpecifiedExchangedDocumentContext"

                    ' This call has no Try of its own, so an exception from it reaches the caller
                    ' directly; a Nothing result is simply left out of the root.
                    Dim ndSpecifiedExchangedDocumentContext As System.Xml.XmlElement = Me.SpecifiedExchangedDocumentContext(xmlDoc)


                    Try
                        If ndSpecifiedExchangedDocumentContext Is Nothing = False Then xmlElemRoot.AppendChild(ndSpecifiedExchangedDocumentContext) 'SpecifiedExchangedDocumentContext
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "SpecifiedExchangedDocumentContext: " & ex.Message
                        End If
                    End Try

                    If DoSaveDebug Then SaveDebugStr &= vbNewLine & "Going to create: HeaderExchangedDocument"

                    Try
                        ' A failure here, or in the transaction node, is also kept in NodeError.
                        ' At the end NodeError turns the result into False even if a file was
                        ' written.
                        xmlElemRoot.AppendChild(Me.HeaderExchangedDocument(xmlDoc)) 'HeaderExchangedDocument
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "HeaderExchangedDocument: " & ex.Message
                        End If
                        NodeError = Last_Error
                    End Try

                    If DoSaveDebug Then SaveDebugStr &= vbNewLine & "Going to create: SpecifiedSupplyChainTradeTransaction"

                    Try
                        xmlElemRoot.AppendChild(Me.SpecifiedSupplyChainTradeTransaction(xmlDoc)) 'SpecifiedSupplyChainTradeTransaction
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "SpecifiedSupplyChainTradeTransaction: " & ex.Message
                        End If
                        ' NodeError keeps the first of the two node failures.
                        If NodeError = "" Then NodeError = Last_Error
                    End Try

                    Try
                        ' The root is attached after all its children and after the declaration
                        ' and banner, so it follows them as the document element.
                        xmlDoc.AppendChild(xmlElemRoot)
                    Catch ex As Exception
                        If Last_Error.Trim = "" Then
                            Last_Error = "root: " & ex.Message
                        End If
                    End Try

                    Try
                        ' An existing file is deleted before saving. If the first delete throws,
                        ' one immediate second attempt is made, and only a failure of that attempt
                        ' is recorded.
                        If Not XMLPath Is Nothing Then
                            If XMLPath.Trim <> "" Then
                                If XMLPath.ToLower.EndsWith(".xml") Then
                                    If IO.File.Exists(XMLPath) Then
                                        IO.File.Delete(XMLPath)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Try
                            If Not XMLPath Is Nothing Then
                                If XMLPath.Trim <> "" Then
                                    If XMLPath.ToLower.EndsWith(".xml") Then
                                        If IO.File.Exists(XMLPath) Then
                                            IO.File.Delete(XMLPath)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex1 As Exception
                            If Last_Error.Trim = "" Then
                                Last_Error = "System.IO.File.Delete(XMLPath): " & ex1.Message
                            End If
                        End Try
                    End Try
                    Try
                        ' After saving, the file is polled up to 10 times. It counts as written
                        ' once it exists and holds more than 100 bytes, and those bytes stay in
                        ' ByteArray for the steps below. A missing file or an exception costs a
                        ' 111 ms pause, so the wait tops out around 1.1 s; a file that exists but
                        ' is too short is re-read at once.
                        xmlDoc.Save(XMLPath)
                        For i = 1 To 10
                            Try
                                success = IO.File.Exists(XMLPath)
                                If success Then
                                    ByteArray = {}
                                    ByteArray = IO.File.ReadAllBytes(XMLPath)
                                    If ByteArray Is Nothing Then ByteArray = {}
                                    If ByteArray.Length > 100 Then
                                        success = True
                                        Last_Error = ""
                                        Exit For
                                    End If
                                    ByteArray = {}
                                    success = False
                                Else
                                    LastSavedXML = ""
                                    ByteArray = {}
                                    success = False
                                    Threading.Thread.Sleep(111)
                                End If
                            Catch ex As Exception
                                ByteArray = {}
                                success = False
                                Threading.Thread.Sleep(111)
                                If Last_Error.Trim = "" Then
                                    Last_Error = "xmlDoc.Save(" & XMLPath & "): " & ex.Message
                                End If
                            End Try
                        Next
                        ' Success clears any message gathered from earlier non-fatal steps, so a
                        ' good save reports a blank Last_Error unless a node error is restored at
                        ' the end.
                        If success Then Last_Error = ""
                        Result = success
                    Catch ex As Exception
                        ByteArray = {}
                        success = False
                        If Last_Error.Trim = "" Then
                            Last_Error = "XML " & XMLPath & " could not be created"
                        End If
                    End Try

                    If Not success Then
                        If Last_Error.Trim = "" Then
                            Last_Error = "XML was not created or is locked"
                        End If
                    Else


                        Try
                            ' The text before the first '<' is cut away, which drops a BOM, and
                            ' every non-ASCII character becomes a character reference (U+00FC gives
                            ' &#252;), so the file is ASCII and holds the same data.
                            If UseASIIOnSave Then
                                ' The thread culture is switched to de-DE only for the ASCII
                                ' conversion and put back right after it; if the conversion
                                ' throws, the restore line is skipped.
                                Dim CI As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("de-DE")
                                Dim OldCultureInfo As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
                                System.Threading.Thread.CurrentThread.CurrentCulture = CI

                                XMLUTF8_String = System.Text.Encoding.UTF8.GetString(ByteArray)
                                XMLUTF8_String = XMLUTF8_String.Trim
                                ' InStr is 1-based: with one character ahead of the first '<', ABC
                                ' is 2, and Right keeps Len − 1 characters, starting at '<'.
                                Dim ABC = InStr(XMLUTF8_String, "<", CompareMethod.Binary)
                                If ABC > 0 Then
                                    XMLUTF8_String = Right(XMLUTF8_String, Len(XMLUTF8_String) - ABC + 1).Trim
                                End If
                                ' The surrogate-pair alternative comes first, so a character
                                ' outside the Basic Multilingual Plane becomes one reference
                                ' rather than two; e.g. U+1F600 gives &#128512;.
                                XMLUTF8_String = System.Text.RegularExpressions.Regex.Replace(XMLUTF8_String, "[\uD800-\uDBFF][\uDC00-\uDFFF]|[^\x00-\x7F]", Function(m) "&#" & Char.ConvertToUtf32(m.Value, 0) & ";")

                                System.Threading.Thread.CurrentThread.CurrentCulture = OldCultureInfo
                            Else
                                XMLUTF8_String = System.Text.Encoding.UTF8.GetString(ByteArray)
                            End If
                        Catch ex As Exception
                            If Last_Error.Trim = "" Then
                                Last_Error = "XML_UTF8_String " & ex.Message
                            End If
                        End Try
                        Try
                            ' LastSavedXML gets the decoded text, converted to ASCII when that
                            ' mode is on; the branches below may replace it with what was actually
                            ' written.
                            LastSavedXML = XMLUTF8_String
                        Catch ex As Exception
                            If Last_Error.Trim = "" Then
                                Last_Error = "LastSavedXML = XML_UTF8_String " & ex.Message
                            End If
                        End Try

                        Try
                        Catch ex As Exception
                            If Last_Error.Trim = "" Then
                                Last_Error = "XML_UTF8_String " & ex.Message
                            End If
                        End Try
                        Try
                            LastSavedXML = XMLUTF8_String
                        Catch ex As Exception
                            If Last_Error.Trim = "" Then
                                Last_Error = "LastSavedXML = XML_UTF8_String " & ex.Message
                            End If
                        End Try


                        Dim DoSaveOnceAgain = False

                        Try
                            ' A fourth byte of '<' means the text starts with a three-byte UTF-8
                            ' byte order mark ahead of the markup. Those three bytes are dropped
                            ' and the rest is written raw. In ASCII mode the mark was already cut
                            ' away, so the check fails and the write below is used instead.
                            If NoUTF8 Then
                                Dim Bytes = System.Text.Encoding.UTF8.GetBytes(XMLUTF8_String)
                                If Bytes(3) = Asc("<") Then
                                    Dim UTF8WithoutBOM(-1) As Byte
                                    Array.Resize(UTF8WithoutBOM, Bytes.Length - 3)
                                    Array.Copy(Bytes, 3, UTF8WithoutBOM, 0, UTF8WithoutBOM.Length)
                                    If IO.File.Exists(XMLPath) Then
                                        IO.File.Delete(XMLPath)
                                    End If
                                    IO.File.WriteAllBytes(XMLPath, UTF8WithoutBOM)
                                    ' DoSaveOnceAgain records here that the file was rewritten;
                                    ' when it is True, the write below is skipped.
                                    DoSaveOnceAgain = IO.File.Exists(XMLPath)
                                    success = DoSaveOnceAgain
                                    Try
                                        If success Then
                                            Last_Error = ""
                                            LastSavedXML = System.IO.File.ReadAllText(XMLPath)
                                        End If
                                    Catch ex As Exception
                                        If Last_Error.Trim = "" Then
                                            Last_Error = "NoUTF8 " & ex.Message
                                        End If
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            If Last_Error Is Nothing Then Last_Error = ""
                            If Last_Error.Trim = "" Then Last_Error = "Problem saving without BOM: " & ex.Message
                            DoSaveOnceAgain = False
                        End Try
                        If DoSaveOnceAgain Then Last_Error = ""
                        If success Then Last_Error = ""
                        Try
                            ' Runs whenever the BOM-less write did not happen or failed. The file
                            ' is replaced with XMLUTF8_String, so what ends up on disk is this
                            ' string, including the ASCII conversion when one was made, rather
                            ' than the XmlDocument's own output.
                            If Not DoSaveOnceAgain Then
                                If IO.File.Exists(XMLPath) Then
                                    IO.File.Delete(XMLPath)
                                End If
                                IO.File.WriteAllText(XMLPath, XMLUTF8_String)
                                DoSaveOnceAgain = IO.File.Exists(XMLPath)
                                success = DoSaveOnceAgain
                                Try
                                    If success Then
                                        Last_Error = ""
                                        LastSavedXML = XMLUTF8_String
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Catch ex As Exception
                            If Last_Error Is Nothing Then Last_Error = ""
                            If Last_Error.Trim = "" Then Last_Error = "Problem saving with BOM: " & ex.Message
                            success = False
                        End Try
                    End If
                End If
            End If
        End If
        ' Cleanup runs on every path that returns normally, licensed or not, and drops the
        ' references to the document objects.
        Try
            If xmlDoc Is Nothing = False Then xmlDoc = Nothing
        Catch ex As Exception

        End Try
        Try
            If fs Is Nothing = False Then fs.Close()
        Catch ex As Exception

        End Try
        Try
            If fs Is Nothing = False Then fs = Nothing
        Catch ex As Exception

        End Try
        Try
            If xmlDecl Is Nothing = False Then xmlDecl = Nothing
        Catch ex As Exception

        End Try
        Try
            If xmlElemRoot Is Nothing = False Then xmlElemRoot = Nothing
        Catch ex As Exception

        End Try
        ' A node-building error overrides everything else: the result becomes False and Last_Error
        ' shows that node's message, even though the file may already be on disk.
        If NodeError <> "" Then
            success = False
            Last_Error = NodeError
        End If
        Try
            ' Called with the same path only after a successful save; its failures do not change
            ' the result.
            If success Then CreateXero(XMLPath)
        Catch ex As Exception

        End Try
        Try
            ' Restores the latency mode captured at entry and forces a collection after the
            ' references above were cleared.
            System.Runtime.GCSettings.LatencyMode = OldLatencyMode
            System.GC.Collect()
        Catch ex As Exception

        End Try
        Return success
    End Function

#End Region


End Class
End Namespace
