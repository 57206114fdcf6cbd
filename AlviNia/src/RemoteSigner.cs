/*
 * Exposes remote signing to COM clients as a stateful object. Properties hold connection settings
 * and signature options, SealBytes or SealFile signs through CscRemoteCore.Seal, and read-only
 * properties report the requested and effective level, the server's note and the last error.
 * LoadSettings can fill the settings from the machine-wide registry, whose stored password may be
 * DPAPI-encrypted by ProtectPassword on the same computer. Failures return null, false or "" and
 * put the reason in LastError, which SealBytes, SealFile and LoadSettings clear on entry. A
 * license check runs before each signature.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;

namespace AlviNia
{
    /// <summary>
    /// With ClassInterfaceType.None no class interface is generated, so COM clients reach the
    /// members only through IRemoteSigner; the Guid fixes the CLSID registered under the ProgId.
    /// </summary>
    [ComVisible(true)]
    [ProgId("AlviNia.RemoteSigner")]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("447c3b93-4523-4c75-ae76-e3808818d5c9")]
    public class RemoteSigner : IRemoteSigner
    {
        /// <summary>
        /// Subkey under HKLM that LoadSettings reads through the 32-bit registry view.
        /// </summary>
        private const string RegPath = @"Software\Selravio\ZUGFeRD\CSC";

        private string _ServerURL;
        private string _UserName;
        private string _Password;
        private string _Level;
        private string _MinLevel;
        private string _Reason;
        private string _Location;
        private string _ContactInfo;
        private int _TimeoutSeconds;
        private int _MaxRetries;
        private string _LicenseKey;
        /// <summary>
        /// These three and _LastError are outputs, reset and rewritten by each SealBytes call.
        /// </summary>
        private string _EffectiveLevel;
        private string _RequestedLevel;
        private string _LevelNote;
        private string _LastError;


        public string ServerURL
        {
            get { return _ServerURL; }
            // Setters turn null into "" and trim, so LoadSettings can test the required fields
            // against "".
            set { _ServerURL = (value ?? "").Trim(); }
        }
        public string UserName
        {
            get { return _UserName; }
            set { _UserName = (value ?? "").Trim(); }
        }

        // Write-only for scripting hosts - never returned as plaintext
        public string Password
        {
            // Only a mask comes back, "********" when set and "" when not; the stored value is not
            // trimmed.
            get { return (_Password ?? "") != "" ? "********" : ""; }
            set { _Password = value ?? ""; }
        }
        public string Level
        {
            get { return _Level; }
            // Unknown or empty input silently becomes B-LTA instead of failing, so Seal never gets
            // an invalid level from this class.
            set { _Level = CscRemoteCore.NormLevel(value, "B-LTA"); }
        }
        public string MinLevel
        {
            get { return _MinLevel; }
            // Unknown input becomes B-B, so the minimum reaching Seal is never empty; with B-B a
            // missing effective-level header is tolerated, but an unrecognized reported level is
            // rejected.
            set { _MinLevel = CscRemoteCore.NormLevel(value, "B-B"); }
        }
        public string Reason
        {
            get { return _Reason; }
            set { _Reason = value ?? ""; }
        }
        public string Location
        {
            get { return _Location; }
            set { _Location = value ?? ""; }
        }
        public string ContactInfo
        {
            get { return _ContactInfo; }
            set { _ContactInfo = value ?? ""; }
        }
        public int TimeoutSeconds
        {
            get { return _TimeoutSeconds; }
            set
            {
                // Clamped to 10..300 s, so Seal's own default for non-positive values never
                // applies here.
                if (value < 10) value = 10;
                if (value > 300) value = 300;
                _TimeoutSeconds = value;
            }
        }
        public int MaxRetries
        {
            get { return _MaxRetries; }
            set
            {
                // A value of 0 means a rate-limited request is not repeated.
                if (value < 0) value = 0;
                if (value > 5) value = 5;
                _MaxRetries = value;
            }
        }
        public string LicenseKey
        {
            // Masked like Password.
            get { return (_LicenseKey ?? "") != "" ? "********" : ""; }
            set { _LicenseKey = value ?? ""; }
        }
        public string EffectiveLevel
        {
            get { return _EffectiveLevel; }
        }
        public string RequestedLevel
        {
            get { return _RequestedLevel; }
        }
        public string LevelNote
        {
            get { return _LevelNote; }
        }
        public string LastError
        {
            get { return _LastError; }
        }

        /// <summary>
        /// Fields are set directly, bypassing the setters; the defaults are values the setters
        /// would also produce.
        /// </summary>
        public RemoteSigner()
        {
            _ServerURL = "";
            _UserName = "";
            _Password = "";
            _Level = "B-LTA";
            _MinLevel = "B-B";
            _Reason = "";
            _Location = "";
            _ContactInfo = "";
            _TimeoutSeconds = 60;
            _MaxRetries = 0;
            _LicenseKey = "";
            _EffectiveLevel = "";
            _RequestedLevel = "";
            _LevelNote = "";
            _LastError = "";
        }

        private bool IsLicensed()
        {
            try
            {
                // Spaces are removed and the key is upper-cased; an empty key falls back to
                // PlainHelper.DotNetLicenseKey. Any exception during the check counts as
                // unlicensed.
                string Key = Strings.Trim(Strings.Replace(_LicenseKey, " ", "", 1, -1, CompareMethod.Binary)).ToUpper();
                if (Key == "")
                    Key = PlainHelper.DotNetLicenseKey;
                iXML.ZUGFeRDVersion V = iXML.ZUGFeRDVersion.xInvoice;
                XML X = new XML(Key, ref V);
                return X.is_Licensed(Key);
            }
            catch (Exception)
            {
                return false;
            }
        }

        // Remote server signs (CSC v2)
        public byte[] SealBytes(byte[] PDFData)
        {
            // The outputs are reset even when the license check then fails.
            _EffectiveLevel = "";
            _RequestedLevel = "";
            _LevelNote = "";
            _LastError = "";
            if (!IsLicensed())
            {
                _LastError = "License Problem";
                return null;
            }

            string err = "";
            // The level fields are passed by ref, so Seal writes them directly, including headers
            // it read before a later failure.
            byte[] outp = CscRemoteCore.Seal(PDFData, _ServerURL, _UserName, _Password, _Level, _MinLevel, _Reason, _Location, _ContactInfo,
                _TimeoutSeconds, _MaxRetries, ref _RequestedLevel, ref _EffectiveLevel, ref _LevelNote, ref err);
            if (outp == null)
                _LastError = "RemoteSigner: " + err;
            return outp;
        }

        // PDF-path wrapper - OutputPDF may equal InputPDF
        public bool SealFile(string InputPDF, string OutputPDF)
        {
            _LastError = "";
            try
            {
                if (InputPDF == null || !File.Exists(InputPDF))
                {
                    _LastError = "RemoteSigner: input PDF not found: " + InputPDF;
                    return false;
                }
                if ((OutputPDF ?? "").Trim() == "")
                    OutputPDF = InputPDF;
                // The size is checked from the file length before loading, so an oversized file is
                // never read into memory; Seal checks the bytes again.
                if (new FileInfo(InputPDF).Length > CscRemoteCore.MaxPdfBytes)
                {
                    _LastError = "RemoteSigner: PDF larger than 10 MiB (limit of the signing service)";
                    return false;
                }
                byte[] PDFData = File.ReadAllBytes(InputPDF);

                byte[] Sealed = SealBytes(PDFData);
                if (Sealed == null)
                    return false;

                // The signed bytes go to a sibling temp file first, so a failed write leaves
                // OutputPDF as it was; an existing output, the input itself included, is
                // overwritten by copy, otherwise the temp file is renamed.
                string tmp = OutputPDF + ".signing.tmp";
                File.WriteAllBytes(tmp, Sealed);
                if (File.Exists(OutputPDF))
                {
                    File.Copy(tmp, OutputPDF, true);
                    File.Delete(tmp);
                }
                else
                    File.Move(tmp, OutputPDF);
                return true;
            }
            catch (Exception x)
            {
                _LastError = "RemoteSigner: " + x.Message;
                return false;
            }
        }

        /// <summary>
        /// Missing values and read errors give ""; non-string values such as DWORDs are converted
        /// to text, so numeric settings work stored either way.
        /// </summary>
        private static string RegValue(RegistryKey k, string Name)
        {
            try
            {
                object v = k.GetValue(Name);
                if (v == null)
                    return "";
                return Conversions.ToString(v).Trim();
            }
            catch (Exception)
            {
                return "";
            }
        }

        public bool LoadSettings()
        {
            _LastError = "";
            try
            {
                // Opens the key read-only in the 32-bit view whatever the process bitness.
                using (RegistryKey Root = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32))
                using (RegistryKey k = Root.OpenSubKey(RegPath, false))
                {
                    if (k == null)
                    {
                        _LastError = @"RemoteSigner: registry key HKLM\" + RegPath + " not found";
                        return false;
                    }
                    // Non-empty values go through the property setters, so trimming, level
                    // normalization and clamping apply; missing or empty values keep what the
                    // properties held before.
                    if (RegValue(k, "BaseURL") != "") ServerURL = RegValue(k, "BaseURL");
                    if (RegValue(k, "User") != "") UserName = RegValue(k, "User");
                    string pp = RegValue(k, "PasswordProtected");
                    // PasswordProtected takes precedence over the plain Password value; it must be
                    // the Base64 of a LocalMachine blob made on this computer, as ProtectPassword
                    // returns, or loading stops.
                    if (pp != "")
                    {
                        try
                        {
                            byte[] enc = Convert.FromBase64String(pp);
                            byte[] dec = ProtectedData.Unprotect(enc, null, DataProtectionScope.LocalMachine);
                            _Password = Encoding.UTF8.GetString(dec);
                        }
                        catch (Exception)
                        {
                            _LastError = "RemoteSigner: PasswordProtected could not be decrypted on this computer";
                            return false;
                        }
                    }
                    else if (RegValue(k, "Password") != "")
                        _Password = RegValue(k, "Password");
                    if (RegValue(k, "Level") != "") Level = RegValue(k, "Level");
                    if (RegValue(k, "MinLevel") != "") MinLevel = RegValue(k, "MinLevel");
                    if (RegValue(k, "Reason") != "") Reason = RegValue(k, "Reason");
                    if (RegValue(k, "Location") != "") Location = RegValue(k, "Location");
                    if (RegValue(k, "Contact") != "") ContactInfo = RegValue(k, "Contact");
                    int n;
                    // Non-numeric values are ignored; numeric ones are clamped by the setters.
                    if (int.TryParse(RegValue(k, "TimeoutSeconds"), out n)) TimeoutSeconds = n;
                    if (int.TryParse(RegValue(k, "MaxRetries"), out n)) MaxRetries = n;
                }
                // Checked on the combined result of earlier property values and the registry
                // values.
                if (_ServerURL == "" || _UserName == "" || _Password == "")
                {
                    _LastError = @"RemoteSigner: BaseURL, User and Password(Protected) are required in HKLM\" + RegPath;
                    return false;
                }
                return true;
            }
            catch (Exception x)
            {
                _LastError = "RemoteSigner: " + x.Message;
                return false;
            }
        }

        // Admin utility: encrypt the signing password for PasswordProtected (DPAPI LocalMachine)
        public string ProtectPassword(string PlainPassword)
        {
            try
            {
                // Null encrypts as an empty password; the Base64 result is the form LoadSettings
                // expects in PasswordProtected.
                return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(PlainPassword ?? ""), null, DataProtectionScope.LocalMachine));
            }
            catch (Exception x)
            {
                _LastError = "RemoteSigner: " + x.Message;
                return "";
            }
        }
    }
}
