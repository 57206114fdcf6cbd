// Stand-in for the remote CSC v2 sealing service that AlviNia.CscRemoteCore (RemoteSigner) calls;
// the real service can't be had. It listens on 127.0.0.1 over HTTPS (TcpListener + SslStream, a
// self-made certificate, minimal HTTP/1.1) and answers the contract the client builds:
//   POST <base>/csc/v2/signatures/signDocBasic?level=..  or  <base>/csc.ashx?action=signatures/signDocBasic&level=..
//   (&reason= &location= &contact=), Basic auth, body = raw PDF (application/pdf).
// 200: the PDF sealed by PdfSealer, headers X-CSC-Requested-Level / X-CSC-Effective-Level / X-CSC-Level-Note.
// Errors: {"error":"..","error_description":".."}; 429 with Retry-After when requests come faster
// than MinIntervalMs apart. It has no timestamp service, so every seal is B-B.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;
using System.Threading;

namespace CscService
{
    public sealed class CscStandIn : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly System.Security.Cryptography.X509Certificates.X509Certificate2 _tls;
        private readonly string _user, _password;
        private readonly object _gate = new object();
        private DateTime _last = DateTime.MinValue;

        /// <summary>Requests closer together than this are answered 429 (0: no limit).</summary>
        public int MinIntervalMs { get; set; }
        public int Requests { get; private set; }
        public int RateLimited { get; private set; }
        public int Port { get { return ((IPEndPoint)_listener.LocalEndpoint).Port; } }
        public string BaseURL { get { return "https://127.0.0.1:" + Port + "/csc/v2"; } }
        public System.Security.Cryptography.X509Certificates.X509Certificate2 TlsCertificate { get { return _tls; } }

        public CscStandIn(string user, string password, int port = 0)
        {
            _user = user;
            _password = password;
            _tls = PdfSealer.TlsCertificate();
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Stop();
        }

        private void AcceptLoop()
        {
            while (true)
            {
                TcpClient c;
                try { c = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(c));
            }
        }

        private void Serve(TcpClient c)
        {
            try
            {
                using (c)
                using (var ssl = new SslStream(c.GetStream(), false))
                {
                    ssl.ReadTimeout = 30000;
                    ssl.WriteTimeout = 30000;
                    ssl.AuthenticateAsServer(_tls, false, SslProtocols.Tls12, false);
                    Handle(ssl);
                }
            }
            catch (Exception x)
            {
                Console.Error.WriteLine("CscService: " + x.Message);
            }
        }

        private void Handle(Stream s)
        {
            // request line and headers
            var head = new MemoryStream();
            while (!EndsWithBlankLine(head))
            {
                int b = s.ReadByte();
                if (b < 0 || head.Length > 16384) return;
                head.WriteByte((byte)b);
            }
            string[] lines = Encoding.ASCII.GetString(head.ToArray()).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            string[] rl = lines[0].Split(' ');
            var h = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 1; i < lines.Length; i++)
            {
                int k = lines[i].IndexOf(':');
                if (k > 0) h[lines[i].Substring(0, k).Trim()] = lines[i].Substring(k + 1).Trim();
            }
            lock (_gate) Requests++;

            string target = rl.Length > 1 ? rl[1] : "/";
            int qi = target.IndexOf('?');
            string path = qi < 0 ? target : target.Substring(0, qi);
            var q = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (qi >= 0)
                foreach (string p in target.Substring(qi + 1).Split('&'))
                {
                    int k = p.IndexOf('=');
                    if (k > 0) q[p.Substring(0, k)] = Uri.UnescapeDataString(p.Substring(k + 1).Replace('+', ' '));
                }
            bool signDoc = path.EndsWith("/signatures/signDocBasic", StringComparison.Ordinal)
                || (path.EndsWith("/csc.ashx", StringComparison.Ordinal) && Get(q, "action") == "signatures/signDocBasic");
            if (!signDoc) { Error(s, 404, "invalid_request", "unknown operation " + path); return; }
            if (rl[0] != "POST") { Error(s, 405, "invalid_request", "POST required"); return; }
            if (!Authorized(Get(h, "Authorization"))) { Error(s, 401, "invalid_credentials", "wrong user name or password"); return; }
            lock (_gate)
            {
                double wait = MinIntervalMs - (DateTime.UtcNow - _last).TotalMilliseconds;
                if (wait > 0)
                {
                    RateLimited++;
                    Error(s, 429, "rate_limited", "too many requests", "Retry-After: " + (int)Math.Ceiling(wait / 1000) + "\r\n");
                    return;
                }
                _last = DateTime.UtcNow;
            }
            string level = Level(Get(q, "level"));
            if (level == "") { Error(s, 400, "invalid_request", "unknown level"); return; }
            if (!Get(h, "Content-Type").StartsWith("application/pdf", StringComparison.OrdinalIgnoreCase))
            { Error(s, 415, "invalid_request", "Content-Type must be application/pdf"); return; }
            long len;
            if (!long.TryParse(Get(h, "Content-Length"), out len) || len <= 0) { Error(s, 411, "invalid_request", "Content-Length required"); return; }
            if (len > 10485760L) { Error(s, 413, "invalid_request", "PDF larger than 10 MiB"); return; }
            if (Get(h, "Expect").Equals("100-continue", StringComparison.OrdinalIgnoreCase))
                Write(s, Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n"));

            var body = new byte[len];
            for (int got = 0, n; got < len; got += n)
                if ((n = s.Read(body, got, (int)(len - got))) <= 0) return;
            byte[] sealedPdf;
            try
            {
                if (body.Length < 5 || Encoding.ASCII.GetString(body, 0, 5) != "%PDF-") throw new InvalidDataException();
                sealedPdf = PdfSealer.Seal(body, Get(q, "reason"), Get(q, "location"), Get(q, "contact"));
            }
            catch (Exception)
            {
                Error(s, 400, "invalid_request", "body is not a readable PDF");
                return;
            }
            string note = level == "B-B" ? "" : "X-CSC-Level-Note: stand-in has no timestamp service, sealed at B-B\r\n";
            Respond(s, 200, "application/pdf", sealedPdf,
                "X-CSC-Requested-Level: " + level + "\r\nX-CSC-Effective-Level: B-B\r\n" + note);
        }

        private static bool EndsWithBlankLine(MemoryStream m)
        {
            byte[] b = m.GetBuffer();
            long n = m.Length;
            return n >= 4 && b[n - 4] == 13 && b[n - 3] == 10 && b[n - 2] == 13 && b[n - 1] == 10;
        }

        private static string Get(Dictionary<string, string> d, string key)
        {
            string v;
            return d.TryGetValue(key, out v) ? v : "";
        }

        private bool Authorized(string auth)
        {
            if (!auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) return false;
            try
            {
                string up = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim()));
                int k = up.IndexOf(':');
                return k > 0 && up.Substring(0, k) == _user && up.Substring(k + 1) == _password;
            }
            catch (FormatException) { return false; }
        }

        private static string Level(string v)
        {
            string u = v.Trim().ToUpperInvariant();
            if (u.StartsWith("PADES-")) u = u.Substring(6);
            return u == "B-B" || u == "B-T" || u == "B-LT" || u == "B-LTA" ? u : "";
        }

        private static void Error(Stream s, int code, string error, string description, string headers = "")
        {
            string json = "{\"error\":\"" + error + "\",\"error_description\":\"" + description.Replace("\"", "'") + "\"}";
            Respond(s, code, "application/json", Encoding.UTF8.GetBytes(json), headers);
        }

        private static void Respond(Stream s, int code, string type, byte[] body, string headers)
        {
            string reason = code == 200 ? "OK" : code == 429 ? "Too Many Requests" : ((HttpStatusCode)code).ToString();
            string head = "HTTP/1.1 " + code + " " + reason + "\r\nContent-Type: " + type + "\r\nContent-Length: " + body.Length
                + "\r\nConnection: close\r\n" + (code == 401 ? "WWW-Authenticate: Basic realm=\"CSC\"\r\n" : "") + headers + "\r\n";
            Write(s, Encoding.ASCII.GetBytes(head));
            Write(s, body);
            s.Flush();
        }

        private static void Write(Stream s, byte[] b)
        {
            s.Write(b, 0, b.Length);
        }
    }

    public static class Program
    {
        // CscService.exe [port] [user] [password]: serves until Enter (or forever without a console).
        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8443;
            using (var svc = new CscStandIn(args.Length > 1 ? args[1] : "demo", args.Length > 2 ? args[2] : "demo", port))
            {
                Console.WriteLine("CSC stand-in on " + svc.BaseURL + " (user " + (args.Length > 1 ? args[1] : "demo")
                    + "), certificate SHA-1 " + svc.TlsCertificate.Thumbprint);
                if (Console.ReadLine() == null) Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
