using System.IO;
using CscService;
using Xunit;

namespace AlviNia.CSharp.Tests
{
    public class RemoteSignerTests
    {
        [Fact]
        public void UnlicensedSealFileRefuses()
        {
            using (var svc = new CscStandIn("seal-user", "seal-pass"))
            {
                string inp = Path.GetTempFileName(), outp = inp + ".sealed.pdf";
                File.WriteAllBytes(inp, CscRemoteCoreTests.SmallPdf());
                var rs = new RemoteSigner { ServerURL = svc.BaseURL, UserName = "seal-user", Password = "seal-pass" };
                Assert.False(rs.SealFile(inp, outp));
                Assert.Equal("License Problem", rs.LastError);
                Assert.False(File.Exists(outp));
                Assert.Equal(0, svc.Requests);
                File.Delete(inp);
            }
        }
    }
}
