' Wraps PDF work for .NET and COM callers behind iPDF: license resolution, reading attachments
' from a PDF, signing single files and whole folders, and converting Word, PDF and image files to
' PDF/A. Most license checks read keys stored per product through LicKey and PlainHelper, and
' cache a positive result in _Licensed or in the shared ZUGFeRDCache. Attachments are read in a
' fixed order: LoadPDF2Mem records the file, AttachmentCount fills FileAttachments, and
' AttachmentBytes, AttachmentName and SaveAttachment index into that array. Batch signing starts
' at StartSigning, which runs one worker PDF instance per folder on its own thread; each worker
' loops in LoopSignFolder, which calls Sign_PDF_in_Folder, which calls Sign_PDF, which in turn
' calls SignPDF, which hands the file to AlviNia.XML. Nearly every member runs under On Error
' Resume Next, so failures come back as False, empty values, _LastError or a ByRef LastErrorSTR,
' not as exceptions.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Runtime.Serialization

Namespace AlviNia
''' <summary>
''' The PDF Crypter class enables you to verify password protected PDF documents, without a reader installed.
''' This class is NOT working in Windows WebServices.
''' </summary>
''' <remarks>Requires JalroMex.PDF Cryptcore.dll</remarks>
<Serializable(), ComClass("0ecc45d8-92cc-4067-a86a-a7b586d13edf", "34662085-f178-4a0f-ab5c-a8efb104c336", "03C040BC-FE37-4fee-A950-B88B0F31D5BF")>
Public Class PDF
    Implements iPDF, ISerializable

#Region " COM GUIDs  "
    ''' <summary>
    ''' These three constants repeat the class, interface and events GUIDs given to the ComClass
    ''' attribute above; keep both places in step when changing either.
    ''' </summary>
    Public Const ClassId As String = "0ecc45d8-92cc-4067-a86a-a7b586d13edf"
    Public Const InterfaceId As String = "34662085-f178-4a0f-ab5c-a8efb104c336"
    Public Const EventsId As String = "03C040BC-FE37-4fee-A950-B88B0F31D5BF"
#End Region ' COM GUIDs 

    ''' <summary>
    ''' Owner password used when attachments are read. LoadPDF2Mem and AttachmentCount replace it
    ''' only with a non-empty value, and CloseAll does not clear it, so the last non-empty password
    ''' carries over to the next document.
    ''' </summary>
    Private _OwnerPass As String = ""
    ''' <summary>
    ''' Cleaned license key for this instance. It can be set by New, Licensed, the SignFolder
    ''' setter, LoadPDF2Mem and the signing methods, and StartSigning hands it to every worker it
    ''' creates.
    ''' </summary>
    Private _LicenseKey As String = ""
    ''' <summary>
    ''' Cached license flag. No member here sets it back to False, so once any check passes, later
    ''' checks in Licensed stop at the first test.
    ''' </summary>
    Private _Licensed As Boolean = False
    ''' <summary>
    ''' Message from the last failing LoadPDF2Mem, AttachmentCount or ConvertDOC2PDFA call. None of
    ''' these clears it first, so an older message stays until another one replaces it.
    ''' </summary>
    Private _LastError As String = ""

    ''' <summary>
    ''' Folder that a worker instance polls in LoopSignFolder; StartSigning sets it on each worker
    ''' before starting that worker's thread.
    ''' </summary>
    Public TempSignFolder As String = ""
    ''' <summary>
    ''' Greatest number of files signed in one Sign_PDF_in_Folder pass. No member here changes the
    ''' default of 10.
    ''' </summary>
    Private _MaxSignFiles As Integer = 10
    ''' <summary>
    ''' True while StartSigning's workers are meant to run. StartSigning does nothing while it is
    ''' True, and StopSigning acts only when it is True.
    ''' </summary>
    Private _CurrentlySigning As Boolean = False
    ''' <summary>
    ''' Ends the loop in LoopSignFolder. Each worker is its own instance with its own copy of this
    ''' flag, so StopSigning sets it on each entry of SignWorkers, not just on the calling instance.
    ''' </summary>
    Private StopLoops As Boolean = False
    ''' <summary>
    ''' Root folder for batch signing. The SignFolder getter resolves it and adds a trailing
    ''' backslash, and StartSigning starts its workers from it.
    ''' </summary>
    Public PDF_SignFolder As String = ""
    ''' <summary>
    ''' Start out empty. SignThreads and SignWorkers are parallel arrays: index x holds a thread and
    ''' the worker instance whose LoopSignFolder that thread runs.
    ''' </summary>
    Private SignThreads(-1) As Threading.Thread
    Private SignWorkers(-1) As PDF
    ''' <summary>
    ''' Path recorded by LoadPDF2Mem. AttachmentCount reads attachments only while it is non-empty,
    ''' and CloseAll resets it.
    ''' </summary>
    Private PDFFileName As String = ""
    ''' <summary>
    ''' Created anew by each successful LoadPDF2Mem and released by CloseAll.
    ''' </summary>
    Private pdfDocument As JalroMex.NET.PDF = Nothing
    ''' <summary>
    ''' Filled by AttachmentCount and read by the Attachment members and SaveAttachment. CloseAll
    ''' does not clear it, so attachments from the previous file stay readable until AttachmentCount
    ''' runs again.
    ''' </summary>
    Private FileAttachments() As JalroMex.NET.PDF.File_Attachment

    ''' <summary>
    ''' Caches the result of HighestUserCount for Highest_UserCount once it is positive.
    ''' </summary>
    Private KeyCountBackup As Integer = 0


    ''' <summary>
    ''' Writes only the full type name and no field values, so serialized data carries none of the
    ''' license, folder, password or attachment state.
    ''' </summary>
    Public Sub GetObjectData(ByVal Info As SerializationInfo, ByVal Context As StreamingContext) _
                                Implements ISerializable.GetObjectData
        On Error Resume Next

        With Info
            .FullTypeName = "AlviNia.pdf"
        End With

        Err.Clear()
    End Sub


    ''' <summary>
    ''' New registers this handler on the AppDomain's UnhandledException event. It only clears Err
    ''' and cannot keep the process from terminating. Each constructed instance, workers included,
    ''' adds its own registration, and the AppDomain event then keeps a reference to that instance.
    ''' </summary>
    Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Err.Clear()
    End Sub 'MyHandler


    ''' <remarks>Requires JalroMex.PDF Cryptcore.dll</remarks>
    Public Sub New(Optional LicenseKey As String = "")
        ' Normalizes the key, works out the license flag, and publishes the key in the shared
        ' PlainHelper.DotNetLicenseKey so that objects created later can find it. Example: " AB
        ' CD" followed by CR LF becomes "ABCD".
        On Error Resume Next

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler


        If LicenseKey Is Nothing Then LicenseKey = ""
        ' On a new instance _LicenseKey still holds its initial empty value, so an empty argument
        ' stays empty and the block below is skipped.
        If LicenseKey = "" Then LicenseKey = _LicenseKey

        If LicenseKey <> "" Then
            LicenseKey = Replace(LicenseKey, " ", "")
            LicenseKey = Replace(LicenseKey, vbCr, "")
            LicenseKey = Replace(LicenseKey, vbLf, "")
            LicenseKey = Replace(LicenseKey, """", "")

            If LicenseKey <> "" Then
                ' Licensed may store an upper-cased copy of the key in _LicenseKey; the next line
                ' then replaces it with the cleaned key in its original case.
                _Licensed = Licensed(LicenseKey)
                _LicenseKey = LicenseKey

                AlviNia.PlainHelper.DotNetLicenseKey = LicenseKey
            End If
        End If

        Err.Clear()
    End Sub 'New

    ''' <summary>
    ''' Defines, if the current License is allowed to execute this command. This function is set to True for SDK licenses
    ''' </summary>
    ''' <remarks>not COM and C++ compatible, but .Net and Java</remarks>
    Public ReadOnly Property Licensed(Optional LicenseKey As String = "") As Boolean _
                            Implements iPDF.Licensed

        Get
            ' Tries the sources in a fixed order and stops at the first that sets _Licensed: the
            ' cached flag, LicKey.IsAnythingLicensed, the calling executable's name, the product
            ' of a key, PlainHelper's time license, its highest count or simple key check, and
            ' finally more executable names. The LicenseKey argument is only looked at when every
            ' earlier check has failed.
            On Error Resume Next

            ' Lower-cased and trimmed once here, so the substring tests below match without regard
            ' to case.
            Dim CallingEXE As String = LCase(Trim(AlviNia.LicKey.Calling_exe))

            If Not _Licensed Then _Licensed = AlviNia.LicKey.IsAnythingLicensed

            If Not _Licensed Then
                If InStr(LCase(CallingEXE), "convert2pdfa") > 0 Then _Licensed = True
            End If

            If Not _Licensed Then
                ' x is used only for the LicenseProduct lookups below and is released after them.
                Dim x As New AlviNia.LicKey("PhiNieJoe")
                Dim myProduct As LicKey.Products = LicKey.Products.unknown

                ' Key fallback chain: the argument, then this instance's key, then the shared key
                ' that New published.
                If Trim(LicenseKey) = "" Then LicenseKey = _LicenseKey
                If Trim(LicenseKey) = "" Then LicenseKey = PlainHelper.DotNetLicenseKey
                ' If no source gave a key, the fixed string below is used only when LicenseProduct
                ' already reports one of the two ZUGFeRD products for an empty key.
                If LicenseKey = "" Then
                    If x.LicenseProduct("", False) = LicKey.Products.ZUGFeRD Or x.LicenseProduct("", False) = LicKey.Products.ZUGFeRDsdk Then
                        LicenseKey = "YOUR_LICENSE_KEY"
                    End If
                End If

                If Not _Licensed Then
                    ' The lookup uses the upper-cased key with its spaces removed, so "ab cd" is
                    ' checked as "ABCD".
                    LicenseKey = Replace(LicenseKey.ToUpper, " ", "")

                    myProduct = x.LicenseProduct(LicenseKey, False)

                    ' Only the two ZUGFeRD products are accepted here. On success the upper-cased
                    ' key is stored both in this instance and in the shared key, and the license
                    ' cache is set.
                    If myProduct = AlviNia.LicKey.Products.ZUGFeRD Or myProduct = AlviNia.LicKey.Products.ZUGFeRDsdk Then

                        _LicenseKey = LicenseKey
                        _Licensed = True
                        AlviNia.PlainHelper.DotNetLicenseKey = LicenseKey
                        AlviNia.PlainHelper.SetLicenseCache("47110815")

                    End If
                End If

                x = Nothing

                ' A time license wins outright; without one, a positive highest count or a passing
                ' simple key check is enough.
                If Not _Licensed Then
                    If PlainHelper.TimeLicensed = True Then
                        _Licensed = True
                    Else
                        If PlainHelper.LicensedHighestCount > 0 Then _Licensed = True
                        If PlainHelper.SimpleLicenseValid(LicenseKey) Then _Licensed = True
                    End If
                End If

                ' Last fallback: the result is licensed when the calling executable's name
                ' contains one of the listed substrings, compared in lower case.
                If Not _Licensed Then
                    If InStr(LCase(CallingEXE), "convert2pdfa") > 0 Then _Licensed = True
                    If InStr(LCase(CallingEXE), LCase("AlviNia_GUI")) > 0 Then _Licensed = True
                    If InStr(LCase(CallingEXE), LCase("JalroMexViewer")) > 0 Then _Licensed = True
                    If InStr(LCase(CallingEXE), LCase("JalroMexEditor")) > 0 Then _Licensed = True
                    If InStr(LCase(CallingEXE), LCase("JalroMexEdit")) > 0 Then _Licensed = True
                    If InStr(LCase(CallingEXE), LCase("PDFViewer")) > 0 Then _Licensed = True
                End If
            End If

            Return _Licensed

        Exit Property
ErrorHandler:
            Err.Clear()
        End Get

    End Property

    Public Event SignFolderEvent(ByRef PDFSignFolder As String) Implements iPDF.SignFolderEvent
    Public Event SigningStopped() Implements iPDF.SigningStopped
    Public Event LicenseProblem()

    Private LockSignFolderGet As Boolean = False
    Private LockSignFolderSet As Boolean = False
    Public Property SignFolder() As String
        Get

            ' Resolves the folder in order: the current PDF_SignFolder if its directory still
            ' exists, then the BatchSignFolder registry value, then "BatchSignFolder\" under the
            ' install path. After that it raises SignFolderEvent so a handler can replace the path
            ' through ByRef.
            On Error Resume Next

            If LockSignFolderGet Then Return PDF_SignFolder
            LockSignFolderGet = True

            Dim X As String = ""

            If PDF_SignFolder Is Nothing Then PDF_SignFolder = ""
            If Not PDF_SignFolder = "" Then
                ' A remembered folder that no longer exists is dropped so that the fallbacks run;
                ' the getter does not recreate it.
                If Not IO.Directory.Exists(PDF_SignFolder) Then
                    PDF_SignFolder = ""
                End If
            End If
            If PDF_SignFolder = "" Then
                ' The registry path is created if it is missing and is discarded if it still does
                ' not exist afterwards, for example when creation failed.
                X = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\BatchSignFolder", True, False))

                If X Is Nothing Then X = ""
                If Not X = "" Then
                    If Not IO.Directory.Exists(X) Then
                        IO.Directory.CreateDirectory(X)
                    End If
                    If Not IO.Directory.Exists(X) Then
                        X = ""
                    End If
                End If

                If Not X = "" Then
                    PDF_SignFolder = X
                End If
            End If

            If PDF_SignFolder = "" Then

                X = PlainHelper.GetInstallPath()
                If X Is Nothing Then X = ""
                If Not X = "" Then
                    If Not IO.Directory.Exists(X) Then
                        X = ""
                    End If
                End If

                If Not X = "" Then
                    ' Example: an install path of "C:\Prog" gives "C:\Prog\BatchSignFolder\".
                    If Not Right(X, 1) = "\" Then X = X & "\"
                    X = X & "BatchSignFolder\"
                    If Not IO.Directory.Exists(X) Then
                        IO.Directory.CreateDirectory(X)
                    End If
                    ' Writes the folder back so that the next resolution finds it in the registry
                    ' step. Writing under HKLM can fail without administrator rights, and that
                    ' failure is ignored here.
                    PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\BatchSignFolder", True, False) = X
                    PDF_SignFolder = X
                End If
            End If

            Err.Clear()

            If PDF_SignFolder Is Nothing Then PDF_SignFolder = ""
            If Not PDF_SignFolder = "" Then
                ' The backslash is added both before and after the event, because a handler may
                ' return a path without one, such as "D:\Sign", which becomes "D:\Sign\". The
                ' handler's path is not checked for existence.
                If Not Right(PDF_SignFolder, 1) = "\" Then PDF_SignFolder = PDF_SignFolder & "\"
            End If

            RaiseEvent SignFolderEvent(PDF_SignFolder)

            If Not PDF_SignFolder = "" Then
                If Not Right(PDF_SignFolder, 1) = "\" Then PDF_SignFolder = PDF_SignFolder & "\"
            End If


            Err.Clear()

            LockSignFolderGet = False

            Return PDF_SignFolder
        End Get
        Set(ByVal value As String)

            ' The value is read in one of two ways. With neither "\" nor ":" it is taken as a
            ' license key, such as "ABCD-1234". With both characters it is taken as a folder, such
            ' as "D:\Sign". A value with only one of the two, like "sub\dir" or "C:", changes
            ' nothing.
            On Error Resume Next
            ' Guard against re-entry, for example when a SignFolderEvent handler assigns
            ' SignFolder during this setter.
            If Not LockSignFolderSet Then
                LockSignFolderSet = True

                If Not value Is Nothing Then
                    If Not value = "" Then

                        value = Trim(value)

                        If InStr(value, "\") < 1 And InStr(value, ":") < 1 Then
                            value = Replace(value, " ", "")
                            value = Replace(value, vbLf, "")
                            value = Replace(value, vbCr, "")

                            Dim myProduct As LicKey.Products = LicKey.Products.unknown
                            Dim myUser As Integer = LicKey.Licensed_User(value, LicKey.Products.unknown)
                            ' Only a positive user count is accepted. The key is then stored on
                            ' this instance even when its product is unknown, but it is saved in
                            ' the registry only when a product is found.
                            If myUser > 0 Then
                                myProduct = LicKey.Licensed_Product(value, False)

                                _LicenseKey = value
                                _Licensed = True

                                If myProduct <> LicKey.Products.unknown Then
                                    LicKey.Registry_LicenseCSV(myProduct, "", False) = value
                                End If
                            End If

                            ' After a key is accepted the event is raised with the current folder,
                            ' so listeners are still told about it.
                            If Not PDF_SignFolder = "" Then RaiseEvent SignFolderEvent(PDF_SignFolder)
                        End If

                        If InStr(value, "\") > 0 And InStr(value, ":") > 0 Then
                            If Not IO.Directory.Exists(value) Then
                                IO.Directory.CreateDirectory(value)
                            End If
                            If IO.Directory.Exists(value) Then
                                ' Stops running workers before the folder changes; this has an
                                ' effect only while signing is active, and signing is not
                                ' restarted here.
                                StopSigning()
                                If Not Right(value, 1) = "\" Then
                                    value = value & "\"
                                End If

                                ' Saved to HKLM so that later getter calls and other instances
                                ' pick up the new folder.
                                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\BatchSignFolder", True, False) = value
                                PDF_SignFolder = value

                                RaiseEvent SignFolderEvent(PDF_SignFolder)
                            End If

                        End If
                    End If
                End If

                LockSignFolderSet = False
            End If

            Err.Clear()
        End Set
    End Property

    ''' <remarks>not COM and C++ compatible, but .Net and Java</remarks>
    ReadOnly Property LastError() As String
        Get
            On Error Resume Next

            Return _LastError

        End Get
    End Property

    ''' <summary>
    ''' Checks the shared IsAnyThingLicensed first with an empty key, so the caller's key is only
    ''' examined when that fails. The caller's variable comes back cleaned, or filled from the
    ''' stored ZUGFeRDsdk, ZUGFeRD or PDFViewer keys, in that order. The result does not update
    ''' _Licensed.
    ''' </summary>
    Public Function IsAnyThing_Licensed(Optional ByRef Licensekey As String = "") As Boolean Implements iPDF.IsAnyThing_Licensed
        On Error Resume Next
        Dim SomethingLicensed As Boolean = IsAnyThingLicensed("")
        If Licensekey Is Nothing Then Licensekey = ""
        If SomethingLicensed = False Then

            ' Removes spaces, so " AB CD " becomes "ABCD".
            Licensekey = Trim(Replace(Licensekey, " ", ""))
            Dim myProduct As LicKey.Products = LicKey.Products.unknown


            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)

            If Not Licensekey = "" Then
                Dim myUser As Integer = LicKey.Licensed_User(Licensekey, myProduct)

                ' Here any nonzero count makes the result True, but only a positive count saves
                ' the key under its product.
                SomethingLicensed = (LicKey.Licensed_User(Licensekey, myProduct) <> 0)
                If myUser > 0 Then
                    SomethingLicensed = True
                    If myProduct = LicKey.Products.unknown Then
                        myProduct = LicKey.Licensed_Product(Licensekey, False)
                    End If

                    If myProduct <> LicKey.Products.unknown Then
                        LicKey.Registry_LicenseCSV(myProduct, "", False) = Licensekey
                    End If
                End If

            End If
        End If
        Return SomethingLicensed
        Exit Function
ErrorHandler:
        Err.Clear()
    End Function

    Public Shared Function IsAnyThingLicensed(Optional ByRef Licensekey As String = "") As Boolean
        ' Same checks as IsAnyThing_Licensed, plus a positive highest user count over all stored
        ' keys as an early success. A positive result that Sign_PDF cached in ZUGFeRDCache counts.
        On Error Resume Next
        ' Can pass without any key check when the shared cache or LicKey already reports a
        ' license; in that case the ByRef key is left as it came in.
        Dim SomethingLicensed As Boolean = ZUGFeRDCache.SomethingIsLicensed OrElse LicKey.IsAnythingLicensed
        If Licensekey Is Nothing Then Licensekey = ""

        If Not SomethingLicensed Then
            If HighestUserCount() > 0 Then SomethingLicensed = True
        End If

        If Not SomethingLicensed Then
            Licensekey = Trim(Replace(Licensekey, " ", ""))
            Dim myProduct As LicKey.Products = LicKey.Products.unknown

            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)

            If Not Licensekey = "" Then
                Dim myUser As Integer = LicKey.Licensed_User(Licensekey, myProduct)

                ' Unlike the instance method, a zero or negative count leaves the result False.
                If myUser > 0 Then
                    SomethingLicensed = True
                    If myProduct = LicKey.Products.unknown Then
                        myProduct = LicKey.Licensed_Product(Licensekey, False)
                    End If

                    If myProduct <> LicKey.Products.unknown Then
                        LicKey.Registry_LicenseCSV(myProduct, "", False) = Licensekey
                    End If
                End If
            End If
        End If
        Return SomethingLicensed
        Exit Function
ErrorHandler:
        Err.Clear()
    End Function

    Public Function Highest_UserCount() As Integer Implements iPDF.Highest_UserCount
        On Error Resume Next

        ' The first positive result is kept for the life of the instance, so keys stored later do
        ' not change it. Zero or negative results are fetched again on every call.
        If KeyCountBackup < 1 Then KeyCountBackup = PDF.HighestUserCount

        Return KeyCountBackup

        Exit Function
ErrorHandler:
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns the stored key with the highest effective user count, checking PDFCrypter,
    ''' PDFViewer, Timestamper, ZUGFeRD and ZUGFeRDsdk in that order, or an empty string when none
    ''' scores above 0. Example: a PDFCrypter key with 5 users and a ZUGFeRDsdk key with 3 users;
    ''' the second is raised to 25 and returned.
    ''' </summary>
    Public Shared Function GetLicenseKey() As String
        On Error Resume Next

        Dim Licensekey As String = ""
        Dim mySwitch As Integer = 0
        Dim TestProduct As AlviNia.LicKey.Products
        Dim temp As Long = 0
        Dim myCount As Integer = 0
        Dim RetVal As String = ""

        For myCount = 1 To 5
            Select Case myCount
                Case 1 : TestProduct = AlviNia.LicKey.Products.PDFCrypter
                Case 2 : TestProduct = AlviNia.LicKey.Products.PDFViewer
                Case 3 : TestProduct = AlviNia.LicKey.Products.Timestamper
                Case 4 : TestProduct = AlviNia.LicKey.Products.ZUGFeRD
                Case 5 : TestProduct = AlviNia.LicKey.Products.ZUGFeRDsdk
            End Select

            Licensekey = AlviNia.LicKey.Registry_LicenseCSV(TestProduct, "", False)

            mySwitch = 0

            If Not Licensekey Is Nothing Then
                If Not Licensekey = "" Then
                    mySwitch = AlviNia.LicKey.Licensed_User(Licensekey, AlviNia.LicKey.Products.unknown)

                    ' An sdk-type key is counted as at least 25, even when its user count is 0 or
                    ' less.
                    If mySwitch < 25 Then
                        If AlviNia.LicKey.License_Type(Licensekey) = AlviNia.LicKey.LicenseType.sdk Then
                            mySwitch = 25
                        End If
                    End If
                    ' Unlimited keys count as 999 and so beat any finite count.
                    If AlviNia.LicKey.License_Type(Licensekey) = AlviNia.LicKey.LicenseType.unlimited Then
                        mySwitch = 999
                    End If
                    ' In the ZUGFeRDsdk slot, a positive count below 25 is raised to 25.
                    If myCount = 5 And mySwitch > 0 And mySwitch < 25 Then mySwitch = 25

                    ' The comparison is strict, so on a tie the key from the earlier product in
                    ' the order is kept.
                    If mySwitch > 0 And mySwitch > temp Then
                        temp = mySwitch
                        RetVal = Licensekey
                    End If
                End If
            End If

        Next

        Return RetVal

        Exit Function
ErrorHandler:
        Err.Clear()
    End Function

    ''' <summary>
    ''' Scores keys the same way as GetLicenseKey but returns the count, and it also counts an
    ''' eval-type key with no users as 25. Example: only an eval key with 0 users gives 25.
    ''' </summary>
    Public Shared Function HighestUserCount() As Integer
        On Error Resume Next

        Dim Licensekey As String = ""
        Dim mySwitch As Integer = 0
        Dim TestProduct As AlviNia.LicKey.Products
        Dim temp As Long = 0
        Dim myCount As Integer = 0


        For myCount = 1 To 5
            Select Case myCount
                Case 1 : TestProduct = AlviNia.LicKey.Products.PDFCrypter
                Case 2 : TestProduct = AlviNia.LicKey.Products.PDFViewer
                Case 3 : TestProduct = AlviNia.LicKey.Products.Timestamper
                Case 4 : TestProduct = AlviNia.LicKey.Products.ZUGFeRD
                Case 5 : TestProduct = AlviNia.LicKey.Products.ZUGFeRDsdk
            End Select

            Licensekey = AlviNia.LicKey.Registry_LicenseCSV(TestProduct, "", False)

            mySwitch = 0

            If Not Licensekey Is Nothing Then
                If Not Licensekey = "" Then
                    mySwitch = AlviNia.LicKey.Licensed_User(Licensekey, AlviNia.LicKey.Products.unknown)
                    If mySwitch < 1 Then
                        If AlviNia.LicKey.License_Type(Licensekey) = AlviNia.LicKey.LicenseType.eval Then
                            mySwitch = 25
                        End If

                    End If
                    If mySwitch < 25 Then
                        If AlviNia.LicKey.License_Type(Licensekey) = AlviNia.LicKey.LicenseType.sdk Then
                            mySwitch = 25
                        End If

                    End If
                    If AlviNia.LicKey.License_Type(Licensekey) = AlviNia.LicKey.LicenseType.unlimited Then
                        mySwitch = 999
                    End If
                    If myCount = 5 And mySwitch > 0 And mySwitch < 25 Then mySwitch = 25

                    If mySwitch > 0 And mySwitch > temp Then temp = mySwitch
                End If
            End If

        Next

        ' Falls back to PlainHelper's count only when no stored key scored above 0; the Long total
        ' is returned as an Integer.
        If temp < 1 Then
            temp = AlviNia.PlainHelper.LicensedHighestCount

        End If

        Return temp

        Exit Function
ErrorHandler:
        Err.Clear()
    End Function
    ''' <summary>
    ''' Loads a Password protected PDF into the Mem for further processing
    ''' </summary>
    ''' <param name="PDFFilePath">must be a password protected PDF File</param>
    ''' <param name="OwnwerPass">Opwner Pass for the Password protected PDF File</param>
    ''' <param name="LicenseKey">Enter your licensekey</param>
    ''' <returns>True if successfully loaded</returns>
    Public Function LoadPDF2Mem(PDFFilePath As String, Optional OwnwerPass As String = "", Optional LicenseKey As String = "") _
     As Boolean Implements iPDF.LoadPDF2Mem
        ' Does not parse the file. It checks the license and that the file exists, records the
        ' path and any password, and creates a new pdfDocument; attachments are read later by
        ' AttachmentCount.
        On Error Resume Next


        Dim RetVal As Boolean = False

        LicenseKey = Trim(LicenseKey)
        If Not LicenseKey = "" Then _LicenseKey = LicenseKey

        If Not _Licensed Then
            ' _LicenseKey is passed ByRef, so an empty field can be filled from a key found in the
            ' registry.
            If IsAnyThing_Licensed(_LicenseKey) Then _Licensed = True
        End If


        ' Runs before any check, so a failed load leaves PDFFileName empty and no document. It
        ' also clears pdfDocument, so the test below depends on Licensed and _Licensed.
        CloseAll()

        If (Not pdfDocument Is Nothing AndAlso pdfDocument.Licensed(_LicenseKey) = True) Or Licensed(LicenseKey) = True Or _Licensed = True Then
            If Not PDFFilePath Is Nothing Then
                If Not PDFFilePath = "" Then
                    If IO.File.Exists(PDFFilePath) Then

                        If Not OwnwerPass Is Nothing Then
                            If Not OwnwerPass = "" Then
                                ' An empty password keeps the one stored earlier.
                                _OwnerPass = OwnwerPass
                            End If
                        End If

                        pdfDocument = Nothing
                        pdfDocument = New JalroMex.NET.PDF(False, "")


                        PDFFileName = PDFFilePath
                        RetVal = True
                    Else
                        _LastError = "PDF Path does not exist"
                    End If
                Else
                    _LastError = "PDF Path not specified"
                End If
            Else
                _LastError = "PDF Path not specified"
            End If
        Else
            _LastError = "Not Licensed"
        End If


        Err.Clear()

        Return RetVal
    End Function

    Public Sub CloseAll() Implements iPDF.CloseAll
        On Error Resume Next

        PDFFileName = ""

        pdfDocument = Nothing

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns the number of Attachments
    ''' </summary>
    ''' <param name="InputPDF">  File to Load if not already loaded</param>
    ''' <param name="LicenseKey">Enter your licensekey</param>
    ''' <returns>Number of File Attachments</returns>
    Public ReadOnly Property AttachmentCount(Optional ByVal InputPDF As String = "", Optional OwnwerPass As String = "", Optional LicenseKey As String = "") As Integer Implements iPDF.AttachmentCount
        Get

            ' Unlike most members, this getter has no On Error Resume Next, so exceptions from
            ' loading or reading reach the caller. Each call replaces FileAttachments.
            Dim RetVal As Integer = 0

            If InputPDF Is Nothing Then InputPDF = ""
            If Trim(InputPDF) <> "" Then
                ' Loads with an empty password and key, so the OwnwerPass given here is applied
                ' only afterwards, for reading the attachments.
                LoadPDF2Mem(InputPDF, "", "")
            End If

            If Trim(PDFFileName) <> "" Then
                If Not OwnwerPass Is Nothing Then
                    If Not OwnwerPass = "" Then
                        _OwnerPass = OwnwerPass
                    End If
                End If

                ' VB's Or does not short-circuit, so pdfDocument.Licensed and Licensed both run
                ' even when _Licensed is already True.
                If pdfDocument.Licensed(_LicenseKey) = True Or Licensed(LicenseKey) = True Or _Licensed = True Then
                    ' Reads the attachments of the recorded file with the stored owner password
                    ' and the caller's key.
                    FileAttachments = pdfDocument.FileAttachments(PDFFileName, _OwnerPass, False, LicenseKey, True)

                    If FileAttachments Is Nothing Then
                        RetVal = 0
                    Else
                        RetVal = FileAttachments.Length
                    End If

                Else
                    _LastError = "Not Licensed"
                End If

            End If
            Return RetVal
        End Get
    End Property

    Public ReadOnly Property AttachmentBytes(ByVal Index As Integer) As Byte() Implements iPDF.AttachmentBytes
        Get
            ' Returns an empty array, not Nothing, when there are no attachments or the index is
            ' bad.
            On Error Resume Next
            Dim RetVal() As Byte = New Byte() {}

            If Not FileAttachments Is Nothing Then
                ' Clears older errors so that the Err test below reflects only this index.
                Err.Clear()
                If FileAttachments.Length > 0 Then
                    ' An out-of-range Index throws inside these If conditions, and Resume Next
                    ' then continues into the block. The Err.Number test is what keeps RetVal
                    ' empty in that case.
                    If Not FileAttachments(Index).FileBytes Is Nothing Then
                        If FileAttachments(Index).FileBytes.Length > 0 Then
                            If Err.Number = 0 Then
                                RetVal = FileAttachments(Index).FileBytes
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()
            AttachmentBytes = RetVal
            Return RetVal
        End Get
    End Property

    Public ReadOnly Property AttachmentName(ByVal Index As Integer) As String Implements iPDF.AttachmentName
        Get
            ' Same index handling as AttachmentBytes: a bad index or a missing name gives "".
            On Error Resume Next

            Dim RetVal As String = ""
            If Not FileAttachments Is Nothing Then
                Err.Clear()
                If FileAttachments.Length > 0 Then
                    If Not FileAttachments(Index).FileName Is Nothing Then
                        If Err.Number = 0 Then
                            RetVal = FileAttachments(Index).FileName
                        End If
                    End If
                End If
            End If

            AttachmentName = RetVal
            Return RetVal

            Exit Property
ErrorHandler:
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Saves a Attachment to a target path
    ''' </summary>
    ''' <param name="TargetPath">Where to save the PDF Attachment to</param>
    ''' <param name="Index">Index of the File Attachment</param>
    ''' <returns>returns true, if successfully saved</returns>
    Public Function SaveAttachment(TargetPath As String, Index As Integer, Optional DoOverWrite As Boolean = False) As Boolean Implements iPDF.SaveAttachment
        ' A TargetPath that ends in "\" is a folder, and the attachment's name is added to it; any
        ' other TargetPath is used as the full file name. Example: "C:\Out\" with the name "a.pdf"
        ' gives "C:\Out\a.pdf", while the name "..\a.pdf" resolves to "C:\a.pdf", which lies
        ' outside the folder and is refused.
        On Error Resume Next

        Dim RetVal As Boolean = False

        If Not FileAttachments Is Nothing Then
            Err.Clear()
            If FileAttachments.Length > 0 Then
                If Not TargetPath Is Nothing Then
                    ' An empty attachment or a bad index gives a zero-length array, so nothing is
                    ' written.
                    If Not TargetPath = "" And AttachmentBytes(Index).Length > 0 Then
                        If Err.Number = 0 Then
                            Dim InsideTargetFolder As Boolean = True
                            If Right(TargetPath, 1) = "\" Then
                                InsideTargetFolder = False
                                Dim BaseFolder As String = IO.Path.GetFullPath(TargetPath)
                                TargetPath = IO.Path.GetFullPath(TargetPath & AttachmentName(Index))
                                ' The resolved path must begin with the folder and be longer than
                                ' it, so an empty attachment name, which resolves to the folder
                                ' itself, is refused as well.
                                InsideTargetFolder = TargetPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) AndAlso TargetPath.Length > BaseFolder.Length
                            End If

                            If InsideTargetFolder And (DoOverWrite Or Not IO.File.Exists(TargetPath)) Then
                                ' With DoOverWrite an existing file is deleted first. Without it an
                                ' existing file is kept and nothing is written.
                                If DoOverWrite = True Then
                                    If IO.File.Exists(TargetPath) Then
                                        IO.File.Delete(TargetPath)
                                    End If
                                End If
                                IO.File.WriteAllBytes(TargetPath, AttachmentBytes(Index))
                                ' Success is judged by whether the file exists after the write.
                                RetVal = IO.File.Exists(TargetPath)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
        Return RetVal
    End Function


    Public Shared Function Sign_PDF(ByVal InputPDFPath As String, Licensekey As String, _
            Optional ByVal CertificateSerialNumber As String = "", _
            Optional ByVal SignatureHashtype As Integer = 2, Optional ByVal SignReason As String = "I have seen this document", Optional ByVal SignContact As String = "", Optional ByVal SignLocation As String = "", Optional ByVal OutputPDFPath As String = "", _
            Optional ByVal SignatureImagePath As String = "", Optional ByVal SignatureLeft As Double = 0, Optional ByVal SignatureTop As Double = 0, Optional ByVal SignatureWidth As Double = 0, Optional ByVal SignatureHeight As Double = 0, Optional ByVal SignPage As Integer = 1, Optional ByVal InputPDFPassword As String = "", _
             Optional ByVal DoOverWrite As Boolean = True, Optional ByVal TSAURL As String = "", Optional ByVal signatureLength As Integer = 30000, Optional ByVal SizeIsPercent As Boolean = False, Optional ByVal ForceSettingsGUI As Boolean = False, Optional ByVal StopIfCertNotFound As Boolean = False, _
             Optional ByRef LastErrorSTR As String = "", Optional DoCAdES As Boolean = False, Optional IncludeCRL As Boolean = False, Optional PIN As String = "", Optional ByRef CertificateEmailAddress As String = "", Optional ByRef Usedx509 As X509Certificate2 = Nothing) As Boolean
        ' Shared entry for signing one file. After the license checks it creates a PDF instance
        ' and calls its SignPDF, which checks the license again and hands the work to AlviNia.XML.
        On Error Resume Next

        Dim _Licensed As Boolean = ZUGFeRDCache.SomethingIsLicensed

        If _Licensed = False Then
            _Licensed = IsAnyThingLicensed(Licensekey)
        End If

        If _Licensed = True Then
            ' A positive result from the cache or from IsAnyThingLicensed is stored in the shared
            ' cache, so later calls in the process skip these checks. A pass from the key check
            ' further down is not cached.
            ZUGFeRDCache.SomethingIsLicensed = _Licensed
        End If

        Dim RetVal As Boolean = False

        If Not CertificateSerialNumber Is Nothing Then
            If Not CertificateSerialNumber = "" Then
                ' Removes spaces and question marks, so "0a 1b?2c" becomes "0a1b2c".
                CertificateSerialNumber = Replace(Replace(CertificateSerialNumber, " ", ""), "?", "")
            End If
        End If

        ' A certificate passed in overrides the serial. Sign_PDF_in_Folder relies on this to reuse
        ' the certificate returned by the previous file.
        If Not Usedx509 Is Nothing Then
            If Not Usedx509.SerialNumber = "" Then
                CertificateSerialNumber = Usedx509.SerialNumber
            End If
        End If

        If _Licensed = False Then

            Licensekey = Replace(Licensekey, " ", "")
            Licensekey = Replace(Licensekey, vbLf, "")
            Licensekey = Replace(Licensekey, vbCr, "")

            ' The caller's key is used first, then the stored ZUGFeRDsdk, ZUGFeRD, PDFCrypter and
            ' PDFViewer keys, in that order.
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFCrypter, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)


            Dim myType As LicKey.LicenseType = LicKey.LicenseType.none
            Dim myProduct As LicKey.Products = LicKey.Products.unknown
            If Not Trim(Licensekey) = "" Then

                myProduct = LicKey.Licensed_Product(Licensekey, False)
                Dim myUser As Integer = LicKey.Licensed_User(Licensekey, myProduct)

                If myUser > 0 Then
                    myType = LicKey.License_Type(Licensekey)

                    ' sdk, unlimited and eval keys pass for any product; other key types pass only
                    ' for the four products listed below.
                    If myType = LicKey.LicenseType.sdk Or myType = LicKey.LicenseType.unlimited Or myType = LicKey.LicenseType.eval Then
                        _Licensed = True
                    Else
                        If myProduct = LicKey.Products.PDFCrypter Or _
                        myProduct = LicKey.Products.PDFViewer Or _
                        myProduct = LicKey.Products.ZUGFeRD Or _
                        myProduct = LicKey.Products.ZUGFeRDsdk Then
                            _Licensed = True
                        End If
                    End If

                End If
            End If


        End If


        ' The constructor registers another UnhandledException handler and publishes the key in
        ' the shared field.
        Dim myPDFCrypter As New PDF(Licensekey)

        If _Licensed = False Then
            LastErrorSTR = "This function was not licensed"
        Else
            If Not myPDFCrypter Is Nothing Then

                ' A length below 5000 is replaced by 30000: 4000 becomes 30000, while 5000 is
                ' kept. SignPDF applies the same rule again.
                If signatureLength < 5000 Then signatureLength = 30000

                ' Passes no render text, no rendering on the image and stacking on, which are the
                ' only SignPDF options this shared entry cannot set.
                RetVal = myPDFCrypter.SignPDF(InputPDFPath, Licensekey, _
                CertificateSerialNumber, _
            SignatureHashtype, SignReason, SignContact, SignLocation, OutputPDFPath, _
            SignatureImagePath, SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, SignPage, InputPDFPassword, _
             DoOverWrite, TSAURL, signatureLength, SizeIsPercent, ForceSettingsGUI, StopIfCertNotFound, _
             LastErrorSTR, DoCAdES, IncludeCRL, PIN, CertificateEmailAddress, "", False, True, Usedx509)

                myPDFCrypter = Nothing

            Else
                LastErrorSTR = "Could not create AlviNia.PDF"
            End If
        End If

        Err.Clear()
        Return RetVal
    End Function


    Public Shared Function ChangePDF_hashFingerPrint(ByVal InputBytes() As Byte, Optional ByVal PDFPassword As String = "", Optional ByVal LicenseKey As String = "") As Byte()
        On Error Resume Next

        ' Delegates to AlviNia.XML and returns Nothing if the XML object cannot be created or the
        ' call fails.
        Dim RetVal() As Byte = Nothing

        Dim myXML As New AlviNia.XML(LicenseKey, AlviNia.iXML.ZUGFeRDVersion.xInvoice)

        If Not myXML Is Nothing Then

            RetVal = myXML.ChangePDF_hashFingerPrint(InputBytes, PDFPassword, LicenseKey)

            myXML = Nothing
        End If

        Err.Clear()
        Return RetVal
    End Function

    ''' <summary>
    ''' Worker body: it runs on a thread started by StartSigning, on a worker whose TempSignFolder
    ''' was set beforehand, and reads that folder once at the start. After the license check it
    ''' loops until StopLoops is set or the folder disappears, handing each batch of PDFs to
    ''' Sign_PDF_in_Folder.
    ''' </summary>
    Private Sub LoopSignFolder(Optional ByRef LastErrorSTR As String = "")
        On Error Resume Next

        Dim mySignFolder As String = TempSignFolder
        Dim myMaxFiles As Integer = _MaxSignFiles
        Dim myLicensekey As String = _LicenseKey
        Dim workfile As String = ""

        Dim IniDOC As INIDatei = Nothing

        ' myLicensekey is passed ByRef and may be replaced by a key found in the registry.
        Dim SomethingLicensed As Boolean = IsAnyThing_Licensed(myLicensekey)

        If mySignFolder Is Nothing Then mySignFolder = ""

        If myLicensekey = "" Then
            myLicensekey = _LicenseKey
        End If

        If myLicensekey = "" Then
            myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRDsdk, "", False)
        End If

        If myLicensekey = "" Then
            myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRD, "", False)
        End If

        If myLicensekey = "" Then
            myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFViewer, "", False)
        End If

        If myLicensekey = "" Then
            myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFCrypter, "", False)
        End If

        If Not myLicensekey = "" Then
            _LicenseKey = myLicensekey
        End If

        If Not SomethingLicensed Then

            myLicensekey = Replace(myLicensekey, " ", "")
            myLicensekey = Replace(myLicensekey, vbLf, "")
            myLicensekey = Replace(myLicensekey, vbCr, "")

            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRD, "", False)
            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFCrypter, "", False)
            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFViewer, "", False)
            Dim myProduct As LicKey.Products = LicKey.Products.unknown

            If Not Trim(myLicensekey) = "" Then
                myProduct = LicKey.Licensed_Product(myLicensekey, False)
                Dim myUser As Integer = LicKey.Licensed_User(myLicensekey, myProduct)

                Dim myType As LicKey.LicenseType = LicKey.LicenseType.none
                If myUser > 0 Then
                    myType = LicKey.License_Type(myLicensekey)
                    If myType = AlviNia.LicKey.LicenseType.sdk Or myType = AlviNia.LicKey.LicenseType.unlimited Or myType = AlviNia.LicKey.LicenseType.eval Then
                        SomethingLicensed = True
                        _LicenseKey = myLicensekey
                    Else
                        If myProduct = LicKey.Products.PDFCrypter Or _
                        myProduct = LicKey.Products.PDFViewer Or _
                        myProduct = LicKey.Products.ZUGFeRD Or _
                        myProduct = LicKey.Products.ZUGFeRDsdk Then
                            SomethingLicensed = True
                            _LicenseKey = myLicensekey
                        End If
                    End If

                End If
            End If
        End If

        If Not SomethingLicensed Then
            ' Raised by the worker instance, so only handlers attached to that worker receive it,
            ' not those on the instance that called StartSigning.
            RaiseEvent LicenseProblem()

            LastErrorSTR = "This function was not licensed"
        Else

            If Not mySignFolder = "" Then
                Do Until StopLoops = True

                    If IO.Directory.Exists(mySignFolder) Then
                        ' Declared inside the loop, so it is False at the test below on every
                        ' pass, and settings.ini is checked on each iteration.
                        Dim SettingsJustCreated As Boolean = False

                        ' Listed before the settings step; settings.ini is not a PDF, so creating
                        ' it does not change this list.
                        Dim myFilesInDir() As String = PlainHelper.FileList(mySignFolder, "*.pdf")

                        If SettingsJustCreated = False Then
                            workfile = mySignFolder

                            If Not Right(workfile, 1) = "\" Then workfile = workfile & "\"
                            workfile = workfile & "settings.ini"

                            If Not IO.File.Exists(workfile) Then
                                ' For a subfolder worker the parent is the root sign folder, whose
                                ' settings.ini is copied as a template. For the root worker it is
                                ' the root's own parent.
                                Dim myParentFolder As String = (New System.IO.FileInfo(workfile)).Directory.Parent.FullName

                                If Not Right(myParentFolder, 1) = "\" Then myParentFolder = myParentFolder & "\"

                                If IO.File.Exists(myParentFolder & "settings.ini") Then
                                    IO.File.Copy(myParentFolder & "settings.ini", workfile)
                                End If
                            End If

                            If Not IO.File.Exists(workfile) Then
                                ' Default settings. "none" marks an empty value, and
                                ' Sign_PDF_in_Folder reads "none" back as "".
                                IniDOC = New INIDatei(workfile, False, False, Nothing)
                                IniDOC.WertSchreiben("Certificate", "Serialnumber", "none", "")
                                IniDOC.WertSchreiben("Certificate", "TSAURL", "none", "")
                                IniDOC.WertSchreiben("Certificate", "SignatureHashtype", "2", "")

                                IniDOC.WertSchreiben("Settings", "SignReason", "I have seen this document", "")
                                IniDOC.WertSchreiben("Settings", "SignLocation", "none", "")
                                IniDOC.WertSchreiben("Settings", "SignatureImagePath", "none", "") ' Signaturpfad
                                IniDOC.WertSchreiben("Settings", "SignatureLeft", "0", "")
                                IniDOC.WertSchreiben("Settings", "SignatureTop", "0", "")
                                IniDOC.WertSchreiben("Settings", "SignatureWidth", "0", "")
                                IniDOC.WertSchreiben("Settings", "SignatureHeight", "0", "")
                                IniDOC.WertSchreiben("Settings", "SizeIsPercent", "0", "")
                                IniDOC.WertSchreiben("Settings", "SignPage", "1", "")
                                IniDOC.WertSchreiben("Settings", "DoCAdES", "0", "")
                                IniDOC.WertSchreiben("Settings", "IncludeCRL", "0", "")


                                IniDOC.FlushObject2Disk()
                                IniDOC = Nothing

                            Else
                                SettingsJustCreated = True
                            End If

                        End If

                        If myFilesInDir Is Nothing Then
                            ' Waits about 11 s when there is nothing to sign, so a worker can take
                            ' that long to see StopLoops unless the thread is interrupted.
                            Thread.Sleep(11111)
                        Else
                            If myFilesInDir.Length < 1 Then
                                Thread.Sleep(11111)
                            Else
                                ' The key is looked up again before each batch, using the same
                                ' fallback order as at the start.
                                If myLicensekey = "" Then
                                    myLicensekey = _LicenseKey
                                End If

                                If myLicensekey = "" Then
                                    myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRDsdk, "", False)
                                End If

                                If myLicensekey = "" Then
                                    myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRD, "", False)
                                End If

                                If myLicensekey = "" Then
                                    myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFViewer, "", False)
                                End If

                                If myLicensekey = "" Then
                                    myLicensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFCrypter, "", False)
                                End If


                                If Not myLicensekey = "" Then
                                    _LicenseKey = myLicensekey
                                End If

                                ' An empty serial makes Sign_PDF_in_Folder take it from
                                ' settings.ini or from the folder name.
                                Sign_PDF_in_Folder(mySignFolder, myMaxFiles, myLicensekey, "", 30000, "")
                                ' Only a short pause follows a batch, so folders holding more than
                                ' MaxFiles PDFs are worked through in quick passes.
                                If StopLoops = False Then Thread.Sleep(111)
                            End If
                        End If

                    Else
                        ' A worker whose folder was removed ends its loop, and its thread
                        ' finishes.
                        Exit Do
                    End If

                    If StopLoops = True Then
                        Exit Do
                    End If
                Loop
            End If

        End If

        Err.Clear()
    End Sub

    Public Sub StopSigning() Implements iPDF.StopSigning
        On Error Resume Next

        Dim x As Integer = 0

        ' Does nothing unless StartSigning started work. Each thread gets up to 2222 ms to finish
        ' before it is aborted, so a stop can take about 2.2 s per running thread, and an abort
        ' can interrupt a file in the middle of signing or moving. Each worker's StopLoops is set
        ' first: the abort only wakes a sleeping worker, which then sees it and ends its loop.
        If _CurrentlySigning Then
            StopLoops = True
            Thread.Sleep(99)
            Err.Clear()

            ' Covers every slot; empty slots, left where folders were skipped, are passed over.
            For x = LBound(SignThreads) To UBound(SignThreads)
                If Not SignThreads(x) Is Nothing Then
                    SignWorkers(x).StopLoops = True
                    SignThreads(x).Join(2222)
                    SignThreads(x).Abort()
                    SignThreads(x) = Nothing
                End If
            Next
            RaiseEvent SigningStopped()

            ' Reset last, so that StartSigning can run again after a stop.
            _CurrentlySigning = False
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' After the license check, starts one background thread at BelowNormal priority for each
    ''' direct subfolder of the root and for the root itself, each with its own worker instance.
    ''' There is a pause of 999 ms after each start, so with N folders the call blocks for about N
    ''' seconds.
    ''' </summary>
    Public Sub StartSigning(Optional ByRef LastErrorSTR As String = "") Implements iPDF.StartSigning
        On Error Resume Next

        ' _LicenseKey is passed ByRef, so a key found in the registry can replace an empty field.
        Dim SomethingLicensed As Boolean = IsAnyThing_Licensed(_LicenseKey)

        Dim myLicensekey As String = _LicenseKey

        If SomethingLicensed = False Then
            myLicensekey = Replace(myLicensekey, " ", "")
            myLicensekey = Replace(myLicensekey, vbLf, "")
            myLicensekey = Replace(myLicensekey, vbCr, "")

            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFCrypter, "", False)
            If Trim(myLicensekey) = "" Then myLicensekey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)
            Dim myType As LicKey.LicenseType = LicKey.LicenseType.none
            Dim myProduct As LicKey.Products = LicKey.Products.unknown

            If Not Trim(myLicensekey) = "" Then
                myProduct = LicKey.Licensed_Product(myLicensekey, False)
                Dim myUser As Integer = LicKey.Licensed_User(myLicensekey, myProduct)

                If myUser > 0 Then
                    myType = LicKey.License_Type(myLicensekey)
                    If myType = LicKey.LicenseType.sdk Or myType = LicKey.LicenseType.unlimited Or myType = LicKey.LicenseType.eval Then
                        SomethingLicensed = True
                        _LicenseKey = myLicensekey
                    Else
                        If myProduct = LicKey.Products.PDFCrypter Or _
                        myProduct = LicKey.Products.PDFViewer Or _
                        myProduct = LicKey.Products.ZUGFeRD Or _
                        myProduct = LicKey.Products.ZUGFeRDsdk Then
                            SomethingLicensed = True
                            _LicenseKey = myLicensekey
                        End If
                    End If

                End If
            End If
        End If

        If Not SomethingLicensed Then
            RaiseEvent LicenseProblem()

            LastErrorSTR = "This function was not licensed"
        Else

            If _CurrentlySigning = False Then

                _CurrentlySigning = True

                Dim SignCount As Integer = 0

                StopLoops = False

                Dim temp As String = ""


                Dim x As Integer = 0

                If PDF_SignFolder Is Nothing Then PDF_SignFolder = ""
                If PDF_SignFolder = "" Then
                    PDF_SignFolder = SignFolder
                End If

                If Not PDF_SignFolder = "" Then
                    If IO.Directory.Exists(PDF_SignFolder) Then

                        RaiseEvent SignFolderEvent(PDF_SignFolder)

                        Dim Dirs() As String = IO.Directory.GetDirectories(PDF_SignFolder)
                        If Dirs Is Nothing Then
                            ReDim Preserve Dirs(0)
                            Dirs(0) = PDF_SignFolder
                        Else
                            ' Adds the root as the last entry: a root with subfolders A and B
                            ' gives [A, B, root]. GetDirectories lists direct subfolders only.
                            ReDim Preserve Dirs(Dirs.Length)
                            Dirs(Dirs.Length - 1) = PDF_SignFolder
                        End If


                        If Not Dirs Is Nothing Then

                            If Dirs.Length > 0 Then
                                ' Sized Dirs.Length + 1, so 3 entries give slots 0 to 3. x moves
                                ' on only when a thread starts, so skipped folders leave empty
                                ' slots at the end.
                                ReDim Preserve SignThreads(Dirs.Length)
                                ReDim Preserve SignWorkers(Dirs.Length)
                                SignThreads(x) = Nothing

                                Err.Clear()
                                For Each xDir As String In Dirs
                                    If xDir Is Nothing Then
                                    Else
                                        If Not xDir = "" Then
                                            If Right(xDir, 1) = "\" Then xDir = Left(xDir, Len(xDir) - 1)

                                            temp = ""

                                            ' Takes the last part of the path in lower case:
                                            ' "D:\Sign\Done" gives "done", which is skipped. These
                                            ' are the default output folder names used by
                                            ' Sign_PDF_in_Folder, so no worker signs output files
                                            ' again.
                                            temp = LCase(Trim(Split(Replace(xDir, "/", "\"), "\")(UBound(Split(Replace(xDir, "/", "\"), "\")))))

                                            If Not temp = "done" And Not temp = "error" And Not temp = "org" And Not temp = "." And Not temp = ".." Then

                                                SignCount += 1

                                                SignThreads(x) = Nothing

                                                Err.Clear()
                                                ' A separate instance per folder gives each worker
                                                ' its own StopLoops and TempSignFolder.
                                                Dim myPDF As New PDF(_LicenseKey)
                                                SignWorkers(x) = myPDF
                                                myPDF.TempSignFolder = xDir


                                                SignThreads(x) = New System.Threading.Thread(AddressOf myPDF.LoopSignFolder)
                                                SignThreads(x).Priority = Threading.ThreadPriority.BelowNormal
                                                SignThreads(x).IsBackground = True


                                                SignThreads(x).Name = xDir
                                                SignThreads(x).Start()

                                                x += 1
                                                ' The pause runs after each start, not once at the
                                                ' end.
                                                Thread.Sleep(999)
                                            End If

                                        End If
                                    End If
                                Next

                            End If

                        End If

                    Else
                        ' The flag is set True even though no worker started. With StopLoops also
                        ' True, later StartSigning calls do nothing until StopSigning resets the
                        ' flag.
                        _CurrentlySigning = True
                        StopLoops = True
                        RaiseEvent SigningStopped()
                    End If

                    If SignCount = 0 Then
                        _CurrentlySigning = True
                        StopLoops = True
                        RaiseEvent SigningStopped()
                    End If
                Else
                    _CurrentlySigning = True
                    StopLoops = True
                    RaiseEvent SigningStopped()
                End If

            End If

        End If


        Err.Clear()
    End Sub

    Public Shared Function Sign_PDF_in_Folder(ByVal PDFSignFolder As String, _
                Optional ByVal MaxFiles As Integer = 10, _
                Optional ByVal Licensekey As String = "", _
                Optional ByRef CertificateSerialNumber As String = "", _
                Optional ByVal signatureLength As Integer = 30000, _
                Optional ByRef LastErrorSTR As String = "") As Boolean
        ' One pass over a folder. It reads settings.ini, writing defaults for missing values,
        ' works out the certificate serial and the done, error and org folders, then signs up to
        ' MaxFiles PDFs. It returns True when at least one file was signed.
        On Error Resume Next
        ' Called with an empty key, so the given key is only checked when this fails.
        Dim SomethingLicensed As Boolean = IsAnyThingLicensed("")

        Dim RetVal As Boolean = False


        If SomethingLicensed = False Then
            Licensekey = Replace(Licensekey, " ", "")
            Licensekey = Replace(Licensekey, vbLf, "")
            Licensekey = Replace(Licensekey, vbCr, "")

            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRDsdk, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.ZUGFeRD, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFCrypter, "", False)
            If Trim(Licensekey) = "" Then Licensekey = LicKey.Registry_LicenseCSV(AlviNia.LicKey.Products.PDFViewer, "", False)

            Dim myType As LicKey.LicenseType = LicKey.LicenseType.none
            Dim myProduct As LicKey.Products = LicKey.Products.unknown

            If Not Trim(Licensekey) = "" Then
                Dim myUser As Integer = LicKey.Licensed_User(Licensekey, myProduct)

                If myUser > 0 Then
                    myProduct = LicKey.Licensed_Product(Licensekey, False)
                    myType = LicKey.License_Type(Licensekey)
                    If myType = LicKey.LicenseType.sdk Or myType = LicKey.LicenseType.unlimited Or myType = LicKey.LicenseType.eval Then
                        SomethingLicensed = True
                    Else
                        If myProduct = LicKey.Products.PDFCrypter Or _
                        myProduct = LicKey.Products.PDFViewer Or _
                        myProduct = LicKey.Products.ZUGFeRD Or _
                        myProduct = LicKey.Products.ZUGFeRDsdk Then
                            SomethingLicensed = True
                        End If
                    End If
                End If
            End If
        End If

        If Not SomethingLicensed Then
            LastErrorSTR = "This function was not licensed"
        Else

            Dim DoneDIR As String = ""
            Dim ErrorDIR As String = ""
            Dim OrgDIR As String = ""

            Dim myNextWork As String = ""
            Dim myReason As String = ""
            Dim myContact As String = ""
            Dim myLocation As String = ""
            Dim mySignatureImagePath As String = ""
            Dim mySignatureLeft As Double = 0.0
            Dim mySignatureTop As Double = 0.0
            Dim mySignatureWidth As Double = 0.0
            Dim mySignatureHeight As Double = 0.0

            Dim mySignatureHashType As Integer = 2

            Dim mySignPage As Integer = 1

            Dim DoSizeIsPercent As Boolean = False

            Dim myTSAURL As String = ""

            Dim myDoCAdES As Boolean = False

            Dim myIncludeCRL As Boolean = False
            Dim myTempPW As String = ""
            Dim myCertificateEmail As String = ""

            Dim IniDOC As INIDatei = Nothing
            Dim ErrorIniDOC As INIDatei = Nothing
            Dim workfile As String = ""

            If PDFSignFolder Is Nothing Then PDFSignFolder = ""
            If CertificateSerialNumber Is Nothing Then CertificateSerialNumber = ""
            If Licensekey Is Nothing Then Licensekey = ""

            Dim TempDoCert As X509Certificate2 = Nothing

            If Not PDFSignFolder = "" Then
                If IO.Directory.Exists(PDFSignFolder) Then

                    If Not Right(PDFSignFolder, 1) = "\" Then PDFSignFolder = PDFSignFolder & "\"
                    workfile = PDFSignFolder & "settings.ini"

                    IniDOC = New INIDatei(workfile, False, False, Nothing)

                    ' The serial comes from the ByRef argument, then from settings.ini. An empty
                    ' value is stored as "none", and both "none" and "folder" mean the folder name
                    ' is used. Because the argument is ByRef, the caller's variable receives the
                    ' serial that was resolved.
                    If CertificateSerialNumber = "" Then
                        CertificateSerialNumber = IniDOC.WertLesen("Certificate", "Serialnumber", "", 10240, Nothing, "")
                        If CertificateSerialNumber Is Nothing Then CertificateSerialNumber = ""
                    End If
                    If CertificateSerialNumber = "" Then
                        CertificateSerialNumber = "none"
                        IniDOC.WertSchreiben("Certificate", "Serialnumber", CertificateSerialNumber, "")

                    End If

                    If CertificateSerialNumber = "none" Then
                        CertificateSerialNumber = ""
                    End If

                    If CertificateSerialNumber = "folder" Then
                        CertificateSerialNumber = ""
                    End If

                    ' The folder name is the serial unless it contains "sign", "pdf" or "docu", in
                    ' any case. "D:\Sign\3F2A" gives "3F2A", while "D:\Sign\PDFs" gives nothing,
                    ' and the root "BatchSignFolder" is only used with a serial set in
                    ' settings.ini.
                    If CertificateSerialNumber = "" Then
                        If Right(PDFSignFolder, 1) = "\" Then PDFSignFolder = Left(PDFSignFolder, Len(PDFSignFolder) - 1)
                        CertificateSerialNumber = Split(Replace(PDFSignFolder, "/", "\"), "\")(UBound(Split(Replace(PDFSignFolder, "/", "\"), "\")))
                        If CertificateSerialNumber Is Nothing Then CertificateSerialNumber = ""
                        If InStr(LCase(CertificateSerialNumber), "sign") > 0 Then CertificateSerialNumber = ""
                        If InStr(LCase(CertificateSerialNumber), "pdf") > 0 Then CertificateSerialNumber = ""
                        If InStr(LCase(CertificateSerialNumber), "docu") > 0 Then CertificateSerialNumber = ""

                        If Not Right(PDFSignFolder, 1) = "\" Then PDFSignFolder = PDFSignFolder & "\"

                    End If

                    CertificateSerialNumber = Replace(CertificateSerialNumber, " ", "")


                    ' Without a serial, no further settings are read and no PDF is touched, but
                    ' settings.ini is still saved at the end.
                    If Not CertificateSerialNumber = "" Then

                        ' An empty DoneFolder setting becomes the "done" subfolder and is written
                        ' back. A configured path is used as given and is created only when a file
                        ' is about to be written there. The error and org folders work the same
                        ' way.
                        DoneDIR = IniDOC.WertLesen("Folder", "DoneFolder", "", 10240, Nothing, "")
                        If DoneDIR Is Nothing Then DoneDIR = ""
                        If DoneDIR = "" Then
                            DoneDIR = PDFSignFolder & "done\"
                            If Not System.IO.Directory.Exists(DoneDIR) Then
                                System.IO.Directory.CreateDirectory(DoneDIR)
                            End If
                            IniDOC.WertSchreiben("Folder", "DoneFolder", DoneDIR, "")
                        End If

                        If Not Right(DoneDIR, 1) = "\" Then DoneDIR = DoneDIR & "\"

                        ErrorDIR = IniDOC.WertLesen("Folder", "ErrorFolder", "", 10240, Nothing, "")
                        If ErrorDIR Is Nothing Then ErrorDIR = ""
                        If ErrorDIR = "" Then
                            ErrorDIR = PDFSignFolder & "error\"
                            If Not System.IO.Directory.Exists(ErrorDIR) Then
                                System.IO.Directory.CreateDirectory(ErrorDIR)
                            End If
                            IniDOC.WertSchreiben("Folder", "ErrorFolder", ErrorDIR, "")
                        End If
                        If Not Right(ErrorDIR, 1) = "\" Then ErrorDIR = ErrorDIR & "\"

                        OrgDIR = IniDOC.WertLesen("Folder", "OrgFolder", "", 10240, Nothing, "")
                        If OrgDIR Is Nothing Then OrgDIR = ""
                        If OrgDIR = "" Then
                            OrgDIR = PDFSignFolder & "org\"
                            If Not System.IO.Directory.Exists(OrgDIR) Then
                                System.IO.Directory.CreateDirectory(OrgDIR)
                            End If
                            IniDOC.WertSchreiben("Folder", "OrgFolder", OrgDIR, "")
                        End If
                        If Not Right(OrgDIR, 1) = "\" Then OrgDIR = OrgDIR & "\"

                        myReason = IniDOC.WertLesen("Settings", "SignReason", "", 10240, Nothing, "")
                        If myReason Is Nothing Then myReason = ""
                        ' A missing reason gets the default text and is saved; the contact is
                        ' optional and is not written back.
                        If myReason = "" Then
                            myReason = "I have seen this document"
                            IniDOC.WertSchreiben("Settings", "SignReason", myReason, "")
                        End If
                        myContact = IniDOC.WertLesen("Settings", "SignContact", "", 10240, Nothing, "")
                        If myContact Is Nothing Then myContact = ""

                        myLocation = IniDOC.WertLesen("Settings", "SignLocation", "", 10240, Nothing, "")
                        If myLocation Is Nothing Then myLocation = ""
                        ' Location and image path use the same "none" pattern: an empty value is
                        ' saved as "none" and read back as "".
                        If myLocation = "" Then
                            myLocation = "none"
                            IniDOC.WertSchreiben("Settings", "SignLocation", myLocation, "")
                        End If
                        If myLocation = "none" Then
                            myLocation = ""
                        End If
                        mySignatureImagePath = IniDOC.WertLesen("Settings", "SignatureImagePath", "", 10240, Nothing, "")
                        If mySignatureImagePath Is Nothing Then mySignatureImagePath = ""
                        If mySignatureImagePath = "" Then
                            mySignatureImagePath = "none"
                            IniDOC.WertSchreiben("Settings", "SignatureImagePath", mySignatureImagePath, "")
                        End If
                        If mySignatureImagePath = "none" Then
                            mySignatureImagePath = ""
                        End If
                        ' An image file that does not exist means the signature is placed without
                        ' an image.
                        If Not mySignatureImagePath = "" Then
                            If Not IO.File.Exists(mySignatureImagePath) Then
                                mySignatureImagePath = ""
                            End If
                        End If

                        ' A default of "9999" shows that the key is missing; it then becomes 0 and
                        ' "0" is written. A configured value of 9999 is treated the same way.
                        ' Values are rounded to two decimals.
                        mySignatureLeft = Math.Round(AlviNia.PlainHelper.Str2Double(IniDOC.WertLesen("Settings", "SignatureLeft", "9999", 10240, Nothing, ""), False), 2)
                        If mySignatureLeft = 9999 Then
                            mySignatureLeft = 0
                            IniDOC.WertSchreiben("Settings", "SignatureLeft", "0", "")
                        End If

                        mySignatureTop = Math.Round(AlviNia.PlainHelper.Str2Double(IniDOC.WertLesen("Settings", "SignatureTop", "9999", 10240, Nothing, ""), False), 2)
                        If mySignatureTop = 9999 Then
                            mySignatureTop = 0
                            IniDOC.WertSchreiben("Settings", "SignatureTop", "0", "")
                        End If

                        mySignatureWidth = Math.Round(AlviNia.PlainHelper.Str2Double(IniDOC.WertLesen("Settings", "SignatureWidth", "9999", 10240, Nothing, ""), False), 2)
                        If mySignatureWidth = 9999 Then
                            mySignatureWidth = 0
                            IniDOC.WertSchreiben("Settings", "SignatureWidth", "0", "")
                        End If

                        mySignatureHeight = Math.Round(AlviNia.PlainHelper.Str2Double(IniDOC.WertLesen("Settings", "SignatureHeight", "9999", 10240, Nothing, ""), False), 2)
                        If mySignatureHeight = 9999 Then
                            mySignatureHeight = 0
                            IniDOC.WertSchreiben("Settings", "SignatureHeight", "0", "")
                        End If

                        myNextWork = ""

                        myNextWork = IniDOC.WertLesen("Settings", "SizeIsPercent", "0", 10240, Nothing, "")
                        If myNextWork Is Nothing Then myNextWork = ""
                        ' Only "1" or "0" is kept; any other value is reset to "0".
                        If Not myNextWork = "1" And Not myNextWork = "0" Then
                            myNextWork = "0"
                            IniDOC.WertSchreiben("Settings", "SizeIsPercent", "0", "")
                        End If
                        If myNextWork = "1" Then
                            DoSizeIsPercent = True
                        Else
                            DoSizeIsPercent = False
                        End If

                        Err.Clear()

                        myNextWork = ""

                        myNextWork = IniDOC.WertLesen("Settings", "DoCAdES", "0", 10240, Nothing, "")
                        If myNextWork Is Nothing Then myNextWork = ""
                        If myNextWork = "1" Then
                            myDoCAdES = True
                        Else
                            myDoCAdES = False
                        End If

                        Err.Clear()

                        myNextWork = ""

                        myNextWork = IniDOC.WertLesen("Settings", "IncludeCRL", "", 10240, Nothing, "")
                        If myNextWork Is Nothing Then myNextWork = ""
                        If myNextWork = "1" Then
                            myIncludeCRL = True
                        Else
                            myIncludeCRL = False
                        End If

                        myNextWork = ""
                        ' The PIN is read from PIN, or else from Password. Any non-empty value
                        ' turns CAdES on, whatever the DoCAdES setting says.
                        myNextWork = Trim(IniDOC.WertLesen("Settings", "PIN", "", 10240, Nothing, ""))
                        If myNextWork Is Nothing Or myNextWork = "" Then
                            myNextWork = Trim(IniDOC.WertLesen("Settings", "Password", "", 10240, Nothing, ""))
                        End If
                        If myNextWork Is Nothing Or myNextWork = "" Then

                        Else
                            myTempPW = myNextWork
                            myDoCAdES = True
                        End If


                        Err.Clear()

                        ' Text assigned to an Integer: non-numeric text raises a conversion error
                        ' that Resume Next records in Err. "abc" and "0" both become page 1, which
                        ' is written back, while "3" stays 3.
                        mySignPage = Trim(IniDOC.WertLesen("Settings", "SignPage", "0", 10240, Nothing, ""))
                        If mySignPage < 1 Or Not Err.Number = 0 Then
                            Err.Clear()

                            mySignPage = 1
                            IniDOC.WertSchreiben("Settings", "SignPage", "1", "")
                        End If

                        Err.Clear()

                        ' An empty or non-numeric value fails the conversion, so 2 is used and
                        ' saved.
                        mySignatureHashType = IniDOC.WertLesen("Certificate", "SignatureHashtype", "", 10240, Nothing, "")
                        If Not Err.Number = 0 Then
                            Err.Clear()

                            mySignatureHashType = 2
                            IniDOC.WertSchreiben("Certificate", "SignatureHashtype", "2", "")
                        End If

                        Err.Clear()

                        myTSAURL = Trim(IniDOC.WertLesen("Certificate", "TSAURL", "", 10240, Nothing, ""))
                        If myTSAURL = "" Or Not Err.Number = 0 Then
                            Err.Clear()

                            myTSAURL = "none"
                            IniDOC.WertSchreiben("Certificate", "TSAURL", myTSAURL, "")
                        End If

                        ' An empty or "none" TSA URL means no timestamp server is passed on.
                        If Trim(LCase(Trim(myTSAURL))) = "none" Then
                            myTSAURL = ""
                        End If


                        Dim totalsigned As Integer = 0

                        Err.Clear()
                        Dim SignFiles() As String = PlainHelper.FileList(PDFSignFolder, "*.pdf")
                        If Not SignFiles Is Nothing Then
                            If SignFiles.Length > 0 Then
                                If Err.Number = 0 Then
                                    For Each aFile As String In SignFiles
                                        ' Only successful signatures count toward MaxFiles, so
                                        ' with MaxFiles 10 and 3 failures a pass can try up to 13
                                        ' files.
                                        If totalsigned < MaxFiles Then
                                            Err.Clear()

                                            If Not aFile Is Nothing Then
                                                ' Checks the part after the last dot again, so
                                                ' "a.pdf.bak" is skipped.
                                                If Not aFile = "" And LCase(Split(aFile, ".")(UBound(Split(aFile, ".")))) = "pdf" Then

                                                    If IO.File.Exists(aFile) Then
                                                        If Err.Number = 0 Then
                                                            Dim SigningFile As String = aFile
                                                            If Not IO.Directory.Exists(DoneDIR) Then
                                                                IO.Directory.CreateDirectory(DoneDIR)
                                                            End If
                                                            Dim Signed As String = DoneDIR
                                                            If Not Right(Signed, 1) = "\" Then Signed = Signed & "\"
                                                            ' The signed output takes the original file name
                                                            ' inside the done folder, and any older output there
                                                            ' is deleted first.
                                                            Signed = Signed & Split(SigningFile, "\")(UBound(Split(SigningFile, "\")))
                                                            If IO.File.Exists(Signed) Then IO.File.Delete(Signed)

                                                            ' The certificate returned by the previous file in
                                                            ' this pass is reused, so only the first file looks
                                                            ' its certificate up by serial.
                                                            If Not TempDoCert Is Nothing Then
                                                                If Not TempDoCert.SerialNumber = "" Then
                                                                    CertificateSerialNumber = TempDoCert.SerialNumber
                                                                End If
                                                            End If


                                                            myCertificateEmail = ""
                                                            ' The fixed values are an empty input password,
                                                            ' overwrite on, length 30000, no settings GUI, and
                                                            ' stop if the certificate is not found. TempDoCert
                                                            ' comes back ByRef for the next file.
                                                            Dim SignOK As Boolean = Sign_PDF(SigningFile, Licensekey, CertificateSerialNumber, _
                                                            mySignatureHashType, myReason, myContact, myLocation, Signed, mySignatureImagePath, mySignatureLeft, mySignatureTop, mySignatureWidth, mySignatureHeight, mySignPage, "", _
                                                            True, myTSAURL, 30000, DoSizeIsPercent, False, True, LastErrorSTR, myDoCAdES, myIncludeCRL, myTempPW, myCertificateEmail, TempDoCert)

                                                            If SignOK Then

                                                                RetVal = True

                                                                If Not IO.Directory.Exists(OrgDIR) Then
                                                                    IO.Directory.CreateDirectory(OrgDIR)
                                                                End If

                                                                myNextWork = OrgDIR
                                                                If Not Right(myNextWork, 1) = "\" Then myNextWork = myNextWork & "\"
                                                                myNextWork = myNextWork & Split(SigningFile, "\")(UBound(Split(SigningFile, "\")))

                                                                If IO.File.Exists(myNextWork) Then IO.File.Delete(myNextWork)

                                                                ' The original is moved to the org folder, replacing
                                                                ' a file of the same name, so it drops out of the
                                                                ' next listing.
                                                                IO.File.Move(SigningFile, myNextWork)
                                                                Thread.Sleep(11)
                                                                totalsigned += 1
                                                            Else

                                                                myNextWork = PDFSignFolder
                                                                If Not myNextWork Is Nothing Then
                                                                    If Not myNextWork = "" Then
                                                                        If IO.Directory.Exists(myNextWork) Then
                                                                            If Not Right(myNextWork, 1) = "\" Then myNextWork = myNextWork & "\"
                                                                            workfile = myNextWork & "settings.ini"
                                                                            If IO.File.Exists(workfile) Then

                                                                                ' The failure is recorded in the folder's
                                                                                ' settings.ini under Error, with the time, the file
                                                                                ' name and the message, falling back to "Signature
                                                                                ' Error" when there is no message.
                                                                                ErrorIniDOC = New INIDatei(workfile, False, False, Nothing)
                                                                                If Not ErrorIniDOC Is Nothing Then
                                                                                    If Trim(LastErrorSTR) = "" Then LastErrorSTR = "Signature Error"
                                                                                    ErrorIniDOC.WertSchreiben("Error", "LastSignErrorTime", AlviNia.PlainHelper.Time_UTCFormat, "")
                                                                                    ErrorIniDOC.WertSchreiben("Error", "LastSignErrorFile", Split(SigningFile, "\")(UBound(Split(SigningFile, "\"))), "")
                                                                                    ErrorIniDOC.WertSchreiben("Error", "LastSignError", LastErrorSTR, "")
                                                                                End If
                                                                                ErrorIniDOC = Nothing
                                                                            End If
                                                                        End If
                                                                    End If

                                                                End If

                                                                If Not IO.Directory.Exists(ErrorDIR) Then
                                                                    IO.Directory.CreateDirectory(ErrorDIR)
                                                                End If

                                                                ' Removes any partial output from the done folder
                                                                ' before the original is moved to the error folder.
                                                                If IO.File.Exists(Signed) Then IO.File.Delete(Signed)

                                                                myNextWork = ErrorDIR
                                                                If Not Right(myNextWork, 1) = "\" Then myNextWork = myNextWork & "\"
                                                                myNextWork = myNextWork & Split(SigningFile, "\")(UBound(Split(SigningFile, "\")))

                                                                If IO.File.Exists(myNextWork) Then IO.File.Delete(myNextWork)

                                                                IO.File.Move(SigningFile, myNextWork)

                                                            End If

                                                            If totalsigned >= MaxFiles Then
                                                                Exit For
                                                            End If

                                                        End If

                                                    End If
                                                End If
                                            End If
                                        Else
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                    End If

                    ' Saves the defaults written during this pass; this happens once per pass,
                    ' even when no serial was found.
                    IniDOC.FlushObject2Disk()
                    IniDOC = Nothing

                End If
            End If
        End If

        Err.Clear()
        Return RetVal
    End Function


    Public Function SignPDF(ByVal InputPDFPath As String, ByVal Licensekey As String, Optional ByVal CertificateSerialNumber As String = "", _
            Optional ByVal SignatureHashtype As Integer = 2, Optional ByVal SignReason As String = "I have seen this document", Optional ByVal SignContact As String = "", Optional ByVal SignLocation As String = "", Optional ByVal OutputPDFPath As String = "", _
            Optional ByVal SignatureImagePath As String = "", Optional ByVal SignatureLeft As Double = 0, Optional ByVal SignatureTop As Double = 0, Optional ByVal SignatureWidth As Double = 0, Optional ByVal SignatureHeight As Double = 0, Optional ByVal SignPage As Integer = 1, Optional ByVal InputPDFPassword As String = "", _
             Optional ByVal DoOverWrite As Boolean = True, Optional ByVal TSAURL As String = "", Optional ByVal signatureLength As Integer = 30000, Optional ByVal SizeIsPercent As Boolean = False, Optional ByVal ForceSettingsGUI As Boolean = False, Optional ByVal StopIfCertNotFound As Boolean = False, _
             Optional ByRef LastErrorSTR As String = "", Optional DoCAdES As Boolean = False, Optional ByVal IncludeCRL As Boolean = False, Optional ByVal PIN As String = "", Optional ByRef CertificateEmailAddress As String = "", Optional ByVal RenderText As String = "", Optional ByVal RenderOnImage As Boolean = False, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByRef Usedx509 As X509Certificate2 = Nothing) As Boolean Implements iPDF.SignPDF
        ' Instance signing entry: it cleans the serial, lets Usedx509 override it, checks the
        ' license, and hands everything to AlviNia.XML.SignPDF.
        On Error Resume Next

        Dim RetVal As Boolean = False

        If Not CertificateSerialNumber Is Nothing Then
            If Not CertificateSerialNumber = "" Then
                CertificateSerialNumber = Replace(Replace(CertificateSerialNumber, " ", ""), "?", "")
            End If
        End If

        If Not Usedx509 Is Nothing Then
            If Not Usedx509.SerialNumber = "" Then
                CertificateSerialNumber = Usedx509.SerialNumber
            End If
        End If


        ' Licensekey is ByVal here, so a key that IsAnyThing_Licensed finds in the registry
        ' replaces only the local copy, and that key is what goes to AlviNia.XML. The error text
        ' "License Problem" differs from the one Sign_PDF uses.
        If Not IsAnyThing_Licensed(Licensekey) Then
            RaiseEvent LicenseProblem()

            LastErrorSTR = "License Problem"
        Else

            Dim myXML As New AlviNia.XML(Licensekey, AlviNia.iXML.ZUGFeRDVersion.xInvoice)

            If Not myXML Is Nothing Then

                If signatureLength < 5000 Then signatureLength = 30000

                ' All arguments pass unchanged to AlviNia.XML.SignPDF. Usedx509 and
                ' CertificateEmailAddress come back ByRef.
                RetVal = myXML.SignPDF(InputPDFPath, Licensekey, _
                CertificateSerialNumber, _
            SignatureHashtype, SignReason, SignContact, SignLocation, OutputPDFPath, _
            SignatureImagePath, SignatureLeft, SignatureTop, SignatureWidth, SignatureHeight, SignPage, InputPDFPassword, _
             DoOverWrite, TSAURL, signatureLength, SizeIsPercent, ForceSettingsGUI, StopIfCertNotFound, _
             LastErrorSTR, DoCAdES, IncludeCRL, PIN, CertificateEmailAddress, RenderText, RenderOnImage, StichOnTopOfEachOther, Usedx509)

                myXML = Nothing

            Else
                LastErrorSTR = "Could not create AlviNia.XML"

            End If

        End If


        Err.Clear()
        Return RetVal
    End Function

    ''' <summary>
    ''' Converts a DOC into a PDFA File using Word automation
    ''' </summary>
    ''' <param name="InputDOC">Do NOT use WebService drive for work folder or for the DOC file</param>
    ''' <param name="OutputPDF">stay in the same folder</param>
    ''' <param name="Licensekey">Enter A valid Licensekey</param>
    ''' <remarks>requires LorbeLiocore.dll</remarks>
    Public Shared Function DOC2PDFA(ByVal InputDOC As String, ByVal OutputPDF As String, Licensekey As String, Optional ByRef FunctionError As String = "", Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean
        ' Shared wrapper: builds an instance, converts the file, and takes the message from
        ' LastError. When there is no message after a failure it uses a generic one, and any
        ' non-empty message is stored in the LastDOC2PDFError value under HKCU. A later success
        ' leaves that stored value in place.
        On Error Resume Next

        Dim RetVal As Boolean = False
        FunctionError = ""

        Dim MyPDF As New PDF(Licensekey)

        RetVal = MyPDF.ConvertDOC2PDFA(InputDOC, OutputPDF, Licensekey, FunctionError, ConverDecimalDot2Comma)
        FunctionError = MyPDF.LastError
        If FunctionError Is Nothing Then FunctionError = ""
        If FunctionError = "" Then
            If RetVal = False Then
                FunctionError = "The OutputPDF could not be created"
            End If
        End If
        If Trim(FunctionError) <> "" Then
            AlviNia.PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\pdf\LastDOC2PDFError", True, False) = FunctionError
        End If
        MyPDF = Nothing

        Return RetVal

        Exit Function
ErrorHandler:
        Err.Clear()
    End Function
    ''' <summary>
    ''' Converts a DOC into a PDFA File using Word automation
    ''' </summary>
    ''' <param name="InputDOC">Do NOT use WebService drive for work folder or for the DOC file</param>
    ''' <param name="OutputPDF">stay in the same folder</param>
    ''' <param name="Licensekey">Enter A valid Licensekey</param>
    ''' <remarks>requires LorbeLiocore.dll</remarks>
    Public Function ConvertDOC2PDFA(ByVal InputDOC As String, ByVal OutputPDF As String, Licensekey As String, Optional ByRef FunctionError As String = "", Optional ByVal ConverDecimalDot2Comma As Boolean = False) As Boolean Implements iPDF.ConvertDOC2PDFA
        ' Checks the input, the output and that the input exists, in that order, and stops at the
        ' first problem. FunctionError is cleared on entry and set to _LastError before returning.
        On Error Resume Next

        Dim RetVal As Boolean = False
        FunctionError = ""

        If InputDOC Is Nothing Then InputDOC = ""
        If OutputPDF Is Nothing Then OutputPDF = ""
        If InputDOC = "" Then
            _LastError = "Input not specified"
        ElseIf OutputPDF = "" Then
            _LastError = "Output not specified"
        ElseIf Not IO.File.Exists(InputDOC) Then
            _LastError = InputDOC & " does not exist"
        Else

            ' Dispatch is by file extension, case-insensitive. .docx and .pdf go through
            ' AlviNia.XML, and .tif, .tiff, .jpg and .bmp go through ConvertIMG2PDFA. Other types,
            ' including .doc, .jpeg and .png, are rejected.
            If Right(LCase(InputDOC), 5) = ".docx" Or Right(LCase(InputDOC), 4) = ".pdf" Then

                ' A Nothing or empty key falls back to this instance's key.
                If Licensekey Is Nothing Then Licensekey = _LicenseKey
                If Licensekey = "" Then Licensekey = _LicenseKey

                If Licensed(Licensekey) = True Then
                    Dim myXML As New AlviNia.XML(Licensekey, AlviNia.iXML.ZUGFeRDVersion.xInvoice)
                    ' Passes this instance's cached license flag on to the XML object.
                    myXML._licensed = _Licensed

                    If Right(LCase(InputDOC), 5) = ".docx" Then
                        RetVal = myXML.ConvertDOCX2PDF(InputDOC, OutputPDF, True, Licensekey, ConverDecimalDot2Comma)
                        If _LastError Is Nothing Then _LastError = ""
                        If _LastError = "" Then _LastError = myXML.LastError

                    ElseIf Right(LCase(InputDOC), 4) = ".pdf" Then
                        RetVal = myXML.ConvertPDF2PDFA(InputDOC, OutputPDF, Licensekey, ConverDecimalDot2Comma)
                        If _LastError Is Nothing Then _LastError = ""
                        If _LastError = "" Then _LastError = myXML.LastError

                    Else
                        _LastError = "File if of incorrect file type"

                    End If
                    ' Whichever branch ran, _LastError ends up as the XML object's LastError.
                    _LastError = myXML.LastError

                    myXML = Nothing
                Else
                    _LastError = "not licensed"
                End If


            ElseIf Right(LCase(InputDOC), 5) = ".tiff" Or Right(LCase(InputDOC), 4) = ".tif" Or Right(LCase(InputDOC), 4) = ".jpg" Or Right(LCase(InputDOC), 4) = ".bmp" Then

                ' The license is not checked here; ConvertIMG2PDFA checks it on this instance and
                ' again on its own PDF object.
                RetVal = ConvertIMG2PDFA(InputDOC, OutputPDF, Licensekey, True)
            Else
                _LastError = "File if of incorrect file type"
            End If

            ' A reported success counts only if the output file exists. A conversion that returns
            ' True without creating the file gives False and "Outputfile was not created", but
            ' only when no earlier message is set.
            If RetVal = True Then
                RetVal = IO.File.Exists(OutputPDF)
                If RetVal = False Then
                    If _LastError = "" Then
                        _LastError = "Outputfile was not created"
                    End If
                End If
            Else
                If _LastError = "" Then
                    _LastError = "Unfortunatly Outputfile was not created"
                End If
            End If
        End If

        FunctionError = _LastError

        Return RetVal

        Exit Function
ErrorHandler:
        Err.Clear()
    End Function

    Private Function ConvertIMG2PDFA(ByVal InputIMG As String, ByVal OutputPDF As String, Licensekey As String, Optional ByVal ForcePDFA As Boolean = True) As Boolean
        ' Returns False, the function's default value, when either license check fails, and leaves
        ' _LastError unchanged in that case. A success is checked again against the existence of
        ' the output file.
        On Error Resume Next

        If Licensekey Is Nothing Then Licensekey = ""
        If Licensekey = "" Then Licensekey = _LicenseKey

        If Licensed(Licensekey) = True Then
            Dim myPDF As New JalroMex.NET.PDF(False, "")

            If myPDF.Licensed(Licensekey) = True Then
                ConvertIMG2PDFA = myPDF.ConvertIMG2PDFA(InputIMG, OutputPDF, Licensekey, True)

                If ConvertIMG2PDFA = True Then
                    ConvertIMG2PDFA = IO.File.Exists(OutputPDF)
                End If
            End If

            myPDF = Nothing

        End If


        Err.Clear()
    End Function

    ''' <summary>
    ''' Reads the public key of the default key container from the smart card provider, then
    ''' searches the current user's personal store for a certificate with the same public key and a
    ''' private key. Any exception, including one from reading a certificate's key, ends the whole
    ''' search and returns Nothing.
    ''' </summary>
    Public Function GetDefaultCertificateStoredOnTheCard() As X509Certificate2 Implements iPDF.GetDefaultCertificateStoredOnTheCard
        Try
            Dim cspParams As New CspParameters(1, "Microsoft Base Smart Card Crypto Provider")
            Dim rsaProvider As New RSACryptoServiceProvider(cspParams)
            Dim pubKeyXml As String = rsaProvider.ToXmlString(False)

            Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            ' OpenExistingOnly means a missing store throws instead of being created, and the
            ' catch then leads to Nothing.
            store.Open(OpenFlags.OpenExistingOnly)

            For Each cert As X509Certificate2 In store.Certificates
                If cert.PublicKey.Key.ToXmlString(False) = pubKeyXml AndAlso cert.HasPrivateKey Then
                    Return cert
                End If
            Next
        Catch ex As CryptographicException
        Catch ex As Exception
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' The class subscribes to its own SignFolderEvent with an empty handler, so raising the event
    ''' leaves the folder as it is unless another subscriber changes it.
    ''' </summary>
    Private Sub PDF_SignFolderEvent(ByRef PDFSignFolder As String) Handles Me.SignFolderEvent


    End Sub 'PDF_SignFolderEvent

End Class 'PDF 

End Namespace
