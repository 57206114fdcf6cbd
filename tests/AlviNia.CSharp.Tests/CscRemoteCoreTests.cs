using System;
using System.IO;
using System.Net;
using System.Text;
using CscService;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Xunit;

namespace AlviNia.CSharp.Tests
{
    public class CscRemoteCoreTests
    {
        private static readonly CscStandIn Svc = new CscStandIn("seal-user", "seal-pass");

        static CscRemoteCoreTests()
        {
            // The client's certificate check: trust only the stand-in's own certificate.
            ServicePointManager.ServerCertificateValidationCallback =
                (o, cert, chain, errors) => cert != null && cert.GetCertHashString() == Svc.TlsCertificate.GetCertHashString();
        }

        internal static byte[] SmallPdf()
        {
            using (var ms = new MemoryStream())
            {
                var doc = new Document();
                PdfWriter.GetInstance(doc, ms);
                doc.Open();
                doc.Add(new Paragraph("Invoice 42"));
                doc.Close();
                return ms.ToArray();
            }
        }

        private static byte[] Seal(byte[] pdf, string url, string password, int maxRetries, out string err)
        {
            string req = "", eff = "", note = "";
            err = "";
            return CscRemoteCore.Seal(pdf, url, "seal-user", password, "B-B", "", "test", "here", "", 30, maxRetries,
                ref req, ref eff, ref note, ref err);
        }

        [Fact]
        public void SealsThroughLocalService()
        {
            byte[] pdf = SmallPdf();
            string err;
            byte[] outp = Seal(pdf, Svc.BaseURL, "seal-pass", 0, out err);
            Assert.True(outp != null, err);
            Assert.True(outp.Length > pdf.Length);
            Assert.Equal("%PDF-", Encoding.ASCII.GetString(outp, 0, 5));
            var af = new PdfReader(outp).AcroFields;
            string name = Assert.Single(af.GetSignatureNames());
            Assert.True(af.SignatureCoversWholeDocument(name));
            var pk = af.VerifySignature(name);
            Assert.True(pk.Verify());
            Assert.Equal(PdfSealer.Certificate, pk.SigningCertificate);
        }

        [Fact]
        public void WrongPasswordGivesServiceError()
        {
            string err;
            Assert.Null(Seal(SmallPdf(), Svc.BaseURL, "wrong", 0, out err));
            Assert.Equal("HTTP 401 invalid_credentials (wrong user name or password)", err);
        }

        [Fact]
        public void PlainHttpIsRefused()
        {
            string err;
            Assert.Null(Seal(SmallPdf(), Svc.BaseURL.Replace("https:", "http:"), "seal-pass", 0, out err));
            Assert.Equal("ServerURL must start with https://", err);
        }

        [Fact]
        public void RateLimitIsRetried()
        {
            using (var svc = new CscStandIn("seal-user", "seal-pass") { MinIntervalMs = 1000 })
            {
                string err;
                Assert.NotNull(Seal(SmallPdf(), svc.BaseURL, "seal-pass", 0, out err));
                Assert.True(Seal(SmallPdf(), svc.BaseURL, "seal-pass", 1, out err) != null, err);
                Assert.Equal(1, svc.RateLimited);
            }
        }
    }
}
