/*
 * Sends a PDF to a remote CSC v2 signing endpoint over HTTPS and returns the signed PDF, checking
 * the signature level the server reports. Seal first checks the input and the requested and
 * minimum levels, which LevelRank ranks and NormLevel spells canonically. It then builds the
 * request URL from EndpointUrl plus clipped query values, adds TLS 1.2 to the process-wide
 * protocol set, and POSTs the raw bytes with Basic authentication in a loop that can retry. HTTP
 * errors become readable text through ReadErrorCode. Success requires a larger PDF whose reported
 * effective level reaches the minimum, and all results and errors go back through the ref
 * parameters and a null return.
 */
using Microsoft.VisualBasic;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace AlviNia
{
    internal static class CscRemoteCore
    {
        /// <summary>
        /// Input limit of 10 MiB; RemoteSigner.SealFile also checks it against the file length
        /// before reading the file.
        /// </summary>
        internal const long MaxPdfBytes = 10485760L;
        internal const string TestServerHost = "csc-test.example";

        /// <summary>
        /// Maps a level name to an order 1..4 so levels can be compared; case and surrounding
        /// blanks are ignored, and one "PADES-" and then one "ADES-" prefix are stripped, so
        /// "pades-b-lt" gives 3. Anything else, including null or empty, gives 0.
        /// </summary>
        internal static int LevelRank(string Level)
        {
            string u = Strings.UCase(Strings.Trim(Level ?? ""));
            if (u.StartsWith("PADES-")) u = u.Substring(6);
            if (u.StartsWith("ADES-")) u = u.Substring(5);
            if (u == "B-B") return 1;
            if (u == "B-T") return 2;
            if (u == "B-LT") return 3;
            if (u == "B-LTA") return 4;
            return 0;
        }

        /// <summary>
        /// Callers pass "" as DefaultValue to detect unknown input, or a fallback level to coerce
        /// it silently.
        /// </summary>
        internal static string NormLevel(string Level, string DefaultValue)
        {
            switch (LevelRank(Level))
            {
                case 1: return "B-B";
                case 2: return "B-T";
                case 3: return "B-LT";
                case 4: return "B-LTA";
                default: return DefaultValue;
            }
        }

        /// <summary>
        /// Null becomes "", line breaks become spaces, and the value is trimmed before cutting to
        /// MaxLen characters, so a cut can still leave a trailing space.
        /// </summary>
        private static string Clip(string v, int MaxLen)
        {
            if (v == null) return "";
            v = v.Replace("\r", " ").Replace("\n", " ").Trim();
            if (v.Length > MaxLen) v = v.Substring(0, MaxLen);
            return v;
        }

        /// <summary>
        /// A URL that is not absolute https sets ErrorText and returns "", which Seal treats as
        /// failure.
        /// </summary>
        internal static string EndpointUrl(string ServerURL, ref string ErrorText)
        {
            string u = (ServerURL ?? "").Trim();
            Uri uu;
            if (!Uri.TryCreate(u, UriKind.Absolute, out uu) || !string.Equals(uu.Scheme, Uri.UriSchemeHttps))
            {
                ErrorText = "ServerURL must start with https://";
                return "";
            }
            // A URL that already names the signDocBasic operation is used as given, query string
            // included.
            if (u.IndexOf("signDocBasic", StringComparison.OrdinalIgnoreCase) >= 0)
                return u;
            // A base ending in /csc/v2 (trailing slashes ignored) gets the path
            // /signatures/signDocBasic; any other base gets the handler form with action= in a
            // query string, which is why Seal later chooses "&" or "?" for its own parameters.
            u = u.TrimEnd('/');
            if (u.EndsWith("/csc/v2", StringComparison.OrdinalIgnoreCase))
                return u + "/signatures/signDocBasic";
            return u + "/csc.ashx?action=signatures/signDocBasic";
        }

        /// <summary>
        /// Case-insensitive substring test anywhere in the URL, so the host text in a path or query
        /// also matches.
        /// </summary>
        internal static bool IsTestServer(string ServerURL)
        {
            return (ServerURL ?? "").IndexOf(TestServerHost, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        // Error code of a CSC error response, e.g. {"error":"quota_exceeded","error_description":"..."}
        private static string ReadErrorCode(HttpWebResponse r)
        {
            try
            {
                using (StreamReader sr = new StreamReader(r.GetResponseStream(), Encoding.UTF8))
                {
                    string body = sr.ReadToEnd();
                    if (body == null) return "";
                    // The code is limited to 1-80 letters, digits and _:-. and the description to
                    // 1-160 characters without quotes;
                    // {"error":"quota_exceeded","error_description":"limit"} yields
                    // "quota_exceeded (limit)", which Seal then searches for "quota_exceeded".
                    Match m = Regex.Match(body, "\"error\"\\s*:\\s*\"([A-Za-z0-9_:\\-\\.]{1,80})\"");
                    Match d = Regex.Match(body, "\"error_description\"\\s*:\\s*\"([^\"]{1,160})\"");
                    if (m.Success)
                        return m.Groups[1].Value + (d.Success ? " (" + d.Groups[1].Value + ")" : "");
                    // Without a JSON error field the body is reduced to those characters plus
                    // spaces and cut to 80, so an HTML error page comes back as short text.
                    body = Regex.Replace(body, "[^A-Za-z0-9_:\\-\\. ]", "");
                    return body.Length <= 80 ? body : body.Substring(0, 80);
                }
            }
            catch (Exception)
            {
                // A read failure only drops the code; the caller still reports the status number.
                return "";
            }
        }

        // .NET Framework 4.x / .NET 4.5 defaults to TLS 1.0 only - enable TLS 1.2 explicitly
        private static void EnsureTls12()
        {
            try
            {
                // A value of 0 is left alone, so a process already on system-default protocol
                // selection is not narrowed; otherwise TLS 1.2 is added to what is set, which
                // changes the setting for every request in the process. Failures are ignored.
                if (ServicePointManager.SecurityProtocol != 0
                    && (ServicePointManager.SecurityProtocol & SecurityProtocolType.Tls12) != SecurityProtocolType.Tls12)
                    ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns the signed bytes or null, with ErrorText saying why. The four ref outputs are
        /// cleared first, so early failures leave them empty, but the level headers are stored as
        /// soon as a 200 arrives, so they can be set even when the body is later rejected.
        /// </summary>
        internal static byte[] Seal(byte[] PDFData, string ServerURL, string UserName, string Password, string Level, string MinLevel,
            string Reason, string Location, string ContactInfo, int TimeoutSeconds, int MaxRetries,
            ref string RequestedLevel, ref string EffectiveLevel, ref string LevelNote, ref string ErrorText)
        {
            RequestedLevel = "";
            EffectiveLevel = "";
            LevelNote = "";
            ErrorText = "";
            try
            {
                // Only the "%PDF-" header is checked, not the file structure.
                if (PDFData == null || PDFData.Length < 5 || Encoding.ASCII.GetString(PDFData, 0, 5) != "%PDF-")
                {
                    ErrorText = "input is not a PDF";
                    return null;
                }
                if (PDFData.Length > MaxPdfBytes)
                {
                    ErrorText = "PDF larger than 10 MiB (limit of the signing service)";
                    return null;
                }
                if (UserName == null || UserName.Trim() == "" || Password == null || Password == "")
                {
                    ErrorText = "user name and password are required";
                    return null;
                }

                // An empty level defaults to the highest level, B-LTA.
                if (Level == null || Level.Trim() == "")
                    Level = "B-LTA";
                string requested = NormLevel(Level, "");
                if (requested == "")
                {
                    ErrorText = "unknown level '" + Level + "' (allowed: B-B, B-T, B-LT, B-LTA)";
                    return null;
                }
                // minimum level the client wants at least
                string minLevel = "";
                if (MinLevel != null && MinLevel.Trim() != "")
                {
                    minLevel = NormLevel(MinLevel, "");
                    if (minLevel == "")
                    {
                        ErrorText = "unknown minimum level '" + MinLevel + "' (allowed: B-B, B-T, B-LT, B-LTA)";
                        return null;
                    }
                    // Requested B-T (rank 2) with minimum B-LT (rank 3) is rejected here, before
                    // any network traffic.
                    if (LevelRank(minLevel) > LevelRank(requested))
                    {
                        ErrorText = "minimum level " + minLevel + " is above the requested level " + requested;
                        return null;
                    }
                }

                // RemoteSigner passes clamped values; direct callers get 120 s for non-positive
                // timeouts and retries limited to 0..5.
                if (TimeoutSeconds <= 0) TimeoutSeconds = 120;
                if (MaxRetries < 0) MaxRetries = 0;
                if (MaxRetries > 5) MaxRetries = 5;

                string url = EndpointUrl(ServerURL, ref ErrorText);
                if (url == "")
                    return null;
                // The level is always in the query; reason, location and contact are added only
                // when non-empty after clipping, each escaped.
                url += (url.Contains("?") ? "&" : "?") + "level=" + Uri.EscapeDataString(requested);
                string rReason = Clip(Reason, 500);
                string rLoc = Clip(Location, 200);
                string rCon = Clip(ContactInfo, 200);
                if (rReason != "") url += "&reason=" + Uri.EscapeDataString(rReason);
                if (rLoc != "") url += "&location=" + Uri.EscapeDataString(rLoc);
                if (rCon != "") url += "&contact=" + Uri.EscapeDataString(rCon);

                EnsureTls12();
                int attempt = 0;
                // Each pass builds a new request because an HttpWebRequest can be sent only once;
                // the loop ends only by return or by continue after a wait.
                while (true)
                {
                    attempt++;
                    int retryAfter = 0;

                    HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
                    req.Method = "POST";
                    req.ContentType = "application/pdf";
                    req.Accept = "application/pdf";
                    req.KeepAlive = false;
                    req.AllowAutoRedirect = false; // 3xx is reported instead of followed
                    // checked makes an oversized timeout throw OverflowException, which the outer
                    // catch turns into ErrorText.
                    req.Timeout = checked(TimeoutSeconds * 1000);
                    req.ReadWriteTimeout = checked(TimeoutSeconds * 1000);
                    req.UserAgent = "Selravio-ZUGFeRD-SDK/CscRemote";
                    // The credentials are "user:password" in UTF-8, Base64-encoded; the user name
                    // is trimmed, the password is not.
                    req.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName.Trim() + ":" + Password));
                    req.ContentLength = PDFData.Length;
                    using (Stream ios = req.GetRequestStream())
                        ios.Write(PDFData, 0, PDFData.Length);

                    HttpWebResponse r = null;
                    try
                    {
                        r = (HttpWebResponse)req.GetResponse();
                    }
                    catch (WebException we)
                    {
                        HttpWebResponse ew = we.Response as HttpWebResponse;
                        // No HTTP response at all (DNS, TLS, timeout) fails at once without retry.
                        if (ew == null)
                        {
                            ErrorText = "connection failed: " + we.Message;
                            return null;
                        }
                        int sc = (int)ew.StatusCode;
                        ErrorText = "HTTP " + sc + " " + ReadErrorCode(ew);
                        string ra = ew.Headers["Retry-After"];
                        bool dailyQuota = false; // daily signature quota - retry meaningful only when resetting (00:00 UTC)
                        if (sc == 429)
                        {
                            // A missing or non-positive Retry-After means 30 s. A wait above 60 s,
                            // or the code quota_exceeded, counts as the daily quota, which is
                            // never retried.
                            if (!int.TryParse((ra ?? "").Trim(), out retryAfter) || retryAfter <= 0) retryAfter = 30;
                            dailyQuota = ErrorText.IndexOf("quota_exceeded", StringComparison.OrdinalIgnoreCase) >= 0 || retryAfter > 60;
                            if (dailyQuota)
                                ErrorText += " (daily signature quota exceeded - try again after 00:00 UTC, Retry-After: " + retryAfter + " s)";
                            else
                                ErrorText += " (rate limit, Retry-After: " + retryAfter + " s)";
                        }
                        else if (sc == 503)
                        {
                            // A missing or non-positive Retry-After means 60 s here.
                            if (!int.TryParse((ra ?? "").Trim(), out retryAfter) || retryAfter <= 0) retryAfter = 60;
                            ErrorText += " (service temporarily unavailable - nothing was signed, Retry-After: " + retryAfter + " s)";
                        }
                        if (sc >= 300 && sc < 400)
                            ErrorText += " (redirect not followed - check the server URL)";
                        ew.Close();
                        // A rate limit is retried while attempt <= MaxRetries, so MaxRetries 2
                        // allows up to three requests; each wait is capped at 60 s.
                        if (sc == 429 && !dailyQuota && attempt <= MaxRetries)
                        {
                            System.Threading.Thread.Sleep(Math.Min(retryAfter, 60) * 1000);
                            continue;
                        }
                        // 503 gets one retry, only when the first request got it and regardless of
                        // MaxRetries.
                        if (sc == 503 && attempt == 1)
                        {
                            System.Threading.Thread.Sleep(Math.Min(retryAfter, 60) * 1000);
                            continue;
                        }
                        return null;
                    }

                    using (r)
                    {
                        // Any status other than 200 is a failure, with a hint added for 3xx.
                        if (r.StatusCode != HttpStatusCode.OK)
                        {
                            ErrorText = "HTTP " + (int)r.StatusCode + ((int)r.StatusCode >= 300 && (int)r.StatusCode < 400 ? " (redirect not followed - check the server URL)" : "");
                            return null;
                        }
                        RequestedLevel = (r.Headers["X-CSC-Requested-Level"] ?? "").Trim();
                        EffectiveLevel = (r.Headers["X-CSC-Effective-Level"] ?? "").Trim();
                        LevelNote = Clip(r.Headers["X-CSC-Level-Note"], 300);
                        byte[] outp;
                        using (MemoryStream ms = new MemoryStream())
                        using (Stream rs = r.GetResponseStream())
                        {
                            byte[] buf = new byte[81920];
                            int n = rs.Read(buf, 0, buf.Length);
                            while (n > 0)
                            {
                                ms.Write(buf, 0, n);
                                // Reading stops once the buffer passes 20 MiB, twice MaxPdfBytes.
                                if (ms.Length > 20971520L) { ErrorText = "answer too large"; return null; }
                                n = rs.Read(buf, 0, buf.Length);
                            }
                            outp = ms.ToArray();
                        }
                        // A signed PDF must be strictly larger than the input and start with
                        // "%PDF-", so an echo of the unchanged input fails here.
                        if (outp.Length <= PDFData.Length || outp.Length < 5 || Encoding.ASCII.GetString(outp, 0, 5) != "%PDF-")
                        {
                            ErrorText = "answer is not a signed PDF (HTTP 200, " + r.ContentType + ")";
                            return null;
                        }
                        // The effective level reported by the server must reach the minimum level
                        if (minLevel != "" && EffectiveLevel == "" && LevelRank(minLevel) > LevelRank("B-B"))
                        {
                            ErrorText = "service did not report the effective level (X-CSC-Effective-Level) - minimum " + minLevel + " cannot be verified";
                            return null;
                        }
                        // An unrecognized non-empty level ranks 0 and so falls below any minimum;
                        // the message shows it as sent, because NormLevel falls back to the raw
                        // text.
                        if (minLevel != "" && EffectiveLevel != "" && LevelRank(EffectiveLevel) < LevelRank(minLevel))
                        {
                            ErrorText = "service delivered " + NormLevel(EffectiveLevel, EffectiveLevel) + ", below the minimum " + minLevel
                                + (LevelNote == "" ? "" : " (" + LevelNote + ")");
                            return null;
                        }
                        return outp;
                    }
                }
            }
            catch (Exception x)
            {
                // Any other exception, such as a failed upload, ends with its message.
                ErrorText = x.Message;
                return null;
            }
        }
    }
}
