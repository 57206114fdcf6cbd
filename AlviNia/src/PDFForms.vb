' Wraps a JalroMexNewLib document so form fields and XMP metadata can be read and written, then
' saved or signed into a new file. Most entry points run the same license normalization and check
' before any output is written. PDFLoaded lazily opens the input path into `pdf` and caches the
' XMP text, its parsed XML and the ftx:ControlData node, and the other members share that state.
' XMP edits change only the cached `_XMP`, which Save and SignAndSave pass back to the library.
' Output is first written to a GUID-named file in the temp folder and then moved onto the target,
' and a target that already exists is only replaced when overwrite is requested.
Option Compare Binary
Option Explicit On
Option Infer Off

Imports EldeRia.EldeRia
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Xml

Namespace AlviNia
    ''' <summary>
    ''' Exposed to COM with fixed identifiers, and serializable through GetObjectData.
    ''' </summary>
    <Serializable()> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    <ComClass(PDFForms.ClassId, PDFForms.InterfaceId, PDFForms.EventsId)> _
    Public Class PDFForms
        Implements iPDFForms
        Implements System.Runtime.Serialization.ISerializable

        ''' <summary>
        ''' These three GUIDs are the COM class, interface and events identities, so they must stay
        ''' unchanged for registered COM clients to keep binding to this class.
        ''' </summary>
        Public Const ClassId As String = "7044ada6-6a06-40d7-b57b-a1691f4375a9"
        Public Const InterfaceId As String = "c8186d03-a333-41ae-a16a-d71494aaa82e"
        Public Const EventsId As String = "b3c1c495-17db-4227-97e0-2aca8743c3da"

        ''' <summary>
        ''' Certificate from the last successful signing, reused by later signing calls when no
        ''' serial is given or the given serial matches it, and ForceSettingsGUI is False.
        ''' </summary>
        Private _lastSignCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        ''' <summary>
        ''' Set to True by WriteData2XMPField once a ControlData value has been rewritten into
        ''' `_XMP`.
        ''' </summary>
        Private _XMPEdited As Boolean = False

        ''' <summary>
        ''' Cached form field names, filled by FormFieldNames and recomputed only while the array is
        ''' empty.
        ''' </summary>
        Private _FieldNames() As String = {}
        Private _XMP As String = ""
        ''' <summary>
        ''' The single ftx:ControlData element inside `_XMPXML`; being part of that document,
        ''' changes to its InnerXml show up when `_XMPXML` is serialized.
        ''' </summary>
        Private _ControlDataNode As XmlNode = Nothing ' as XmlNode
        ''' <summary>
        ''' All ftx:ControlData elements found in the XMP; `_ControlDataNode` is set only when there
        ''' is exactly one.
        ''' </summary>
        Private _ControlData As XmlNodeList = Nothing

        Private _XMPXML As XmlDocument = Nothing

        Private _LicenseKey As String = ""
        Private _Licensed As Boolean = False
        Private _InputPDF As String = ""
        Private _OutPutPDF As String = ""
        ''' <summary>
        ''' Starts as True, but both constructors overwrite it: the parameterless one leaves it
        ''' True, while the other takes it from the argument, which defaults to False.
        ''' </summary>
        Private _ForcePDFA As Boolean = True
        Private _UpdateAppearanceStreams As Boolean = False
        Private _Password As String = ""
        Private _LastErrorString As String = ""
        Private _CheckBoxAsBox As Boolean = False

        ''' <summary>
        ''' In-memory document; Nothing means "not loaded yet", and PDFLoaded creates it from
        ''' `_InputPDF` on demand.
        ''' </summary>
        Private pdf As JalroMexNewLib = Nothing
        ''' <summary>
        ''' Certificate reported by the last signing call, held late-bound as Object so COM callers
        ''' can read it.
        ''' </summary>
        Private uX509 As Object = Nothing
        Private _LastSignatureSerial As String = ""
        ''' <summary>
        ''' Serial number of the certificate used in the last signing, falling back to the serial of
        ''' `uX509` when no serial was cached.
        ''' </summary>
        Public ReadOnly Property LastSignatureSerial() As String
            Get
                On Error Resume Next
                If _LastSignatureSerial Is Nothing Then
                    _LastSignatureSerial = ""
                End If
                ' Errors are suppressed here, so if `uX509` has no SerialNumber member the cached
                ' value simply stays empty.
                If _LastSignatureSerial = "" Then
                    If Not uX509 Is Nothing Then
                        _LastSignatureSerial = uX509.SerialNumber
                    End If
                End If
                If _LastSignatureSerial Is Nothing Then
                    _LastSignatureSerial = ""
                End If

                Err.Clear()
                Return _LastSignatureSerial
            End Get
        End Property
        ''' <summary>
        ''' Returns the late-bound certificate recorded by the last signing call, or Nothing after a
        ''' failed one.
        ''' </summary>
        Public ReadOnly Property Used_X509Cert() As Object
            Get
                On Error Resume Next
                Return uX509
            End Get
        End Property


        ''' <summary>
        ''' Path of the PDF to open.
        ''' </summary>
        Public Property InputPDF() As String
            Get
                On Error Resume Next
                Return _InputPDF
            End Get
            Set(ByVal value As String)
                On Error Resume Next
                ' Dropping the loaded document forces the next PDFLoaded call to open the new path
                ' instead of reusing the old one.
                pdf = Nothing
                _InputPDF = value
                Err.Clear()
            End Set
        End Property

        Public Property OutputPDF() As String
            Get
                On Error Resume Next
                Return _OutPutPDF
            End Get
            Set(ByVal value As String)
                On Error Resume Next

                _OutPutPDF = value
                Err.Clear()
            End Set
        End Property

        ''' <summary>
        ''' Passed to every SetFormFieldValue call made by WriteData2FormField.
        ''' </summary>
        Public Property CheckBoxAsBox() As Boolean
            Get
                On Error Resume Next
                Return _CheckBoxAsBox
            End Get
            Set(ByVal value As Boolean)
                On Error Resume Next
                _CheckBoxAsBox = value
            End Set
        End Property

        ''' <summary>
        ''' Newline-separated status messages appended by LoadPDF2Mem and the field accessors;
        ''' LoadPDF2Mem and SealAndFlatten reset it at their start.
        ''' </summary>
        Public ReadOnly Property LastErrorString() As String
            Get
                On Error Resume Next
                Return _LastErrorString
            End Get
        End Property
        ''' <summary>
        ''' Always returns 1.
        ''' </summary>
        Public Function info() As Integer Implements iPDFForms.info
            On Error Resume Next

            info = 1
            Err.Clear()
        End Function

        ' This method is called when the object gets serialized.
        ' We set FullTypeName so we can use a custom name and namespace for our VB Wrapper.
        Public Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, _
                context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            On Error Resume Next
            With info
                ' No fields are stored, so only the type name travels with the serialized data.
                .FullTypeName = "AlviNia.PDFForms"
            End With

            Err.Clear()
        End Sub

        ''' <summary>
        ''' Loads the input if needed, flattens all form fields and saves to OutputPDF. It returns
        ''' whether OutputPDF exists afterwards, so an existing target that was left in place
        ''' because OverWriteTarget is False also yields True.
        ''' </summary>
        Public Function SealAndFlatten(OutputPDF As String, Optional OverWriteTarget As Boolean = False, Optional InputPDF As String = "", Optional LicenseKey As String = "") As Boolean Implements iPDFForms.SealAndFlatten
            On Error Resume Next

            Dim OK As Boolean = False
            _LastErrorString = ""

            If LicenseKey Is Nothing Then LicenseKey = ""
            ' A blank key falls back to the stored key; spaces, CR, LF and double quotes are then
            ' stripped, so a pasted key such as "AB CD" with a trailing newline becomes "ABCD"
            ' before it is checked and stored.
            If LicenseKey = "" Then LicenseKey = _LicenseKey
            If Not LicenseKey = "" Then
                LicenseKey = LicenseKey.Replace(" ", "")
                LicenseKey = LicenseKey.Replace(vbCr, "")
                LicenseKey = LicenseKey.Replace(vbLf, "")
                LicenseKey = LicenseKey.Replace("""", "")
                If Not LicenseKey = "" Then
                    Me._Licensed = Me.Licensed(LicenseKey)
                    Me._LicenseKey = LicenseKey
                    PlainHelper.DotNetLicenseKey = LicenseKey
                End If
            End If

            ' The target is deleted up front because the work below runs only when OutputPDF does
            ' not exist yet.
            If OverWriteTarget = True Then
                If System.IO.File.Exists(OutputPDF) = True Then
                    System.IO.File.Delete(OutputPDF)
                End If
            End If

            ' An empty argument falls back to the path set through the property or constructor.
            If InputPDF = "" Or InputPDF Is Nothing Then InputPDF = _InputPDF

            If System.IO.File.Exists(OutputPDF) = False Then

                ' Reloads from the path even if a document is already in memory, which discards
                ' unsaved edits made to `pdf`.
                If Not InputPDF = "" Then LoadPDF2Mem(InputPDF, LicenseKey)
                If PDFLoaded(InputPDF) = True Then
                    ' Flattening changes the in-memory document; Save then writes it with the
                    ' current `_XMP`.
                    Me.pdf.SealAndFlattenAllFormFields()

                    Me.Save(OutputPDF, OverWriteTarget, LicenseKey)
                End If

            End If

            ' Success is judged only by the file being present, not by the result of Save.
            OK = System.IO.File.Exists(OutputPDF)

            Err.Clear()

            Return OK
        End Function


        ''' <summary>
        ''' Registered for AppDomain unhandled exceptions by both constructors; it only clears Err.
        ''' </summary>
        Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)

            Err.Clear()

        End Sub

        ''' <summary>
        ''' Records the paths and the PDF/A flag without opening the file; the document is loaded
        ''' lazily on first use. A non-empty license key goes through the same stripping and licence
        ''' check as in SealAndFlatten.
        ''' </summary>
        Public Sub New(InputPDF As String, Optional OutputPDF As String = "", Optional ForcePDFA As Boolean = False, Optional LicenseKey As String = "")

            On Error Resume Next
            ' Each new instance adds one more handler to the process-wide AppDomain event.
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler

            _InputPDF = InputPDF
            _OutPutPDF = OutputPDF
            _ForcePDFA = ForcePDFA

            If LicenseKey Is Nothing Then LicenseKey = ""
            If LicenseKey = "" Then LicenseKey = _LicenseKey
            If Not LicenseKey = "" Then
                LicenseKey = LicenseKey.Replace(" ", "")
                LicenseKey = LicenseKey.Replace(vbCr, "")
                LicenseKey = LicenseKey.Replace(vbLf, "")
                LicenseKey = LicenseKey.Replace("""", "")
                If Not LicenseKey = "" Then
                    Me._Licensed = Me.Licensed(LicenseKey)
                    Me._LicenseKey = LicenseKey
                    PlainHelper.DotNetLicenseKey = LicenseKey
                End If
            End If

            Err.Clear()

        End Sub

        ''' <summary>
        ''' Resolves the licence state once and caches it in `_Licensed`, so after any check
        ''' succeeds later calls return True without checking again. The checks run in this order:
        ''' an existing True value, LicKey.IsAnythingLicensed, the calling executable name, the
        ''' key's product, and finally the PlainHelper time, count and simple-key checks.
        ''' </summary>
        Public ReadOnly Property Licensed(Optional LicenseKey As String = "") As Boolean
            Get
                On Error Resume Next

                ' Host executable name, lower-cased and trimmed, compared below against known
                ' names by substring.
                Dim CallingExe As String = LCase(Trim(LicKey.Calling_exe))

                ' A key given as argument is stored only when no key is stored yet; otherwise the
                ' stored key is used when the argument is empty.
                If Not LicenseKey = "" And _LicenseKey = "" Then _LicenseKey = LicenseKey
                If Not _LicenseKey = "" And LicenseKey = "" Then LicenseKey = _LicenseKey

                ' Short-circuit: the first source that reports a licence skips all the later
                ' checks.
                If _Licensed = False Then _Licensed = LicKey.IsAnythingLicensed
                If _Licensed = False Then
                    ' Substring match, so any executable whose name contains this text counts as
                    ' licensed.
                    If InStr(LCase(CallingExe), "convert2pdfa") > 0 Then _Licensed = True
                End If

                If _Licensed = False Then
                    Dim LicenseChecker As New LicKey("LICENSE_SEED_PLACEHOLDER")
                    Dim Product As LicKey.Products = LicKey.Products.unknown

                    If Trim(LicenseKey) = "" Then LicenseKey = _LicenseKey
                    ' Falls back to the process-wide key held by PlainHelper when neither the
                    ' argument nor the field has one.
                    If Trim(LicenseKey) = "" Then LicenseKey = PlainHelper.DotNetLicenseKey

                    ' With no key at all, a default key is used only when LicKey reports an
                    ' installed ZUGFeRD or ZUGFeRDsdk product.
                    If LicenseKey = "" Then
                        If LicenseChecker.LicenseProduct("", False) = LicKey.Products.ZUGFeRD Or LicenseChecker.LicenseProduct("", False) = LicKey.Products.ZUGFeRDsdk Then
                            LicenseKey = "DEFAULT_LICENSE_KEY_PLACEHOLDER"
                        End If
                    End If

                    ' The key is upper-cased and stripped of spaces before the product lookup, so
                    ' "ab cd" is checked as "ABCD".
                    If _Licensed = False And Not LicenseKey = "" Then
                        LicenseKey = Replace(LicenseKey.ToUpper, " ", "")
                        Product = LicenseChecker.LicenseProduct(LicenseKey, False)
                        ' Only these two products unlock the class, and on success the key is also
                        ' stored process-wide and in the licence cache.
                        If Product = LicKey.Products.ZUGFeRD Or Product = LicKey.Products.ZUGFeRDsdk Then
                            _LicenseKey = LicenseKey
                            _Licensed = True
                            PlainHelper.DotNetLicenseKey = LicenseKey
                            PlainHelper.SetLicenseCache("LICENSE_CACHE_PLACEHOLDER")
                        End If
                    End If

                    LicenseChecker = Nothing

                    ' The PlainHelper checks apply only when none of the key checks succeeded; a
                    ' time licence makes the count and simple-key checks unnecessary.
                    If _Licensed = False Then
                        If PlainHelper.TimeLicensed = True Then
                            _Licensed = True
                        Else
                            If PlainHelper.LicensedHighestCount > 0 Then _Licensed = True
                            If PlainHelper.SimpleLicenseValid(LicenseKey) = True Then _Licensed = True
                        End If
                    End If

                    ' Last fallback: hosts whose executable name contains one of these strings are
                    ' treated as licensed.
                    If _Licensed = False Then
                        If InStr(LCase(CallingExe), "convert2pdfa") > 0 Then _Licensed = True
                        If InStr(LCase(CallingExe), LCase("AlviNia_GUI")) > 0 Then _Licensed = True
                        If InStr(LCase(CallingExe), LCase("JalroMexViewer")) > 0 Then _Licensed = True
                        If InStr(LCase(CallingExe), LCase("JalroMexEditor")) > 0 Then _Licensed = True
                        If InStr(LCase(CallingExe), LCase("JalroMexEdit")) > 0 Then _Licensed = True
                        If InStr(LCase(CallingExe), LCase("PDFViewer")) > 0 Then _Licensed = True
                    End If
                End If

                Return _Licensed

                Err.Clear()
            End Get
        End Property

        ''' <summary>
        ''' Replaces any loaded document with a fresh load of InputPDFPath, or of `_InputPDF` when
        ''' the argument is empty. The outcome is reported only through LastErrorString.
        ''' </summary>
        Public Sub LoadPDF2Mem(Optional InputPDFPath As String = "", Optional LicenseKey As String = "") Implements iPDFForms.LoadPDF2Mem
            On Error Resume Next

            _LastErrorString = ""

            ' Both empty and Nothing fall back to the stored path and key.
            If InputPDFPath = "" Then InputPDFPath = _InputPDF
            If InputPDFPath Is Nothing Then InputPDFPath = _InputPDF
            If LicenseKey = "" Then LicenseKey = _LicenseKey
            If LicenseKey Is Nothing Then LicenseKey = _LicenseKey

            ' The given key is stored only after Licensed accepts it.
            If Not Trim(LicenseKey) = "" Then
                If Me.Licensed(LicenseKey) = True Then _LicenseKey = LicenseKey
            End If

            If Not InputPDFPath = "" Then
                If System.IO.File.Exists(InputPDFPath) = True Then
                    _InputPDF = InputPDFPath
                    ' Cleared so that PDFLoaded creates a new document from the path set on the
                    ' previous line instead of returning the old one.
                    pdf = Nothing
                    If PDFLoaded() = True Then
                        _LastErrorString &= "PDF Object Loaded" & vbCrLf
                    Else
                        _LastErrorString &= "Could not PDF" & vbCrLf
                    End If
                Else
                    _LastErrorString &= "Input PDF does not exist" & vbCrLf
                End If
            End If

            Err.Clear()
        End Sub

        ''' <summary>
        ''' Returns True at once if `pdf` exists; otherwise it opens the file and primes the
        ''' metadata caches. An existing InputPDF argument first replaces `_InputPDF`, while a
        ''' missing path is ignored and the stored path is used.
        ''' </summary>
        Private Function PDFLoaded(Optional InputPDF As String = "") As Boolean
            On Error Resume Next

            Dim Result As Boolean = False

            ' The argument is ignored while a document is loaded, so switching files needs `pdf`
            ' cleared first (InputPDF setter or LoadPDF2Mem).
            If Not pdf Is Nothing Then
                Result = True
            Else
                If Not InputPDF Is Nothing Then
                    If Not InputPDF = "" Then
                        If System.IO.File.Exists(InputPDF) = True Then _InputPDF = InputPDF
                    End If
                End If

                If Not _InputPDF Is Nothing Then
                    If Not _InputPDF = "" Then
                        If System.IO.File.Exists(_InputPDF) = True Then
                            ' Opened with the stored key, path, password and PDF/A flag.
                            If pdf Is Nothing Then pdf = New JalroMexNewLib(_LicenseKey, _InputPDF, _Password, _ForcePDFA, True)
                            If Not pdf Is Nothing Then
                                _XMP = pdf.MetaData
                                ' FormFieldNames calls back into PDFLoaded, which now returns True
                                ' at once because `pdf` is set, so the two calls do not loop.
                                _FieldNames = FormFieldNames
                                _XMPXML = Nothing
                                ' Metadata is parsed only if it looks like markup, meaning it
                                ' contains both "<" and ">".
                                If Not _XMP = "" Then
                                    If InStr(_XMP, "<") > 0 And InStr(_XMP, ">") > 0 Then
                                        _XMPXML = New XmlDocument
                                        _XMPXML.LoadXml(_XMP)
                                        Err.Clear()
                                        If Not _XMPXML Is Nothing Then
                                            If _XMPXML.HasChildNodes = True Then
                                                If _XMPXML.ChildNodes.Count > 0 Then
                                                    If Err.Number = 0 Then
                                                        ' GetElementsByTagName matches the qualified name,
                                                        ' so the element must carry exactly the "ftx"
                                                        ' prefix.
                                                        _ControlData = _XMPXML.GetElementsByTagName("ftx:ControlData")
                                                        If _ControlData.Count = 1 Then
                                                            _ControlDataNode = _ControlData(0)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' True once the document exists, whether or not XMP or ControlData
                                ' was found.
                                Result = True
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()

            Return Result
        End Function

        ''' <summary>
        ''' Used for COM creation; paths must then be set through the properties before use.
        ''' </summary>
        Public Sub New()
            On Error Resume Next
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler

            Err.Clear()
        End Sub

        ''' <summary>
        ''' Cached XMP text of the loaded document, or "" when nothing can be loaded.
        ''' </summary>
        Private ReadOnly Property XMP() As String
            Get
                If PDFLoaded() = True Then

                    Return _XMP

                Else

                    Return ""
                End If
            End Get
        End Property
        ''' <summary>
        ''' Parsed XMP of the loaded document; Nothing when no document loads or its metadata was
        ''' not markup.
        ''' </summary>
        Public ReadOnly Property XMPXML() As XmlDocument
            Get

                If PDFLoaded() = True Then

                    Return _XMPXML

                Else

                    Return Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' Number of form fields reported by the library, or 0 with a message appended when no
        ''' document loads.
        ''' </summary>
        Public ReadOnly Property FormFields() As Integer
            Get
                On Error Resume Next

                Dim i As Integer = 0
                If PDFLoaded() = True Then
                    i = Me.pdf.FormFields

                    Return i


                Else
                    _LastErrorString &= "PDF Object not loaded" & vbCrLf
                    Return 0
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns the cached names, or on an empty cache walks fields 1..FormFields and keeps each
        ''' one of type 1 to 5 with a non-blank name. The result is written back to `_FieldNames`,
        ''' so it is computed once per cache.
        ''' </summary>
        Public ReadOnly Property FormFieldNames() As String()
            Get
                On Error Resume Next

                ' Arrays are reference types, so Result is the cached array itself until
                ' Array.Resize gives it a new one.
                Dim Result() As String = _FieldNames
                If PDFLoaded() = False Then _LastErrorString &= "PDF Object not loaded" & vbCrLf
                ' An empty cache is rebuilt on every call when a document has no qualifying
                ' fields.
                If Result Is Nothing Or Result.Length < 1 Then
                    Dim iFields As Integer = FormFields
                    Array.Resize(Result, 0)
                    If Not iFields < 1 Then
                        Dim Type As Integer
                        Dim FieldName As String
                        ' Field indexes are 1-based, matching FormFieldType and FormFieldName.
                        For i As Integer = 1 To iFields
                            Type = pdf.FormFieldType(i)
                            ' Types 0 and 6 or above are skipped; for example, with 3 fields of
                            ' types 1, 6 and 2 and non-blank names, only the first and third are
                            ' kept.
                            If Type > 0 And Type < 6 Then
                                FieldName = pdf.FormFieldName(i)
                                If Not FieldName Is Nothing Then
                                    If Not FieldName.Trim = "" Then
                                        Array.Resize(Result, Result.Length + 1)
                                        Result(Result.Length - 1) = FieldName
                                    End If
                                End If

                            End If
                        Next

                    End If
                End If


                Err.Clear()
                _FieldNames = Result
                Return Result

            End Get
        End Property

        ''' <param name="XMLFieldName">XML-Formfield</param>
        ''' <param name="FormFieldData">content to write to formfield data into XMP</param>
        ''' <remarks>Headerdata must not be edited at this time</remarks>
        Public Function WriteData2XMPField(XMLFieldName As String, FormFieldData As String) As String Implements iPDFForms.WriteData2XMPField
            ' Sets the text of one element inside the ControlData block and re-serializes the
            ' whole XMP into `_XMP`. Nothing changes when the XMP, ControlData node, name or data
            ' is empty or missing, or when the element is not found exactly once. The return value
            ' is Nothing in every path.
            On Error Resume Next

            If Not _XMP Is Nothing And Not _ControlDataNode Is Nothing And Not XMLFieldName Is Nothing And Not FormFieldData Is Nothing Then
                If Not _XMP = "" And Not XMLFieldName = "" And Not FormFieldData = "" And PDFLoaded() = True Then

                    Dim OneXMLFieldsXML As New XmlDocument
                    Dim OneXMLFieldXMLNode As XmlNode = Nothing

                    Dim ReplaceXML As String = ""

                    ' Searches a standalone copy of the ControlData block; editing that copy does
                    ' not touch `_XMPXML`, so the change is carried back below by text
                    ' replacement.
                    OneXMLFieldsXML.LoadXml(_ControlDataNode.OuterXml)

                    ' Tries the bare name first and then the "control:" prefixed name; a name that
                    ' matches zero or several elements leaves the node Nothing.
                    Dim nl As XmlNodeList = OneXMLFieldsXML.GetElementsByTagName(XMLFieldName)
                    If nl.Count = 1 Then
                        OneXMLFieldXMLNode = nl(0)
                    Else
                        ' Example: "Total" first finds no element named exactly "Total", then
                        ' finds one "control:Total" element.
                        nl = OneXMLFieldsXML.GetElementsByTagName("control:" & XMLFieldName)
                        If nl.Count = 1 Then
                            OneXMLFieldXMLNode = nl(0)
                        End If
                    End If

                    If Not OneXMLFieldXMLNode Is Nothing Then
                        ' The element's markup before the edit is kept as the search text for the
                        ' replacement below.
                        ReplaceXML = OneXMLFieldXMLNode.OuterXml
                        OneXMLFieldXMLNode.InnerText = FormFieldData
                        ' Plain string replacement inside the real ControlData node: if
                        ' <control:Total>5</control:Total> becomes
                        ' <control:Total>7</control:Total>, every identical copy of the old markup
                        ' in the block is replaced.
                        _ControlDataNode.InnerXml = _ControlDataNode.InnerXml.Replace(ReplaceXML, OneXMLFieldXMLNode.OuterXml)

                        Dim UTF8Data() As Byte
                        Dim ms As New System.IO.MemoryStream
                        ' Serializes the whole XMP document, including the edited node, into
                        ' memory.
                        _XMPXML.Save(ms)
                        ms.Flush()
                        Dim len As Long = ms.Position
                        ms.Position = 0
                        UTF8Data = ms.GetBuffer

                        ' GetBuffer returns the stream's full internal buffer, which can be longer
                        ' than the data; trimming to the written length (for example 1000 bytes in
                        ' a 1024-byte buffer leaves indexes 0..999) keeps trailing zero bytes out
                        ' of the text.
                        ReDim Preserve UTF8Data(CInt(len - 1))

                        ' Only `_XMP` is updated; the file itself changes when Save or SignAndSave
                        ' passes `_XMP` to the library.
                        _XMP = System.Text.Encoding.UTF8.GetString(UTF8Data)
                        _XMPEdited = True

                    End If

                    Err.Clear()

                End If
            End If

            Err.Clear()

            Return Nothing
        End Function
        ''' <summary>
        ''' Reads the text of a ControlData element using the same lookup as WriteData2XMPField
        ''' (bare name, then "control:" prefix, each requiring exactly one match), and returns ""
        ''' otherwise.
        ''' </summary>
        Public ReadOnly Property DataFromXMPField(XMLFieldName As String) As String
            Get
                On Error Resume Next

                Dim Result As String = ""
                If Not _XMP Is Nothing And Not _ControlDataNode Is Nothing And Not XMLFieldName Is Nothing Then
                    If Not _XMP = "" And Not XMLFieldName = "" And PDFLoaded() = True Then

                        Dim OneXMLFieldsXML As New XmlDocument
                        Dim OneXMLFieldXMLNode As XmlNode

                        ' Works on a standalone copy, so reading never changes the cached XMP.
                        OneXMLFieldsXML.LoadXml(_ControlDataNode.OuterXml)

                        Dim nl As XmlNodeList = OneXMLFieldsXML.GetElementsByTagName(XMLFieldName)
                        If nl.Count = 1 Then
                            OneXMLFieldXMLNode = nl(0)
                            Result = OneXMLFieldXMLNode.InnerText
                        Else
                            nl = OneXMLFieldsXML.GetElementsByTagName("control:" & XMLFieldName)
                            If nl.Count = 1 Then
                                OneXMLFieldXMLNode = nl(0)
                                Result = OneXMLFieldXMLNode.InnerText
                            End If
                        End If

                        Err.Clear()

                    End If
                End If

                Err.Clear()

                Return Result

            End Get
        End Property

        ''' <param name="FormFieldName">Name of FormField</param>
        Public Function ReadDataFromFormField(FormFieldName As String, Optional ByRef FormFieldType As Integer = -1) As String Implements iPDFForms.ReadDataFromFormField
            ' Returns a field's value as text and passes its type back through FormFieldType, or
            ' returns "" and leaves the type untouched when no field matches. Names are matched
            ' exactly by the library first, then by the part after the first underscore.
            On Error Resume Next

            Dim Result As String = ""
            Dim iFields As Integer = FormFields
            Dim iFieldIs As Integer = 0

            If iFields > 0 And Not Trim(FormFieldName) = "" And PDFLoaded() = True Then


                ' The library lookup returns less than 1 when the exact name is unknown, which
                ' triggers the suffix search.
                iFieldIs = pdf.FormFieldID(FormFieldName)
                If iFieldIs < 1 Then
                    Dim ffNames() As String = FormFieldNames

                    Dim OneFormFieldName As String
                    Dim OneFormFieldNameBase As String
                    Dim OneFormFieldNamePostFix As String
                    Dim i2 As Integer
                    For Each OneFormFieldName In ffNames

                        ' Example: "Invoice_Total" has base "Invoice" and suffix "Total" (13 - 7 -
                        ' 1 = 5 characters), so "total" matches it case-insensitively; for "A_B_C"
                        ' the suffix is "B_C".
                        If InStr(OneFormFieldName, "_") > 0 Then
                            OneFormFieldNameBase = Split(OneFormFieldName, "_")(0)
                            ' The loop does not stop at the first hit, so when several names share
                            ' the suffix the last one in FormFieldNames wins.
                            OneFormFieldNamePostFix = Trim(Right(OneFormFieldName, Len(OneFormFieldName) - Len(OneFormFieldNameBase) - 1))
                            If Trim(LCase(OneFormFieldNamePostFix)) = Trim(LCase(FormFieldName)) Then
                                i2 = pdf.FormFieldID(OneFormFieldName)
                                If i2 > 0 Then
                                    iFieldIs = i2
                                    FormFieldName = OneFormFieldName
                                End If
                            End If
                        End If
                    Next

                End If
                ' The value comes from the library and is converted with CStr.
                If iFieldIs > 0 Then
                    FormFieldType = pdf.FormFieldType(iFieldIs)
                    Result = CStr(pdf.FormFieldValue(iFieldIs))
                End If
            End If

            Err.Clear()

            Return Result

        End Function
        ''' <param name="FontSize">If font size = -1 then minisize or autoadjust </param>
        Public Function WriteData2FormField(FormFieldName As String, FormFieldData As String, Optional SetFormFieldAsReadOnly As Boolean = False, Optional ByRef FontSize As Double = -1.0, Optional ByRef IncludeFonts As Boolean = True, Optional ReUseExistingFont As Boolean = False) As String Implements iPDFForms.WriteData2FormField
            ' Sets a field's value by exact name or underscore suffix, resolved as in
            ' ReadDataFromFormField, and returns the full field name that was written, or "" when
            ' nothing was written. FontSize above 0 is applied to the field first; -1 is passed on
            ' to the library unchanged.
            On Error Resume Next

            Dim Result As String = ""
            Dim iFields As Integer = FormFields
            Dim iFieldIs As Integer = 0

            If iFields > 0 And Not Trim(FormFieldName) = "" And PDFLoaded() = True Then


                ' Reloads FormFields and PDFLoaded first, so the call fails quietly with "" when
                ' no document can be loaded.
                iFieldIs = pdf.FormFieldID(FormFieldName)
                If iFieldIs < 1 Then
                    Dim ffNames() As String = FormFieldNames

                    Dim OneFormFieldName As String
                    Dim OneFormFieldNameBase As String
                    Dim OneFormFieldNamePostFix As String
                    Dim i2 As Integer
                    For Each OneFormFieldName In ffNames

                        If InStr(OneFormFieldName, "_") > 0 Then
                            OneFormFieldNameBase = Split(OneFormFieldName, "_")(0)
                            OneFormFieldNamePostFix = Trim(Right(OneFormFieldName, Len(OneFormFieldName) - Len(OneFormFieldNameBase) - 1))
                            If Trim(LCase(OneFormFieldNamePostFix)) = Trim(LCase(FormFieldName)) Then
                                i2 = pdf.FormFieldID(OneFormFieldName)
                                If i2 > 0 Then
                                    iFieldIs = i2
                                    FormFieldName = OneFormFieldName
                                End If
                            End If
                        End If
                    Next

                End If
                If iFieldIs > 0 Then
                    Dim Ty As Integer = pdf.FormFieldType(iFieldIs)
                    ' For radio fields the library reports the option names as a comma-separated
                    ' list, and the data is coerced onto it.
                    If Ty = FormFieldTypes.Radio Then
                        Dim sx As String = pdf.FormFieldSubNames(iFieldIs)
                        If Not sx = "" Then
                            ' Example with options "Yes,No": blank data becomes "Yes", data
                            ' "Maybe" (not found) becomes "No", and "Ye" is kept because InStr
                            ' finds it as a substring. Lists without a comma are left alone.
                            If InStr(sx, ",") > 0 Then
                                If Trim(FormFieldData) = "" Then
                                    FormFieldData = Split(sx, ",")(0)
                                ElseIf InStr(sx, FormFieldData) = 0 Then
                                    FormFieldData = Split(sx, ",")(1)
                                End If
                            End If
                        End If

                    End If

                    ' Setting the text size first lets the value's appearance use the new size.
                    If FontSize > 0.0 Then
                        pdf.SetFormFieldTextSize(iFieldIs, FontSize)
                    End If

                    ' Read-only, font embedding, appearance-stream, checkbox-style and font-reuse
                    ' settings are all handed to the library with the value.
                    pdf.SetFormFieldValue(iFieldIs, FormFieldData, SetFormFieldAsReadOnly, FontSize, IncludeFonts, _UpdateAppearanceStreams, _CheckBoxAsBox, ReUseExistingFont)

                    ' The resolved name can differ from the argument, for example "Invoice_Total"
                    ' when "Total" was asked for.
                    Result = FormFieldName

                End If
            End If

            Err.Clear()

            Return Result

        End Function

        ''' <summary>
        ''' Writes the in-memory document plus the cached `_XMP` to OutputPDF, or to the stored
        ''' output path when the argument is blank. It returns whether that file exists afterwards.
        ''' Nothing is written unless the licence check passes, and an existing target is kept
        ''' unless DoOverWrite is True.
        ''' </summary>
        Public Function Save(Optional OutputPDF As String = "", Optional DoOverWrite As Boolean = False, Optional LibraryLicense As String = "", Optional CheckFormFieldFonts As Boolean = False) As Boolean Implements iPDFForms.Save
            On Error Resume Next

            Dim LicenseKey As String = _LicenseKey
            Dim Result As Boolean = False

            ' A non-blank LibraryLicense replaces the stored key for this and later calls.
            If Not Trim(LibraryLicense) = "" Then
                LicenseKey = LibraryLicense
                _LicenseKey = LibraryLicense
            End If

            If LicenseKey Is Nothing Then LicenseKey = ""
            If _LicenseKey Is Nothing Then _LicenseKey = ""

            If Not Trim(LibraryLicense) = "" And LicenseKey = "" Then LicenseKey = LibraryLicense
            If Not Trim(LibraryLicense) = "" And _LicenseKey = "" Then _LicenseKey = LibraryLicense

            If LicenseKey = "" Then LicenseKey = _LicenseKey
            If Not LicenseKey = "" Then
                ' The key is stripped and checked only while unlicensed; once `_Licensed` is True,
                ' later keys are not re-validated.
                If _Licensed = False Then

                    LicenseKey = LicenseKey.Replace(" ", "")
                    LicenseKey = LicenseKey.Replace(vbCr, "")
                    LicenseKey = LicenseKey.Replace(vbLf, "")
                    LicenseKey = LicenseKey.Replace("""", "")
                    If Not LicenseKey = "" Then
                        Me._Licensed = Me.Licensed(LicenseKey)
                        Me._LicenseKey = LicenseKey
                        PlainHelper.DotNetLicenseKey = LicenseKey
                    End If
                End If
            End If

            ' Arguments and stored paths fill each other, so the first non-blank output path
            ' becomes the default for later calls.
            If Me._Licensed = True Then
                If Trim(OutputPDF) = "" Then OutputPDF = _OutPutPDF
                If Trim(_OutPutPDF) = "" Then _OutPutPDF = OutputPDF
                ' Deleting the target first is what allows a rewrite, because the save below runs
                ' only when the target is absent.
                If DoOverWrite = True Then
                    If Not Trim(OutputPDF) = "" Then
                        If System.IO.File.Exists(OutputPDF) = True Then
                            System.IO.File.Delete(OutputPDF)
                        End If
                    End If
                End If
                If Not Trim(OutputPDF) = "" Then

                    ' Temp name is the temp folder, a backslash if missing, the GUID string
                    ' without spaces and dashes, and ".pdf".
                    Dim tmpFileName As String = PlainHelper.TempFolder
                    If Not Right(tmpFileName, 1) = "\" Then tmpFileName &= "\"
                    tmpFileName &= Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "") & ".pdf"

                    ' An existing target when DoOverWrite is False means nothing is saved, yet
                    ' Result below still reports True.
                    If Not System.IO.File.Exists(OutputPDF) = True Then
                        If CheckFormFieldFonts = True Then pdf.CheckEmbeddedFormFieldFonts()
                        pdf.SavePDFToFile(tmpFileName, DoOverWrite, _XMP, False, _UpdateAppearanceStreams, "", "")
                        If System.IO.File.Exists(tmpFileName) = True Then
                            ' Move puts the file onto the target in one step; the temp copy
                            ' remains only if the move failed.
                            System.IO.File.Move(tmpFileName, OutputPDF)
                        End If
                        ' If the move did not happen, a copy is tried instead.
                        If System.IO.File.Exists(tmpFileName) = True Then System.IO.File.Copy(tmpFileName, OutputPDF)

                    End If
                    ' Removes whatever temp file remains on any path.
                    If System.IO.File.Exists(tmpFileName) = True Then System.IO.File.Delete(tmpFileName)

                    ' Success means the target file exists.
                    Result = System.IO.File.Exists(OutputPDF)
                End If
            End If


            Err.Clear()

            Return Result


        End Function

        ''' <summary>
        ''' COM-friendly front end to SignAndSave: it takes certificates as Object and the hash type
        ''' as an integer, reuses the remembered certificate, and records which certificate was
        ''' used. Success needs SignAndSave to succeed, a certificate to be reported back and the
        ''' OutputPDF argument's file to exist.
        ''' </summary>
        Public Function Sign_And_Save(Optional CertificateSerialNumber As String = "", Optional OutputPDF As String = "", Optional DoOverWrite As Boolean = False, Optional SignPage As Integer = 1, Optional SignReason As String = "", Optional SignContact As String = "", Optional SignLocation As String = "", Optional SignatureHashtype As Integer = 2, Optional SignatureImagePath As String = "", Optional SignatureLeft As Double = 0, Optional SignatureTop As Double = 0, Optional SignatureWidth As Double = 0, Optional SignatureHeight As Double = 0, Optional InputPDFPassword As String = "", Optional TSAURL As String = "", Optional signatureLength As Integer = 30000, Optional SizeIsPercent As Boolean = False, Optional ForceSettingsGUI As Boolean = False, Optional StopIfCertNotFound As Boolean = False, Optional ByRef Sign_x509 As Object = Nothing, Optional ByRef LastSignError As String = "", Optional DoCAdES As Boolean = False, Optional IncludeCRL As Boolean = False, Optional PIN As String = "", Optional ByRef CertficateEMailAddress As String = "", Optional RenderText As String = "", Optional RenderOnImage As Boolean = False, Optional StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As Object = Nothing, Optional LibraryLicense As String = "", Optional ByVal CheckFormFieldFonts As Boolean = False, Optional UseExistingSignatureField As String = "") As Boolean Implements iPDFForms.Sign_And_Save
            On Error Resume Next

            Dim Result As Boolean = False
            Dim ht As EldeRia.EldeRia.JalroMexNewLib.HashTypes = JalroMexNewLib.HashTypes.SHA256

            Dim tempx509 As X509Certificate2 = Nothing
            Dim y509 As X509Certificate2 = Nothing

            _LastSignatureSerial = ""

            ' Object arguments are cast to X509Certificate2; on a failed cast the error is
            ' suppressed and the local stays Nothing.
            If Not Usedx509 Is Nothing Then
                y509 = CType(Usedx509, System.Security.Cryptography.X509Certificates.X509Certificate2)
            End If
            If Not Sign_x509 Is Nothing Then tempx509 = CType(Sign_x509, System.Security.Cryptography.X509Certificates.X509Certificate2)


            ' Opens the stored input if no document is in memory yet.
            If pdf Is Nothing Then
                If Not _InputPDF = "" Then
                    If System.IO.File.Exists(_InputPDF) = True Then
                        PDFLoaded(_InputPDF)
                    End If
                End If
            End If

            ' A blank reason gets a default text.
            If SignReason = "" Or SignReason Is Nothing Then SignReason = "I have seen this document"
            If Not Trim(LibraryLicense) = "" Then
                PlainHelper.LicenseKey = LibraryLicense
                _LicenseKey = LibraryLicense
            End If
            If _LicenseKey Is Nothing Then _LicenseKey = ""

            If Not Trim(LibraryLicense) = "" And _LicenseKey = "" Then _LicenseKey = LibraryLicense
            If Trim(LibraryLicense) = "" And Not _LicenseKey = "" Then LibraryLicense = _LicenseKey


            ' Mapping: 1 gives SHA1, 2 gives SHA256, 3 gives SHA384, 5 gives SHA512; any other
            ' value, for example 4 or 0, falls back to SHA256.
            Select Case SignatureHashtype
                Case 1
                    ht = JalroMexNewLib.HashTypes.SHA1
                Case 2
                    ht = JalroMexNewLib.HashTypes.SHA256
                Case 3
                    ht = JalroMexNewLib.HashTypes.SHA384
                Case 5
                    ht = JalroMexNewLib.HashTypes.SHA512
                Case Else
                    ht = JalroMexNewLib.HashTypes.SHA256
            End Select
            Err.Clear()


            ' Without a serial or passed certificate, the last certificate is reused; a given
            ' serial that matches it, compared trimmed and case-insensitively, also selects it.
            ' ForceSettingsGUI skips both.
            If Not _lastSignCert Is Nothing Then
                If ForceSettingsGUI = False Then
                    If CertificateSerialNumber Is Nothing Or CertificateSerialNumber = "" Then
                        If tempx509 Is Nothing Then
                            tempx509 = _lastSignCert
                            Sign_x509 = _lastSignCert
                            CertificateSerialNumber = tempx509.SerialNumber
                        End If
                    End If
                    ' This second check also runs after the first branch has set the serial from
                    ' the remembered certificate.
                    If Not CertificateSerialNumber = "" Then
                        If LCase(Trim(CertificateSerialNumber)) = LCase(Trim(_lastSignCert.SerialNumber)) Then
                            tempx509 = _lastSignCert
                            Sign_x509 = _lastSignCert

                        End If
                    End If
                End If
            End If


            Err.Clear()

            ' y509 receives the certificate the signer reports as used, and tempx509 and
            ' LastSignError may be updated by reference.
            Result = SignAndSave(CertificateSerialNumber, OutputPDF, DoOverWrite, SignPage, SignReason, SignContact, SignLocation, ht, SignatureImagePath, SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, InputPDFPassword, TSAURL, signatureLength, SizeIsPercent, ForceSettingsGUI, StopIfCertNotFound, tempx509, LastSignError, DoCAdES, IncludeCRL, PIN, CertficateEMailAddress, RenderText, RenderOnImage, StichOnTopOfEachOther, y509, LibraryLicense, CheckFormFieldFonts, UseExistingSignatureField)

            ' The remembered, returned and late-bound certificates are all set from the
            ' certificate the signer reports, or cleared when it reports none.
            If Not y509 Is Nothing Then _lastSignCert = y509 Else _lastSignCert = Nothing
            If Not y509 Is Nothing Then Usedx509 = y509 Else Usedx509 = Nothing
            If Not y509 Is Nothing Then uX509 = y509 Else uX509 = Nothing


            ' A failed signing clears the remembered certificate so the next call does not reuse
            ' it.
            If Result = False Then _lastSignCert = Nothing
            If Result = False Then CertificateSerialNumber = ""

            ' A signing that reports success but no certificate is turned into a failure.
            If Result = True Then
                If y509 Is Nothing Then
                    Result = False
                    If Trim(LastSignError) = "" Then LastSignError = "Certout was empty"
                End If
            End If
            ' A missing target turns the call into a failure and clears every certificate record,
            ' including the last serial.
            If System.IO.File.Exists(OutputPDF) = False Then
                Result = False
                y509 = Nothing
                uX509 = Nothing
                Usedx509 = Nothing
                _lastSignCert = Nothing
                _LastSignatureSerial = ""
                If Trim(LastSignError) = "" Then LastSignError = "Targetfile not created"
            End If
            ' The last serial is taken from the used certificate only if nothing set it earlier.
            If Not y509 Is Nothing Then
                If _LastSignatureSerial = "" Then
                    If Not y509.SerialNumber = "" Then
                        _LastSignatureSerial = y509.SerialNumber
                    End If
                End If
            End If

            ' Late-bound access on the Object parameter; the serial is also passed back to the
            ' caller through the ByRef CertificateSerialNumber.
            If Not Usedx509 Is Nothing Then
                If Usedx509.SerialNumber <> "" And _LastSignatureSerial = "" Then
                    _LastSignatureSerial = Usedx509.SerialNumber
                    CertificateSerialNumber = Usedx509.SerialNumber
                End If
            End If


            Err.Clear()

            Return Result
        End Function
        ''' <summary>
        ''' Signs the loaded document into OutputPDF through two temp files. The document is made
        ''' read-only and saved with `_XMP` into the first file, the library signs that into the
        ''' second, and the second is moved onto the target. Returns True only when the library's
        ''' SignPDF reports success. Failures are described in LastSignError.
        ''' </summary>
        Public Function SignAndSave(Optional CertificateSerialNumber As String = "", Optional OutputPDF As String = "", Optional DoOverWrite As Boolean = False, Optional SignPage As Integer = 1, Optional SignReason As String = "I have seen this document", Optional SignContact As String = "", Optional SignLocation As String = "", Optional SignatureHashtype As JalroMexNewLib.HashTypes = JalroMexNewLib.HashTypes.SHA256, Optional SignatureImagePath As String = "", Optional SignatureLeft As Double = 0, Optional SignatureTop As Double = 0, Optional SignatureWidth As Double = 0, Optional SignatureHeight As Double = 0, Optional InputPDFPassword As String = "", Optional TSAURL As String = "", Optional signatureLength As Integer = 30000, Optional SizeIsPercent As Boolean = False, Optional ForceSettingsGUI As Boolean = False, Optional StopIfCertNotFound As Boolean = False, Optional ByRef Sign_x509 As X509Certificate2 = Nothing, Optional ByRef LastSignError As String = "", Optional DoCAdES As Boolean = False, Optional IncludeCRL As Boolean = False, Optional PIN As String = "", Optional ByRef CertficateEMailAddress As String = "", Optional RenderText As String = "", Optional RenderOnImage As Boolean = False, Optional StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As X509Certificate2 = Nothing, Optional LibraryLicense As String = "", Optional ByVal CheckFormFieldFonts As Boolean = False, Optional UseExistingSignatureField As String = "") As Boolean Implements iPDFForms.SignAndSave
            On Error Resume Next
            Dim Result As Boolean = False

            ' Same licence key resolution and one-time check as in Save.
            Dim LicenseKey As String = _LicenseKey
            If Not Trim(LibraryLicense) = "" Then
                LicenseKey = LibraryLicense
                _LicenseKey = LibraryLicense
            End If

            If LicenseKey Is Nothing Then LicenseKey = ""
            If _LicenseKey Is Nothing Then _LicenseKey = ""

            If Not Trim(LibraryLicense) = "" And LicenseKey = "" Then LicenseKey = LibraryLicense
            If Not Trim(LibraryLicense) = "" And _LicenseKey = "" Then _LicenseKey = LibraryLicense

            If Not LicenseKey = "" Then
                If _Licensed = False Then

                    LicenseKey = LicenseKey.Replace(" ", "")
                    LicenseKey = LicenseKey.Replace(vbCr, "")
                    LicenseKey = LicenseKey.Replace(vbLf, "")
                    LicenseKey = LicenseKey.Replace("""", "")
                    If Not LicenseKey = "" Then
                        Me._Licensed = Me.Licensed(LicenseKey)
                        Me._LicenseKey = LicenseKey
                        PlainHelper.DotNetLicenseKey = LicenseKey
                    End If
                End If
            End If

            ' Everything below requires a licence; otherwise only LastSignError is set.
            If Me._Licensed = True Then

                If pdf Is Nothing Then
                    If Not _InputPDF = "" Then
                        If System.IO.File.Exists(_InputPDF) = True Then
                            PDFLoaded(_InputPDF)
                        End If
                    End If
                End If
                ' Output path resolution works as in Save, and the first non-blank path becomes
                ' the stored default.
                If Trim(OutputPDF) = "" Then OutputPDF = _OutPutPDF
                If Trim(_OutPutPDF) = "" Then _OutPutPDF = OutputPDF

                If Trim(OutputPDF) = "" Then
                    Dim ext As String = Split(_InputPDF, ".")(UBound(Split(_InputPDF, ".")))
                    OutputPDF = Left(_InputPDF, Len(_InputPDF) - 1 - Len(ext)) & "_signed." & ext
                    OutputPDF = _OutPutPDF
                End If

                ' Removing an existing target up front lets the existence check below proceed to
                ' signing.
                If DoOverWrite = True Then
                    If Not Trim(OutputPDF) = "" Then
                        If System.IO.File.Exists(OutputPDF) = True Then
                            System.IO.File.Delete(OutputPDF)
                        End If
                    End If
                End If
                If Not Trim(OutputPDF) = "" Then

                    If Not System.IO.File.Exists(OutputPDF) = True Then

                        ' An image path is kept only if it contains a backslash and names an
                        ' existing file; anything else, such as a bare file name, becomes "",
                        ' meaning no image.
                        If SignatureImagePath Is Nothing Then SignatureImagePath = ""
                        If Not SignatureImagePath = "" Then
                            If InStr(SignatureImagePath, "\") > 0 Then
                                If Not System.IO.File.Exists(SignatureImagePath) Then SignatureImagePath = ""
                            Else
                                SignatureImagePath = ""
                            End If
                        End If

                        ' Signing is skipped without a message when the temp folder is empty.
                        Dim tmpFileName As String = PlainHelper.TempFolder
                        If Not tmpFileName = "" Then
                            If Not Right(tmpFileName, 1) = "\" Then tmpFileName &= "\"
                            Dim newPDFName As String = tmpFileName
                            tmpFileName &= Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "") & ".pdf"

                            ' The second name is the whole first temp name with another GUID and
                            ' ".pdf" appended; with folder "C:\T\" and GUID texts "a1" and "b2"
                            ' the files are "C:\T\a1.pdf" and "C:\T\a1.pdfb2.pdf".
                            newPDFName = tmpFileName & Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "") & ".pdf"

                            If CheckFormFieldFonts = True Then pdf.CheckEmbeddedFormFieldFonts()
                            ' All form fields are made read-only in memory before the unsigned
                            ' copy is written.
                            pdf.AllFormFieldsReadOnly()
                            pdf.SavePDFToFile(tmpFileName, True, _XMP, False, _UpdateAppearanceStreams, "", "")
                            If System.IO.File.Exists(tmpFileName) = True Then

                                ' Same certificate reuse rule as in Sign_And_Save, applied again
                                ' here for direct callers of this method.
                                If Not _lastSignCert Is Nothing Then
                                    If ForceSettingsGUI = False Then
                                        If CertificateSerialNumber Is Nothing Or CertificateSerialNumber = "" Then
                                            If Sign_x509 Is Nothing Then
                                                Sign_x509 = _lastSignCert
                                                CertificateSerialNumber = Sign_x509.SerialNumber
                                            End If
                                        End If
                                        If Not CertificateSerialNumber = "" Then
                                            If LCase(Trim(CertificateSerialNumber)) = LCase(Trim(_lastSignCert.SerialNumber)) Then
                                                Sign_x509 = _lastSignCert
                                            End If
                                        End If
                                    End If
                                End If

                                Err.Clear()
                                ' The library signs the first temp file into the second using the
                                ' key stored above, reports the certificate it actually used
                                ' through Usedx509, and fills LastSignError on failure.
                                If pdf.SignPDF(tmpFileName, _LicenseKey, CertificateSerialNumber, SignatureHashtype, SignReason, SignContact, SignLocation, newPDFName, SignatureImagePath, SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, SignPage, InputPDFPassword, DoOverWrite, TSAURL, signatureLength, SizeIsPercent, ForceSettingsGUI, StopIfCertNotFound, Sign_x509, LastSignError, DoCAdES, IncludeCRL, PIN, CertficateEMailAddress, RenderText, RenderOnImage, StichOnTopOfEachOther, Usedx509, _XMP, True, UseExistingSignatureField) = True Then
                                    ' Only a successful signing updates the remembered certificate
                                    ' used by later calls.
                                    If Not Usedx509 Is Nothing Then _lastSignCert = Usedx509
                                    If Not Usedx509 Is Nothing Then uX509 = Usedx509
                                    Result = True
                                    LastSignError = ""
                                Else
                                    ' On failure all certificate state is cleared and any partial
                                    ' signed file is removed, so the move below finds nothing.
                                    CertificateSerialNumber = ""
                                    _lastSignCert = Nothing
                                    Usedx509 = Nothing
                                    Sign_x509 = Nothing
                                    uX509 = Nothing
                                    If System.IO.File.Exists(newPDFName) = True Then System.IO.File.Delete(newPDFName)
                                    If LastSignError = "" Then LastSignError = "Signature failed"
                                    Result = False
                                End If
                                ' The signed temp file exists only when signing produced one.
                                If System.IO.File.Exists(newPDFName) = True Then
                                    If DoOverWrite = True Then

                                        If System.IO.File.Exists(OutputPDF) = True Then
                                            System.IO.File.Delete(OutputPDF)
                                        End If

                                    End If

                                    ' If the move fails, for example because the target appeared
                                    ' meanwhile, the temp file remains and the copy fallback below
                                    ' handles it.
                                    System.IO.File.Move(newPDFName, OutputPDF)
                                    If System.IO.File.Exists(newPDFName) Then
                                        'try copy later
                                        If Not System.IO.File.Exists(OutputPDF) = True Then
                                            System.IO.File.Copy(newPDFName, OutputPDF)
                                        ElseIf DoOverWrite = True Then
                                            'delete target
                                            System.IO.File.Delete(OutputPDF)
                                            System.IO.File.Copy(newPDFName, OutputPDF)
                                        End If

                                    End If

                                End If
                                ' Both temp files are removed whatever the outcome.
                                If System.IO.File.Exists(tmpFileName) = True Then System.IO.File.Delete(tmpFileName)
                                If System.IO.File.Exists(newPDFName) = True Then System.IO.File.Delete(newPDFName)

                            Else
                                LastSignError = "Temp file for signing does not exist: " & tmpFileName

                            End If
                        End If

                    End If
                End If
            Else
                ' The message depends on whether any key was supplied.
                If Trim(LicenseKey) = "" Then
                    LastSignError = "No license specified. Contact info@vendor.example"
                Else
                    LastSignError = "Not licensed. Contact info@vendor.example"
                End If
            End If

            ' Result stays False for every path that did not reach a successful SignPDF call.
            SignAndSave = Result

            Err.Clear()

        End Function

    End Class
End Namespace
