Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace AlviNia
    ''' <summary>
    ''' Shared helpers of the library: process-wide licence cache, registry values, temp and
    ''' install paths, number and date text, MD5. A Module, so XML calls its members without
    ''' the PlainHelper prefix.
    ''' </summary>
    Public Module PlainHelper

#Region "Licence cache"
        ' The licence members only keep what the callers store. None of them grants a licence:
        ' that is decided by LicKey, which knows no key. None of them throws.
        Private _DotNetLicenseKey As String = ""
        Private _LicenseKey As String = ""
        Private _LicenseCache As String = ""
        Private _LicensedHighestCountCache As Integer = 0

        ''' <summary>Process-wide last key the callers took as good.</summary>
        Public Property DotNetLicenseKey() As String
            Get
                Return _DotNetLicenseKey
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                _DotNetLicenseKey = value
            End Set
        End Property

        ''' <summary>Key of the non-ZUGFeRD parts (PDFForms), kept apart from DotNetLicenseKey.</summary>
        Public Property LicenseKey() As String
            Get
                Return _LicenseKey
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                _LicenseKey = value
            End Set
        End Property

        ''' <summary>Keeps the cache mark the callers set after a good key. Nothing reads it as a licence.</summary>
        Public Sub SetLicenseCache(ByVal Value As String)
            If Value Is Nothing Then Value = ""
            _LicenseCache = Value
        End Sub

        ''' <summary>No time-limited licence exists in this build: always False.</summary>
        Public ReadOnly Property TimeLicensed() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Highest user count of a licence of this process: no key is known, so 0.</summary>
        Public ReadOnly Property LicensedHighestCount() As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>User count the callers cache after LicKey.Licensed_User reported one.</summary>
        Public Property LicensedHighestCountCache() As Integer
            Get
                Return _LicensedHighestCountCache
            End Get
            Set(ByVal value As Integer)
                _LicensedHighestCountCache = value
            End Set
        End Property

        ''' <summary>No key format is known to this build: every key is refused.</summary>
        Public Function SimpleLicenseValid(ByVal LicenseKey As String) As Boolean
            Return False
        End Function

        ''' <summary>Usage report of the licence checks. It reaches no network and does nothing.</summary>
        Public Sub SendPing(ByVal LicenseKey As String)
        End Sub
#End Region

#Region "Registry"
        ''' <summary>
        ''' A string value of the registry. Path is the hive (HKLM, HKCU, HKEY_LOCAL_MACHINE, ...),
        ''' the key and, as last part, the value name. Reading a missing value gives "", writing
        ''' creates the key. Failures (no right to write HKLM, say) are swallowed.
        ''' </summary>
        ''' <param name="Use64BitView">read and write the 64-bit view instead of the process' own.</param>
        ''' <param name="Reserved">passed as False by every caller; not used.</param>
        Public Property RegistryRW_STR(ByVal Path As String, Optional ByVal Use64BitView As Boolean = True, Optional ByVal Reserved As Boolean = False) As String
            Get
                Try
                    Dim KeyPath As String = "", ValueName As String = ""
                    Using Key As RegistryKey = OpenRegistryKey(Path, Use64BitView, False, KeyPath, ValueName)
                        If Key Is Nothing Then Return ""
                        Dim Value As Object = Key.GetValue(ValueName, "")
                        If Value Is Nothing Then Return ""
                        Return CStr(Value)
                    End Using
                Catch ex As Exception
                    Return ""
                End Try
            End Get
            Set(ByVal value As String)
                Try
                    If value Is Nothing Then value = ""
                    Dim KeyPath As String = "", ValueName As String = ""
                    Using Key As RegistryKey = OpenRegistryKey(Path, Use64BitView, True, KeyPath, ValueName)
                        If Key IsNot Nothing Then Key.SetValue(ValueName, value, RegistryValueKind.String)
                    End Using
                Catch ex As Exception
                End Try
            End Set
        End Property

        Private Function OpenRegistryKey(ByVal Path As String, ByVal Use64BitView As Boolean, ByVal Write As Boolean, ByRef KeyPath As String, ByRef ValueName As String) As RegistryKey
            Dim Parts As String() = Path.Replace("/", "\").Trim("\"c).Split("\"c)
            If Parts.Length < 2 Then Return Nothing
            Dim Hive As RegistryHive
            Select Case Parts(0).ToUpperInvariant()
                Case "HKLM", "HKEY_LOCAL_MACHINE" : Hive = RegistryHive.LocalMachine
                Case "HKCU", "HKEY_CURRENT_USER" : Hive = RegistryHive.CurrentUser
                Case "HKCR", "HKEY_CLASSES_ROOT" : Hive = RegistryHive.ClassesRoot
                Case "HKU", "HKEY_USERS" : Hive = RegistryHive.Users
                Case Else : Return Nothing
            End Select
            ValueName = Parts(Parts.Length - 1)
            KeyPath = String.Join("\", Parts, 1, Parts.Length - 2)
            Dim View As RegistryView = If(Use64BitView, RegistryView.Registry64, RegistryView.Default)
            Using Base As RegistryKey = RegistryKey.OpenBaseKey(Hive, View)
                If KeyPath = "" Then Return Base.OpenSubKey("", Write)
                If Write Then Return Base.CreateSubKey(KeyPath)
                Return Base.OpenSubKey(KeyPath, False)
            End Using
        End Function
#End Region

#Region "Files and paths"
        ''' <summary>Folder of the library's own assembly.</summary>
        Public Function GetInstallPath() As String
            Return IO.Path.GetDirectoryName(GetType(PlainHelper).Assembly.Location)
        End Function

        ''' <summary>Files of Folder (not its sub-folders) that fit Pattern, sorted by name.</summary>
        Public Function FileList(ByVal Folder As String, Optional ByVal Pattern As String = "*.*") As String()
            Dim Files As String() = Directory.GetFiles(Folder, Pattern, SearchOption.TopDirectoryOnly)
            ' A folder written with backslashes gets its files joined with one, as Windows does.
            If Folder.Contains("\") Then
                For i As Integer = 0 To Files.Length - 1
                    Files(i) = Folder.TrimEnd("\"c) & "\" & Path.GetFileName(Files(i))
                Next
            End If
            Array.Sort(Files, StringComparer.OrdinalIgnoreCase)
            Return Files
        End Function

        ''' <summary>The system's temp folder, ending in a separator.</summary>
        Public ReadOnly Property TempFolder() As String
            Get
                Return IO.Path.GetTempPath()
            End Get
        End Property

        ''' <summary>A new GUID as text ("xxxxxxxx-xxxx-...").</summary>
        Public ReadOnly Property GUIDstr() As String
            Get
                Return Guid.NewGuid().ToString()
            End Get
        End Property

        ''' <summary>All bytes of a stream, read from its start where it can seek.</summary>
        Public Function GetStreamAsByteArray(ByVal InputStream As Stream, Optional ByVal CloseStream As Boolean = False) As Byte()
            If InputStream.CanSeek Then InputStream.Position = 0
            Using Buffer As New MemoryStream()
                InputStream.CopyTo(Buffer)
                If CloseStream Then InputStream.Close()
                Return Buffer.ToArray()
            End Using
        End Function

        ''' <summary>A file's content as a MemoryStream positioned at its start.</summary>
        Public Function GetFileAsMemoryStream(ByVal FileName As String) As MemoryStream
            Return New MemoryStream(File.ReadAllBytes(FileName))
        End Function

        ''' <summary>Name of the library's log file, as set by XML.</summary>
        Public Property LogFileName() As String = ""
#End Region

#Region "Numbers, dates, hashes"
        ''' <summary>
        ''' A number written with a dot or a comma as decimal sign ("12.5", "12,5", "1.234,56",
        ''' "1,234.56"): where both signs appear the last one is the decimal sign. Blank text is 0;
        ''' other text that is no number raises FormatException.
        ''' </summary>
        ''' <param name="UseCurrentCulture">parse with the thread's culture instead.</param>
        Public Function Str2Double(ByVal Value As String, Optional ByVal UseCurrentCulture As Boolean = False) As Double
            If Value Is Nothing Then Return 0
            Value = Value.Replace(" ", "").Trim()
            If Value = "" Then Return 0
            If UseCurrentCulture Then Return Double.Parse(Value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture)
            Dim LastDot As Integer = Value.LastIndexOf("."c), LastComma As Integer = Value.LastIndexOf(","c)
            If LastComma > LastDot Then
                Value = Value.Replace(".", "").Replace(",", ".")
            ElseIf LastDot > LastComma AndAlso LastComma >= 0 Then
                Value = Value.Replace(",", "")
            End If
            Return Double.Parse(Value, NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A number with Digits decimals and a dot as decimal sign, whatever the culture.</summary>
        Public Function Double2Str(ByVal Value As Double, Optional ByVal Digits As Integer = 2) As String
            If Digits < 0 Then Digits = 0
            Return Value.ToString("F" & Digits.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The current UTC time as "yyyy-MM-ddTHH:mm:ssZ".</summary>
        Public ReadOnly Property Time_UTCFormat() As String
            Get
                Return Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>A date to the second as "yyyyMMddHHmmss" (used as a document number).</summary>
        Public Function Get_Date_SecondsSTR(ByVal Value As Date) As String
            Return Value.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>MD5 of the text's UTF-8 bytes as 32 lower-case hex digits.</summary>
        Public Function GenerateMD5_ASciiHEX(ByVal Value As String) As String
            If Value Is Nothing Then Value = ""
            Using Md5Hash As MD5 = MD5.Create()
                Dim Hash As Byte() = Md5Hash.ComputeHash(Encoding.UTF8.GetBytes(Value))
                Dim sb As New StringBuilder(32)
                For Each b As Byte In Hash
                    sb.Append(b.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return sb.ToString()
            End Using
        End Function
#End Region

    End Module
End Namespace
