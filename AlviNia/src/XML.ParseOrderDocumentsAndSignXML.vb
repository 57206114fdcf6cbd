' Reads referenced-document and delivery details from ZUGFeRD XML nodes into the shared
' ZUGFeRDData model, and signs XML files. Each parser tries several element names, usually the
' prefixed form (ram:, qdt:, udt:) before the bare name, and writes a field only when the lookup
' returned non-empty text, so values already in ZUGFeRDData survive a missing element. Every
' routine runs under On Error Resume Next and clears Err before returning, so a failure leaves
' fields unchanged instead of raising to the caller. Parse_ApplicableSupplyChainTradeDelivery
' passes the first matching child of each delivery-related kind on to its own parser. Sign_XML
' checks the license the same way SignXML does, calls SignXML for the bytes and writes them to an
' output path.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml
Imports PDFLibNet
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml.Schema
Imports System.Security
Imports System.Runtime.Serialization

Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions

Imports System.Runtime.InteropServices

Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements ISerializable
    Implements IDisposable

    ''' <summary>
    ''' Fills ZUGFeRDData.TradeItems(Index).ReferencedDocument from one line item's
    ''' referenced-document node; Index must already address an existing trade item, otherwise every
    ''' assignment fails and is silently skipped.
    ''' </summary>
    Private Sub Parse_LineItemReferencedDocuments(Node As XmlNode, Index As Integer)
        ' Any runtime error, such as an out-of-range Index or a Nothing result, moves on to the
        ' next statement, so the sub always returns normally and partly filled data is possible.
        On Error Resume Next

        Dim FormatString As String
        Dim DateFormat As String
        Dim AttachmentFormatString As String
        Dim AttachmentValue As String
        Dim ImageFileName As String
        Dim ImageNode As XmlNode
        Dim ImageContent As String
        Dim ReferencedDocumentDate As String
        Dim ReferencedDocumentLineID As String
        Dim ReferencedDocumentAttachmentBinaryObject As String
        Dim ReferencedDocumentName As String
        Dim ReferencedDocumentIssuerAssignedID As String
        Dim ReferencedDocumentTypeCode As String
        Dim ReferencedDocumentReferenceTypeCode As String
        Dim ReferencedDocumentURIID As String

        ' FormatString names the attribute requested alongside the value, and DateFormat is read
        ' back later; whatever GetXMLValue leaves in it is what gets stored as
        ' Document_DateFormat.
        FormatString = "format"
        DateFormat = ""
        ReferencedDocumentURIID = ""
        ImageNode = Nothing

        ReferencedDocumentDate = ""
        ReferencedDocumentLineID = ""
        ReferencedDocumentName = ""
        ReferencedDocumentAttachmentBinaryObject = ""
        ImageFileName = ""
        ImageContent = ""
        ReferencedDocumentIssuerAssignedID = ""
        ReferencedDocumentTypeCode = ""
        ReferencedDocumentReferenceTypeCode = ""

        ' Date lookup tries, in order, qdt:DateTimeString and ram:DateTimeString inside
        ' ram:FormattedIssueDateTime, the unprefixed form, then ram:IssueDateTime and
        ' IssueDateTime; the first non-blank result stops the chain.
        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("qdt:DateTimeString", Node, "ram:FormattedIssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("qdt:DateTimeString", Node, "ram:FormattedIssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("ram:DateTimeString", Node, "ram:FormattedIssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("ram:DateTimeString", Node, "ram:FormattedIssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("DateTimeString", Node, "FormattedIssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("ram:IssueDateTime", Node, "ram:IssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("IssueDateTime", Node, "IssueDateTime", FormatString, DateFormat)
        End If

        ' LineID, TypeCode and ReferenceTypeCode are read with no parent tag or attribute, and
        ' each is normalised from Nothing to "" before the non-empty test, so a missing element
        ' never overwrites an existing value.
        If Trim(ReferencedDocumentLineID) = "" Then
            ReferencedDocumentLineID = GetXMLValue("ram:LineID", Node, "", "", "")
        End If

        If Trim(ReferencedDocumentLineID) = "" Then
            ReferencedDocumentLineID = GetXMLValue("ram:LineID", Node, "", "", "")
        End If

        ' Nothing compares equal to "" in Visual Basic, but the later .Trim calls on these
        ' variables would raise on Nothing, hence the explicit reset.
        If ReferencedDocumentLineID Is Nothing Then
            ReferencedDocumentLineID = ""
        End If

        If ReferencedDocumentLineID <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.LineID = ReferencedDocumentLineID
        End If

        If Trim(ReferencedDocumentTypeCode) = "" Then
            ReferencedDocumentTypeCode = GetXMLValue("ram:TypeCode", Node, "", "", "")
        End If

        If ReferencedDocumentTypeCode Is Nothing Then
            ReferencedDocumentTypeCode = ""
        End If

        If ReferencedDocumentTypeCode <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.TypeCode = ReferencedDocumentTypeCode
        End If

        If Trim(ReferencedDocumentReferenceTypeCode) = "" Then
            ReferencedDocumentReferenceTypeCode = GetXMLValue("ram:ReferenceTypeCode", Node, "", "", "")
        End If

        If ReferencedDocumentReferenceTypeCode Is Nothing Then
            ReferencedDocumentReferenceTypeCode = ""
        End If

        If ReferencedDocumentReferenceTypeCode <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.ReferenceTypeCode = ReferencedDocumentReferenceTypeCode
        End If

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("IssueDateTime", Node, "IssueDateTime", FormatString, DateFormat)
        End If

        ' URIID is preferred; ram:ID is consulted only when ram:URIID comes back blank, and both
        ' results go into the same URIID field.
        ReferencedDocumentURIID = GetXMLValue("ram:URIID", Node, "ram:URIID", FormatString, DateFormat)

        If ReferencedDocumentURIID <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.URIID = ReferencedDocumentURIID
        End If

        ' This guard must precede the .Trim call on the next test, because .Trim on Nothing raises
        ' an error and would skip the ram:ID fallback.
        If ReferencedDocumentURIID Is Nothing Then
            ReferencedDocumentURIID = ""
        End If

        If ReferencedDocumentURIID.Trim = "" Then
            ReferencedDocumentURIID = GetXMLValue("ram:ID", Node, "ram:ID", FormatString, DateFormat)

            If ReferencedDocumentURIID <> "" Then
                ZUGFeRDData.TradeItems(Index).ReferencedDocument.URIID = ReferencedDocumentURIID
            End If

        End If

        ' ReDim Preserve to index 0 leaves Names with exactly one element, so any names already
        ' stored after the first are dropped and slot 0 holds this value.
        ReferencedDocumentName = GetXMLValue("ram:Name", Node, "ram:Name", FormatString, DateFormat)
        If ReferencedDocumentName <> "" Then
            ReDim Preserve ZUGFeRDData.TradeItems(Index).ReferencedDocument.Names(0)
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.Names(0) = ReferencedDocumentName
        End If

        ' The attachment element is read twice, asking first for its filename attribute and then
        ' for its mimeCode attribute; the attribute value returned in AttachmentValue goes to
        ' FileName and then to MimeType.
        AttachmentFormatString = "filename"
        AttachmentValue = ""
        ReferencedDocumentAttachmentBinaryObject = GetXMLValue("ram:AttachmentBinaryObject", Node, "ram:AttachmentBinaryObject", AttachmentFormatString, AttachmentValue)
        If ReferencedDocumentAttachmentBinaryObject <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.AttachmentBinaryObject.mimeCode = ReferencedDocumentAttachmentBinaryObject
            If AttachmentValue <> "" Then
                ZUGFeRDData.TradeItems(Index).ReferencedDocument.AttachmentBinaryObject.FileName = AttachmentValue
            End If
        End If

        ' Both reads store the element text into mimeCode, and this second read runs last, so its
        ' result stands whenever it is non-empty.
        AttachmentFormatString = "mimeCode"
        AttachmentValue = ""
        ReferencedDocumentAttachmentBinaryObject = GetXMLValue("ram:AttachmentBinaryObject", Node, "ram:AttachmentBinaryObject", AttachmentFormatString, AttachmentValue)
        If ReferencedDocumentAttachmentBinaryObject <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.AttachmentBinaryObject.mimeCode = ReferencedDocumentAttachmentBinaryObject
            If AttachmentValue <> "" Then
                ZUGFeRDData.TradeItems(Index).ReferencedDocument.AttachmentBinaryObject.MimeType = AttachmentValue
            End If
        End If

        ReferencedDocumentIssuerAssignedID = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", FormatString, DateFormat)
        If ReferencedDocumentIssuerAssignedID <> "" Then
            ZUGFeRDData.TradeItems(Index).ReferencedDocument.IssuerAssignedID = ReferencedDocumentIssuerAssignedID
        End If

        ' The issue date, its format and a retried TypeCode lookup (this time with ram:TypeCode as
        ' parent tag) are stored only when some date was found; with no date, the date fields stay
        ' as they were.
        If ReferencedDocumentDate <> "" Then
            If ReferencedDocumentTypeCode.Trim = "" Then
                ReferencedDocumentTypeCode = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode", FormatString, DateFormat)
                If ReferencedDocumentTypeCode <> "" Then
                    ZUGFeRDData.TradeItems(Index).ReferencedDocument.TypeCode = ReferencedDocumentTypeCode
                End If
            End If

            ZUGFeRDData.TradeItems(Index).ReferencedDocument.FormattedIssueDateTime.Document_Date = ReferencedDocumentDate

            ' DateFormat is passed to every GetXMLValue call above, so by now it holds whatever
            ' the last such call left in it.
            If DateFormat Is Nothing Then
                DateFormat = ""
            End If

            If DateFormat <> "" Then
                ZUGFeRDData.TradeItems(Index).ReferencedDocument.FormattedIssueDateTime.Document_DateFormat = DateFormat
            End If

        End If


        ' Clearing Err keeps a swallowed error from being visible to the caller through the Err
        ' object.
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Fills ZUGFeRDData.Seller.OrderReferencedDocument from a seller order reference node, trying
    ''' each ram: element name first and its unprefixed form second.
    ''' </summary>
    Private Sub Parse_SellerOrderReferencedDocuments(Node As XmlNode)
        On Error Resume Next

        Dim FormatString As String
        Dim DateFormat As String
        Dim ImageNode As XmlNode

        Dim ReferencedDocumentDate As String
        Dim ReferencedDocumentIssuerAssignedID As String
        Dim ReferencedDocumentTypeCode As String
        Dim ReferencedDocumentReferenceTypeCode As String
        Dim ReferencedDocumentURIID As String

        FormatString = "format"
        DateFormat = ""
        ReferencedDocumentURIID = ""
        ImageNode = Nothing

        ReferencedDocumentTypeCode = ""
        ReferencedDocumentReferenceTypeCode = ""

        ' Date and IssuerAssignedID are looked up before the fallbacks so the prefixed form wins
        ' when both forms exist.
        ReferencedDocumentDate = GetXMLValue("ram:IssueDateTime", Node, "ram:IssueDateTime", FormatString, DateFormat)
        ReferencedDocumentIssuerAssignedID = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", FormatString, DateFormat)

        If Trim(ReferencedDocumentDate) = "" Then
            ReferencedDocumentDate = GetXMLValue("IssueDateTime", Node, "IssueDateTime", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentIssuerAssignedID) = "" Then
            ReferencedDocumentIssuerAssignedID = GetXMLValue("IssuerAssignedID", Node, "IssuerAssignedID", FormatString, DateFormat)
        End If

        ' Each field is written only when its trimmed value is non-blank; for example, a node with
        ' only <IssuerAssignedID>42</IssuerAssignedID> sets IssuerAssignedID to "42" and leaves
        ' TypeCode untouched.
        If Trim(ReferencedDocumentIssuerAssignedID) <> "" Then
            ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = ReferencedDocumentIssuerAssignedID
        End If

        If Trim(ReferencedDocumentTypeCode) = "" Then
            ReferencedDocumentTypeCode = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentTypeCode) = "" Then
            ReferencedDocumentTypeCode = GetXMLValue("TypeCode", Node, "TypeCode", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentTypeCode) <> "" Then
            ZUGFeRDData.Seller.OrderReferencedDocument.TypeCode = ReferencedDocumentTypeCode
        End If

        If Trim(ReferencedDocumentReferenceTypeCode) = "" Then
            ReferencedDocumentReferenceTypeCode = GetXMLValue("ram:ReferenceTypeCode", Node, "ram:ReferenceTypeCode", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentReferenceTypeCode) = "" Then
            ReferencedDocumentReferenceTypeCode = GetXMLValue("ReferenceTypeCode", Node, "ReferenceTypeCode", FormatString, DateFormat)
        End If

        If Trim(ReferencedDocumentReferenceTypeCode) <> "" Then
            ZUGFeRDData.Seller.OrderReferencedDocument.ReferenceTypeCode = ReferencedDocumentReferenceTypeCode
        End If

        ' Both ram:URIID and the ram:ID fallback are stored in the same ID field; the fallback
        ' runs only when URIID is blank.
        ReferencedDocumentURIID = GetXMLValue("ram:URIID", Node, "ram:URIID", FormatString, DateFormat)

        If ReferencedDocumentURIID <> "" Then
            ZUGFeRDData.Seller.OrderReferencedDocument.ID = ReferencedDocumentURIID
        End If

        If ReferencedDocumentURIID Is Nothing Then
            ReferencedDocumentURIID = ""
        End If

        If ReferencedDocumentURIID.Trim = "" Then
            ReferencedDocumentURIID = GetXMLValue("ram:ID", Node, "ram:ID", FormatString, DateFormat)

            If ReferencedDocumentURIID <> "" Then
                ZUGFeRDData.Seller.OrderReferencedDocument.ID = ReferencedDocumentURIID
            End If

        End If

        ' Document_Date and Document_DateFormat are set only when a date was found, with
        ' DateFormat normalised from Nothing before its test.
        If ReferencedDocumentDate <> "" Then

            If ReferencedDocumentTypeCode.Trim = "" Then
                ReferencedDocumentTypeCode = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode", FormatString, DateFormat)
                If ReferencedDocumentTypeCode <> "" Then
                    ZUGFeRDData.Seller.OrderReferencedDocument.TypeCode = ReferencedDocumentTypeCode
                End If
            End If

            ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date = ReferencedDocumentDate

            If DateFormat Is Nothing Then
                DateFormat = ""
            End If

            If DateFormat <> "" Then
                ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat = DateFormat
            End If

        End If


        ' Resets Err so that an error skipped by Resume Next does not leak out of the sub.
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Returns the signed bytes from easyDrareVia.SignXML, or Nothing when the path is empty, the
    ''' file is missing or the license check fails; XMLData is handed through unchanged.
    ''' </summary>
    Public Function SignXML(XMLPath As String,
                   CertHash As String,
                   Optional ByRef XMLData As System.Xml.XmlElement = Nothing,
                   Optional ByVal Licensekey As String = "") As Byte() Implements iXML.SignXML
        On Error Resume Next

        ' The key is normalised by dropping all spaces, trimming and upper-casing, so " ab-cd ef"
        ' becomes "AB-CDEF"; an empty result falls back to LicenseString and then to
        ' DotNetLicenseKey.
        Licensekey = Trim(Replace(Licensekey, " ", "")).ToUpper
        If Trim(Licensekey) = "" Then
            Licensekey = LicenseString
        End If

        If Trim(Licensekey) = "" Then
            Licensekey = DotNetLicenseKey
        End If

        ' A key that Licensed accepts is saved into both LicenseString and DotNetLicenseKey, so
        ' later calls can pass no key.
        If Licensekey <> "" Then
            If Licensed(Licensekey) = True Then
                LicenseString = Licensekey
                DotNetLicenseKey = Licensekey
            End If

        End If

        ' The gate is the _licensed field, not the return value of Licensed; Last_Error is set
        ' only if no earlier message is already there.
        If _licensed = False Then
            If Last_Error = "" Then Last_Error = "License Problem"
        End If

        ' SignedData stays Nothing unless every condition below holds, and that Nothing is what
        ' gets returned.
        Dim SignedData() As Byte
        If XMLPath <> "" And _licensed = True Then
            If File.Exists(XMLPath) Then
                SignedData = easyDrareVia.SignXML(XMLPath, CertHash, XMLData)
            End If
        End If
        ' Clears any error raised while signing, so the caller sees only the returned value.
        Err.Clear()

        Return SignedData

    End Function

    ''' <summary>
    ''' Signs XMLInputPath and writes the bytes to XMLOutPutPath, returning True only if the output
    ''' file exists after writing; an existing output is replaced only when DoOverWrite is True.
    ''' </summary>
    Public Function Sign_XML(XMLInputPath As String, XMLOutPutPath As String, CertHash As String, Optional DoOverWrite As Boolean = False, Optional LicenseKey As String = "") As Boolean Implements iXML.Sign_XML
        On Error Resume Next

        Dim SignedData() As Byte = New Byte() {}

        Dim Result As Boolean = False

        ' Same key resolution as SignXML; SignXML repeats it with an empty key, which then falls
        ' back to the stored fields set here.
        LicenseKey = Trim(Replace(LicenseKey, " ", "")).ToUpper
        If Trim(LicenseKey) = "" Then
            LicenseKey = LicenseString
        End If

        If Trim(LicenseKey) = "" Then
            LicenseKey = DotNetLicenseKey
        End If

        If LicenseKey <> "" Then
            If Licensed(LicenseKey) = True Then
                LicenseString = LicenseKey
                DotNetLicenseKey = LicenseKey
            End If

        End If

        If _licensed = False Then
            If Last_Error = "" Then Last_Error = "License Problem"
        End If

        ' Paths are compared case-insensitively, and the early delete is skipped when input and
        ' output name the same file, so the input is never deleted before it is signed.
        If XMLInputPath <> "" And XMLOutPutPath <> "" And _licensed = True Then
            If LCase(XMLInputPath) <> LCase(XMLOutPutPath) Then
                If File.Exists(XMLOutPutPath) Then
                    If DoOverWrite = True Then
                        File.Delete(XMLOutPutPath)
                    End If
                End If
            End If

            ' Signing proceeds when the output is absent, or when it is the input file itself
            ' (in-place signing).
            If File.Exists(XMLOutPutPath) = False Or LCase(XMLInputPath) = LCase(XMLOutPutPath) Then
                If File.Exists(XMLInputPath) Then
                    SignedData = SignXML(XMLInputPath, CertHash)
                    ' Exit Function here returns False, since Result was never assigned to the
                    ' function's return value.
                    If SignedData Is Nothing Then Exit Function
                    ' Clearing Err first lets the next check tell whether reading
                    ' SignedData.Length failed.
                    Err.Clear()

                    ' A result of 100 bytes or fewer is treated as a failed signature and nothing
                    ' is written.
                    If SignedData.Length > 100 Then
                        If Err.Number = 0 Then
                            ' For in-place signing the output file still exists here; with
                            ' DoOverWrite False it is not deleted, no write happens, and the
                            ' function returns False.
                            If File.Exists(XMLOutPutPath) Then
                                If DoOverWrite Then
                                    File.Delete(XMLOutPutPath)
                                End If
                            End If
                            If File.Exists(XMLOutPutPath) = False Then
                                File.WriteAllBytes(XMLOutPutPath, SignedData)
                                Result = File.Exists(XMLOutPutPath)
                            End If
                        End If

                    End If

                End If
            End If
        End If

        Err.Clear()

        Return Result

    End Function

    ''' <summary>
    ''' Reads the actual delivery date from a delivery node, then hands the first delivery-note,
    ''' despatch-advice, receiving-advice, ship-to and ship-from element found under it to their own
    ''' parsers.
    ''' </summary>
    Private Sub Parse_ApplicableSupplyChainTradeDelivery(Node As XmlNode)
        On Error Resume Next

        Dim ZUGFeRD10Xml As New XmlDocument
        Dim FormatString As String = "format"
        Dim DateFormat As String = ""
        Dim ValueDate As String
        Dim DeliveryDateNodeList As System.Xml.XmlNodeList

        ' The udt:DateTimeString inside ram:OccurrenceDateTime is tried first, then a bare
        ' OccurrenceDateTime; the date format is stored only together with a non-empty date.
        ValueDate = GetXMLValue("udt:DateTimeString", Node, "ram:OccurrenceDateTime", FormatString, DateFormat)
        If Trim(ValueDate) = "" Then
            ValueDate = GetXMLValue("OccurrenceDateTime", Node, "OccurrenceDateTime", FormatString, DateFormat)
        End If

        If ValueDate <> "" Then
            ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_Date = ValueDate
            If DateFormat <> "" Then
                ZUGFeRDData.SupplyChain.ActualDeliveryDate.Document_DateFormat = DateFormat
            End If
        End If

        ' Copying the node into its own XmlDocument lets GetElementsByTagName search only this
        ' node's subtree; it matches by qualified name at any depth, so prefixed and bare names
        ' need separate lookups.
        ZUGFeRD10Xml.LoadXml(Node.OuterXml)
        DeliveryDateNodeList = Nothing
        ' Only element (0) of each list is parsed; any further matching elements are ignored.
        DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ram:DeliveryNoteReferencedDocument")
        If DeliveryDateNodeList.Count = 0 Then
            DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("DeliveryNoteReferencedDocument")
        End If

        ' If Count raises, Resume Next continues into the If body, so the Err.Number test is what
        ' stops the parser from being called with an invalid list.
        Err.Clear()
        If DeliveryDateNodeList.Count > 0 Then
            If Err.Number = 0 Then
                Parse_DeliveryNoteReferencedDocument(DeliveryDateNodeList(0))
            End If
        End If

        DeliveryDateNodeList = Nothing
        DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ram:DespatchAdviceReferencedDocument")
        If DeliveryDateNodeList.Count = 0 Then
            DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("DespatchAdviceReferencedDocument")
        End If

        Err.Clear()
        If DeliveryDateNodeList.Count > 0 Then
            If Err.Number = 0 Then
                Parse_DespatchAdviceReferencedDocument(DeliveryDateNodeList(0))
            End If
        End If

        DeliveryDateNodeList = Nothing
        DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ram:ReceivingAdviceReferencedDocument")
        If DeliveryDateNodeList.Count = 0 Then
            DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ReceivingAdviceReferencedDocument")
        End If

        Err.Clear()
        If DeliveryDateNodeList.Count > 0 Then
            If Err.Number = 0 Then
                Parse_ReceivingAdviceReferencedDocument(DeliveryDateNodeList(0))
            End If
        End If

        DeliveryDateNodeList = Nothing
        ' The same prefixed-then-bare lookup and error guard are repeated for each party and
        ' document kind; the order of these blocks sets the order in which ZUGFeRDData is written.
        DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ram:ShipToTradeParty")
        If DeliveryDateNodeList.Count = 0 Then
            DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ShipToTradeParty")
        End If

        Err.Clear()
        If DeliveryDateNodeList.Count > 0 Then
            If Err.Number = 0 Then
                Parse_ShipToTradeParty(DeliveryDateNodeList(0))
            End If
        End If


        DeliveryDateNodeList = Nothing
        DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ram:ShipFromTradeParty")
        If DeliveryDateNodeList.Count = 0 Then
            DeliveryDateNodeList = ZUGFeRD10Xml.GetElementsByTagName("ShipFromTradeParty")
        End If

        Err.Clear()
        If DeliveryDateNodeList.Count > 0 Then
            If Err.Number = 0 Then
                Parse_ShipFromTradeParty(DeliveryDateNodeList(0))
            End If
        End If


        ' Clears any error left by the sub-parsers or by LoadXml, so none reaches the caller.
        Err.Clear()
    End Sub

End Class
End Namespace
