// Stand-in: part of the local replacement for the remote CSC sealing service (see CscStandIn.cs).
// Makes the service's own self-signed certificate and seals a PDF with it: an incremental update
// holding a detached CAdES signature (ETSI.CAdES.detached, SHA-256) over the uploaded bytes.
using System;
using System.IO;
using iTextSharp.text.pdf;
using iTextSharp.text.pdf.security;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using System.util;

namespace CscService
{
    public static class PdfSealer
    {
        public const string SubjectName = "CN=CscService stand-in, O=Security test";
        private const int SignatureSpace = 16384;
        private static readonly object Gate = new object();
        private static AsymmetricCipherKeyPair _key;
        private static X509Certificate _cert;

        /// <summary>The seal (and TLS) certificate, made once a process.</summary>
        public static X509Certificate Certificate
        {
            get { EnsureKey(); return _cert; }
        }

        private static void EnsureKey()
        {
            lock (Gate)
            {
                if (_cert != null) return;
                var kg = new RsaKeyPairGenerator();
                kg.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
                _key = kg.GenerateKeyPair();
                var g = new X509V3CertificateGenerator();
                var name = new X509Name(SubjectName);
                g.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
                g.SetIssuerDN(name);
                g.SetSubjectDN(name);
                g.SetNotBefore(DateTime.UtcNow.AddDays(-1));
                g.SetNotAfter(DateTime.UtcNow.AddYears(1));
                g.SetPublicKey(_key.Public);
                g.AddExtension(X509Extensions.KeyUsage, true,
                    new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.NonRepudiation | KeyUsage.KeyEncipherment));
                g.AddExtension(X509Extensions.SubjectAlternativeName, false,
                    new GeneralNames(new GeneralName(GeneralName.IPAddress, "127.0.0.1")));
                _cert = g.Generate(new Asn1SignatureFactory("SHA256WITHRSA", _key.Private));
            }
        }

        /// <summary>The certificate with its private key, for the TLS side (SslStream).</summary>
        public static System.Security.Cryptography.X509Certificates.X509Certificate2 TlsCertificate()
        {
            EnsureKey();
            var store = new Pkcs12StoreBuilder().Build();
            store.SetKeyEntry("csc", new AsymmetricKeyEntry(_key.Private), new[] { new X509CertificateEntry(_cert) });
            using (var ms = new MemoryStream())
            {
                store.Save(ms, "csc".ToCharArray(), new SecureRandom());
                return new System.Security.Cryptography.X509Certificates.X509Certificate2(ms.ToArray(), "csc",
                    System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable);
            }
        }

        /// <summary>Returns the PDF with the stand-in's signature appended; throws if it is no readable PDF.</summary>
        public static byte[] Seal(byte[] pdf, string reason, string location, string contact)
        {
            EnsureKey();
            var reader = new PdfReader(pdf);
            var outp = new MemoryStream();
            var st = PdfStamper.CreateSignature(reader, outp, '\0', null, true);
            var sap = st.SignatureAppearance;
            sap.SignDate = DateTime.Now;
            var dic = new PdfSignature(PdfName.AdobePpklite, PdfName.EtsiCadesDetached);
            dic.Date = new PdfDate(sap.SignDate);
            dic.Name = "CscService stand-in";
            if (reason != "") dic.Reason = reason;
            if (location != "") dic.Location = location;
            if (contact != "") dic.Contact = contact;
            sap.CryptoDictionary = dic;
            var excl = new NullValueDictionary<PdfName, int>();
            excl[PdfName.Contents] = SignatureSpace * 2 + 2;
            sap.PreClose(excl);

            byte[] hash;
            using (var range = new MemoryStream())
            {
                // each RangeStream get makes a new stream, and it ends with -1 (not 0): no CopyTo
                Stream rs = sap.RangeStream;
                var buf = new byte[8192];
                for (int n; (n = rs.Read(buf, 0, buf.Length)) > 0;)
                    range.Write(buf, 0, n);
                hash = DigestUtilities.CalculateDigest("SHA-256", range.ToArray());
            }
            var p7 = new PdfPkcs7(_key.Private, new[] { _cert }, null, "SHA-256", false);
            byte[] attr = p7.GetAuthenticatedAttributeBytes(hash, null, null, CryptoStandard.Cades);
            p7.Update(attr, 0, attr.Length);
            byte[] sig = p7.GetEncodedPkcs7(hash, null, null, null, CryptoStandard.Cades);
            var padded = new byte[SignatureSpace];
            Array.Copy(sig, padded, sig.Length);
            var upd = new PdfDictionary();
            upd.Put(PdfName.Contents, new PdfString(padded).SetHexWriting(true));
            sap.Close(upd);
            return outp.ToArray();
        }
    }
}
