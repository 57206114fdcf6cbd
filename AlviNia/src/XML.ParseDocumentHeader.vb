' Reads the header sections of a cross-industry invoice XML into the ZUGFeRDData model and works
' out which standard, profile and version the document follows. ParseMasterNodes walks the
' top-level nodes, strips any namespace prefix and hands each known section to
' Parse_SpecifiedExchangedDocumentContext, Parse_HeaderExchangedDocument or
' Parse_SpecifiedSupplyChainTradeTransaction, then sets ZUGfeRDStandard from the section's name.
' Each section parser copies its node into a standalone XmlDocument and looks up elements by
' qualified tag name, usually trying the ram:-prefixed name before the bare one. The context
' parser also writes the class-wide settings isKOSIT, is_KOSIT, ZUGFeRD_Version, ZUGFeRD_Profile,
' DocType, Version and SpecifiedDocumentContextParameterSTR. All three procedures run under On
' Error Resume Next and clear Err before returning, so a failing statement is skipped and the
' caller sees no error.
Imports Microsoft.VisualBasic.ErrObject
Imports System.Web.HttpUtility
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Resources
Imports System.Xml
Imports Ionic.Zip
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports Microsoft.Xades
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports AlviNia.Utilities

Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "ParseXML"

    ''' <summary>
    ''' Dispatches each top-level section to its parser. The order of Nodes matters because every
    ''' matched section overwrites ZUGfeRDStandard, so the last recognised one decides it. For
    ''' example, ExchangedDocumentContext followed by SpecifiedSupplyChainTradeTransaction ends at
    ''' ZUGFeRD. A null array, null entries and empty names are passed over without effect.
    ''' </summary>
    Private Sub ParseMasterNodes(ByVal Nodes() As XmlNode)
        On Error Resume Next

        Dim Node As XmlNode = Nothing
        Dim NodeName As String
        ' Resetting the line-ID counter and collection here means each call starts from zero
        ' rather than continuing the counts of a document parsed earlier.
        LineIDCounter = 0
        LineIDs = New Collection

        If Nodes IsNot Nothing Then
            For Each Node In Nodes
                If Node IsNot Nothing Then
                    NodeName = LCase(Trim(Node.Name))
                    ' A prefix, if present, is removed before the Select, so prefixed and
                    ' unprefixed names both reach it. After the split, NodeName holds just the
                    ' lower-cased part after the first colon.
                    If InStr(NodeName, ":") > 0 Then
                        NodeName = Split(NodeName, ":")(1)
                    End If
                    If NodeName <> "" Then

                        Select Case NodeName
                            Case LCase("SpecifiedExchangedDocumentContext") 'MUST
                                Call Parse_SpecifiedExchangedDocumentContext(Node)
                                ' DocType is defaulted to an empty string only for the context
                                ' sections, so it is not Nothing once a context section has been
                                ' seen.
                                If DocType Is Nothing Then
                                    DocType = ""
                                End If
                                ' This assignment runs after the parser returns, so the older
                                ' section name overrides any xInvoice standard that the guideline
                                ' or business-process parameter set inside
                                ' Parse_SpecifiedExchangedDocumentContext.
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
                            ' The newer section names reuse the same parsers as their older
                            ' counterparts. They differ only in marking the standard as xInvoice.
                            Case LCase("ExchangedDocumentContext") 'MUST
                                Call Parse_SpecifiedExchangedDocumentContext(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                                If DocType Is Nothing Then
                                    DocType = ""
                                End If
                            Case LCase("HeaderExchangedDocument") 'MUST
                                Call Parse_HeaderExchangedDocument(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
                            Case LCase("ExchangedDocument") 'MUST
                                Call Parse_HeaderExchangedDocument(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                            Case LCase("SpecifiedSupplyChainTradeTransaction") 'MUST
                                Call Parse_SpecifiedSupplyChainTradeTransaction(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
                            Case LCase("SupplyChainTradeTransaction") 'MUST
                                Call Parse_SpecifiedSupplyChainTradeTransaction(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice

                            Case LCase("rsm:SpecifiedExchangedDocumentContext") 'MUST
                                Call Parse_SpecifiedExchangedDocumentContext(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
                            Case LCase("rsm:ExchangedDocumentContext") 'MUST
                                Call Parse_SpecifiedExchangedDocumentContext(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                            Case LCase("rsm:HeaderExchangedDocument") 'MUST
                                Call Parse_HeaderExchangedDocument(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
                            Case LCase("rsm:ExchangedDocument") 'MUST
                                Call Parse_HeaderExchangedDocument(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                            Case LCase("rsm:SpecifiedSupplyChainTradeTransaction") 'MUST
                                Call Parse_SpecifiedSupplyChainTradeTransaction(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
                            Case LCase("rsm:SupplyChainTradeTransaction") 'MUST
                                Call Parse_SpecifiedSupplyChainTradeTransaction(Node)
                                Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                        End Select

                    End If
                End If
            Next
        End If

        ' Clears any error left over from the dispatched parsers, so the caller of
        ' ParseMasterNodes does not see one.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads the document context: the test flag, the business-process parameter and the guideline
    ''' identifier. From the guideline it derives the standard, the KOSIT flags, the profile,
    ''' DocType, Version and the stored parameter prefix. The shared settings it changes are only
    ''' set, never reset, so values from an earlier section stay unless a matching marker is found.
    ''' </summary>
    Private Sub Parse_SpecifiedExchangedDocumentContext(ByVal Node As XmlNode)
        'MUST
        On Error Resume Next
        Dim XmlNode As XmlNode
        Dim XMLNodeList As XmlNodeList
        Dim BusinessProcessSpecifiedDocumentContextParameter As String
        Dim GuidelineSpecifiedDocumentContextParameterSTR As String
        Dim TestIndicatorNode As XmlNode = Nothing
        Dim TestIndicatorSTR As String = ""
        Dim DocType_Profile As String = ""
        Dim UsedDefaultBasicProfile As Boolean = False
        ' Loading the node's OuterXml into a separate document limits every GetElementsByTagName
        ' search below to this section instead of the whole invoice.
        Dim XmlDocument As New XmlDocument
        XmlDocument.LoadXml(Node.OuterXml)

        ' Indexing an empty XmlNodeList at 0 gives Nothing. So when ram:TestIndicator is absent,
        ' TestIndicatorNode stays Nothing, and the checks after the label try udt:Indicator and
        ' then the bare TestIndicator, in that order.
        XMLNodeList = XmlDocument.GetElementsByTagName("ram:TestIndicator")
        If XMLNodeList Is Nothing Then
            XMLNodeList = XmlDocument.GetElementsByTagName("TestIndicator")
            If XMLNodeList Is Nothing Then
                XMLNodeList = XmlDocument.GetElementsByTagName("udt:Indicator")
                If XMLNodeList Is Nothing Then
                    XMLNodeList = XmlDocument.GetElementsByTagName("Indicator")
                    If XMLNodeList Is Nothing Then GoTo NoTestIndicatorNode
                    TestIndicatorNode = XMLNodeList(0)
                Else
                    TestIndicatorNode = XMLNodeList(0)
                End If
            Else
                TestIndicatorNode = XMLNodeList(0)
            End If
        Else
            TestIndicatorNode = XMLNodeList(0)
        End If
NoTestIndicatorNode:
        If TestIndicatorNode Is Nothing Then
            XMLNodeList = XmlDocument.GetElementsByTagName("udt:Indicator")
            TestIndicatorNode = XMLNodeList(0)
        End If
        If TestIndicatorNode Is Nothing Then
            XMLNodeList = XmlDocument.GetElementsByTagName("TestIndicator")
            TestIndicatorNode = XMLNodeList(0)
        End If

        If TestIndicatorNode Is Nothing Then

        Else
            ' When the indicator wraps exactly one child, such as an inner indicator element, the
            ' text is read from that child. The result is then trimmed and lower-cased for the
            ' test below.
            If TestIndicatorNode.HasChildNodes Then
                If TestIndicatorNode.ChildNodes.Count = 1 Then
                    TestIndicatorNode = TestIndicatorNode.ChildNodes(0)
                End If
            End If
            TestIndicatorSTR = LCase(Trim(TestIndicatorNode.InnerText))
        End If

        ' Any text that contains "true" after lower-casing counts, as does "1". So " True " sets
        ' the flag, while a missing indicator clears it.
        If InStr(TestIndicatorSTR, "true") > 0 Or TestIndicatorSTR = "1" Then
            Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator = True
        Else
            Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator = False
        End If

        XMLNodeList = Nothing
        ' The stored parameter is defaulted to an empty string first, so it is never Nothing after
        ' this method, even when the element is missing or blank.
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter Is Nothing Then ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = ""
        XMLNodeList = XmlDocument.GetElementsByTagName("ram:BusinessProcessSpecifiedDocumentContextParameter")
        XmlNode = XMLNodeList(0)
        If XmlNode Is Nothing Then
            XMLNodeList = XmlDocument.GetElementsByTagName("BusinessProcessSpecifiedDocumentContextParameter")
            XmlNode = XMLNodeList(0)
        End If
        If XmlNode Is Nothing Then
            BusinessProcessSpecifiedDocumentContextParameter = ""
        Else
            ' With a single child, such as the text node or one wrapped element, that child's text
            ' is used; otherwise the node's whole InnerText is used.
            If XmlNode.ChildNodes.Count = 1 Then
                BusinessProcessSpecifiedDocumentContextParameter = XmlNode.ChildNodes(0).InnerText
            Else
                BusinessProcessSpecifiedDocumentContextParameter = XmlNode.InnerText
            End If
            If BusinessProcessSpecifiedDocumentContextParameter Is Nothing Then BusinessProcessSpecifiedDocumentContextParameter = ""
            ' A non-empty business-process value on its own marks the document as xInvoice and
            ' sets isKOSIT, and it lifts a basic ZUGFeRD_Profile to comfort. Unlike the guideline
            ' checks below, it does not touch is_KOSIT or VersionProperties.IsKosit. An empty or
            ' missing value changes none of these.
            If BusinessProcessSpecifiedDocumentContextParameter <> "" Then
                ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = BusinessProcessSpecifiedDocumentContextParameter
                Me.isKOSIT = True
                ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                If ZUGFeRD_Profile = iXML.ZUGFeRDProfile.basic Then
                    ZUGFeRD_Profile = iXML.ZUGFeRDProfile.comfort
                End If
            End If
        End If

        XMLNodeList = Nothing
        ' As with the business-process parameter, the stored guideline text is made non-Nothing
        ' before the lookup.
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameterSTR Is Nothing Then ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameterSTR = ""
        XMLNodeList = XmlDocument.GetElementsByTagName("ram:GuidelineSpecifiedDocumentContextParameter")
        XmlNode = XMLNodeList(0)
        If XmlNode Is Nothing Then
            XMLNodeList = XmlDocument.GetElementsByTagName("GuidelineSpecifiedDocumentContextParameter")
            XmlNode = XMLNodeList(0)
        End If
        If XmlNode Is Nothing Then
            GuidelineSpecifiedDocumentContextParameterSTR = ""
        Else
            If XmlNode.ChildNodes.Count = 1 Then
                GuidelineSpecifiedDocumentContextParameterSTR = XmlNode.ChildNodes(0).InnerText
            Else
                GuidelineSpecifiedDocumentContextParameterSTR = XmlNode.InnerText
            End If
            If GuidelineSpecifiedDocumentContextParameterSTR Is Nothing Then GuidelineSpecifiedDocumentContextParameterSTR = ""
            ' Only a non-blank guideline is stored and analysed; a blank one leaves every derived
            ' setting as it was.
            If Trim(GuidelineSpecifiedDocumentContextParameterSTR) <> "" Then
                ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameterSTR = GuidelineSpecifiedDocumentContextParameterSTR

                ' These are lower-cased substring tests. xrechnung or kosit anywhere sets all
                ' three KOSIT flags plus the xInvoice version and standard, while the :2p0:,
                ' :en16931: and :factur-x: markers set only the version and standard. Because of
                ' their surrounding colons, those three markers match only as a middle segment,
                ' never as the first or last one.
                If GuidelineSpecifiedDocumentContextParameterSTR.Trim.ToLower.Contains("xrechnung") Then
                    is_KOSIT = True
                    Me.isKOSIT = True
                    Me.ZUGFeRDData.VersionProperties.IsKosit = True
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                    Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                End If

                If GuidelineSpecifiedDocumentContextParameterSTR.Trim.ToLower.Contains("kosit") Then
                    is_KOSIT = True
                    Me.isKOSIT = True
                    Me.ZUGFeRDData.VersionProperties.IsKosit = True
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                    Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                End If

                If GuidelineSpecifiedDocumentContextParameterSTR.Trim.ToLower.Contains(":2p0:") Then
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                    Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                End If
                If GuidelineSpecifiedDocumentContextParameterSTR.Trim.ToLower.Contains(":en16931:") Then
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                    Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                End If
                If GuidelineSpecifiedDocumentContextParameterSTR.Trim.ToLower.Contains(":factur-x:") Then
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                    Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                End If


                ' The profile is the last colon-separated segment, trimmed and lower-cased; for
                ' urn:x:invoice:1p0:comfort it is comfort. Text without any colon yields the whole
                ' string, because Split then returns one element and UBound is 0.
                DocType_Profile = Trim(LCase(Split(GuidelineSpecifiedDocumentContextParameterSTR, ":")(UBound(Split(GuidelineSpecifiedDocumentContextParameterSTR, ":")))))

                ' A last segment that mentions xrechnung is treated as the comfort profile, and
                ' DocType keeps the full guideline text.
                If DocType_Profile.Trim.ToLower.Contains("xrechnung") Then
                    DocType_Profile = "comfort"
                    Me.DocType = GuidelineSpecifiedDocumentContextParameterSTR
                End If

                ' Only basic, comfort and extended map to a profile value. For any other segment
                ' the profile field is left unchanged and the full guideline text goes into
                ' DocType instead.
                Select Case DocType_Profile
                    Case LCase("basic")
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic
                    Case LCase("comfort")
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                    Case LCase("extended")
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.extended
                    Case Else
                        If GuidelineSpecifiedDocumentContextParameterSTR Is Nothing Or GuidelineSpecifiedDocumentContextParameterSTR.Trim = "" Then
                            UsedDefaultBasicProfile = True
                            ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic
                        Else
                            Me.DocType = GuidelineSpecifiedDocumentContextParameterSTR
                        End If
                End Select
                ' Peels the identifier from the right: first the profile segment is cut off, then
                ' the next segment becomes Version, leaving the prefix. Tracing
                ' urn:x:invoice:1p0:comfort gives urn:x:invoice:1p0, then Version 1p0, then the
                ' prefix urn:x:invoice.
                If UsedDefaultBasicProfile = False Then
                    GuidelineSpecifiedDocumentContextParameterSTR = Left(GuidelineSpecifiedDocumentContextParameterSTR, InStrRev(GuidelineSpecifiedDocumentContextParameterSTR, ":") - 1)
                    Version = Trim(LCase(Split(GuidelineSpecifiedDocumentContextParameterSTR, ":")(UBound(Split(GuidelineSpecifiedDocumentContextParameterSTR, ":")))))
                    If Trim(Version) <> "" Then
                        GuidelineSpecifiedDocumentContextParameterSTR = Left(GuidelineSpecifiedDocumentContextParameterSTR, Len(GuidelineSpecifiedDocumentContextParameterSTR) - Len(Version) - 1)
                        If GuidelineSpecifiedDocumentContextParameterSTR <> "" Then
                            ' If a prefix is already stored, it is first passed to
                            ' set_SpecifiedDocumentContextParameterSTR_Version. When that stored
                            ' value ends with a colon, the new prefix gets one too, so
                            ' urn:x:invoice becomes urn:x:invoice:.
                            If SpecifiedDocumentContextParameterSTR <> "" Then
                                set_SpecifiedDocumentContextParameterSTR_Version(SpecifiedDocumentContextParameterSTR)
                                If Right(SpecifiedDocumentContextParameterSTR, 1) = ":" Then
                                    If Right(GuidelineSpecifiedDocumentContextParameterSTR, 1) <> ":" Then
                                        GuidelineSpecifiedDocumentContextParameterSTR = GuidelineSpecifiedDocumentContextParameterSTR & ":"
                                    End If
                                End If
                            End If
                        End If
                        ' The derived prefix replaces SpecifiedDocumentContextParameterSTR and is
                        ' passed to set_SpecifiedDocumentContextParameterSTR_Version. This happens
                        ' only when a non-blank Version segment was found.
                        SpecifiedDocumentContextParameterSTR = GuidelineSpecifiedDocumentContextParameterSTR
                        set_SpecifiedDocumentContextParameterSTR_Version(GuidelineSpecifiedDocumentContextParameterSTR)
                        set_SpecifiedDocumentContextParameterSTR_Version(SpecifiedDocumentContextParameterSTR)
                    End If
                End If
            End If
        End If

        ' Clears any error from the skipped statements above, so the caller continues as if none
        ' occurred.
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Exposes the copy flag that Parse_HeaderExchangedDocument fills from CopyIndicator. Setting
    ''' it writes directly into ZUGFeRDData.HeaderExchangedDocument, so a later header parse can
    ''' overwrite it.
    ''' </summary>
    Public Property InvoiceIsCopy As Boolean Implements iXML.InvoiceIsCopy
        Get
            Return ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy
        End Get
        Set(value As Boolean)
            ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy = value
        End Set
    End Property

    ''' <summary>
    ''' Fills HeaderExchangedDocument from the document header: ID, LP, VIN, two references, name,
    ''' type code, language, copy flag, issue and completion dates, and notes. Each field takes the
    ''' first matching element in document order anywhere inside the section, so a nested element
    ''' with the same name can be picked up. A blank or missing value leaves most fields as they
    ''' were. LP, VIN, Reference1, Reference2, Complete_Date and Complete_DateFormat, however, end
    ''' as empty strings rather than Nothing.
    ''' </summary>
    Private Sub Parse_HeaderExchangedDocument(ByVal Node As XmlNode)
        'MUST
        On Error Resume Next
        Dim IDNode As XmlNode = Nothing
        Dim LPNode As XmlNode = Nothing
        Dim NameNode As XmlNode = Nothing
        Dim LanguageIDNode As XmlNode = Nothing
        Dim TypeCodeNode As XmlNode = Nothing
        Dim CopyIndicatorNode As XmlNode = Nothing
        Dim IssueDateTimeNode As XmlNode = Nothing
        Dim CompleteDateTimeNode As XmlNode = Nothing
        Dim IncludedNoteList As XmlNodeList = Nothing
        Dim IncludedNoteNode As XmlNode = Nothing
        Dim XmlnodeList As XmlNodeList = Nothing
        Dim XmlNode As XmlNode = Nothing
        Dim counter As Integer = 0
        Dim VINNode As XmlNode = Nothing
        Dim Reference1Node As XmlNode = Nothing
        Dim Reference2Node As XmlNode = Nothing
        Dim XmlDocument As New XmlDocument
        XmlDocument.LoadXml(Node.OuterXml)

        XmlnodeList = Nothing
        'Document_ID
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:ID")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("ID")
        Else
            ' GetElementsByTagName matches the qualified name exactly, so the bare name is
            ' searched only when no ram:ID element exists at all. The same two-step lookup repeats
            ' for every field below.
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("ID")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            IDNode = XmlnodeList(0)
            ' The ID is stored trimmed and only when non-blank; otherwise Document_ID keeps
            ' whatever value it had before.
            If Trim(IDNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Document_ID = Trim(IDNode.InnerText)
        End If

        XmlnodeList = Nothing
        'LP
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:LP")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("LP")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("LP")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            LPNode = XmlnodeList(0)
            If Trim(LPNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.LP = Trim(LPNode.InnerText)
        End If
        ' LP is defaulted to an empty string so later readers never get Nothing. VIN, Reference1
        ' and Reference2 below follow the same pattern.
        If ZUGFeRDData.HeaderExchangedDocument.LP Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.LP = ""

        XmlnodeList = Nothing
        'VIN
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:VIN")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("VIN")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("VIN")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            VINNode = XmlnodeList(0)
            If Trim(VINNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.VIN = Trim(VINNode.InnerText)
        End If
        If ZUGFeRDData.HeaderExchangedDocument.VIN Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.VIN = ""


        XmlnodeList = Nothing
        'Reference1
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:Reference1")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("Reference1")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("Reference1")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            Reference1Node = XmlnodeList(0)
            If Trim(Reference1Node.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Reference1 = Trim(Reference1Node.InnerText)
        End If
        If ZUGFeRDData.HeaderExchangedDocument.Reference1 Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Reference1 = ""

        XmlnodeList = Nothing
        'Reference2
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:Reference2")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("Reference2")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("Reference2")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            Reference2Node = XmlnodeList(0)
            If Trim(Reference2Node.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Reference2 = Trim(Reference2Node.InnerText)
        End If
        If ZUGFeRDData.HeaderExchangedDocument.Reference2 Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Reference2 = ""

        XmlnodeList = Nothing
        'Document_Name
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:Name")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("Name")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("Name")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            NameNode = XmlnodeList(0)
            If Trim(NameNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Document_Name = Trim(NameNode.InnerText)
        End If

        XmlnodeList = Nothing
        'Document_Type
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:TypeCode")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("TypeCode")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("TypeCode")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            TypeCodeNode = XmlnodeList(0)
            ' Err is cleared first so the check below reacts only to this conversion. CInt is
            ' tried first, CLng only if CInt raised, and NotDefined is used if both raise. For
            ' example, 42 converts directly, while abc fails twice and becomes NotDefined. A
            ' present but blank TypeCode leaves Document_Type unchanged, whereas a missing one
            ' sets NotDefined.
            Err.Clear()
            If Trim(TypeCodeNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Document_Type = CInt(Trim(TypeCodeNode.InnerText))
            If Err.Number <> 0 Then
                Err.Clear()
                ZUGFeRDData.HeaderExchangedDocument.Document_Type = CLng(Trim(TypeCodeNode.InnerText))
                If Err.Number <> 0 Then
                    ZUGFeRDData.HeaderExchangedDocument.Document_Type = iXML.DocumentType.NotDefined
                End If
            End If
        Else
            ZUGFeRDData.HeaderExchangedDocument.Document_Type = iXML.DocumentType.NotDefined
        End If

        XmlnodeList = Nothing
        'Document_Language
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:LanguageID")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("LanguageID")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("LanguageID")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            LanguageIDNode = XmlnodeList(0)
            If Trim(LanguageIDNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Document_Language = Trim(LanguageIDNode.InnerText)
            ' Document_Language is defaulted to empty only when a LanguageID element exists;
            ' without one it keeps its previous value, which may be Nothing.
            If ZUGFeRDData.HeaderExchangedDocument.Document_Language Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Document_Language = ""
        End If

        XmlnodeList = Nothing
        'Document_IsCopy
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:CopyIndicator")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("CopyIndicator")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("CopyIndicator")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            CopyIndicatorNode = XmlnodeList(0)
            ' Descending into a sole child lets a wrapped indicator be read. Only the text true,
            ' in any letter case, sets the flag; any other non-blank text, including 1, clears it,
            ' and blank text leaves it unchanged.
            If CopyIndicatorNode.HasChildNodes Then
                If CopyIndicatorNode.ChildNodes.Count = 1 Then
                    CopyIndicatorNode = CopyIndicatorNode.ChildNodes(0)
                End If
            End If
            If Trim(CopyIndicatorNode.InnerText) <> "" Then
                If Trim(CopyIndicatorNode.InnerText).ToLower = "true" Then
                    ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy = True
                Else
                    ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy = False
                End If
            End If
        End If

        XmlnodeList = Nothing
        'Document_Date
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:IssueDateTime")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("IssueDateTime")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("IssueDateTime")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            IssueDateTimeNode = XmlnodeList(0)
            ' When the date wraps a single child, the node becomes that child, so both the text
            ' and the format attribute are read from the inner element.
            If IssueDateTimeNode.HasChildNodes Then
                If IssueDateTimeNode.ChildNodes.Count = 1 Then
                    IssueDateTimeNode = IssueDateTimeNode.ChildNodes(0)
                End If
            End If
            If Trim(IssueDateTimeNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Document_Date = Trim(IssueDateTimeNode.InnerText)
            Err.Clear()
            ' Only the first attribute is examined. If it is named format, its value becomes the
            ' date format; otherwise the format comes from DateFormat applied to the stored date
            ' text.
            If IssueDateTimeNode.Attributes.Count > 0 Then
                If Trim(LCase(IssueDateTimeNode.Attributes(0).Name)) = "format" Then
                    ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = Trim(IssueDateTimeNode.Attributes(0).InnerText)
                Else
                    ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = DateFormat(ZUGFeRDData.HeaderExchangedDocument.Document_Date, "")
                End If
            Else
                ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = DateFormat(ZUGFeRDData.HeaderExchangedDocument.Document_Date, "")
            End If
        End If

        XmlnodeList = Nothing
        'Complete_Date
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:CompleteDateTime")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("CompleteDateTime")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("CompleteDateTime")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            CompleteDateTimeNode = XmlnodeList(0)
            ' The completion date follows the same steps as the issue date. Afterwards both
            ' Complete_Date and Complete_DateFormat are defaulted to empty strings.
            If CompleteDateTimeNode.HasChildNodes Then
                If CompleteDateTimeNode.ChildNodes.Count = 1 Then
                    CompleteDateTimeNode = CompleteDateTimeNode.ChildNodes(0)
                End If
            End If
            If Trim(CompleteDateTimeNode.InnerText) <> "" Then ZUGFeRDData.HeaderExchangedDocument.Complete_Date = Trim(CompleteDateTimeNode.InnerText)
            Err.Clear()
            If CompleteDateTimeNode.Attributes.Count > 0 Then
                If Trim(LCase(CompleteDateTimeNode.Attributes(0).Name)) = "format" Then
                    ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = Trim(CompleteDateTimeNode.Attributes(0).InnerText)
                Else
                    ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = DateFormat(ZUGFeRDData.HeaderExchangedDocument.Complete_Date, "")
                End If
            Else
                ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = DateFormat(ZUGFeRDData.HeaderExchangedDocument.Complete_Date, "")
            End If
        End If
        If ZUGFeRDData.HeaderExchangedDocument.Complete_Date Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Complete_Date = ""
        If ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat Is Nothing Then ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = ""

        XmlnodeList = Nothing
        'Document_Note
        XmlnodeList = XmlDocument.GetElementsByTagName("ram:IncludedNote")
        If XmlnodeList Is Nothing Then
            XmlnodeList = XmlDocument.GetElementsByTagName("IncludedNote")
        Else
            If XmlnodeList.Count < 1 Then
                XmlnodeList = XmlDocument.GetElementsByTagName("IncludedNote")
            End If
        End If
        If XmlnodeList.Count > 0 Then
            IncludedNoteList = XmlnodeList
            If IncludedNoteList IsNot Nothing Then
                If IncludedNoteList.Count > 0 Then
                    ' The array is sized to the number of IncludedNote elements, but counter
                    ' advances only for notes that have both text and child nodes, so skipped
                    ' notes leave empty slots at the end. Three notes with a blank middle one fill
                    ' indices 0 and 1 and leave 2 unset.
                    ReDim ZUGFeRDData.HeaderExchangedDocument.Document_Note(IncludedNoteList.Count - 1)
                    counter = 0
                    For Each IncludedNoteNode In IncludedNoteList
                        If IncludedNoteNode IsNot Nothing Then
                            If IncludedNoteNode.InnerText IsNot Nothing Then
                                If IncludedNoteNode.InnerText <> "" And IncludedNoteNode.HasChildNodes Then
                                    ' Enumerating the note node visits its child nodes. Each child
                                    ' is matched by lower-cased name, with or without the ram:
                                    ' prefix, and children with empty text are skipped, so a
                                    ' missing part leaves that note field unset.
                                    For Each XmlNode In IncludedNoteNode
                                        If XmlNode.InnerText <> "" And XmlNode.Name <> "" Then
                                            Select Case LCase(XmlNode.Name)
                                                Case LCase("content")
                                                    ZUGFeRDData.HeaderExchangedDocument.Document_Note(counter).Content = Trim(XmlNode.InnerText)
                                                Case LCase("subjectcode")
                                                    ZUGFeRDData.HeaderExchangedDocument.Document_Note(counter).SubjectCode = Trim(XmlNode.InnerText)
                                                Case LCase("contentcode")
                                                    ZUGFeRDData.HeaderExchangedDocument.Document_Note(counter).ContentCode = Trim(XmlNode.InnerText)
                                                Case LCase("ram:content")
                                                    ZUGFeRDData.HeaderExchangedDocument.Document_Note(counter).Content = Trim(XmlNode.InnerText)
                                                Case LCase("ram:subjectcode")
                                                    ZUGFeRDData.HeaderExchangedDocument.Document_Note(counter).SubjectCode = Trim(XmlNode.InnerText)
                                                Case LCase("ram:contentcode")
                                                    ZUGFeRDData.HeaderExchangedDocument.Document_Note(counter).ContentCode = Trim(XmlNode.InnerText)
                                            End Select
                                        End If
                                    Next
                                    counter = counter + 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Clears any error from skipped statements so the header parse never raises to
        ' ParseMasterNodes.
        Err.Clear()
    End Sub

#End Region

#Region "Fields"
#Region "Properties"
#End Region
#End Region


End Class
End Namespace
