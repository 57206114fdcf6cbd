' Certificate store lookup called by XML.SignPDF (XML.WordSellerAndPDF.vb).
Imports System.Security.Cryptography.X509Certificates

Namespace AlviNia

    Public NotInheritable Class Crypto

        ''' <summary>
        ''' The certificate with this serial number that has a private key, from the current
        ''' user's personal store, else from the local machine's. Blanks in the serial and case do
        ''' not matter. Returns Nothing when none is found or a store cannot be opened.
        ''' </summary>
        Public Shared Function CertificateWithPrivateKey(ByVal SerialNumber As String) As X509Certificate2
            If SerialNumber Is Nothing Then Return Nothing
            Dim serial As String = SerialNumber.Replace(" ", "").ToUpperInvariant()
            If serial = "" Then Return Nothing
            For Each location As StoreLocation In New StoreLocation() {StoreLocation.CurrentUser, StoreLocation.LocalMachine}
                Dim store As New X509Store(StoreName.My, location)
                Try
                    store.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
                    For Each c As X509Certificate2 In store.Certificates
                        If c.SerialNumber.ToUpperInvariant() = serial AndAlso c.HasPrivateKey Then Return c
                    Next
                Catch ex As Exception
                Finally
                    store.Close()
                End Try
            Next
            Return Nothing
        End Function

    End Class

End Namespace
