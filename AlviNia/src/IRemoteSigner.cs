using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace AlviNia
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("ed4c9a0c-be03-4ebc-a6c8-e4ce9446a34f")]
    public interface IRemoteSigner
    {
        // Properties
        string ServerURL { get; set; }
        string UserName { get; set; }
        string Password { get; set; }
        string Level { get; set; }
        string MinLevel { get; set; }
        string Reason { get; set; }
        string Location { get; set; }
        string ContactInfo { get; set; }
        int TimeoutSeconds { get; set; }
        int MaxRetries { get; set; }
        string LicenseKey { get; set; }

        // Read-only state
        string EffectiveLevel { get; }
        string RequestedLevel { get; }
        string LevelNote { get; }
        string LastError { get; }

        // Methods
        bool SealFile(string InputPDF, string OutputPDF);
        byte[] SealBytes(byte[] PDFData);
        bool LoadSettings();
        string ProtectPassword(string PlainPassword);
    }
}
