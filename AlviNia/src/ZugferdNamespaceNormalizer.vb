' Detects and rewrites CII invoice XML whose namespace prefixes differ from the canonical rsm,
' ram, udt and qdt names, for strings, loaded documents or files. Each entry point first runs the
' read-only recursive scan, which also flags any xmlns declaration outside the map. When that scan
' finds nothing, it returns or copies the input unchanged. Otherwise the tree is rebuilt element
' by element into a fresh document, and the root namespace picks which canonical declaration set
' goes on the new root. Two standalone helpers re-decode text containing fixed mojibake marker
' sequences.
Imports System.Xml
Imports System.Text

Namespace AlviNia
''' <summary>
''' Normalizes the namespace prefixes of CII invoice documents
''' (CrossIndustryInvoice:100 and CrossIndustryDocument:2) by copying the
''' tree into a new document where every element and attribute of a known
''' namespace carries its canonical prefix.
''' 
''' Namespace map:
'''   rsm  CrossIndustryInvoice:100 / CrossIndustryDocument:2
'''   ram  ReusableAggregateBusinessInformationEntity:100 / :12
'''   udt  UnqualifiedDataType:100 / :15
'''   qdt  QualifiedDataType:100 / :12
''' 
''' The xmlns prefix itself is a reserved XML namespace and cannot be
''' remapped (XML Namespaces 1.0, §4).
''' </summary>
Public NotInheritable Class ZugferdNamespaceNormalizer

    ' ----- Namespace URIs -----
    Public Const NS_RSM As String = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"
    ''' <summary>
    ''' These URIs feed both CanonicalPrefix and DeclareRootNamespaces.
    ''' </summary>
    Public Const NS_QDT As String = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100"
    Public Const NS_RAM As String = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"
    Public Const NS_UDT As String = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100"

    ''' <summary>
    ''' The older set's version numbers differ per namespace (2, 12, 15, 12), so each URI is listed
    ''' explicitly; all map to the same four prefixes as the :100 set.
    ''' </summary>
    Public Const NS_RSM_12 As String = "urn:un:unece:uncefact:data:standard:CrossIndustryDocument:2"
    Public Const NS_RAM_12 As String = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12"
    Public Const NS_UDT_12 As String = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15"
    Public Const NS_QDT_12 As String = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12"
    ''' <summary>
    ''' The DOM reports this namespace for every xmlns and xmlns:x declaration attribute, which
    ''' separates declarations from data attributes.
    ''' </summary>
    Private Const NS_XMLNS As String = "http://www.w3.org/2000/xmlns/"

    ''' <summary>
    ''' The class has only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ' =========================================================================
    ' Public API
    ' =========================================================================

    Public Shared Function NeedsPatch(xml As String) As Boolean
        ' LoadXml throws XmlException on malformed text, so this overload throws rather than
        ' returning False.
        Dim doc As XmlDocument = LoadDocument(xml)
        Return NeedsPatch(doc)
    End Function

    Public Shared Function NeedsPatch(doc As XmlDocument) As Boolean
        ' Null documents, empty documents and non-CII roots need no patch, so Patch and PatchFile
        ' pass them through unchanged.
        If doc Is Nothing OrElse doc.DocumentElement Is Nothing Then Return False
        Dim root As XmlElement = doc.DocumentElement
        If Not IsCiiRootNamespace(root.NamespaceURI) Then Return False
        Return ScanNeedsPatch(root)
    End Function

    Public Shared Function Patch(xml As String) As String
        Dim doc As XmlDocument = LoadDocument(xml)
        ' An unchanged input is returned verbatim with its own formatting; a patched result is
        ' reindented and gets a fresh declaration.
        If Not NeedsPatch(doc) Then Return xml
        Return WriteDocument(PatchDocument(doc))
    End Function

    ''' <summary>
    ''' There is no root-namespace check here: any non-empty document is copied, even one for which
    ''' NeedsPatch returns False.
    ''' </summary>
    Public Shared Function PatchDocument(src As XmlDocument) As XmlDocument
        If src Is Nothing Then Throw New ArgumentNullException(NameOf(src))
        If src.DocumentElement Is Nothing Then Throw New ArgumentException("Empty XML document.", NameOf(src))

        Dim dst As New XmlDocument()
        ' XmlDocument requires the declaration to be its first child, so it is appended before the
        ' root.
        dst.AppendChild(dst.CreateXmlDeclaration("1.0", "UTF-8", Nothing))
        Dim newRoot As XmlElement = ConvertElement(src.DocumentElement, dst)
        ' Declaring at the new root puts the four prefixes in scope for every descendant, so inner
        ' elements need no declarations of their own.
        DeclareRootNamespaces(newRoot, src.DocumentElement.NamespaceURI)
        dst.AppendChild(newRoot)
        Return dst
    End Function

    Public Shared Sub PatchFile(sourcePath As String, targetPath As String)
        Dim doc As New XmlDocument()
        ' These are the same load settings as LoadDocument: whitespace-only text is dropped and no
        ' external resources are resolved.
        doc.PreserveWhitespace = False
        doc.XmlResolver = Nothing
        doc.Load(sourcePath)

        If Not NeedsPatch(doc) Then
            ' Paths are compared case-insensitively; when they match, the unchanged file stays in
            ' place instead of being copied onto itself.
            If Not String.Equals(sourcePath, targetPath, StringComparison.OrdinalIgnoreCase) Then
                System.IO.File.Copy(sourcePath, targetPath, overwrite:=True)
            End If
            Return
        End If

        Dim patched As XmlDocument = PatchDocument(doc)
        ' The bytes carry no byte order mark; the text already begins with its XML declaration.
        Dim bytes As Byte() = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False) _
                                   .GetBytes(WriteDocument(patched))
        System.IO.File.WriteAllBytes(targetPath, bytes)
    End Sub

    ' =========================================================================
    ' Detection
    ' =========================================================================

    Private Shared Function IsCiiRootNamespace(ns As String) As Boolean
        ' Only the two rsm URIs count as CII roots, so a document rooted in ram, udt or qdt is
        ' never patched.
        Return ns = NS_RSM OrElse ns = NS_RSM_12
    End Function

    ''' <summary>
    ''' The walk is depth-first and stops at the first difference found.
    ''' </summary>
    Private Shared Function ScanNeedsPatch(el As XmlElement) As Boolean
        Dim canonical As String = CanonicalPrefix(el.NamespaceURI)
        If canonical IsNot Nothing AndAlso el.Prefix <> canonical Then Return True

        If el.HasAttributes Then
            For Each attr As XmlAttribute In el.Attributes
                If attr.NamespaceURI = NS_XMLNS Then
                    ' A declaration is judged by the namespace it binds, not by its prefix name.
                    Dim bound As String = CanonicalPrefix(attr.Value)
                    If bound Is Nothing Then
                        ' Declaration of a namespace outside the CII map;
                        ' the patched copy does not carry it over.
                        Return True
                    End If
                    ' A default declaration (LocalName xmlns) of a mapped namespace passes this
                    ' check, but its elements still fail the prefix check above because their
                    ' prefix is empty. Example: xmlns:inv bound to NS_RSM has LocalName inv, not
                    ' rsm, so True.
                    If attr.LocalName <> "xmlns" AndAlso attr.LocalName <> bound Then
                        ' Wrong prefix name for the bound namespace — rename it.
                        Return True
                    End If
                Else
                    ' Unqualified attributes have an empty namespace, which maps to Nothing, so
                    ' they never trigger a patch.
                    Dim attrCanonical As String = CanonicalPrefix(attr.NamespaceURI)
                    If attrCanonical IsNot Nothing AndAlso attr.Prefix <> attrCanonical Then Return True
                End If
            Next
        End If

        For Each child As XmlNode In el.ChildNodes
            Dim childEl As XmlElement = TryCast(child, XmlElement)
            If childEl IsNot Nothing AndAlso ScanNeedsPatch(childEl) Then Return True
        Next
        Return False
    End Function

    ' =========================================================================
    ' Canonical prefix mapping
    ' =========================================================================

    Private Shared Function CanonicalPrefix(ns As String) As String
        ' Any URI outside the eight listed, including the empty namespace, yields Nothing, and
        ' callers then keep the original prefix.
        Select Case ns
            Case NS_RSM, NS_RSM_12
                Return "rsm"
            Case NS_RAM, NS_RAM_12
                Return "ram"
            Case NS_UDT, NS_UDT_12
                Return "udt"
            Case NS_QDT, NS_QDT_12
                Return "qdt"
            Case Else
                Return Nothing
        End Select
    End Function

    ' =========================================================================
    ' Reconstruction
    ' =========================================================================

    Private Shared Sub DeclareRootNamespaces(root As XmlElement, rootNs As String)
        ' Only an NS_RSM_12 root gets the older set; any other root, including a non-CII one
        ' passed straight to PatchDocument, gets the :100 set.
        If rootNs = NS_RSM_12 Then
            root.SetAttribute("xmlns:rsm", NS_RSM_12)
            root.SetAttribute("xmlns:ram", NS_RAM_12)
            root.SetAttribute("xmlns:udt", NS_UDT_12)
            root.SetAttribute("xmlns:qdt", NS_QDT_12)
        Else
            root.SetAttribute("xmlns:rsm", NS_RSM)
            root.SetAttribute("xmlns:ram", NS_RAM)
            root.SetAttribute("xmlns:udt", NS_UDT)
            root.SetAttribute("xmlns:qdt", NS_QDT)
        End If
    End Sub

    Private Shared Function ConvertElement(src As XmlElement, dst As XmlDocument) As XmlElement
        ' The prefix comes from the namespace URI; for unmapped namespaces the source prefix,
        ' possibly empty, is kept.
        Dim prefix As String = CanonicalPrefix(src.NamespaceURI)
        If prefix Is Nothing Then prefix = src.Prefix

        ' Use src.LocalName so the prefix form does NOT overwrite the local name.
        Dim dstEl As XmlElement = dst.CreateElement(prefix, src.LocalName, src.NamespaceURI)

        If src.HasAttributes Then
            For Each attr As XmlAttribute In src.Attributes
                ' Declarations are not copied; DeclareRootNamespaces adds the canonical ones, and
                ' the writer declares any other prefix still used when serializing.
                If attr.NamespaceURI = NS_XMLNS Then Continue For

                If String.IsNullOrEmpty(attr.NamespaceURI) Then
                    ' Unqualified attribute — preserve as-is.
                    dstEl.SetAttribute(attr.LocalName, attr.Value)
                Else
                    ' Qualified attributes get the same mapping as elements; for example, x:format
                    ' in NS_UDT_12 becomes udt:format.
                    Dim attrPrefix As String = CanonicalPrefix(attr.NamespaceURI)
                    If attrPrefix Is Nothing Then attrPrefix = attr.Prefix
                    Dim newAttr As XmlAttribute = dst.CreateAttribute(attrPrefix, attr.LocalName, attr.NamespaceURI)
                    newAttr.Value = attr.Value
                    dstEl.Attributes.Append(newAttr)
                End If
            Next
        End If

        For Each child As XmlNode In src.ChildNodes
            ' Only elements, text, CDATA and significant whitespace are copied; comments,
            ' processing instructions and other node kinds are dropped.
            Select Case child.NodeType
                Case XmlNodeType.Element
                    dstEl.AppendChild(ConvertElement(CType(child, XmlElement), dst))
                Case XmlNodeType.Text
                    dstEl.AppendChild(dst.CreateTextNode(child.Value))
                Case XmlNodeType.CDATA
                    dstEl.AppendChild(dst.CreateCDataSection(child.Value))
                Case XmlNodeType.SignificantWhitespace
                    dstEl.AppendChild(dst.CreateSignificantWhitespace(child.Value))
            End Select
        Next

        Return dstEl
    End Function

    ' =========================================================================
    ' Document I/O
    ' =========================================================================

    Private Shared Function LoadDocument(xml As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.PreserveWhitespace = False
        doc.XmlResolver = Nothing
        doc.LoadXml(xml)
        Return doc
    End Function

    Private Shared Function WriteDocument(doc As XmlDocument) As String
        Dim sb As New StringBuilder()
        ' The output uses two-space indentation and keeps the declaration node that PatchDocument
        ' created.
        Dim settings As New XmlWriterSettings With {
            .Indent = True,
            .IndentChars = "  ",
            .Encoding = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False),
            .OmitXmlDeclaration = False
        }
        Using w As XmlWriter = XmlWriter.Create(sb, settings)
            doc.WriteTo(w)
            ' Flushing pushes buffered output into the StringBuilder before it is read below.
            w.Flush()
        End Using
        Return sb.ToString()
    End Function

    ' =========================================================================
    ' Mojibake helpers
    ' =========================================================================

    Public Shared Function LooksLikeMojibake(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        ' Any one of three fixed marker sequences is enough; no other pattern is checked.
        Return s.Contains("Ãƒ") OrElse s.Contains("Ã‚") OrElse s.Contains("Ã¢â€šÂ¬")
    End Function

    Public Shared Function RepairMojibake(s As String) As String
        ' Text without a marker skips the byte round trip.
        If Not LooksLikeMojibake(s) Then Return s
        Try
            ' Each character is turned back into its code page 1252 byte, and the bytes are
            ' decoded as UTF-8; if that encoding is unavailable or fails, the input comes back
            ' unchanged.
            Dim bytes As Byte() = System.Text.Encoding.GetEncoding(1252).GetBytes(s)
            Return System.Text.Encoding.UTF8.GetString(bytes)
        Catch
            Return s
        End Try
    End Function

End Class
End Namespace
