' Merges an XML payload into a PDF, working from file paths or from streams, and prints PDFs
' through a JalroMex.NET PDF object once a license is available. The stream variant writes both
' inputs to temp files, calls the path-based merge, reads the result into a new MemoryStream and
' deletes the temp files. The path-based entry points check the XML and PDF inputs, or poll for
' the PDF, before delegating to MergeXMLIntoPDF_old. Failures go into Last_Error only while it is
' blank, so the first recorded message survives. Printing resolves a license key from several
' sources and copies it into LicenseString and PlainHelper.DotNetLicenseKey before creating the
' PDF object.
Imports System.IO
Imports System.Runtime.Serialization
Imports JalroMex.NET

Namespace AlviNia
    Partial Public Class XML
        Implements iXML, ISerializable, IDisposable


        Public Function MergeXMLStreamIntoPDFStream(ByVal XMLData As System.IO.Stream, ByVal PDFInputStream As System.IO.Stream, ByRef PDFOutputStream As System.IO.Stream, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean Implements iXML.MergeXMLStreamIntoPDFStream
            ' Any failure here moves on to the next statement, so cleanup still runs, and the
            ' result stays False unless the merge returned True and the output file exists.
            On Error Resume Next
            MergeXMLStreamIntoPDFStream = False
            Dim sTempInput As String
            Dim sTempOutput As String
            ' If the temp folder setting is empty, the three names below have no folder and
            ' resolve against the current directory.
            Dim sTempPath As String = PlainHelper.TempFolder

            If sTempPath <> "" Then
                ' Ensures a separator, so "C:\Temp" becomes "C:\Temp\" before a file name is
                ' appended.
                If Right(sTempPath, 1) <> "\" Then sTempPath = sTempPath & "\"
            End If

            ' Both copies are taken before sTempPath gets its file name, so all three temp files
            ' share one folder.
            sTempInput = sTempPath
            sTempOutput = sTempPath

            ' Each name comes from its own call to PlainHelper.GUIDstr, stripped of spaces,
            ' hyphens and underscores; sTempPath now names the XML file.
            sTempPath = sTempPath & Replace(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""), "_", "") & ".xml"
            sTempInput = sTempInput & Replace(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""), "_", "") & ".pdf"
            sTempOutput = sTempOutput & Replace(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""), "_", "") & ".pdf"

            File.WriteAllBytes(sTempInput, PlainHelper.GetStreamAsByteArray(PDFInputStream, False))
            File.WriteAllBytes(sTempPath, PlainHelper.GetStreamAsByteArray(XMLData, False))

            ' The merge runs on the temp files and is passed True for DoOverWrite.
            MergeXMLStreamIntoPDFStream = MergeXMLIntoPDF(sTempPath, sTempInput, sTempOutput, True, AdditionalFile, LicenseKey, Author, Title, Subject, Keywords)

            ' A True result is accepted only if the output file was actually produced.
            If Not System.IO.File.Exists(sTempOutput) Then
                MergeXMLStreamIntoPDFStream = False
            Else
                If MergeXMLStreamIntoPDFStream Then
                    ' PDFOutputStream is ByRef, so the caller's variable is replaced by a stream
                    ' over the bytes. They are read here because the file is deleted below. On
                    ' failure the caller's stream is left untouched.
                    PDFOutputStream = New MemoryStream(File.ReadAllBytes(sTempOutput))
                End If
            End If

            ' Temp files are removed whether or not the merge succeeded.
            If System.IO.File.Exists(sTempPath) Then System.IO.File.Delete(sTempPath) 'Delete the Input Tempfile
            If System.IO.File.Exists(sTempInput) Then System.IO.File.Delete(sTempInput) 'Delete the Input Tempfile
            If System.IO.File.Exists(sTempOutput) Then System.IO.File.Delete(sTempOutput)

            ' Clears any error that was suppressed above, so it does not linger in the Err object
            ' after the call.
            Err.Clear()
        End Function
        ''' <summary>
        ''' Reads the TempPath setting. If the lookup raises an error, it is suppressed and the
        ''' getter returns Nothing.
        ''' </summary>
        Public ReadOnly Property TempFolder() As String
            Get
                On Error Resume Next
                Return SelravioSettings.Settings(SelravioSettings.aSetting.TempPath)
            End Get
        End Property
        ''' <summary>
        ''' Passes straight through to SelravioSettings by key. Errors in the setter are suppressed,
        ''' so a failed write goes unreported.
        ''' </summary>
        Friend Property Settings(ByVal Setting As SelravioSettings.aSetting) As String
            Get
                On Error Resume Next
                Return SelravioSettings.Settings(Setting)
            End Get
            Set(ByVal value As String)
                On Error Resume Next
                SelravioSettings.Settings(Setting) = value
                Err.Clear()
            End Set
        End Property
        ''' <summary>
        ''' Wraps MergeXMLIntoPDF so that an exception becomes a False result, with its message
        ''' stored only if Last_Error is still blank.
        ''' </summary>
        Public Function MergeXMLIntoTargetPDF(ByVal XMLPath As String, ByVal PDFInputPath As String, ByVal PDFOutputPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean Implements iXML.MergeXMLIntoTargetPDF
            Try
                Return MergeXMLIntoPDF(XMLPath, PDFInputPath, PDFOutputPath, DoOverWrite, AdditionalFile, LicenseKey, Author, Title, Subject, Keywords)
            Catch ex As Exception
                If Last_Error Is Nothing Then Last_Error = ""
                If Last_Error.Trim = "" Then Last_Error = ex.Message
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Normalises Nothing arguments to "" so File.Exists and Trim can run. The XML path is
        ''' checked before the PDF path, so only the first missing input is reported. The output
        ''' path is not checked here.
        ''' </summary>
        Public Function MergeXMLIntoPDF(ByVal XMLPath As String, ByVal PDFInputPath As String, ByVal PDFOutputPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean Implements iXML.MergeXMLIntoPDF
            Dim bShouldBeReturnValue As Boolean = False
            Try
                If XMLPath Is Nothing Then XMLPath = ""
                If PDFInputPath Is Nothing Then PDFInputPath = ""
                If PDFOutputPath Is Nothing Then PDFOutputPath = ""
                If Last_Error Is Nothing Then Last_Error = ""

                If File.Exists(XMLPath) Then
                    If File.Exists(PDFInputPath) Then
                        ' The two trailing empty strings fill MergeXMLIntoPDF_old's extra
                        ' parameters.
                        bShouldBeReturnValue = Me.MergeXMLIntoPDF_old(XMLPath, PDFInputPath, PDFOutputPath, DoOverWrite, AdditionalFile, LicenseKey, Author, Title, Subject, Keywords, "", "")
                    Else
                        If Last_Error.Trim = "" Then Last_Error = "PDFInputPath did not exist"
                    End If
                Else
                    If Last_Error.Trim = "" Then Last_Error = "XMLPath did not exist"
                End If
            Catch ex As Exception
                bShouldBeReturnValue = False
                ' The "crash" prefix separates exceptions from the missing-file messages above.
                If Last_Error.Trim = "" Then Last_Error = "MergeXMLIntoPDF crash: " & ex.Message
            End Try

            Return bShouldBeReturnValue
        End Function

        ''' <summary>
        ''' Same as MergeXMLIntoPDF, except the PDF input may appear or unlock during a polling
        ''' window. Exceptions here return False without setting Last_Error.
        ''' </summary>
        Public Function MergeXMLIntoPDFWait4PDF(ByVal XMLPath As String, ByVal PDFInputPath As String, ByVal PDFOutputPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal waitTimeInMilliseconds As Integer = 0, Optional ByVal AdditionalFile As String = "", Optional ByVal LicenseKey As String = "", Optional ByVal Author As String = "", Optional ByVal Title As String = "", Optional ByVal Subject As String = "", Optional ByVal Keywords As String = "") As Boolean Implements iXML.MergeXMLIntoPDFWait4PDF
            Dim bShouldBeReturnValue As Boolean = False
            Try
                If XMLPath Is Nothing Then XMLPath = ""
                If PDFInputPath Is Nothing Then PDFInputPath = ""
                If PDFOutputPath Is Nothing Then PDFOutputPath = ""
                If Last_Error Is Nothing Then Last_Error = ""
                If File.Exists(XMLPath) Then
                    ' Succeeds only once the file exists, can be opened for reading and can be
                    ' opened exclusively.
                    If Me.WaitForFile(PDFInputPath, waitTimeInMilliseconds) Then
                        bShouldBeReturnValue = Me.MergeXMLIntoPDF_old(XMLPath, PDFInputPath, PDFOutputPath, DoOverWrite, AdditionalFile, LicenseKey, Author, Title, Subject, Keywords, "", "")
                    Else
                        If Last_Error.Trim = "" Then Last_Error = "PDFInputPath did not exist or is locked"
                    End If
                Else
                    If Last_Error.Trim = "" Then Last_Error = "XMLPath did not exist"
                End If
            Catch ex As Exception
                bShouldBeReturnValue = False
            End Try
            Return bShouldBeReturnValue
        End Function

        ''' <summary>
        ''' The counter adds the sleep interval, not elapsed wall time, so the check times also
        ''' count toward the real wait. With 250 ms the file is checked at counts 0, 100 and 200,
        ''' and False comes after the third sleep. With 0 there is one check and one sleep. A
        ''' negative wait returns False without any check.
        ''' </summary>
        Public Function WaitForFile(ByVal filePath As String, ByVal waitTimeInMilliseconds As Integer) As Boolean
            Dim startTime As Integer = 0
            Dim checkInterval As Integer = 100 ' milliseconds
            Do While startTime <= waitTimeInMilliseconds
                ' AndAlso short-circuits, so no open is tried on a missing file and the
                ' exclusive-open test runs last.
                If File.Exists(filePath) AndAlso HasReadAccess(filePath) AndAlso Not IsFileLocked(filePath) Then
                    ' File is available and accessible
                    Return True
                End If
                System.Threading.Thread.Sleep(checkInterval)
                startTime += checkInterval
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Only UnauthorizedAccessException and IOException become False. Other exception types
        ''' reach the caller.
        ''' </summary>
        Private Function HasReadAccess(ByVal filePath As String) As Boolean
            Try
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                    ' Check if the file can be opened for reading
                    ' If successful, return true
                    Return True
                End Using
            Catch ex As UnauthorizedAccessException
                ' Handle read access denied
                Return False
            Catch ex As IOException
                ' Handle other read access errors
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Opens read-write with FileShare.None, which fails while any other handle is open, even a
        ''' read-only one. On a read-only file the open raises UnauthorizedAccessException instead,
        ''' which is not caught here and propagates to the caller.
        ''' </summary>
        Private Function IsFileLocked(ByVal filePath As String) As Boolean
            Try
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    ' Check if the file can be opened for writing
                    ' If successful, the file is not locked
                    Return False
                End Using
            Catch ex As IOException
                ' An IOException is thrown if the file is locked
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Printing happens only when _licensed is True after key resolution and the new PDF object
        ''' also accepts LicenseString. Every failure is swallowed and yields False.
        ''' </summary>
        Public Function PrintPDFDocument(ByVal FileName As String, ByVal LicenseKey As String, Optional ByRef PrinterName As String = "", Optional ByVal AutoRotate As Boolean = True, Optional ByVal AutoScaling As Boolean = True, Optional ByRef PrintTitle As String = "", Optional ByVal Password As String = "", Optional ByVal StartPage As Integer = -1, Optional ByVal EndPage As Integer = -1) As Boolean Implements iXML.PrintPDFDocument
            Dim bShouldbeReturnValue As Boolean = False

            Try
                Dim pdfDocument As JalroMex.NET.PDF = Nothing
                Try
                    ' Fallback order is the parameter, then LicenseString, then
                    ' PlainHelper.DotNetLicenseKey. A key found anywhere is copied into whichever
                    ' of those two fields is still empty.
                    If Trim(LicenseKey) = "" Then LicenseKey = LicenseString
                    If Trim(LicenseKey) = "" Then LicenseKey = PlainHelper.DotNetLicenseKey
                    If Trim(PlainHelper.DotNetLicenseKey) = "" And Not LicenseKey = "" Then PlainHelper.DotNetLicenseKey = LicenseKey
                    If Trim(LicenseString) = "" And Not LicenseKey = "" Then LicenseString = LicenseKey

                    If Trim(LicenseKey) = "" Then
                        ' Registry lookups are tried per product in this order until one returns a
                        ' non-empty key, which is then stored in both shared fields.
                        LicenseKey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
                        If Trim(LicenseKey) <> "" Then
                            LicenseString = LicenseKey
                            PlainHelper.DotNetLicenseKey = LicenseKey
                        End If
                    End If
                    If Trim(LicenseKey) = "" Then
                        LicenseKey = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
                        If Trim(LicenseKey) <> "" Then
                            LicenseString = LicenseKey
                            PlainHelper.DotNetLicenseKey = LicenseKey
                        End If
                    End If
                    If Trim(LicenseKey) = "" Then
                        LicenseKey = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer, "", False)
                        If Trim(LicenseKey) <> "" Then
                            LicenseString = LicenseKey
                            PlainHelper.DotNetLicenseKey = LicenseKey
                        End If
                    End If

                    ' Licensed is called only when not already licensed and a key exists. The
                    ' fields are updated only if it returns True.
                    If _licensed = False Then
                        If Not LicenseKey = "" Then
                            If Licensed(LicenseKey) = True Then
                                LicenseString = LicenseKey
                                PlainHelper.DotNetLicenseKey = LicenseKey
                            End If
                        End If
                    End If

                    ' Error code 2 is set only together with the "License Problem" message, so an
                    ' earlier message keeps its own code.
                    If _licensed = False Then
                        If Last_Error Is Nothing Then Last_Error = ""
                        If Trim(Last_Error) = "" Then
                            Last_Error = "License Problem"
                            Last_Error_Code = 2
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    If _licensed = True Then
                        pdfDocument = New JalroMex.NET.PDF(False, "")
                        If Not pdfDocument Is Nothing Then
                            If pdfDocument.Licensed(LicenseString) = True Then
                                ' PrinterName and PrintTitle are ByRef parameters here and are
                                ' passed straight through to the PDF object's print call.
                                bShouldbeReturnValue = pdfDocument.PrintPDFDocument(FileName, LicenseKey, PrinterName, AutoRotate, AutoScaling, PrintTitle, Password, StartPage, EndPage)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    ' In a separate Try, so if pdfDocument was never created, the resulting
                    ' exception is swallowed and the stored result is still returned.
                    pdfDocument.UnloadAll()
                    pdfDocument = Nothing
                Catch ex As Exception
                End Try
            Catch ex As Exception
                bShouldbeReturnValue = False
            End Try

            Return bShouldbeReturnValue
        End Function
    End Class
End Namespace
