Imports System.Xml
Imports AlviNia

Public Class NamespacePatchTests

    Private Const WrongPrefixes As String =
        "<?xml version=""1.0"" encoding=""UTF-8""?>" &
        "<inv:CrossIndustryInvoice xmlns:inv=""urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"" " &
        "xmlns:a=""urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"" " &
        "xmlns:u=""urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100"">" &
        "<inv:ExchangedDocument><a:ID>R-1</a:ID><a:IssueDateTime><u:DateTimeString format=""102"">20240101</u:DateTimeString></a:IssueDateTime></inv:ExchangedDocument>" &
        "</inv:CrossIndustryInvoice>"

    Private Shared Function Canonical() As String
        Return WrongPrefixes.Replace("inv:", "rsm:").Replace("xmlns:inv", "xmlns:rsm") _
            .Replace("a:", "ram:").Replace("xmlns:a=", "xmlns:ram=").Replace("u:", "udt:").Replace("xmlns:u=", "xmlns:udt=")
    End Function

    <Fact>
    Public Sub NormalizerCopiesTreeWithCanonicalPrefixes()
        Assert.True(ZugferdNamespaceNormalizer.NeedsPatch(WrongPrefixes))
        Dim patched As String = ZugferdNamespaceNormalizer.Patch(WrongPrefixes)
        Dim doc As New XmlDocument()
        doc.LoadXml(patched)
        Assert.Equal("rsm", doc.DocumentElement.Prefix)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("r", ZugferdNamespaceNormalizer.NS_RAM)
        ns.AddNamespace("x", ZugferdNamespaceNormalizer.NS_RSM)
        Dim id As XmlNode = doc.SelectSingleNode("//x:ExchangedDocument/r:ID", ns)
        Assert.Equal("ram", id.Prefix)
        Assert.Equal("R-1", id.InnerText)
        Assert.Contains("<udt:DateTimeString format=""102"">20240101</udt:DateTimeString>", patched)
        Assert.False(ZugferdNamespaceNormalizer.NeedsPatch(patched))
    End Sub

    <Fact>
    Public Sub NormalizerLeavesConformantAndForeignDocumentsAlone()
        Dim good As String = Canonical()
        Assert.False(ZugferdNamespaceNormalizer.NeedsPatch(good))
        Assert.Same(good, ZugferdNamespaceNormalizer.Patch(good))
        Dim ubl As String = "<x:Invoice xmlns:x=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2""/>"
        Assert.False(ZugferdNamespaceNormalizer.NeedsPatch(ubl))
        Assert.Throws(Of XmlException)(Function() ZugferdNamespaceNormalizer.NeedsPatch("<a><b></a>"))
    End Sub

    <Fact>
    Public Sub InPlacePatchRetagsSameNodesAndDropsProxyDeclarations()
        Dim doc As New XmlDocument()
        doc.LoadXml(WrongPrefixes.Replace("xmlns:u=", "xmlns:p=""urn:sap.com:proxy:ERP/abc"" xmlns:u="))
        Dim idNode As XmlNode = doc.DocumentElement.FirstChild.FirstChild
        Assert.True(ZugferdInPlacePatch.NeedsPatch(doc))
        Assert.True(ZugferdInPlacePatch.Normalize(doc))
        Assert.Same(idNode, doc.DocumentElement.FirstChild.FirstChild)
        Assert.Equal("ram", idNode.Prefix)
        Assert.Equal("rsm", doc.DocumentElement.Prefix)
        Assert.DoesNotContain("urn:sap.com:proxy", doc.OuterXml)
        ' the reloaded text keeps its meaning and needs no second patch
        Dim again As New XmlDocument()
        again.LoadXml(doc.OuterXml)
        Assert.False(ZugferdInPlacePatch.NeedsPatch(again))
        Assert.False(ZugferdInPlacePatch.Normalize(again))
    End Sub

    ' One level of UTF-8 read as code page 1252 is undone per call; clean text stays as it is.
    <Fact>
    Public Sub RepairMojibakeUndoesOneLevel()
        Assert.Equal("M" & ChrW(&HC3) & ChrW(&HBC) & "ller", ZugferdNamespaceNormalizer.RepairMojibake("M" & ChrW(&HC3) & ChrW(&H192) & ChrW(&HC2) & ChrW(&HBC) & "ller"))
        Dim clean As String = "M" & ChrW(&HFC) & "ller"
        Assert.False(ZugferdNamespaceNormalizer.LooksLikeMojibake(clean))
        Assert.Same(clean, ZugferdNamespaceNormalizer.RepairMojibake(clean))
    End Sub

    <Fact>
    Public Sub InPlacePatchIgnoresFirstVersionDocuments()
        Dim doc As New XmlDocument()
        doc.LoadXml("<x:CrossIndustryDocument xmlns:x=""urn:un:unece:uncefact:data:standard:CrossIndustryDocument:2""/>")
        Assert.False(ZugferdInPlacePatch.Normalize(doc))
        Assert.Equal("x", doc.DocumentElement.Prefix)
    End Sub
End Class
