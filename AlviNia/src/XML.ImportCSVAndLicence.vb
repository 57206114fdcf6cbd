Option Explicit On
Option Strict On
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Security.Cryptography.Xml

Imports System
Imports System.Security.Cryptography

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Formatters

Namespace AlviNia
Partial Public Class XML
    Implements iXML
 Implements Runtime.Serialization.ISerializable, IDisposable



    Public Function ImportCSV(Optional ByRef SellerPath As String = "", Optional ByRef BuyerPath As String = "", Optional ByRef ItemsPath As String = "", Optional ByRef TotalsPath As String = "", Optional ByRef AllowancesPath As String = "", Optional SeperatorChar As String = ",", Optional ImportCharacterSet As String = "", Optional ByVal deliverto As String = "", Optional ByVal deliverfrom As String = "") As Boolean Implements iXML.ImportCSV
        ' seperator char to use , or ; or TAB
        Dim IRET As Boolean = False
        Dim businessprozesscontext As String = ""
        Dim guidelineinstanceid As String = ""
        Me.forecedGuidelineSpecifiedDocumentContextParameter = ""
        Try


            Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
            Me.is_KOSIT = True
            Me.isKOSIT = True
        Catch ex As Exception

        End Try



        Try
            If SellerPath Is Nothing Then SellerPath = ""
            If BuyerPath Is Nothing Then BuyerPath = ""
            If ItemsPath Is Nothing Then ItemsPath = ""
            If TotalsPath Is Nothing Then TotalsPath = ""
            If AllowancesPath Is Nothing Then AllowancesPath = ""
            If deliverto Is Nothing Then deliverto = ""
            If deliverfrom Is Nothing Then deliverfrom = ""
            If ImportCharacterSet Is Nothing Then ImportCharacterSet = ""
            If ImportCharacterSet.Trim() = "" Then ImportCharacterSet = "utf8"

            Dim cv As New csvimporter(SellerPath, BuyerPath, ItemsPath, TotalsPath, AllowancesPath, SeperatorChar, ImportCharacterSet, deliverto, deliverfrom)

            If Not cv Is Nothing Then
                IRET = True
                Me.Document_Language = cv.TotalsItem("LanguageID")
                If Me.Document_Language Is Nothing Then Me.Document_Language = ""
                If Me.Document_Language.Trim() = "" Then Me.Document_Language = ""


                Dim newDocumentCurrencycode As String = cv.TotalsItem("currency")
                If newDocumentCurrencycode Is Nothing Then newDocumentCurrencycode = ""
                If newDocumentCurrencycode.Trim() = "" Then newDocumentCurrencycode = "EUR"
                Dim InvoiceID As String = cv.TotalsItem("invoiceid")
                Dim InvoiceNote As String = cv.TotalsItem("InvoiceNote")
                Dim invoicedate As String = cv.TotalsItem("invoicedate")
                If InvoiceID Is Nothing Then InvoiceID = ""
                If InvoiceNote Is Nothing Then InvoiceNote = ""

                If invoicedate Is Nothing Then invoicedate = ""
                If Not invoicedate = "" Then

                    If invoicedate.ToLower().Trim() = "today" Then
                        invoicedate = DateTime.Now.ToString("yyyyMMdd")
                        cv.TotalsItem("invoicedate") = invoicedate
                    End If
                Else
                    invoicedate = DateTime.Now.ToString("yyyyMMdd")
                    cv.TotalsItem("invoicedate") = invoicedate
                End If

                Me.CreateInvoice(InvoiceID, InvoiceNote, invoicedate, TodayDate.Document_DateFormat, "", Me.Document_Language, newDocumentCurrencycode)

                Me.InvoiceCurrencyCode = newDocumentCurrencycode
                Me.Document_ID = InvoiceID
                Try
                    Dim doctype As String = cv.TotalsItem("type")
                    If doctype Is Nothing Then doctype = "380"
                    If doctype.Trim() = "" Then doctype = "380"
                    Me.Document_Type = CType(CType(doctype, Long), iXML.DocumentType)
                Catch ex As Exception
                    Me.Document_Type = iXML.DocumentType.Invoice
                End Try
                Dim leitwegIdText As String
                Dim BuyerReference As String
                Try
                    leitwegIdText = cv.TotalsItem("leitwegid")
                    BuyerReference = cv.TotalsItem("BuyerReference".ToLower())
                    If leitwegIdText Is Nothing Then leitwegIdText = ""
                    If BuyerReference Is Nothing Then BuyerReference = ""

                    If leitwegIdText.Trim() = "" Then leitwegIdText = ""
                    If BuyerReference.Trim() = "" Then BuyerReference = ""
                    If Not BuyerReference = "" Then Me.BuyerReference = BuyerReference.Trim()
                    If Not leitwegIdText = "" Then Me.LeitwegID = leitwegIdText.Trim()
                Catch ex As Exception
                    Me.Document_Type = iXML.DocumentType.Invoice
                End Try

                businessprozesscontext = cv.TotalsItem("BusinessProcessSpecifiedDocumentContextParameter")
                If businessprozesscontext Is Nothing Then businessprozesscontext = ""
                If businessprozesscontext.Length < 5 Then
                    businessprozesscontext = ""
                Else
                    If businessprozesscontext.Contains(":") Then
                        Me.BusinessProcessSpecifiedDocumentContextParameter = businessprozesscontext
                        Me.isKOSIT = True
                        Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
                        If Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.basic Then
                            Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.comfort
                        End If
                    End If
                End If

                guidelineinstanceid = cv.TotalsItem("GuidelineSpecifiedDocumentContextParameter")
                If guidelineinstanceid Is Nothing Then guidelineinstanceid = ""
                If guidelineinstanceid.Length > 5 Then
                    If guidelineinstanceid.Contains(":") Then
                        Me.forecedGuidelineSpecifiedDocumentContextParameter = guidelineinstanceid
                        Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameterSTR = Me.forecedGuidelineSpecifiedDocumentContextParameter
                    End If
                End If
                If Me.BusinessProcessSpecifiedDocumentContextParameter.Trim() = "" Then
                    If Me.isKOSIT Then
                        Me.BusinessProcessSpecifiedDocumentContextParameter = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
                    End If
                End If
                If Not InvoiceNote = "" Then
                    Dim InvoiceNoteCode As String = cv.TotalsItem("InvoiceNoteCode")
                    If InvoiceNoteCode Is Nothing Then InvoiceNoteCode = ""
                    If Not InvoiceNoteCode.Trim() = "" Then
                        ZUGFeRDData.HeaderExchangedDocument.Document_Note(0).SubjectCode = InvoiceNoteCode
                    End If
                End If
                Try
                    Dim geninfo As String = cv.TotalsItem("GenericInfo")
                    If geninfo Is Nothing Then geninfo = ""
                    If Not geninfo.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(geninfo.Trim(), "AAI")
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim PriceConditions As String = cv.TotalsItem("PriceConditions")
                    If PriceConditions Is Nothing Then PriceConditions = ""
                    If Not PriceConditions.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(PriceConditions.Trim(), "AAK")
                    End If
                Catch ex As Exception

                End Try


                Try
                    Dim GenericComment As String = cv.TotalsItem("GenericComment")
                    If GenericComment Is Nothing Then GenericComment = ""
                    If Not GenericComment.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(GenericComment.Trim(), "SUR")
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim RegulatoryInformation As String = cv.TotalsItem("RegulatoryInformation")
                    If RegulatoryInformation Is Nothing Then RegulatoryInformation = ""
                    If Not RegulatoryInformation.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(RegulatoryInformation.Trim(), "REG")
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim LegalInformation As String = cv.TotalsItem("LegalInformation")
                    If LegalInformation Is Nothing Then LegalInformation = ""
                    If Not LegalInformation.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(LegalInformation.Trim(), "ABL")
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim TAXInformation As String = cv.TotalsItem("TAXInformation")
                    If TAXInformation Is Nothing Then TAXInformation = ""
                    If Not TAXInformation.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(TAXInformation.Trim(), "TXD")
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim CustomsInformation As String = cv.TotalsItem("CustomsInformation")
                    If CustomsInformation Is Nothing Then CustomsInformation = ""
                    If Not CustomsInformation.Trim() = "" Then
                        Me.Add_Invoice_Document_Note(CustomsInformation.Trim(), "CUS")
                    End If
                Catch ex As Exception

                End Try
                Me.addbuyerseller(cv, True)
                Me.addbuyerseller(cv, False)
                Me.adddelivertofrom(cv, True)
                Me.adddelivertofrom(cv, False)
                Me.AddTotals(cv)
                Me.AddAllowances(cv)
                Me.AddItems(cv)

            End If
        Catch ex As Exception
            IRET = False
        End Try
        Try
            Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.xInvoice
            If Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended Then
                Me.isKOSIT = False
            Else
                Me.isKOSIT = True
            End If
            Me.UseASIIOnSave = False

            Me.SaveWithoutUTF8Header = True


        Catch ex As Exception

        End Try
        Return IRET

    End Function
    Public Property Exchanged_Document_Context As iXML.ExchangedDocumentContext Implements iXML.Exchanged_Document_Context
        Get
            Return Me.ZUGFeRDData.SpecifiedExchangedDocumentContext
        End Get
        Set(value As iXML.ExchangedDocumentContext)
            'No SET
        End Set
    End Property

    Public Property ZUGFeRD_Profile As iXML.ZUGFeRDProfile Implements iXML.ZUGFeRD_Profile
        Get
            On Error Resume Next
            Dim Profile As iXML.ZUGFeRDProfile = Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter
            Err.Clear()
            Return Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter
        End Get
        Set(value As iXML.ZUGFeRDProfile)
            On Error Resume Next
            If value = iXML.ZUGFeRDProfile.extended Then
                Me.isKOSIT = False
                Me.is_KOSIT = False
                Me.ZUGFeRDData.VersionProperties.IsKosit = False
            End If
            Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = value
            Err.Clear()
        End Set
    End Property

    Public Property ZUGFeRD_TestIndikator As Boolean Implements iXML.ZUGFeRD_TestIndikator
        Get
            Return Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator
        End Get
        Set(ByVal value As Boolean)
            Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator = value
        End Set
    End Property

    Public Sub AddFile2Attach(FilePath As String) Implements iXML.AddFile2Attach
        On Error Resume Next
        If AdditionalFiles Is Nothing Then Array.Resize(AdditionalFiles, 0)
        If FilePath Is Nothing = False Then
            If FilePath = "" = False Then
                If File.Exists(FilePath) Then
                    Array.Resize(AdditionalFiles, AdditionalFiles.Length + 1)
                    AdditionalFiles(AdditionalFiles.Length - 1) = FilePath
                End If
            End If
        End If
        Err.Clear()
    End Sub

    Public Property Files2Attach As String() Implements iXML.Files2Attach
        Get
            Return AdditionalFiles
        End Get
        Set(value As String())
            AdditionalFiles = value
        End Set
    End Property


    Public Sub DoStartupWork() Implements iXML.DoStartupWork
        On Error Resume Next
        Dim xPDF As New JalroMex.NET.PDF(False, "")
        xPDF.DoStartupWork()
        xPDF = Nothing
        Err.Clear()
    End Sub
    WriteOnly Property Licensekey As String Implements iXML.Licensekey
        Set(value As String)
            Try
                If value Is Nothing Then value = ""
                If value = "" = False Then
                    Me.Licensekey_old = value
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property


    Private WriteOnly Property Licensekey_old As String
        Set(value As String)
            On Error Resume Next
            Dim prod As LicKey.Products = LicKey.Products.unknown
            value = Replace(Replace(Trim(value), vbLf, ""), vbCr, "")
            If Not Trim(value) = "" Then
                Me.LicenseString = Replace(Replace(Trim(value), vbLf, ""), vbCr, "").ToUpper()
                If Not LicenseString Is Nothing Then
                    If LicenseString.Contains(" ") Then LicenseString = Replace(LicenseString, " ", "").Trim()
                    If LicenseString.Contains("'") Then LicenseString = Replace(LicenseString, "'", "").Trim()
                    If LicenseString.Contains(Chr(34)) Then LicenseString = Replace(LicenseString, Chr(34), "").Trim()
                End If

                prod = Me.LK.LicenseProduct(Me.LicenseString, False)
                If prod = LicKey.Products.ZUGFeRD Or prod = LicKey.Products.ZUGFeRDsdk Then
                    Me._licensed = True
                    PlainHelper.DotNetLicenseKey = Me.LicenseString
                    PlainHelper.SetLicenseCache("47110815")
                    Dim anzlizenz As Integer = LicKey.Licensed_User(Me.LicenseString, LicKey.Products.unknown)
                    If anzlizenz > 0 And PlainHelper.LicensedHighestCountCache < 1 Then
                        PlainHelper.LicensedHighestCountCache = anzlizenz
                    End If
                Else
                    PlainHelper.LicenseKey = Me.LicenseString
                    Me.LicenseString = "" 'reset as it is used in the tr4 com class and can mix up between OCR and ZUGFeRD
                End If
                Dim licensedState As Boolean = Me.Licensed(value)
            End If
            Err.Clear()
        End Set
    End Property


    ReadOnly Property Licensed(Optional LicenseKey As String = "") As Boolean
        Get
            Dim ret As Boolean = Me.llcach

            If ret = False Then
                Try
                    If LicenseKey Is Nothing Then LicenseKey = ""

                    ret = Me.Licensed_old(LicenseKey)
                    If ret = False Then
                        PlainHelper.DotNetLicenseKey = ""
                        If Not LicenseKey Is Nothing Then
                            If Not LicenseKey.Trim() = "" Then
                                LicKey.RemoveKey(LicenseKey.Trim())
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                Try
                    SendPing(LicenseKey)
                Catch ex As Exception

                End Try
            End If
            Me.llcach = ret
            Return ret


        End Get
    End Property

    Public Function is_Licensed(LicenseKey As String) As Boolean Implements iXML.is_Licensed
        Dim ret As Boolean = False

        Try

            If LicenseKey Is Nothing Then LicenseKey = ""

            ret = Me.Licensed_old(LicenseKey)

            If ret = False Then
                If LicenseKey.Trim() = "" = False Then
                    LicKey.RemoveKey(LicenseKey)
                End If

            End If
        Catch ex As Exception

        End Try
        Try
            SendPing(LicenseKey)
        Catch ex As Exception

        End Try
        Return ret
    End Function
    Private ReadOnly Property Licensed_old(Optional ByVal LicenseKey As String = "") As Boolean
        Get
            On Error Resume Next

            Dim prod As LicKey.Products = LicKey.Products.unknown
            Dim callingExeName As String = LCase(Trim(LicKey.Calling_exe))
            If Trim(LicenseKey) = "" Then LicenseKey = Me.LicenseString
            If Trim(LicenseKey) = "" Then LicenseKey = PlainHelper.DotNetLicenseKey

            If Not LicenseKey Is Nothing Then
                If LicenseKey.Contains(" ") Then LicenseKey = Replace(LicenseKey, " ", "").Trim()
                If LicenseKey.Contains("'") Then LicenseKey = Replace(LicenseKey, "'", "").Trim()
                If LicenseKey.Contains(Chr(34)) Then LicenseKey = Replace(LicenseKey, Chr(34), "").Trim()
            End If
            If InStr(LCase(callingExeName), "convert2pdfa") > 0 Then Me._licensed = True
            If InStr(LCase(callingExeName), LCase("JalroMexViewer")) > 0 Then Me._licensed = True
            If InStr(LCase(callingExeName), LCase("JalroMexEditor")) > 0 Then Me._licensed = True
            If InStr(LCase(callingExeName), LCase("JalroMexEdit")) > 0 Then Me._licensed = True
            If InStr(LCase(callingExeName), LCase("PDFViewer")) > 0 Then Me._licensed = True


            If Me._licensed = False Then
                LicenseKey = Replace(LicenseKey.ToUpper(), " ", "")
                prod = LK.LicenseProduct(LicenseKey, False)
                If prod = LicKey.Products.ZUGFeRD Or prod = LicKey.Products.ZUGFeRDsdk Or prod = LicKey.Products.PDFViewer Then
                    Me.LicenseString = LicenseKey
                    LicKey.Registry_LicenseCSV(prod, "", False) = CType(LicenseKey, String)
                    Me._licensed = True
                    PlainHelper.DotNetLicenseKey = LicenseKey
                    PlainHelper.SetLicenseCache("47110815")
                    Dim anzlizenz As Integer = LicKey.Licensed_User(LicenseKey, LicKey.Products.unknown)
                    If anzlizenz > 0 And PlainHelper.LicensedHighestCountCache < 1 Then
                        PlainHelper.LicensedHighestCountCache = anzlizenz
                    End If
                End If
            End If

            Return Me._licensed
            Err.Clear()
        End Get
    End Property


    Public Sub GetObjectData(Info As System.Runtime.Serialization.SerializationInfo, Context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        On Error Resume Next
        With Info
            .FullTypeName = "AlviNia.xml"
        End With
        Err.Clear()
    End Sub

    Public Sub Create_Invoice(InvoiceID As String, Optional InvoiceNote As String = "", Optional InvoiceDate As String = "", Optional InvoiceDateFormat As String = "", Optional InvoiceName_FreeText As String = "", Optional InvoiceLanguageID_2Letter_ISO As String = "", Optional CurrencyID As String = "") Implements iXML.Create_Invoice
        On Error Resume Next
        Dim retval As iXML.ZUGFeRD = Me.CreateInvoice(InvoiceID, InvoiceNote, InvoiceDate, InvoiceDateFormat, InvoiceName_FreeText, InvoiceLanguageID_2Letter_ISO, CurrencyID)
        Me.ZUGFeRDData = retval
        Err.Clear()
    End Sub

    Public Function CreateInvoiceObject(InvoiceID As String, Optional InvoiceNote As String = "", Optional InvoiceDate As String = "", Optional InvoiceDateFormat As String = "", Optional InvoiceName_FreeText As String = "", Optional InvoiceLanguageID_2Letter_ISO As String = "", Optional CurrencyID As String = "") As Object Implements iXML.CreateInvoiceObject
        Dim retval As Object = Nothing
        Try
            retval = Me.CreateInvoice(InvoiceID, InvoiceNote, InvoiceDate, InvoiceDateFormat, InvoiceName_FreeText, InvoiceLanguageID_2Letter_ISO, CurrencyID)
        Catch ex As Exception

        End Try
        Return retval
    End Function
End Class
End Namespace
