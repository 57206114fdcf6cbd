Imports System.Xml

Namespace AlviNia
''' <summary>
''' In-place prefix normalization for CII namespaces.
''' Operates directly on the parsed XmlDocument, preserving the document
''' tree identity, so references to its nodes stay valid.
'''
''' Sibling: ZugferdNamespaceNormalizer performs a tree copy instead.
'''
''' Namespace map (CII:100 only — input must be CrossIndustryInvoice:100):
'''   rsm  urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100
'''   ram  urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100
'''   udt  urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100
'''   qdt  urn:un:unece:uncefact:data:standard:QualifiedDataType:100
'''
''' The xmlns prefix itself is an XML-reserved namespace and cannot be
''' remapped. Declarations of mapped namespaces and of SAP proxy namespaces
''' are removed and the canonical ones are declared on the root.
''' 
''' Returns True if any modification was made, False if the document was
''' already conformant (optimization short-circuit).
''' </summary>
Public NotInheritable Class ZugferdInPlacePatch

    Public Const NS_RSM As String = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"
    Public Const NS_QDT As String = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100"
    Public Const NS_RAM As String = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"
    Public Const NS_UDT As String = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100"
    Private Const NS_XMLNS As String = "http://www.w3.org/2000/xmlns/"
    ''' <summary>Start of SAP proxy namespace URIs, whose declarations are removed.</summary>
    Private Const SAP_PROXY_PREFIX As String = "urn:sap.com:proxy:"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Check whether the document needs prefix normalization.
    ''' Only a CrossIndustryInvoice:100 root is accepted.
    ''' Does NOT modify the document.
    ''' </summary>
    Public Shared Function NeedsPatch(xmlDoc As XmlDocument) As Boolean
        If xmlDoc Is Nothing OrElse xmlDoc.DocumentElement Is Nothing Then Return False
        Dim root As XmlElement = xmlDoc.DocumentElement
        ' A CrossIndustryDocument:2 root returns False here, so Normalize leaves such documents
        ' untouched.
        If root.NamespaceURI <> NS_RSM Then Return False
        Return ScanNeedsPatch(root)
    End Function

    Private Shared Function ScanNeedsPatch(el As XmlElement) As Boolean
        Dim canonical As String = CanonicalPrefix(el.NamespaceURI)
        If canonical IsNot Nothing AndAlso el.Prefix <> canonical Then
            Return True
        End If
        If el.HasAttributes Then
            For Each attr As XmlAttribute In el.Attributes
                If attr.NamespaceURI = NS_XMLNS Then
                    ' A SAP proxy declaration on any element forces a patch, whatever prefix it
                    ' uses.
                    If attr.Value.StartsWith(SAP_PROXY_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    Dim bound As String = CanonicalPrefix(attr.Value)
                    ' Unmapped declarations stay where they are, so unlike in the copying
                    ' normalizer they do not require a patch.
                    If bound Is Nothing Then Continue For
                    ' A default declaration of a mapped namespace has LocalName "xmlns", so it
                    ' also counts as needing a patch.
                    If attr.LocalName <> bound Then Return True
                Else
                    If String.IsNullOrEmpty(attr.NamespaceURI) Then Continue For
                    Dim attrCanon As String = CanonicalPrefix(attr.NamespaceURI)
                    If attrCanon IsNot Nothing AndAlso attr.Prefix <> attrCanon Then Return True
                End If
            Next
        End If
        For Each child As XmlNode In el.ChildNodes
            Dim childEl As XmlElement = TryCast(child, XmlElement)
            If childEl IsNot Nothing AndAlso ScanNeedsPatch(childEl) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Normalize all CII:100 namespace prefixes in place.
    ''' Returns False if the document was already conformant (no-op).
    ''' </summary>
    Public Shared Function Normalize(xmlDoc As XmlDocument) As Boolean
        If Not NeedsPatch(xmlDoc) Then Return False

        Dim root As XmlElement = xmlDoc.DocumentElement

        ' Retagging first works because RetagElement skips the root's own declarations, which are
        ' removed below.
        RetagElement(root)

        ' Removal happens after this loop so the collection is not changed while it is being
        ' enumerated.
        Dim dropList As New List(Of XmlAttribute)()
        For Each attr As XmlAttribute In root.Attributes
            If attr.NamespaceURI <> NS_XMLNS Then Continue For
            Dim bound As String = CanonicalPrefix(attr.Value)
            If bound IsNot Nothing OrElse attr.Value.StartsWith(SAP_PROXY_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                dropList.Add(attr)
            End If
        Next
        For Each attr As XmlAttribute In dropList
            root.Attributes.Remove(attr)
        Next

        ' Re-emit canonical declarations at the root element.
        root.SetAttribute("xmlns:rsm", NS_RSM)
        root.SetAttribute("xmlns:ram", NS_RAM)
        root.SetAttribute("xmlns:udt", NS_UDT)
        root.SetAttribute("xmlns:qdt", NS_QDT)

        Return True
    End Function

    ''' <summary>
    ''' Re-tag an element's prefix and attributes per the canonical map,
    ''' then recurse into its child elements.
    ''' </summary>
    Private Shared Sub RetagElement(el As XmlElement)
        Dim canonical As String = CanonicalPrefix(el.NamespaceURI)
        If canonical IsNot Nothing AndAlso el.Prefix <> canonical Then
            ' Only the prefix changes. NamespaceURI and LocalName stay the same, and the node
            ' object is kept.
            el.Prefix = canonical
        End If

        If el.HasAttributes Then
            ' This snapshot keeps the removals below from changing the collection being iterated.
            Dim attrArr(el.Attributes.Count - 1) As XmlAttribute
            el.Attributes.CopyTo(attrArr, 0)
            For Each attr As XmlAttribute In attrArr
                If attr.NamespaceURI = NS_XMLNS Then
                    ' Root declarations are left for Normalize, which removes and re-declares them
                    ' after retagging.
                    If Not ReferenceEquals(el, el.OwnerDocument.DocumentElement) Then
                        Dim bound As String = CanonicalPrefix(attr.Value)
                        If bound IsNot Nothing OrElse attr.Value.StartsWith(SAP_PROXY_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                            el.Attributes.Remove(attr)
                        End If
                    End If
                    Continue For
                End If
                ' Unqualified attributes belong to no namespace and are left as they are.
                If String.IsNullOrEmpty(attr.NamespaceURI) Then Continue For
                Dim attrCanon As String = CanonicalPrefix(attr.NamespaceURI)
                If attrCanon IsNot Nothing AndAlso attr.Prefix <> attrCanon Then
                    attr.Prefix = attrCanon
                End If
            Next
        End If

        For Each child As XmlNode In el.ChildNodes
            Dim childEl As XmlElement = TryCast(child, XmlElement)
            If childEl IsNot Nothing Then RetagElement(childEl)
        Next
    End Sub

    ''' <summary>Return canonical prefix for a CII:100 namespace, or Nothing.</summary>
    Private Shared Function CanonicalPrefix(ns As String) As String
        Select Case ns
            Case NS_RSM
                Return "rsm"
            Case NS_RAM
                Return "ram"
            Case NS_UDT
                Return "udt"
            Case NS_QDT
                Return "qdt"
            Case Else
                Return Nothing
        End Select
    End Function

End Class
End Namespace
