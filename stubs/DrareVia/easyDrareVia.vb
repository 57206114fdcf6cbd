' STAND-IN: a small working replacement for the outside XML signing code "easyDrareVia", which is
' not in the code and not served as a package. It really signs: an enveloped XML signature
' (System.Security.Cryptography.Xml) with the certificate found by its hash (thumbprint) in the
' current user's personal store.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class easyDrareVia

    ''' <summary>
    ''' Signs the XML file at XMLPath and returns the signed document as bytes. XMLData comes back
    ''' holding the signature element. Returns Nothing when no certificate with a private key has
    ''' that hash.
    ''' </summary>
    Public Shared Function SignXML(XMLPath As String, CertHash As String, ByRef XMLData As XmlElement) As Byte()
        Dim cert As X509Certificate2 = FindByHash(CertHash)
        If cert Is Nothing OrElse Not cert.HasPrivateKey Then Return Nothing

        Dim doc As New XmlDocument()
        doc.PreserveWhitespace = True
        doc.Load(XMLPath)

        Dim signed As New SignedXml(doc)
        signed.SigningKey = cert.GetRSAPrivateKey()
        Dim reference As New Reference("")
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signed.AddReference(reference)
        Dim info As New KeyInfo()
        info.AddClause(New KeyInfoX509Data(cert))
        signed.KeyInfo = info
        signed.ComputeSignature()

        XMLData = CType(doc.ImportNode(signed.GetXml(), True), XmlElement)
        doc.DocumentElement.AppendChild(XMLData)

        Using ms As New MemoryStream()
            doc.Save(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function FindByHash(CertHash As String) As X509Certificate2
        Dim hash As String = Replace(CertHash, " ", "").ToUpperInvariant()
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Try
            For Each c As X509Certificate2 In store.Certificates
                If c.Thumbprint.ToUpperInvariant() = hash Then Return c
            Next
        Finally
            store.Close()
        End Try
        Return Nothing
    End Function
End Class
