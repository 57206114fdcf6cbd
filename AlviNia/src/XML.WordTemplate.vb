' Turns an invoice XML file into output documents by loading it into the iXML.ZUGFeRD structure of
' a fresh XML instance, then filling a Word template or embedding the XML into a PDF.
' CreateDocFromXML resolves a .docx template, either the caller's file or the embedded resource
' that DocXTemplate_Path writes to the temp folder, and resolves a license key. It then fills the
' template through the Docx_* helpers and saves docx or pdf, passing PDF output on to
' MergeXMLIntoPDF. MergeXMLIntoPDF_old does the embedding itself, deriving PDF metadata and
' profile and version codes before calling AddZUGFeRD2PDF. Last_Error, LicenseString,
' Strings2Delete and AdditionalFiles are instance state shared between calls.
Imports System.IO
Imports System.Net.Mail
Imports System.Web.HttpUtility
Imports System.Xml
Imports System.Xml.Serialization
Imports ZUGFeRD
Imports ZUGFeRD.Namespaces.IRDP
Imports ZUGFeRD.Namespaces.ram
Imports ZUGFeRD.Namespaces.rsm

Namespace AlviNia
Partial Public Class XML
    Implements iXML

    ''' <summary>
    ''' Embeds the XML into a PDF and returns the library's result. Once Last_Error is reset, each
    ''' failure branch writes a message only while Last_Error is still blank, so the first failure
    ''' wins. The codes are 1 (output exists), 2 (license), 3 (library object), 4 (PDF missing), 5
    ''' (XML missing) and 6 (empty paths).
    ''' </summary>
    Private Function MergeXMLIntoPDF_old(XMLPath As String, PDFInputPath As String, PDFOutputPath As String, Optional DoOverWrite As Boolean = False, Optional AdditionalFile As String = "", Optional LicenseKey As String = "", Optional Author As String = "", Optional Title As String = "", Optional Subject As String = "", Optional Keywords As String = "", Optional Creator As String = "", Optional Producer As String = "") As Boolean

        ' On Error Resume Next

        Dim _pdf As JalroMex.NET.PDF = Nothing

        ' KOSIT is a separate XML instance that parses the file, so this instance's own structure
        ' is left unchanged.
        Dim KOSIT As XML = Nothing
        Dim ZF As iXML.ZUGFeRD = Nothing

        ' These are the defaults sent to AddZUGFeRD2PDF when the profile or version found in the
        ' XML matches no rule below: 1 (the comfort code) and "1p0".
        Dim ZUGFeRDProfile As Long = 1
        Dim ZUGFeRDVersion As String = "1p0"

        If PDFOutputPath Is Nothing Then PDFOutputPath = ""

        ' A blank output path means the PDF is rewritten in place, for example input "a.pdf" with
        ' output "" writes back to "a.pdf".
        If PDFOutputPath.Trim = "" Then PDFOutputPath = PDFInputPath

        Last_Error = ""
        Last_Error_Code = 0

        MergeXMLIntoPDF_old = False

        ' An existing output file blocks the call only when it is a different file from the input
        ' (compared case-insensitively and trimmed) and DoOverWrite is False.
        If Not (LCase(Trim(PDFOutputPath)) = LCase(Trim(PDFInputPath))) And File.Exists(PDFOutputPath) And Not DoOverWrite Then

            Last_Error = PDFOutputPath + " already exists but DoOverwrite is false"
            Last_Error_Code = 1%

        Else

            ' The key is resolved in order: the argument, then LicenseString, then
            ' PlainHelper.DotNetLicenseKey, then registry entries for three products. The first
            ' non-blank value found is also copied into any empty store.
            If Trim(LicenseKey) = "" Then LicenseKey = LicenseString

            ' check global registered license
            If Trim(LicenseKey) = "" Then LicenseKey = PlainHelper.DotNetLicenseKey

            ' Copying the key into the shared PlainHelper value and into LicenseString lets later
            ' calls skip the lookup.
            If Trim(PlainHelper.DotNetLicenseKey) = "" And Not LicenseKey = "" Then PlainHelper.DotNetLicenseKey = LicenseKey

            If Trim(LicenseString) = "" And Not LicenseKey = "" Then LicenseString = LicenseKey

            ' The three registry lookups run only while the key is still blank, so at most one
            ' product entry is used.
            If Trim(LicenseKey) = "" Then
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

            ' Licensed() is tried only while this instance is not yet licensed. An accepted key is
            ' then written back to both stores.
            If Not Me._licensed Then
                If Not LicenseKey = "" Then

                    If Licensed(LicenseKey) Then

                        LicenseString = LicenseKey

                        PlainHelper.DotNetLicenseKey = LicenseKey
                    End If
                End If
            End If

            ' Clearing the paths makes the path check below fail. The "License Problem" message is
            ' set first, so that later check does not replace it with the empty-path message.
            If Not Me._licensed Then

                XMLPath = ""
                PDFInputPath = ""
                PDFOutputPath = ""

                If Last_Error Is Nothing Then Last_Error = ""
                If Trim(Last_Error) = "" Then

                    Last_Error = "License Problem"
                    Last_Error_Code = 2%
                End If
            End If

            ' Paths can be Nothing when passed in, so they are normalised to "" before being
            ' compared.
            If XMLPath Is Nothing Then XMLPath = ""
            If PDFOutputPath Is Nothing Then PDFOutputPath = ""
            If PDFInputPath Is Nothing Then PDFInputPath = ""

            If Not XMLPath = "" And Not PDFInputPath = "" And Not PDFOutputPath = "" And Me._licensed Then

                If File.Exists(XMLPath) And Me._licensed Then

                    If File.Exists(PDFInputPath) And Me._licensed Then

                        ' The new instance copies this instance's licence flag so that
                        ' FillZUGFeRD_Structure runs with the same rights. Both KOSIT flags are
                        ' turned off before parsing.
                        KOSIT = New XML
                        KOSIT._licensed = _licensed

                        KOSIT.is_KOSIT = False

                        KOSIT.isKOSIT = False

                        KOSIT.FillZUGFeRD_Structure(XMLPath, "")

                        ZF = KOSIT.ZUGFeRD_Structure

                        ' now check props for missing/empty values

                        If Title Is Nothing Then Title = ""
                        ' Blank metadata is filled from the invoice. Title becomes "Invoice: "
                        ' plus the document ID, for example "Invoice: 4711".
                        If Title.Trim() = "" Then
                            If ZF.HeaderExchangedDocument.Document_ID IsNot Nothing Then
                                Title = "Invoice: " & ZF.HeaderExchangedDocument.Document_ID.Trim()
                            End If
                            If Title Is Nothing Then Title = ""
                        End If

                        If Author Is Nothing Then Author = ""
                        ' Author falls back to the trimmed seller name when the caller gave none.
                        If Author.Trim() = "" Then
                            If ZF.Seller.Name IsNot Nothing Then
                                Author = ZF.Seller.Name.Trim()
                            End If
                        End If


                        If Subject Is Nothing Then Subject = ""
                        If Subject.Trim() = "" Then
                            ' Subject comes from this instance's PaymentReference, not from the
                            ' parsed KOSIT instance.
                            Subject = PaymentReference.Trim()
                            If Subject Is Nothing Then Subject = ""
                        End If

                        ' Double quotes are removed from Subject and Keywords, whether they were
                        ' passed in or derived.
                        Subject = Replace(Subject, Chr(34), "")

                        If Keywords Is Nothing Then Keywords = ""
                        If Keywords.Trim() = "" Then
                            ' The fixed keyword list is extended with the buyer name, for example
                            ' "XRechnung, XInvoice, ZUGFeRD, Acme".
                            Keywords = "XRechnung, XInvoice, ZUGFeRD"
                            If ZF.Buyer.Name IsNot Nothing Then
                                Keywords = Keywords & ", " + ZF.Buyer.Name.Trim()
                            End If
                            Keywords = Replace(Keywords, Chr(34), "")
                        End If

                        ' An xInvoice document moves the default version to "2p0". A
                        ' three-character Version read from the XML, such as "2p0", then overrides
                        ' both defaults.
                        If KOSIT.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice Then
                            ZUGFeRDVersion = "2p0"
                        End If

                        If KOSIT.Version IsNot Nothing Then
                            If KOSIT.Version.Trim() <> "" Then
                                If KOSIT.Version.Trim.Length = 3 Then
                                    ZUGFeRDVersion = KOSIT.Version.Trim()
                                End If
                            End If
                        End If

                        ' The guideline parameter is mapped to the library's numeric profile:
                        ' basic 0, comfort 1, extended 2. Any other value keeps the default of 1.
                        Select Case ZF.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter
                            Case iXML.ZUGFeRDProfile.basic
                                ZUGFeRDProfile = 0%
                            Case iXML.ZUGFeRDProfile.comfort
                                ZUGFeRDProfile = 1%
                            Case iXML.ZUGFeRDProfile.extended
                                ZUGFeRDProfile = 2%
                        End Select

                        ' With overwrite allowed, an existing output that differs from the input
                        ' is deleted before the library writes its own copy.
                        If Not (PDFOutputPath = "") Then
                            If Not LCase(PDFOutputPath) = LCase(PDFInputPath) And DoOverWrite Then
                                If File.Exists(PDFOutputPath) Then
                                    File.Delete(PDFOutputPath)
                                End If
                            End If
                        End If

                        ' Err is cleared so that the check after construction reflects only the
                        ' constructor call.
                        Err.Clear()

                        _pdf = New JalroMex.NET.PDF(False, "")

                        If Not Err.Number = 0 Or _pdf Is Nothing Then
                            If Last_Error Is Nothing Then Last_Error = ""
                            If Trim(Last_Error) = "" Then
                                Last_Error = "Could not create JalroMex Object"
                                Last_Error_Code = 3%
                            End If
                        End If

                        ' The PDF object is licensed with LicenseString, the key resolved above.
                        ' If it refuses, the result stays False and code 2 is set.
                        If _pdf.Licensed(LicenseString) Then
                            MergeXMLIntoPDF_old = _pdf.AddZUGFeRD2PDF(PDFInputPath, XMLPath, PDFOutputPath, ZUGFeRDProfile, ZUGFeRDVersion, DoOverWrite, "", False, AdditionalFile, AdditionalFiles, KOSIT, Author, Title, Subject, Keywords, Creator, Producer)
                            If Last_Error Is Nothing Then Last_Error = ""
                            ' On failure, the library's LastError and Last_Error_Code are copied
                            ' only where this instance has nothing yet. If both are still empty, a
                            ' generic message is used.
                            If Not MergeXMLIntoPDF_old Then
                                If Last_Error = "" Then
                                    Last_Error = _pdf.LastError
                                    If Last_Error Is Nothing Then Last_Error = ""
                                End If
                                If Last_Error_Code = 0 Then Last_Error_Code = _pdf.Last_Error_Code
                                If Last_Error Is Nothing Then Last_Error = ""
                                If Last_Error = "" Then Last_Error = "AddZUGFeRD2PDF returned false"
                            End If

                        Else
                            MergeXMLIntoPDF_old = False
                            If Last_Error Is Nothing Then Last_Error = ""
                            If Last_Error = "" Then

                                Last_Error = "License Problem"
                                Last_Error_Code = 2%
                            End If
                        End If

                        If Last_Error Is Nothing Then Last_Error = ""

                        ' A blank Last_Error is filled from the PDF object even after success, so
                        ' a warning from the library shows up here.
                        If Last_Error = "" Then
                            If Not _pdf Is Nothing Then
                                Last_Error = _pdf.Last_Error
                                Last_Error_Code = _pdf.Last_Error_Code
                            End If
                        End If

                        If Last_Error Is Nothing Then Last_Error = ""

                        _pdf = Nothing

                    Else
                        If Last_Error Is Nothing Then Last_Error = ""
                        If Trim(Last_Error) = "" Then
                            Last_Error = PDFInputPath + " does not exist"
                            Last_Error_Code = 4%
                        End If
                    End If

                Else
                    If Last_Error Is Nothing Then Last_Error = ""
                    If Trim(Last_Error) = "" Then
                        Last_Error = XMLPath + " does not exist"
                        Last_Error_Code = 5%
                    End If
                End If

            Else

                If Last_Error Is Nothing Then Last_Error = ""
                If Trim(Last_Error) = "" Then
                    Last_Error = "Path Variables empty"
                    Last_Error_Code = 6%
                End If
            End If
        End If

        ' AdditionalFiles is emptied on every path, so attachments queued for this merge are not
        ' attached again by the next call.
        ReDim Preserve Me.AdditionalFiles(-1)

        Err.Clear()

        Return MergeXMLIntoPDF_old
    End Function

    ''' <summary>
    ''' Each read deletes and rewrites "AlviNia_Template.docx" in the temp folder from the embedded
    ''' template resource. It returns that path, or "" when the temp path is empty or the file was
    ''' not written. Edits made to that file are lost on the next read.
    ''' </summary>
    Public ReadOnly Property DocXTemplate_Path As String
        Get
            ' On Error Resume Next

            Dim TemplatePath As String = ""
            Dim Result As String
            Dim tmppath As String = System.IO.Path.GetTempPath

            Result = ""

            If Not tmppath = "" Then
                ' A trailing backslash is added so that the file name joins correctly, for example
                ' "C:\Temp" becomes "C:\Temp\AlviNia_Template.docx".
                If Right(tmppath, 1) <> "\" Then tmppath += "\"

                TemplatePath = tmppath + "AlviNia_Template.docx"

                If File.Exists(TemplatePath) Then File.Delete(TemplatePath)

                File.WriteAllBytes(TemplatePath, My.Resources.template)

                If File.Exists(TemplatePath) Then Result = TemplatePath
            End If

            DocXTemplate_Path = Result

            Err.Clear()

            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Fills a .docx template with the invoice data and saves it as .docx or .pdf, returning True
    ''' only when the output file exists at the end. DocxTemplatePath is ByRef, so the caller gets
    ''' back the template path actually used. SyncLock on asdf lets only one call run at a time, and
    ''' each Exit Function inside it releases the lock.
    ''' </summary>
    Public Function CreateDocFromXML(XMLPath As String, OutputDocPath As String, Optional ByRef DocxTemplatePath As String = "", Optional Licensekey As String = "", Optional DoOverWrite As Boolean = True, Optional AdditionalAttachment As String = "", Optional ConverDecimalDot2Comma As Boolean = False) As Boolean Implements iXML.CreateDocFromXML

        ' On Error Resume Next

        SyncLock asdf

            Dim zf As iXML.ZUGFeRD = Nothing

            Dim doc As LorbeLio.docx = Nothing
            Dim DocX As String = ""
            Dim i As Integer = 0

            Dim ext As String = ""

            Dim ret As Boolean = False

            Dim tmppath As String = System.IO.Path.GetTempPath

            ' Strings2Delete is made an empty array so that the cleanup loop after filling can
            ' read its Length.
            If Strings2Delete Is Nothing Then

                Dim arr() As String = {}

                Strings2Delete = arr
            End If

            ' A caller template that does not exist is dropped, so the embedded template is used
            ' instead.
            If Not DocxTemplatePath = "" Then
                If Not File.Exists(DocxTemplatePath) Then DocxTemplatePath = ""
            End If

            If DocxTemplatePath = "" Then DocxTemplatePath = DocXTemplate_Path

            ' If the property returned "", the resource is written out a second time directly.
            If DocxTemplatePath = "" Then

                If Not tmppath = "" Then
                    If Right(tmppath, 1) <> "\" Then tmppath += "\"

                    DocxTemplatePath = tmppath + "AlviNia_Template.docx"

                    If File.Exists(DocxTemplatePath) Then File.Delete(DocxTemplatePath)

                    File.WriteAllBytes(DocxTemplatePath, My.Resources.template)
                End If
            End If

            ' ret turns True only when the XML file exists and the fresh instance accepts the key.
            ' Every later step depends on zf, which is loaded here.
            If Not XMLPath = "" Then
                If File.Exists(XMLPath) Then

                    ' define KOSIT
                    Dim KOSIT As New XML
                    KOSIT._licensed = _licensed

                    ' The XML is loaded only when the fresh instance, which takes this instance's
                    ' licence state, accepts the given key. Otherwise ret stays False and the
                    ' function returns False.
                    If KOSIT.Licensed(Licensekey) Then

                        KOSIT.isKOSIT = False

                        KOSIT.is_KOSIT = False

                        KOSIT.FillZUGFeRD_Structure(XMLPath, "")

                        zf = KOSIT.ZUGFeRD_Structure

                        ret = True
                    End If
                End If
            End If

            ' From here on, each early exit returns False. Last_Error is set only when it is
            ' empty, so an earlier message is kept.
            CreateDocFromXML = False

            If Not ret Then
                If Last_Error = "" Then
                    Last_Error = "Could not load Data from XML"
                End If
                Exit Function
            End If

            If Trim(OutputDocPath) = "" Then
                If Last_Error = "" Then Last_Error = "No Output PDF specified"
                Exit Function
            End If

            ' The extension is the text after the last dot, lower-cased: "Invoice.PDF" gives
            ' "pdf". A name with no dot, such as "out", yields "out" and is rejected.
            ext = LCase(Trim(Split(OutputDocPath, ".")(UBound(Split(OutputDocPath, ".")))))

            If Not ext = "docx" And Not ext = "pdf" Then
                If Last_Error = "" Then Last_Error = "Output must be docx or pdf"
                Exit Function
            End If


            ' This is the same key resolution order as the merge path (argument, LicenseString,
            ' PlainHelper), without the registry lookup.
            If Trim(Licensekey) = "" Then Licensekey = LicenseString

            ' check global registered license
            If Trim(Licensekey) = "" Then Licensekey = PlainHelper.DotNetLicenseKey

            If Trim(PlainHelper.DotNetLicenseKey) = "" And Not Licensekey = "" Then PlainHelper.DotNetLicenseKey = Licensekey

            If Trim(LicenseString) = "" And Not Licensekey = "" Then LicenseString = Licensekey

            If Not Me._licensed Then
                If Not Licensekey = "" Then

                    If Licensed(Licensekey) Then

                        LicenseString = Licensekey

                        PlainHelper.DotNetLicenseKey = Licensekey
                    End If
                End If
            End If

            If Trim(DocxTemplatePath) = "" Then
                If Last_Error = "" Then Last_Error = "No docx template specified"
                Exit Function
            End If

            If Not File.Exists(DocxTemplatePath) Then
                If Last_Error = "" Then Last_Error = "Could not find docx template"
                Exit Function
            End If

            ' The call continues if the key is accepted now or this instance was already licensed.
            If Not Licensed(Licensekey) And Not _licensed Then
                If Last_Error = "" Then Last_Error = "Not licensed"
                Exit Function
            End If

            SendPing(Licensekey)

            ' The template is opened with the resolved key. The four Docx_* helpers below then
            ' write buyer, seller, meta and item data into this same document object.
            doc = New LorbeLio.docx(DocxTemplatePath, Licensekey, True)

            If doc Is Nothing Then

                If Last_Error = "" Then Last_Error = "Could not create docx object"
                Exit Function
            End If

            ' fill in values

            ' customer/buyer

            Docx_Buyer(zf, doc, ConverDecimalDot2Comma)

            ' supplier/seller

            Docx_Seller(zf, doc, ConverDecimalDot2Comma)

            ' other meta

            Docx_Meta(zf, doc, ConverDecimalDot2Comma)

            ' items

            Docx_items(zf.TradeItems, zf, doc, ConverDecimalDot2Comma)

            ' Each entry in Strings2Delete is replaced with empty text in the document. The array
            ' is then emptied so the next call starts with none.
            If Not Strings2Delete Is Nothing Then

                If Not Strings2Delete.Length = 0 Then
                    For i = LBound(Strings2Delete) To UBound(Strings2Delete)
                        doc.ReplaceText(Strings2Delete(i), "")
                    Next
                    ReDim Preserve Strings2Delete(-1)
                End If
            End If

            ' The document is saved under the requested name. For a .pdf target, the saved file is
            ' then reopened by MergeXMLIntoPDF.
            If doc.Save(OutputDocPath, DoOverWrite, Licensekey) Then

                If File.Exists(OutputDocPath) Then

                    If ext = "pdf" Then

                        ' The PDF is both input and output with overwrite True, so the XML and any
                        ' extra attachment are embedded into the file just saved. Success still
                        ' requires the file to exist afterwards.
                        If MergeXMLIntoPDF(XMLPath, OutputDocPath, OutputDocPath, True, AdditionalAttachment, Licensekey, "", "", "", "") Then

                            If File.Exists(OutputDocPath) Then
                                CreateDocFromXML = True
                            Else
                                CreateDocFromXML = False
                            End If
                        Else
                            CreateDocFromXML = False
                        End If

                        Exit Function
                    End If

                    CreateDocFromXML = True
                Else
                    If Last_Error = "" Then Last_Error = "Could not save outputfile"
                    Exit Function
                End If
            Else
                If Last_Error = "" Then Last_Error = "Could not save outputfile"
                Exit Function
            End If

        End SyncLock

        Err.Clear()

        Exit Function
    End Function

    ''' <summary>
    ''' Rewrites each quantity string in place and returns the same array reference. Commas become
    ''' dots, and a fraction made only of zeros is dropped: "2,00" gives "2", while "3,500" gives
    ''' "3.500". Only the text after the first dot is checked, and nothing is rounded.
    ''' </summary>
    Private Function NormalizeQuantity(ByRef Quantity() As String, Optional ByRef convertdottocomma As Boolean = False) As String()

        Dim i As Integer

        Dim q As String

        Dim vk As String
        Dim nk As String

        ' On Error Resume Next

        NormalizeQuantity = Quantity

        For i = 0 To Quantity.Length - 1

            q = Quantity(i)

            ' Spaces anywhere in the value are removed, so "1 000" gives "1000".
            q = q.Replace(" ", "").Trim

            If Not q Is Nothing Then
                If Not q.Trim = "" Then

                    If q.Contains(",") Then
                        q = q.Replace(",", ".")
                    End If

                    vk = ""
                    nk = ""

                    If q.Contains(".") Then

                        vk = Split(q, ".")(0)
                        nk = Split(q, ".")(1)

                        ' Example: "5.000" splits into "5" and "000". Removing the zeros leaves
                        ' "", so q becomes "5".
                        If nk.Replace("0", "") = "" Then
                            q = vk
                        End If
                    Else
                        vk = q
                    End If
                End If
            End If

            ' The dot-to-comma switch runs after normalisation, for example "3.500" becomes
            ' "3,500".
            If convertdottocomma Then q = Replace(q, ".", ",")


            Quantity(i) = q
        Next

        Err.Clear()
    End Function

    ''' <summary>
    ''' Rewrites each price string in place into a dot-decimal value rounded to at most two places,
    ''' optionally formatted the German way. It returns the same array reference. The thread culture
    ''' is set to en-US for the loop so that the PlainHelper conversions read dots as decimals, and
    ''' it is restored at the end.
    ''' </summary>
    Private Function NormalizePrice(ByRef price() As String, Optional ByRef ReplaceDecimalDotWithComma As Boolean = False) As String()

        Dim i As Integer

        Dim q As String

        Dim vk As String
        Dim nk As String

        Dim inputCulture As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim oldcult As Globalization.CultureInfo = Nothing

        ' On Error Resume Next

        oldcult = System.Threading.Thread.CurrentThread.CurrentCulture

        System.Threading.Thread.CurrentThread.CurrentCulture = inputCulture

        ' if both a comma and dot exist, the last is the most likely decimal sign
        NormalizePrice = price

        For i = 0 To price.Length - 1

            q = price(i)

            ' When both separators appear, the one that occurs last is taken as the decimal sign.
            ' "1.234,56" becomes "1234.56" and "1,234.56" becomes "1234.56".
            If q.Contains(",") And q.Contains(".") Then
                If q.Contains(",") AndAlso q.LastIndexOf(",") > q.LastIndexOf(".") Then

                    q = q.Replace(".", "")
                    q = q.Replace(",", ".")
                ElseIf q.Contains(".") AndAlso q.LastIndexOf(".") > q.LastIndexOf(",") Then
                    q = q.Replace(",", "")
                End If
            End If

            If q.Contains(",") And q.Contains(".") Then
                Continue For
            ElseIf q.Contains(",") Then
                q = q.Replace(",", ".")
            End If


            q = q.Replace(" ", "").Trim

            If Not q Is Nothing Then
                If Not q.Trim = "" Then

                    vk = ""
                    nk = ""

                    If q.Contains(".") Then

                        vk = Split(q, ".")(0)
                        nk = Split(q, ".")(1)

                        ' More than two decimals are rounded to two through Str2Double and
                        ' Double2Str. Any comma in the result is turned back into a dot.
                        If nk.Length > 2 Then
                            q = PlainHelper.Double2Str(Math.Round(PlainHelper.Str2Double(q), 2), 2)

                            If q.Contains(",") Then q = q.Replace(",", ".")
                        End If
                    Else
                        vk = q
                    End If
                End If
            End If

            ' With the switch on, the dot becomes a comma and the value is parsed as de-DE. It is
            ' then formatted with group separators while keeping its decimal count: "1234.56"
            ' gives "1234,56", dd = 2, format "N2", result "1.234,56".
            If ReplaceDecimalDotWithComma Then
                q = Replace(q, ".", ",")


                ' to make sure we use a comma in the price and keep its decimal positions
                Dim instance As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("de-DE")

                Dim dd As Integer = 0

                If q.Contains(",") Then
                    ' dd counts the digits after the comma: "12,5" gives 4 - 2 - 1 = 1. Without a
                    ' comma dd stays 0, so "1234" is formatted "N0" as "1.234".
                    dd = q.Length - q.IndexOf(",") - 1
                End If

                Dim pp As Double
                Dim fmt As String

                If Double.TryParse(q, Globalization.NumberStyles.Any, instance, pp) Then
                    fmt = "N" & dd
                    q = pp.ToString(fmt, instance)
                End If
            End If

            price(i) = q
        Next

        ' The caller's culture is restored so that the en-US setting does not leak to other code
        ' on this thread.
        System.Threading.Thread.CurrentThread.CurrentCulture = oldcult

        Err.Clear()
    End Function

End Class
End Namespace
