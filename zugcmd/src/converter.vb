' Command-line converter that turns switches into a ZUGFeRD job. Main sets the thread culture to
' en-US, parses "-name value" or "/name value" pairs into the para dictionary and calls DoWork.
' DoWork reports its outcome through the module-level ErrorCode and LastError, which Main returns
' and prints. DoWork resolves each file switch against a destination folder with normalizePath,
' then picks one branch from which files exist: merge an XML into a PDF, write CSV files from an
' XML or PDF, build XML from CSV files, sign a PDF or import an order file, or build a PDF from an
' XML. Every routine runs under On Error Resume Next, so a failing statement is skipped and the
' variable it would have set keeps its earlier value.
Imports System.Globalization
Imports System.Threading

Module converter

    ''' <summary>
    ''' Raw command line from Environment.GetCommandLineArgs; element 0 is the program path, so
    ''' parsing starts at index 1.
    ''' </summary>
    Private arguments() As String = {}
    ''' <summary>
    ''' Switch values, keyed by the lower-cased switch name minus its first "-" or "/". "--d"
    ''' therefore lands under "-d", which is why DoWork looks up each switch twice. Dictionary.Add
    ''' throws on a repeated name and the error is cleared, so the first occurrence of a switch
    ''' wins. Reading a missing key also throws; under Resume Next the target variable then keeps
    ''' its previous value.
    ''' </summary>
    Private para As New Dictionary(Of String, String)
    ''' <summary>
    ''' Printed by Main only when ErrorCode is non-zero. Several branches of DoWork write it only
    ''' while it is blank, so the first message set is the one shown.
    ''' </summary>
    Private LastError As String = ""
    ''' <summary>
    ''' Exit code returned by Main. DoWork sets it to 1 on entry and only a successful branch sets
    ''' 0, so a path that never reaches a result ends with 1.
    ''' </summary>
    Private ErrorCode As Integer = 0
    ''' <summary>
    ''' Trimmed header text from the embedded stammdaten resource, passed together with PostenHeader
    ''' to the SAP order import in DoWork.
    ''' </summary>
    Private StammdatenHeader As String = ""
    Private PostenHeader As String = ""
    ''' <summary>
    ''' Character set for the CSV import; if still blank, DoWork sets it to "utf8" just before
    ''' ImportCSV.
    ''' </summary>
    Private ImportCharacterSet As String = ""

    ''' <summary>
    ''' Culture saved by ApplyLocale. RestorLocale puts it back only while LocaleSet is also true,
    ''' so a restore without an earlier apply does nothing.
    ''' </summary>
    Private LocaleBackup As CultureInfo = Nothing
    ''' <summary>
    ''' Marks that a culture change is pending restore; cleared together with LocaleBackup.
    ''' </summary>
    Private LocaleSet As Boolean = False

    ''' <summary>
    ''' Set by a "silent" switch; it suppresses every console message but not the exit code.
    ''' </summary>
    Private WorkSilent As Boolean = False

    ''' <summary>
    ''' Puts the culture saved by ApplyLocale back on the current thread and clears both markers, so
    ''' a second call does nothing. Err is cleared at the end so later Err checks in the caller see
    ''' nothing from here.
    ''' </summary>
    Private Sub RestorLocale()
        On Error Resume Next

        If LocaleBackup IsNot Nothing Then
            If LocaleSet Then
                Thread.CurrentThread.CurrentCulture = LocaleBackup
                LocaleBackup = Nothing
                LocaleSet = False
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Saves the current thread culture, then applies the one named by locale_name, falling back to
    ''' en-US for a null or blank name. An unknown name makes the CultureInfo constructor throw; the
    ''' error is skipped, MyCulture stays Nothing, and the assignment at the end fails too, leaving
    ''' the culture unchanged. A second call without RestorLocale in between would overwrite the
    ''' saved culture with the one the first call set.
    ''' </summary>
    Private Sub ApplyLocale(locale_name As String)
        On Error Resume Next

        Dim ENCuture As CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim MyCulture As CultureInfo = Nothing
        LocaleBackup = Thread.CurrentThread.CurrentCulture
        LocaleSet = True
        Err.Clear()

        If locale_name Is Nothing Then
            locale_name = ""
        End If

        ' Blank or whitespace-only names take the en-US branch instead of reaching the
        ' constructor.
        If Not locale_name.Trim() = "" Then
            MyCulture = New CultureInfo(locale_name)
            Err.Clear()
        Else
            MyCulture = ENCuture
        End If

        Thread.CurrentThread.CurrentCulture = MyCulture
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Entry point that returns the process exit code. It returns 99 when no switch carried a value
    ''' and 100 when Err was already set before the work began. It returns 105 when Err is non-zero
    ''' after DoWork, and otherwise whatever code DoWork stored.
    ''' </summary>
    Public Function Main() As Integer
        On Error Resume Next

        'Will set the locale always to EN US (Point decimal separator and MDY date format)
        Call ApplyLocale("en-US")
        Err.Clear()

        arguments = Environment.GetCommandLineArgs

        ' Headers are read once here and kept in module fields for the order-file branch of
        ' DoWork.
        StammdatenHeader = My.Resources.stammdaten.Trim
        PostenHeader = My.Resources.posten.Trim

        Dim para_str As String, para_name As String
        Dim para_letter As String

        If arguments.Length > 1 Then

            ' Each argument is checked as a switch, and a value is taken only from the element
            ' after it. A value never starts with "-" or "/", so the next iteration skips it as a
            ' switch. Example: "-d C:\out -x a.xml" gives para("d") = "C:\out" and para("x") =
            ' "a.xml".
            For i = 1 To UBound(arguments)
                para_str = Trim(arguments(i))
                para_letter = Left(para_str, 1)
                para_name = ""

                If para_letter = "-" Or para_letter = "/" Then
                    ' Only the first character is dropped, so "--tsa" becomes "-tsa" and "/d"
                    ' becomes "d".
                    para_name = LCase(Trim(Right(para_str, Len(para_str) - 1)))
                    If Not Trim(para_name) = "" Then
                        ' "silent" is recognised before its value is read, so "-silent" works as
                        ' the last argument or before another switch. Only when a value follows
                        ' does it also become an entry in para.
                        If para_name.Trim.ToLower = "silent" Then
                            WorkSilent = True
                        End If
                        Err.Clear()
                        ' For the last argument, i + 1 is past the end of the array. Resume Next
                        ' catches the exception and the Err.Number test below skips the switch.
                        Dim para_val As String = Trim(arguments(i + 1))
                        If Err.Number = 0 And Not para_val = "" Then
                            para_letter = Left(para_val, 1)
                            ' A following token that starts with "-" or "/" is itself a switch, so
                            ' the current switch gets no entry; "-silent -d X" stores only d.
                            If Not para_letter = "-" And Not para_letter = "/" Then
                                para_name = LCase(Trim(Replace(para_name, """", "")))
                                ' Quotes are stripped from the name but not from the value. A
                                ' repeated name makes Add throw, and the Err.Clear below keeps the
                                ' first value.
                                para.Add(para_name, para_val)
                            End If
                        End If
                        Err.Clear()
                    End If
                End If
            Next
        End If


        ' When nothing was stored, even with a lone "-silent", the run ends with 99 and DoWork is
        ' never called.
        If para.Count > 0 Then


            ' Err still holds whatever reading the command line raised and did not clear. The
            ' handling of each switch clears it, so a trailing switch with no value does not end
            ' the run with 100.
            If Err.Number = 0 Then
                If Not WorkSilent Then
                    ' Progress and error text go to the console only when not silent; the exit
                    ' code is the same either way.
                    Console.WriteLine(vbCrLf + "Do Work")
                End If
                ' Err is cleared first so a non-zero Err.Number afterwards can only come from the
                ' DoWork call.
                Err.Clear()
                DoWork()
                If Err.Number <> 0 Then
                    ErrorCode = 105
                    If Not WorkSilent Then
                        Console.WriteLine(vbCrLf + "Error: " + Err.Description + vbCrLf)
                    End If
                End If
            Else
                ' Set only when Err was already non-zero before any work ran.
                ErrorCode = 100
                If Not WorkSilent Then
                    Console.WriteLine(vbCrLf + "No Arguments: " + Err.Description + vbCrLf)
                End If
            End If
        Else
            ErrorCode = 99
            'No Arguments
            If Not WorkSilent Then
                Console.WriteLine(vbCrLf + "No Arguments" + vbCrLf)
            End If
        End If

        Err.Clear()

        ' LastError is shown only for a failing run; the success paths in DoWork blank it.
        If Not ErrorCode = 0 And Not Trim(LastError) = "" Then
            If Not WorkSilent Then
                Console.WriteLine(LastError)
            End If
        End If

        ' The culture is restored before returning, so the thread leaves with the culture it had
        ' on entry.
        Call RestorLocale()
        Return ErrorCode
    End Function

    ''' <summary>
    ''' Turns a bare file name (no "\") into a full path. The name is prefixed with DataPath when
    ''' that contains "\", otherwise with the application base directory, with a "\" between.
    ''' Example: "Buyer.csv" with DataPath "C:\job" gives "C:\job\Buyer.csv". Both arguments are
    ''' ByRef, so the caller's folder variable can change too.
    ''' </summary>
    Private Sub normalizePath(ByRef thepath As String, Optional ByRef DataPath As String = "")
        On Error Resume Next

        Dim CurrentPath As String = ""

        If thepath Is Nothing Then
            thepath = ""
        End If

        If Not thepath.Trim() = "" Then

            If DataPath Is Nothing Then
                DataPath = ""
            End If

            ' A relative folder such as "out" is discarded here, and because DataPath is ByRef the
            ' caller's DestDir becomes "" as well.
            If Not DataPath.Contains("\") Then
                DataPath = ""
            End If

            ' Paths that already contain "\" are left as given; for them only the folder detection
            ' below can apply.
            If Not thepath.Contains("\") Then
                If Not DataPath.Trim() = "" Then
                    CurrentPath = DataPath
                Else
                    CurrentPath = AppDomain.CurrentDomain.BaseDirectory
                End If

                If CurrentPath Is Nothing Then
                    CurrentPath = ""
                End If

                If Not CurrentPath.Trim() = "" Then
                    If CurrentPath.Contains("\") Then
                        If Not CurrentPath.EndsWith("\") Then
                            CurrentPath = CurrentPath + "\"
                        End If
                    End If
                End If

                thepath = CurrentPath + thepath
            Else
                If DataPath Is Nothing Then
                    DataPath = ""
                End If

                ' The first full .pdf, .xml or .docx path can set the folder for later calls. With
                ' no -d, "-v C:\tpl\a.docx" sets DestDir to "C:\tpl", and DoWork then resolves its
                ' default file names there.
                If DataPath.Trim() = "" Then
                    If thepath.ToLower.EndsWith(".pdf") Or thepath.ToLower.EndsWith(".xml") Or thepath.ToLower.EndsWith(".docx") Then
                        Dim myfinfo As New IO.FileInfo(thepath)
                        If myfinfo IsNot Nothing Then
                            ' DirectoryName has no trailing "\" except at a drive root; the prefix
                            ' step above adds one when this folder is used later.
                            Dim myfolder As String = myfinfo.DirectoryName
                            If myfolder.Contains("\") Then
                                If IO.Directory.Exists(myfolder) Then
                                    If Not myfolder.EndsWith("\") Then
                                        CurrentPath = myfolder + "\"
                                    End If
                                    DataPath = myfolder
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the switches from para, resolves each file path, then runs at most one of five
    ''' branches, chosen by which files exist. The chosen branch writes its result to the
    ''' module-level ErrorCode and LastError that Main reports. Paths are resolved in a fixed order
    ''' (-d, -v, -r, -a, then the rest), because the early ones can set DestDir for the later
    ''' defaults.
    ''' </summary>
    Private Function DoWork() As Integer
        On Error Resume Next

        Dim basepath As String = ""
        Dim outputpdf As String = ""
        Dim buyercsv As String = ""
        Dim deliveto As String = ""
        Dim sellercsv As String = ""
        Dim totals As String = ""
        Dim allowances As String = ""
        Dim deliverfrom As String = ""
        Dim outputxml As String = ""
        Dim inputpdf As String = ""
        Dim inputxml As String = ""
        Dim w_tdocx As String = ""
        ' Only the order-file branch reads this: -f set to "false" or "0" clears it, and it is
        ' also passed to that branch's merge.
        Dim dodelete As Boolean = True
        Dim licensekey As String = ""
        Dim tempdir As String = ""
        Dim xmldest As String = ""
        Dim fileextention As String = ""
        Dim contact As String = ""
        Dim reason As String = ""
        Dim location As String = ""
        Dim cert As String = ""
        Dim pin As String = ""
        Dim itemscsv As String = ""
        Dim csvseparator As String = ""
        ' Set only by the first branch test, after the output PDF has been removed.
        Dim CreatePDF As Boolean = False
        ' True once any CSV path survives its existence check; it selects the CSV branch.
        Dim isXMLfile As Boolean = False
        Dim DestDir As String = ""
        ' True when -r names an existing file; the CSV paths are then kept even if missing,
        ' because in that branch they are files to be written.
        Dim IsValidSingleFile As Boolean = False
        Dim tsa As String = ""
        Dim CheckXML As String = ""

        ' The base directory is only printed here; normalizePath reads it again itself for bare
        ' names.
        basepath = AppDomain.CurrentDomain.BaseDirectory

        If basepath Is Nothing Then
            basepath = ""
        End If

        If Not WorkSilent Then
            Console.WriteLine("Entering Work in: " + basepath)
        End If

        Err.Clear()

        ' The temp folder is used only for the intermediate XML of the order-file branch, which is
        ' deleted at the end.
        tempdir = IO.Path.GetTempPath

        ' Default outcome, which stays unless a branch reaches a result.
        ErrorCode = 1

        If para.Count > 0 Then
            ' Err holds anything raised by GetTempPath since the Clear above; such a failure stops
            ' the run with 103.
            If Not Err.Number = 0 Then
                ErrorCode = 103
                If Not WorkSilent Then
                    Console.WriteLine(vbCrLf + "Error: " + Err.Description + vbCrLf)
                End If
            Else

                ' A missing key throws and leaves DestDir unchanged, so it stays "".
                DestDir = para.Item("d")

                If DestDir Is Nothing Then
                    DestDir = ""
                End If

                If DestDir = "" Then
                    DestDir = para.Item("-d")
                End If

                If DestDir Is Nothing Then
                    DestDir = ""
                End If

                ' A full folder path that does not exist is dropped, so no default file names are
                ' derived from it.
                If DestDir.Contains("\") Then
                    If IO.Directory.Exists(DestDir) = False Then
                        DestDir = ""
                    End If
                End If

                ' The trailing "\" lets DestDir serve as a prefix. A value without "\" stays as
                ' typed until the first normalizePath call clears it.
                If DestDir.Contains("\") Then
                    If Not DestDir.EndsWith("\") Then
                        DestDir = DestDir + "\"
                    End If
                End If

                ' -v names the .docx produced from the XML in the -r and CSV branches. After
                ' normalizing, anything that is not a full path ending in .docx is cleared, so a
                ' blank w_tdocx means no document.
                w_tdocx = para.Item("v")

                If w_tdocx = "" Then
                    w_tdocx = para.Item("-v")
                End If


                If w_tdocx Is Nothing Then
                    w_tdocx = ""
                End If

                ' DestDir is passed ByRef here, before the other file switches, so a full -v path
                ' can supply the folder for every later default name.
                If Not w_tdocx.Trim() = "" Then
                    normalizePath(w_tdocx, DestDir)
                End If

                If w_tdocx Is Nothing Then
                    w_tdocx = ""
                End If

                If Not w_tdocx = "" Then
                    If w_tdocx.Contains("\") Then
                        If w_tdocx.ToLower.Trim.EndsWith(".docx") Then

                        Else
                            w_tdocx = ""
                        End If
                    Else
                        w_tdocx = ""
                    End If
                End If

                ' -r names an XML or PDF to read in the CSV-export branch.
                CheckXML = para.Item("r")

                If CheckXML = "" Then
                    CheckXML = para.Item("-r")
                End If

                If CheckXML Is Nothing Then
                    CheckXML = ""
                End If

                If Not CheckXML.Trim() = "" Then
                    normalizePath(CheckXML, DestDir)
                End If

                If CheckXML Is Nothing Then
                    CheckXML = ""
                End If

                If Not CheckXML = "" Then
                    If CheckXML.Contains("\") Then
                        If IO.File.Exists(CheckXML) Then
                            IsValidSingleFile = True
                        End If
                    End If
                End If

                ' -a names the order file for the SAP import. It is normalized like the others,
                ' but its existence is checked only when that branch runs.
                Dim orderfile As String = para.Item("a")

                If orderfile = "" Then
                    orderfile = para.Item("-a")
                End If

                If orderfile Is Nothing Then
                    orderfile = ""
                End If

                If Not orderfile.Trim() = "" Then
                    normalizePath(orderfile, DestDir)
                End If

                ' The separator is handed unchanged to CreateCSV and ImportCSV and stays blank
                ' when not given.
                csvseparator = para.Item("y")

                If csvseparator = "" Then
                    csvseparator = para.Item("-y")
                End If

                If csvseparator Is Nothing Then
                    csvseparator = ""
                End If

                'c = Charset
                ImportCharacterSet = para.Item("c")

                If ImportCharacterSet = "" Then
                    ImportCharacterSet = para.Item("-c")
                End If

                If ImportCharacterSet Is Nothing Then
                    ImportCharacterSet = ""
                End If


                ' Time-stamp server passed only to Sign_PDF.
                tsa = para.Item("tsa")
                If tsa = "" Then
                    tsa = para.Item("-tsa")
                End If

                If tsa Is Nothing Then
                    tsa = ""
                End If

                ' The switches b, s, h, g, p, t and z all follow this pattern. Each is read, falls
                ' back to a fixed default name when a destination folder is known, and is resolved
                ' to a path. A path whose file is missing is dropped unless -r named an existing
                ' file.
                buyercsv = para.Item("b")

                If buyercsv Is Nothing Then
                    buyercsv = ""
                End If

                If buyercsv = "" Then
                    buyercsv = para.Item("-b")
                    If buyercsv Is Nothing Then
                        buyercsv = ""
                    End If
                End If

                ' Example: with -d C:\job and no -b, buyercsv becomes "Buyer.csv" and then
                ' "C:\job\Buyer.csv"; without a folder it stays blank.
                If buyercsv.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            buyercsv = "Buyer.csv"
                        End If
                    End If
                End If

                If Not buyercsv.Trim = "" Then
                    normalizePath(buyercsv, DestDir)
                End If

                ' A path that is kept sets isXMLfile, even for a missing file while
                ' IsValidSingleFile is true.
                If buyercsv.Contains("\") Then
                    If Not IO.File.Exists(buyercsv) And Not IsValidSingleFile Then
                        buyercsv = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                sellercsv = para.Item("s")

                If sellercsv Is Nothing Then
                    sellercsv = ""
                End If

                If sellercsv = "" Then
                    sellercsv = para.Item("-s")
                    If sellercsv Is Nothing Then
                        sellercsv = ""
                    End If
                End If

                If sellercsv.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            sellercsv = "Seller.csv"
                        End If
                    End If
                End If

                If Not sellercsv.Trim = "" Then
                    normalizePath(sellercsv, DestDir)
                End If

                If sellercsv.Contains("\") Then
                    If Not IO.File.Exists(sellercsv) And Not IsValidSingleFile Then
                        sellercsv = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                ' Delivery file for ImportCSV; CreateCSV in the -r branch does not receive it.
                deliveto = para.Item("h")

                If deliveto Is Nothing Then
                    deliveto = ""
                End If

                If deliveto = "" Then
                    deliveto = para.Item("-h")
                    If deliveto Is Nothing Then
                        deliveto = ""
                    End If
                End If

                If deliveto.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            deliveto = "deliverto.csv"
                        End If
                    End If
                End If

                If Not deliveto.Trim = "" Then
                    normalizePath(deliveto, DestDir)
                End If

                If deliveto.Contains("\") Then
                    If Not IO.File.Exists(deliveto) And Not IsValidSingleFile Then
                        deliveto = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                ' Second delivery file, also used only by ImportCSV.
                deliverfrom = para.Item("g")

                If deliverfrom Is Nothing Then
                    deliverfrom = ""
                End If

                If deliverfrom = "" Then
                    deliverfrom = para.Item("-g")
                    If deliverfrom Is Nothing Then
                        deliverfrom = ""
                    End If
                End If

                If deliverfrom.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            deliverfrom = "deliverfrom.csv"
                        End If
                    End If
                End If

                If Not deliverfrom.Trim = "" Then
                    normalizePath(deliverfrom, DestDir)
                End If

                If deliverfrom.Contains("\") Then
                    If Not IO.File.Exists(deliverfrom) And Not IsValidSingleFile Then
                        deliverfrom = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                ' Line-item CSV, handled like the buyer file.
                itemscsv = para.Item("p")

                If itemscsv Is Nothing Then
                    itemscsv = ""
                End If

                If itemscsv = "" Then
                    itemscsv = para.Item("-p")
                    If itemscsv Is Nothing Then
                        itemscsv = ""
                    End If
                End If

                If itemscsv.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            itemscsv = "Items.csv"
                        End If
                    End If
                End If

                If Not itemscsv.Trim = "" Then
                    normalizePath(itemscsv, DestDir)
                End If

                If itemscsv.Contains("\") Then
                    If Not IO.File.Exists(itemscsv) And Not IsValidSingleFile Then
                        itemscsv = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                ' Totals CSV, handled like the buyer file.
                totals = para.Item("t")

                If totals Is Nothing Then
                    totals = ""
                End If

                If totals = "" Then
                    totals = para.Item("-t")
                    If totals Is Nothing Then
                        totals = ""
                    End If
                End If

                If totals.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            totals = "Totals.csv"
                        End If
                    End If
                End If

                If Not totals.Trim = "" Then
                    normalizePath(totals, DestDir)
                End If

                If totals.Contains("\") Then
                    If Not IO.File.Exists(totals) And Not IsValidSingleFile Then
                        totals = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                ' Allowances CSV, handled like the buyer file.
                allowances = para.Item("z")

                If allowances Is Nothing Then
                    allowances = ""
                End If

                If allowances = "" Then
                    allowances = para.Item("-z")
                    If allowances Is Nothing Then
                        allowances = ""
                    End If
                End If

                If allowances.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            allowances = "allowances.csv"
                        End If
                    End If
                End If

                If Not allowances.Trim = "" Then
                    normalizePath(allowances, DestDir)
                End If

                If allowances.Contains("\") Then
                    If Not IO.File.Exists(allowances) And Not IsValidSingleFile Then
                        allowances = ""
                    Else
                        isXMLfile = True
                    End If
                End If

                'Signature
                reason = para.Item("reason")

                ' When "reason" is missing, the failed lookup leaves it blank and the "-reason"
                ' key is tried. These texts, the certificate and the pin reach only the Sign_PDF
                ' call.
                If reason = "" Then
                    reason = para.Item("-reason")
                End If

                contact = para.Item("contact")

                If contact = "" Then
                    contact = para.Item("-contact")
                End If

                location = para.Item("location")

                If location = "" Then
                    location = para.Item("-location")
                End If

                cert = para.Item("cert")

                If cert = "" Then
                    cert = para.Item("-cert")
                End If

                pin = para.Item("pin")

                If pin = "" Then
                    pin = para.Item("-pin")
                End If

                ' Err is cleared so the next test reflects only the -l lookup. sversion goes to
                ' every library constructor and most calls, and is assigned to Licensekey in two
                ' branches.
                Err.Clear()
                Dim sversion As String = para.Item("l")
                If Err.Number <> 0 Then
                    sversion = ""
                End If

                If sversion Is Nothing Then
                    sversion = ""
                End If

                If sversion = "" Then
                    sversion = para.Item("-l")
                    If Err.Number <> 0 Then
                        sversion = ""
                    End If
                End If

                inputpdf = para.Item("i")

                If inputpdf Is Nothing Then
                    inputpdf = ""
                End If

                If inputpdf = "" Then
                    inputpdf = para.Item("-i")
                    If inputpdf Is Nothing Then
                        inputpdf = ""
                    End If
                End If

                ' With a destination folder, inputpdf defaults to InputPDF.pdf there. The CSV
                ' branch then treats that missing file as error 57 instead of skipping the PDF
                ' step.
                If inputpdf.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            inputpdf = "InputPDF.pdf"
                        End If
                    End If
                End If

                If Not inputpdf.Trim = "" Then
                    normalizePath(inputpdf, DestDir)
                End If

                ' outputpdf defaults to OutputPDF.pdf. There is no existence test because it is a
                ' file to create.
                outputpdf = para.Item("o")
                If outputpdf Is Nothing Then
                    outputpdf = ""
                End If
                If outputpdf = "" Then
                    If outputpdf Is Nothing Then
                        outputpdf = ""
                    End If
                    outputpdf = para.Item("-o")
                End If

                If outputpdf.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            outputpdf = "OutputPDF.pdf"
                        End If
                    End If
                End If

                If Not outputpdf.Trim = "" Then
                    normalizePath(outputpdf, DestDir)
                End If

                ' -w has no default. In the last branch it is the file passed as the third
                ' argument to CreateDocFromXML.
                inputxml = para.Item("w")
                If inputxml Is Nothing Then
                    inputxml = ""
                End If

                If inputxml = "" Then
                    inputxml = para.Item("-w")
                    If inputxml Is Nothing Then
                        inputxml = ""
                    End If
                End If

                If Not inputxml.Trim = "" Then
                    normalizePath(inputxml, DestDir)
                End If

                ' outputxml defaults to OutputXML.xml in the folder. It is an input for the first
                ' and last branches and an output for the CSV branch.
                outputxml = para.Item("x")
                If outputxml Is Nothing Then
                    outputxml = ""
                End If
                If outputxml = "" Then
                    outputxml = para.Item("-x")
                    If outputxml Is Nothing Then
                        outputxml = ""
                    End If
                End If

                If outputxml.Trim = "" Then
                    If Not DestDir.Trim() = "" Then
                        If DestDir.Contains("\") Then
                            outputxml = "OutputXML.xml"
                        End If
                    End If
                End If

                If Not outputxml.Trim = "" Then
                    normalizePath(outputxml, DestDir)
                End If

                ' These guards come before the branch tests, which call string members on these
                ' values.
                If inputpdf Is Nothing Then
                    inputpdf = ""
                End If
                If orderfile Is Nothing Then
                    orderfile = ""
                End If
                If cert Is Nothing Then
                    cert = ""
                End If
                If CheckXML Is Nothing Then
                    CheckXML = ""
                End If


                ' First branch: no CSV input was found and no -r given, but the output XML and
                ' input PDF both exist, so the XML is merged into the PDF. Example: -d C:\job with
                ' only OutputXML.xml and InputPDF.pdf there produces C:\job\OutputPDF.pdf.
                If Not isXMLfile And CheckXML = "" Then
                    If outputxml.Contains("\") Then
                        If IO.File.Exists(outputxml) Then
                            If inputpdf.Contains("\") Then
                                If IO.File.Exists(inputpdf) Then
                                    If outputpdf.Contains("\") Then
                                        If outputpdf.ToLower.EndsWith(".pdf") Then
                                            If IO.File.Exists(outputpdf) Then
                                                ' Any existing output is removed first, so the
                                                ' existence check after the merge shows that this
                                                ' run wrote it.
                                                IO.File.Delete(outputpdf)
                                            End If
                                            CreatePDF = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If CreatePDF = True Then
                    Err.Clear()
                    ' A constructor failure gives 101 and no object gives 102. An unlicensed
                    ' library gives 2, with the message written only if LastError was blank.
                    Dim Aloaha As New AlviNia.XML(sversion)
                    If Err.Number <> 0 Then
                        ErrorCode = 101
                        If Not WorkSilent Then
                            Console.WriteLine(vbCrLf + "Error: " + Err.Description + vbCrLf)
                        End If
                    ElseIf Aloaha Is Nothing Then
                        ErrorCode = 102
                        If Not WorkSilent Then
                            Console.WriteLine(vbCrLf + "ZUGFeRD DLL not loaded" + vbCrLf)
                        End If
                    ElseIf Not Aloaha.Licensed(sversion) Then
                        ErrorCode = 2
                        If Trim(LastError) = "" Then
                            LastError = "Product not licensed"
                        End If
                    Else
                        ' The merge's return value is not used: an existing output file gives 0, a
                        ' missing one 55.
                        Aloaha.MergeXMLIntoPDF(outputxml, inputpdf, outputpdf, True, "", sversion, "", "", "", "")

                        If IO.File.Exists(outputpdf) Then
                            ErrorCode = 0
                            LastError = ""
                            If Not WorkSilent Then
                                Console.WriteLine(vbCrLf + "Output PDF: " + outputpdf + vbCrLf)
                            End If
                        Else
                            ErrorCode = 55
                            LastError = ""
                            If Not WorkSilent Then
                                Console.WriteLine(vbCrLf + "Output PDF Could not be created" + vbCrLf)
                            End If
                        End If
                    End If

                ElseIf isXMLfile Or Not CheckXML = "" Then

                    ' With -r, the named XML or PDF is loaded and CSV files are created at the
                    ' resolved paths, plus a .docx when -v was given and the input is XML.
                    ' ErrorCode becomes 0 only when CreateCSV returns true. A failed
                    ' FillZUGFeRD_Structure gives 102; otherwise the code stays 1.
                    If Not CheckXML = "" Then
                        If CheckXML.Contains("\") Then
                            If CheckXML.ToLower.EndsWith(".xml") Or CheckXML.ToLower.EndsWith(".pdf") Then
                                Err.Clear()
                                Dim Aloaha As New AlviNia.XML(sversion)
                                If Err.Number <> 0 Then
                                    ErrorCode = 101
                                    If Not WorkSilent Then
                                        Console.WriteLine(vbCrLf + "Error: " + Err.Description + vbCrLf)
                                    End If
                                ElseIf Aloaha Is Nothing Then
                                    ErrorCode = 102
                                    If Not WorkSilent Then
                                        Console.WriteLine(vbCrLf + "ZUGFeRD DLL not loaded" + vbCrLf)
                                    End If
                                ElseIf Not Aloaha.Licensed(sversion) Then
                                    ErrorCode = 2
                                    If Trim(LastError) = "" Then
                                        LastError = "Product not licensed"
                                    End If
                                Else
                                    Aloaha.Licensekey = sversion

                                    Aloaha.LoadXML(CheckXML, sversion)

                                    If Not Aloaha.FillZUGFeRD_Structure(CheckXML, sversion) Then
                                        ErrorCode = 102
                                        If Not WorkSilent Then
                                            Console.WriteLine(vbCrLf + "Could not load structur from: " + CheckXML + vbCrLf)
                                        End If
                                    ElseIf Aloaha.CreateCSV(sellercsv, buyercsv, itemscsv, totals, allowances, True, csvseparator) Then
                                        ErrorCode = 0
                                        LastError = ""
                                    End If

                                    ' The document step runs whatever CreateCSV returned. Its
                                    ' result changes no code; only a console line reports it.
                                    If Not w_tdocx = "" Then
                                        If CheckXML.ToLower.Trim.EndsWith(".xml") Then
                                            If IO.File.Exists(w_tdocx) Then
                                                IO.File.Delete(w_tdocx)
                                            End If
                                            Dim repOut As String = ""
                                            Aloaha.CreateDocFromXML(CheckXML, w_tdocx, repOut, sversion, True, "", False)
                                            If IO.File.Exists(w_tdocx) Then
                                                If Not WorkSilent Then
                                                    Console.WriteLine(vbCrLf + "Created: " + w_tdocx + vbCrLf)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else

                        ' CSV import: the CSV files found above are read into the library object,
                        ' saved as outputxml, then optionally turned into a .docx and merged into
                        ' a PDF.
                        If Not outputxml = "" Then
                            If outputxml.Contains("\") Then
                                If outputxml.ToLower.EndsWith(".xml") Then

                                    Err.Clear()
                                    Dim Aloaha As New AlviNia.XML(sversion)
                                    If Err.Number <> 0 Then
                                        ErrorCode = 101
                                        If Not WorkSilent Then
                                            Console.WriteLine(vbCrLf + "Error: " + Err.Description + vbCrLf)
                                        End If
                                    ElseIf Aloaha Is Nothing Then
                                        ErrorCode = 102
                                        If Not WorkSilent Then
                                            Console.WriteLine(vbCrLf + "ZUGFeRD DLL not loaded" + vbCrLf)
                                        End If
                                    ElseIf Not Aloaha.Licensed(sversion) Then
                                        ErrorCode = 2
                                        If Trim(LastError) = "" Then
                                            LastError = "Product not licensed"
                                        End If
                                    Else
                                        Aloaha.Licensekey = sversion

                                        If ImportCharacterSet.Trim() = "" Then
                                            ImportCharacterSet = "utf8"
                                        End If

                                        ' Paths dropped earlier arrive as "", so only the CSV
                                        ' files that exist take part in the import.
                                        Aloaha.ImportCSV(sellercsv, buyercsv, itemscsv, totals, allowances, csvseparator, ImportCharacterSet, deliveto, deliverfrom)
                                        Aloaha.UseASIIOnSave = False
                                        Aloaha.SaveWithoutUTF8Header = True

                                        ' Deleting first makes the existence check after SaveXML
                                        ' reflect this run only; a missing XML afterwards gives
                                        ' 59.
                                        If IO.File.Exists(outputxml) Then
                                            IO.File.Delete(outputxml)
                                        End If

                                        Aloaha.SaveXML(outputxml, "")

                                        If IO.File.Exists(outputxml) Then
                                            If Not w_tdocx = "" Then
                                                If outputxml.ToLower.Trim.EndsWith(".xml") Then
                                                    If IO.File.Exists(w_tdocx) Then
                                                        IO.File.Delete(w_tdocx)
                                                    End If
                                                    Dim repOut As String = ""
                                                    Aloaha.CreateDocFromXML(outputxml, w_tdocx, repOut, sversion, True, "", False)
                                                    If IO.File.Exists(w_tdocx) Then
                                                        If Not WorkSilent Then
                                                            Console.WriteLine(vbCrLf + "Created: " + w_tdocx + vbCrLf)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ErrorCode = 0
                                            LastError = ""
                                            If Not WorkSilent Then
                                                Console.WriteLine(vbCrLf + "Output XML: " + outputxml)
                                            End If
                                            ' ErrorCode was set to 0 above. Without an input PDF the
                                            ' PDF step is skipped and 0 stays; a named input PDF that
                                            ' is missing or not a .pdf gives 57 or 58.
                                            If inputpdf.ToLower.EndsWith(".pdf") Then
                                                If IO.File.Exists(inputpdf) Then
                                                    If IO.File.Exists(outputpdf) Then
                                                        IO.File.Delete(outputpdf)
                                                    End If
                                                    ' Checked again because a failed Delete above, for
                                                    ' example on a locked file, is skipped silently.
                                                    ' That case gives 56 rather than merging over the
                                                    ' old file.
                                                    If Not IO.File.Exists(outputpdf) Then
                                                        Aloaha.MergeXMLIntoPDF(outputxml, inputpdf, outputpdf, True, "", sversion, "", "", "", "")
                                                        If IO.File.Exists(outputpdf) Then
                                                            ErrorCode = 0
                                                            LastError = ""
                                                            If Not WorkSilent Then
                                                                Console.WriteLine(vbCrLf + "Output PDF: " + outputpdf + vbCrLf)
                                                            End If
                                                        Else
                                                            ErrorCode = 55
                                                            LastError = ""
                                                            If Not WorkSilent Then
                                                                Console.WriteLine(vbCrLf + "Output PDF Could not be created" + vbCrLf)
                                                            End If
                                                        End If
                                                    Else
                                                        ErrorCode = 56
                                                        LastError = ""
                                                        If Not WorkSilent Then
                                                            Console.WriteLine(vbCrLf + "Output already exists: " + outputpdf + vbCrLf)
                                                        End If
                                                    End If
                                                Else
                                                    ErrorCode = 57
                                                    LastError = ""
                                                    If Not WorkSilent Then
                                                        Console.WriteLine(vbCrLf + "Input PDF not found: " + inputpdf + vbCrLf)
                                                    End If
                                                End If
                                            ElseIf Not inputpdf = "" Then
                                                ErrorCode = 58
                                                LastError = ""
                                                If Not WorkSilent Then
                                                    Console.WriteLine(vbCrLf + "Input PDF not PDF: " + inputpdf + vbCrLf)
                                                End If
                                            End If
                                        Else
                                            ErrorCode = 59
                                            LastError = ""
                                            If Not WorkSilent Then
                                                Console.WriteLine(vbCrLf + "XML not created: " + outputxml + vbCrLf)
                                            End If

                                            ' Both library error texts are printed, the second
                                            ' only when it differs from the first, so one message
                                            ' is not shown twice.
                                            If Not Aloaha.Last_Error Is Nothing Then
                                                If Not Aloaha.Last_Error.Trim() = "" Then
                                                    If Not WorkSilent Then
                                                        Console.WriteLine("Last_Error: " + Aloaha.Last_Error + vbCrLf)
                                                    End If
                                                End If
                                            End If

                                            If Not Aloaha.LastError Is Nothing Then
                                                If Not Aloaha.LastError.Trim() = "" Then
                                                    If Not Aloaha.LastError.Trim() = Aloaha.Last_Error.Trim() Then
                                                        If Not WorkSilent Then
                                                            Console.WriteLine("LastError: " + Aloaha.LastError + vbCrLf)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If

                ElseIf Not Trim(orderfile) = "" Or Not cert = "" Then

                    ' Order-file or signing branch, reached only when no CSV input and no -r
                    ' applied; it needs an existing order file or a named certificate.
                    If IO.File.Exists(orderfile) Or Not cert = "" Then

                        If outputxml Is Nothing Then
                            outputxml = ""
                        End If

                        ' Without -x and -d, the XML goes to the temp folder, named after the
                        ' order file up to its first dot: "C:\in\ord.v2.txt" gives the temp path
                        ' plus "ord.xml". xmldest records it so the end of DoWork deletes this
                        ' intermediate file.
                        If outputxml = "" Then
                            outputxml = Microsoft.VisualBasic.Split(orderfile, "\")(UBound(Microsoft.VisualBasic.Split(orderfile, "\")))
                            If Not IO.Directory.Exists(tempdir) Then
                                IO.Directory.CreateDirectory(tempdir)
                            End If
                            If Not tempdir.EndsWith("\") Then
                                tempdir = tempdir + "\"
                            End If
                            outputxml = tempdir + Microsoft.VisualBasic.Split(outputxml, ".")(0) + ".xml"
                            If IO.File.Exists(outputxml) Then
                                IO.File.Delete(outputxml)
                            End If
                            xmldest = outputxml
                        End If

                        ' Unless -f is "false" or "0", an existing output PDF is deleted below,
                        ' and the same flag goes to the merge.
                        If Microsoft.VisualBasic.LCase(Trim(para.Item("f"))) = "false" Or Microsoft.VisualBasic.LCase(Trim(para.Item("f"))) = "0" Then
                            dodelete = False
                        End If

                        Err.Clear()

                        If inputpdf Is Nothing Then
                            inputpdf = ""
                        End If

                        ' Only .pdf names are kept, so a non-PDF -i or -o counts as absent.
                        If Not LCase(inputpdf).EndsWith(".pdf") Then
                            inputpdf = ""
                        End If

                        If outputpdf Is Nothing Then
                            outputpdf = ""
                        End If

                        If Not LCase(outputpdf).EndsWith(".pdf") Then
                            outputpdf = ""
                        End If

                        ' With dodelete false, an existing output stays in place for the merge
                        ' call to handle.
                        If Not outputpdf = "" Then
                            If IO.File.Exists(outputpdf) And dodelete Then
                                IO.File.Delete(outputpdf)
                            End If
                        End If

                        ' An output name is derived from the input PDF. Example: "C:\in\inv.pdf"
                        ' gives the extension "pdf"; Left keeps "C:\in\inv." and the result is
                        ' "C:\in\inv.zug.pdf".
                        If Not Trim(inputpdf) = "" And Trim(outputpdf) = "" Then
                            If IO.File.Exists(inputpdf) Then
                                fileextention = Microsoft.VisualBasic.Split(inputpdf, ".")(UBound(Microsoft.VisualBasic.Split(inputpdf, ".")))
                                outputpdf = Microsoft.VisualBasic.Left(inputpdf, Len(inputpdf) - Len(fileextention)) + "zug.pdf"
                            End If
                        End If

                        If Trim(inputpdf) = "" And Trim(outputxml) = "" Then
                            fileextention = Microsoft.VisualBasic.Split(orderfile, ".")(UBound(Microsoft.VisualBasic.Split(orderfile, ".")))
                            outputxml = Microsoft.VisualBasic.Left(inputpdf, Len(inputpdf) - Len(fileextention)) + "xml"
                        End If

                        ' With -cert, the input PDF is signed into outputpdf and no order file is
                        ' converted. A true return with an existing output gives 0, a true return
                        ' with no output gives 2, and a false return gives 1.
                        If Not Trim(cert) = "" Then

                            Dim CertRet As String = ""
                            Dim SignReturn As Boolean = AlviNia.PDF.Sign_PDF(inputpdf, sversion, cert, 2, reason, contact, location, outputpdf, "", 0, 0, 0, 0, 1, "", True, tsa, 30000, False, False, True, LastError, True, True, pin, CertRet, Nothing)

                            If SignReturn Then
                                If IO.File.Exists(outputpdf) Then
                                    ErrorCode = 0
                                Else
                                    ErrorCode = 2
                                    ' A file-not-found text is written only when LastError is
                                    ' still blank after the signing call.
                                    If Trim(LastError) = "" Then
                                        LastError = "File: " + outputpdf + " not found"
                                    End If
                                End If
                            Else
                                ErrorCode = 1
                            End If

                        Else
                            Err.Clear()
                            ' Order-file conversion: the SAP object imports orderfile using the
                            ' two resource headers and writes outputxml, which is then merged into
                            ' inputpdf to give outputpdf. If either the PDF input or the output
                            ' name is blank, nothing is saved and ErrorCode stays 1.
                            Dim CSVModul As New SAP(sversion)

                            If Not CSVModul Is Nothing Then
                                ' The column headers come from the embedded stammdaten and sellercsv
                                ' resources, read once in Main.
                                Dim CSVExt As Boolean = CSVModul.ImportASCII(orderfile, StammdatenHeader, PostenHeader)

                                If CSVExt Then
                                    If Not inputpdf = "" And Not outputpdf = "" Then
                                        ' The SaveXML return is replaced by a file-existence test,
                                        ' and that test decides whether the merge runs.
                                        Dim XMLExt As Boolean = CSVModul.SaveXML(outputxml, False, "")

                                        XMLExt = IO.File.Exists(outputxml)

                                        If XMLExt Then
                                            Err.Clear()
                                            Dim Aloaha As New AlviNia.XML(sversion)
                                            If Not Aloaha Is Nothing Then
                                                ' If the merge returns true but no output file
                                                ' exists, the library's error code is used when it
                                                ' has one, otherwise 1 stays, and LastError names
                                                ' the missing file.
                                                If Aloaha.MergeXMLIntoPDF(outputxml, inputpdf, outputpdf, dodelete, "", sversion, "", "", "", "") Then
                                                    If Not IO.File.Exists(outputpdf) Then
                                                        If Not Aloaha.Last_Error_Code = 0 Then
                                                            ErrorCode = Aloaha.Last_Error_Code
                                                        End If
                                                        LastError = outputpdf + " was not created"
                                                    Else
                                                        ErrorCode = 0
                                                    End If
                                                Else
                                                    LastError = Aloaha.Last_Error
                                                    If Not Aloaha.Last_Error_Code = 0 Then
                                                        ErrorCode = Aloaha.Last_Error_Code
                                                    End If
                                                End If
                                            Else
                                                LastError = "Could not load Aloaha"
                                                If Not Aloaha.Last_Error_Code = 0 Then
                                                    ErrorCode = Aloaha.Last_Error_Code
                                                End If
                                                If Err.Number <> 0 Then
                                                    LastError = LastError + ": " + Err.Description
                                                End If
                                            End If
                                        Else
                                            LastError = "Could not save XML: " + CSVModul.LastError
                                        End If

                                    End If
                                Else
                                    ' A failed import passes the SAP object's own message on as
                                    ' LastError.
                                    LastError = CSVModul.LastError
                                End If

                            Else
                                LastError = "Could not load CSV Module"
                                If Err.Number <> 0 Then
                                    LastError = LastError + ": " + Err.Description
                                End If
                            End If

                            ' Drops the reference to the import object.
                            CSVModul = Nothing

                        End If

                    End If

                ElseIf Not outputpdf = "" And (Not inputxml = "" Or Not inputpdf = "") And Not outputxml = "" Then

                    ' Last branch: builds outputpdf from the XML in outputxml, using the -w file
                    ' or else the input PDF. Each failed precondition sets a code and the later
                    ' check wins. Example: an existing output with a missing XML ends with 4,
                    ' while LastError keeps "Output exists already", the first message written.
                    If IO.File.Exists(outputpdf) Then
                        If LastError = "" Then
                            LastError = "Output exists already"
                        End If
                        ErrorCode = 2
                    End If

                    If IO.File.Exists(inputxml) = False Then
                        If IO.File.Exists(inputpdf) = False Then
                            If LastError = "" Then
                                LastError = "Word Template or Input PDF does not exist"
                            End If
                            ErrorCode = 3
                        End If
                    End If


                    If IO.File.Exists(outputxml) = False Then
                        If LastError = "" Then
                            LastError = "Filename wrong"
                        End If
                        ErrorCode = 4
                    End If

                    ' The work runs only when all three checks above passed; otherwise the code
                    ' they set stands.
                    If IO.File.Exists(outputpdf) = False And (IO.File.Exists(inputxml) = True Or IO.File.Exists(inputpdf) = True) And IO.File.Exists(outputxml) = True Then

                        Dim Aloaha As New AlviNia.XML(sversion)
                        Aloaha.ZUGFeRD_TestIndikator = False
                        ' The structure-fill result is ignored; the following call's return
                        ' decides the code.
                        Call Aloaha.FillZUGFeRD_Structure(outputxml, "")

                        ' The -w file takes precedence over the input PDF when both are given. A
                        ' failure of either call gives 12345.
                        If Not inputxml = "" Then
                            Dim DocDone As Boolean = Aloaha.CreateDocFromXML(outputxml, outputpdf, inputxml, sversion, True, "", False)
                            If DocDone Then
                                LastError = ""
                                ErrorCode = 0
                            Else
                                ErrorCode = 12345
                            End If
                        ElseIf Not inputpdf = "" Then
                            Dim MergeDone As Boolean = Aloaha.MergeXMLIntoPDF(outputxml, inputpdf, outputpdf, True, "", sversion, "", "", "", "")
                            If MergeDone Then
                                LastError = ""
                                ErrorCode = 0
                            Else
                                ErrorCode = 12345
                            End If
                        End If

                        Aloaha = Nothing

                    End If

                End If

            End If

        End If

        ' Removes the temporary XML of the order-file branch; xmldest is set only there.
        If Not xmldest = "" Then
            If IO.File.Exists(xmldest) Then
                IO.File.Delete(xmldest)
            End If
        End If

        ' Leaves Err clear for the caller.
        Err.Clear()

    End Function


End Module
