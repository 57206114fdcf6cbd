' Holds one invoice model (ZUGFeRDData) and the settings used to read and write it as XML, and
' exposes it to COM under fixed identifiers. Each constructor switches the culture to en-US, adds
' an AppDomain unhandled-exception handler, picks the invoice standard, and works out whether the
' instance is licensed. Licensing is granted either by the name of the calling executable or by a
' key that LicKey classifies as a ZUGFeRD product. A granted key is stored in PlainHelper, which
' later instances fall back to. Callers read payment terms by first asking TradePaymentTermsCount
' and then calling TradePaymentTerm with indexes below that count.
Imports System.Xml
Imports JalroMex.NET
Imports System.Globalization
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.CodeDom.Compiler

Namespace AlviNia
    <System.Serializable()>
    <ComClass(XML.ClassId, XML.InterfaceId, XML.EventsId)>
    <System.Runtime.InteropServices.ComVisible(True)>
    Partial Public Class XML
        Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable


#Region "Vars"
        ''' <summary>
        ''' These three GUIDs are passed to the ComClass attribute and give the COM class, its
        ''' interface and its event interface fixed identities, so changing any of them breaks
        ''' existing COM registrations and clients.
        ''' </summary>
        Public Const ClassId As String = "869696A9-48E1-4c45-B28F-2ECE68505B6A"
        Public Const InterfaceId As String = "06584123-BA3C-4513-81F9-EB61A50262A8"
        Public Const EventsId As String = "03C040BC-FE37-4fee-A950-B88B0F31D5BF"
        Private disposed As Boolean = False


        ''' <summary>
        ''' Starts as xInvoice, but the licence-key constructors overwrite it with ZUGFeRD as their
        ''' last step; only the parameterless constructor leaves it at xInvoice.
        ''' </summary>
        Private ZUGFeRD_Version As iXML.ZUGFeRDVersion = iXML.ZUGFeRDVersion.xInvoice
        ''' <summary>
        ''' Constructors always set this together with isKOSIT, so the two flags change as a pair.
        ''' </summary>
        Private is_KOSIT As Boolean = False

        Private PDFFileName As String = ""
        Private pdf As JalroMex.NET.PDF = Nothing
        Private PDFFileAttachments() As JalroMex.NET.PDF.File_Attachment
        Private _OwnerPass As String = ""
        Private AdditionalFiles() As String = New String() {}

        ''' <summary>
        ''' Used only to classify a license key through LicenseProduct; the product it reports
        ''' decides whether the key licenses this instance.
        ''' </summary>
        Private LK As New LicKey("LICENSE_PASSPHRASE")
        ''' <summary>
        ''' Set to True either by a matching calling-executable name or by a key of product ZUGFeRD
        ''' or ZUGFeRDsdk; it is Friend so the other parts of the assembly can read it.
        ''' </summary>
        Friend _licensed As Boolean = False
        Private Const isRC As Boolean = False

        Private Const Prefix As String = "rsm"
        ''' <summary>
        ''' Each mutable namespace field starts from its "1" constant, while the matching "2"
        ''' constants hold the CrossIndustryInvoice/":100" alternatives.
        ''' </summary>
        Private PrefixURI As String = PrefixURI1
        Private Const PrefixURI1 As String = "urn:ferd:CrossIndustryDocument:invoice:1p0"
        Private Const PrefixURI2 As String = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100"
        Private Const PrefixA As String = "a"
        Private Const PrefixAURI2 As String = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100"
        Private Const PrefixQDT As String = "qdt"
        Private Const PrefixQDTURI1 As String = "urn:un:unece:uncefact:data:standard:QualifiedDataType:10"
        Private Const PrefixQDTURI2 As String = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100"
        Private Prefixxs As String = Prefixxs1
        Private Const Prefixxs1 As String = "xsi"
        Private Const Prefixxs2 As String = "xs"
        Private PrefixxsURI As String = PrefixxsURI1
        Private Const PrefixxsURI1 As String = "http://www.w3.org/2001/XMLSchema-instance"
        Private Const PrefixxsURI2 As String = "http://www.w3.org/2001/XMLSchema"
        Private Const PrefixRAM As String = "ram"
        Private PrefixRAMURI As String = PrefixRAMURI1
        Private Const PrefixRAMURI1 As String = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12"
        Private Const PrefixRAMURI2 As String = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100"
        Private Const PrefixUDT As String = "udt"
        Private PrefixUDTURI As String = PrefixUDTURI1    'urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15
        Private Const PrefixUDTURI1 As String = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15"
        Private Const PrefixUDTURI2 As String = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100"
        Private SpecifiedDocumentContextParameterSTR As String = "urn:ferd:CrossIndustryDocument:invoice:"

        ''' <summary>
        ''' Public, so COM and .NET callers can read and change the invoice model directly;
        ''' TradePaymentTerm and the profile constructor work on this same instance.
        ''' </summary>
        Public ZUGFeRDData As iXML.ZUGFeRD
        Private Version As String = "1p0"
        Public Last_Error As String = ""
        Public Last_Error_Code As Integer = 0
        Private XmlDocumentWalkerLocker As Long = 0
        Private LicenseString As String = ""
        Public SaveDebugStr As String = ""
        Private DoSaveDebug As Boolean = False
        Private IsBasicCompliantResult As String = ""

        ''' <summary>
        ''' Together with LastAddedTradeItemID, this is returned unchanged by the
        ''' LastAddedTrade_Item and LastAddedTrade_ItemID properties at the end of the class.
        ''' </summary>
        Private LastAddedTradeItem As iXML.TradeItem
        Private LastAddedTradeItemID As Integer = 0
        Private LineIDs As Collection = New Collection ' list of previously added TradeItem Numbers
        Private LineIDCounter As Integer = 0

        Private ASIIOnSave As Boolean = False
        Private NoUTF8 As Boolean = True
        Private DocType As String = ""
        Public isUBL As Boolean = False
        Public EightAfterKommaDigitsfor4 As Boolean = False
        ''' <summary>
        ''' The profile constructor copies this into GuidelineSpecifiedDocumentContextParameterSTR
        ''' only when the value contains a colon; Nothing or a value without a colon is ignored.
        ''' </summary>
        Public forecedGuidelineSpecifiedDocumentContextParameter As String = ""
        Public Strings2Delete() As String = New String() {}
        Public LastSavedXML As String = ""
        Private XeroCache As String = ""

        ''' <summary>
        ''' Handles the Xero-IDE which changes the culture to de-CH when the XML-namespace of ubl is loaded. This var backups the culture which was as on class init in ApplyLocale("en-US").
        ''' </summary>
        ''' <remarks></remarks>
        Private LocaleBackup As System.Globalization.CultureInfo = Nothing
        Private LocaleSet As Boolean = False
        Private LastGetZUGFeRD_XMLfromPDFLength As Integer = 0
        Private llcach As Boolean = False
        Private lastpingstring As String = ""
        Private lastquery As String = ""
        Private ReadOnly rng As New Random()
        Private lastBuildTelemetryDnsQuery As String = ""
        Public asdf As Object = New Object
        Private _errors As List(Of String)
#End Region 'Vars

        ''' <summary>
        ''' Every constructor subscribes this handler with AddHandler and nothing here removes it,
        ''' so with N instances created it runs N times per unhandled exception. All it does is
        ''' clear the VB Err object.
        ''' </summary>
        Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
            Err.Clear()
        End Sub

        Public Sub New(ByVal LicenseKey As String, Optional ByRef ZUGFeRDInvoiceStandard As iXML.ZUGFeRDVersion = iXML.ZUGFeRDVersion.xInvoice)
            ' With On Error Resume Next, any failing step is skipped and construction carries on,
            ' so an instance is always returned; the final Err.Clear hides whatever failed.
            On Error Resume Next
            ApplyLocale("en-US")
            Err.Clear()
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
            Dim callingExe As String = LCase(Trim(LicKey.Calling_exe))
            Dim product As LicKey.Products = LicKey.Products.unknown
            PlainHelper.LogFileName = "ZUGFeRD.log"
            If LicenseKey Is Nothing Then
                LicenseKey = ""
            End If
            ' The keyword "kosit" is matched case-insensitively after trimming. It is not a key:
            ' it clears the key, sets both KOSIT flags and forces the standard to xInvoice, and
            ' because the parameter is ByRef, a variable the caller passed in also becomes
            ' xInvoice.
            If LicenseKey.Trim().ToLower() = "kosit" Then
                LicenseKey = ""
                is_KOSIT = True
                isKOSIT = True
                ZUGFeRDInvoiceStandard = iXML.ZUGFeRDVersion.xInvoice
            ElseIf LicenseKey.Trim() <> "" Then
                ' Any other non-empty key pings before it has been validated; the profile
                ' constructor pings only after validation and passes the key along.
                SendPing("")
            End If
            ' "auto" resolves to ZUGFeRD; any other explicit standard is kept, and xInvoice
            ' additionally sets the KOSIT flags.
            If ZUGFeRDInvoiceStandard <> iXML.ZUGFeRDVersion.auto Then
                ZUGfeRDStandard = ZUGFeRDInvoiceStandard
                If ZUGFeRDInvoiceStandard = iXML.ZUGFeRDVersion.xInvoice Then
                    is_KOSIT = True
                    isKOSIT = True
                End If
            Else
                ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
            End If
            ' Key fallback order: the argument, then this instance's LicenseString, then the
            ' shared PlainHelper.DotNetLicenseKey, which a previously licensed instance may have
            ' stored.
            If Trim(LicenseKey) = "" Then
                LicenseKey = LicenseString
            End If
            If Trim(LicenseKey) = "" Then
                LicenseKey = PlainHelper.DotNetLicenseKey
            End If
            ' Needed because the PlainHelper fallback may be Nothing; VB's Trim turns Nothing into
            ' "", so the later Trim checks still behave.
            If LicenseKey IsNot Nothing Then
                ' Strips spaces, single quotes and double quotes in that order. Example: " 'AB CD'
                ' " loses its spaces to become "'ABCD'" and then its quotes to become "ABCD".
                If LicenseKey.Contains(" ") Then
                    LicenseKey = Replace(LicenseKey, " ", "").Trim()
                End If
                If LicenseKey.Contains("'") Then
                    LicenseKey = Replace(LicenseKey, "'", "").Trim()
                End If
                If LicenseKey.Contains("""") Then
                    LicenseKey = Replace(LicenseKey, """", "").Trim()
                End If
            End If
            ' callingExe is already lower-case, so each check is a case-insensitive substring
            ' test. Any match licenses the instance whatever the key is, and sets the same
            ' license-cache value that a valid key sets.
            If InStr(LCase(callingExe), "convert2pdfa") > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("AlviNia_GUI")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexViewer")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            ' "pdfviewer" is also a substring of "jalromexviewer", so this check covers that
            ' name too.
            If InStr(LCase(callingExe), LCase("PDFViewer")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexEditor")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexEdit")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            ' Only ZUGFeRD or ZUGFeRDsdk products grant the licence. A granted key is kept in
            ' LicenseString and in PlainHelper.DotNetLicenseKey for later instances; a key of any
            ' other product leaves _licensed unchanged.
            If Trim(LicenseKey) <> "" Then
                LicenseKey = Replace(LicenseKey.ToUpper(), " ", "")
                product = LK.LicenseProduct(LicenseKey, False)
                If product = LicKey.Products.ZUGFeRD Or product = LicKey.Products.ZUGFeRDsdk Then
                    LicenseString = LicenseKey
                    PlainHelper.DotNetLicenseKey = LicenseKey
                    _licensed = True
                    PlainHelper.SetLicenseCache("47110815")
                End If
            End If
            ' Runs after the standard selection above, so the choice made there only affects
            ' ZUGfeRDStandard and the KOSIT flags, not this field.
            ZUGFeRD_Version = iXML.ZUGFeRDVersion.ZUGFeRD
            Err.Clear()
        End Sub

        ''' <summary>
        ''' The keyless constructor relies only on the calling-executable name for licensing, and it
        ''' fixes the instance to xInvoice with both KOSIT flags set.
        ''' </summary>
        Public Sub New()
            On Error Resume Next
            ApplyLocale("en-US")
            Err.Clear()
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
            Dim callingExe As String = LCase(Trim(LicKey.Calling_exe))
            PlainHelper.LogFileName = "ZUGFeRD.log"
            If InStr(LCase(callingExe), "convert2pdfa") > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("AlviNia_GUI")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexViewer")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexEditor")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexEdit")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("PDFViewer")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
            is_KOSIT = True
            isKOSIT = True
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Same flow as the licence-key constructor except that there is no "kosit" keyword and no
        ''' stripping of quotes. It also writes the profile and test indicator into ZUGFeRDData.
        ''' </summary>
        Public Sub New(ByVal ProfileType As iXML.ZUGFeRDProfile, Optional ByVal TestIndicator As Boolean = False, Optional ByVal LicenseKey As String = "", Optional ByRef ZUGFeRDInvoiceStandard As iXML.ZUGFeRDVersion = iXML.ZUGFeRDVersion.xInvoice)
            On Error Resume Next
            ApplyLocale("en-US")
            Err.Clear()
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
            Dim callingExe As String = LCase(Trim(LicKey.Calling_exe))
            Dim product As LicKey.Products = LicKey.Products.unknown
            PlainHelper.LogFileName = "ZUGFeRD.log"
            If ZUGFeRDInvoiceStandard <> iXML.ZUGFeRDVersion.auto Then
                ZUGfeRDStandard = ZUGFeRDInvoiceStandard
                If ZUGFeRDInvoiceStandard = iXML.ZUGFeRDVersion.xInvoice Then
                    is_KOSIT = True
                    isKOSIT = True
                End If
            Else
                ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD
            End If
            ' LicenseString is still "" at this point in a new instance, so in practice the
            ' fallback goes to PlainHelper.DotNetLicenseKey.
            If Trim(LicenseKey) = "" Then
                LicenseKey = LicenseString
            End If
            If Trim(LicenseKey) = "" Then
                LicenseKey = PlainHelper.DotNetLicenseKey
            End If
            If InStr(LCase(callingExe), "convert2pdfa") > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("AlviNia_GUI")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexViewer")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexEditor")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("JalroMexEdit")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If InStr(LCase(callingExe), LCase("PDFViewer")) > 0 Then
                _licensed = True
                PlainHelper.SetLicenseCache("47110815")
            End If
            If Trim(LicenseKey) <> "" Then
                LicenseKey = Replace(LicenseKey.ToUpper(), " ", "")
                product = LK.LicenseProduct(LicenseKey, False)
                If product = LicKey.Products.ZUGFeRD Or product = LicKey.Products.ZUGFeRDsdk Then
                    LicenseString = LicenseKey
                    ' Pings only once the key has been classified as a ZUGFeRD product, and passes
                    ' the key along.
                    SendPing(LicenseKey)
                    _licensed = True
                    PlainHelper.DotNetLicenseKey = LicenseKey
                    PlainHelper.SetLicenseCache("47110815")
                End If
            End If
            ZUGFeRD_Version = iXML.ZUGFeRDVersion.ZUGFeRD
            ' Runs after the licence checks and, under On Error Resume Next, even if an earlier
            ' step failed; a failure here skips only this line.
            ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = ProfileType
            If forecedGuidelineSpecifiedDocumentContextParameter IsNot Nothing Then
                If forecedGuidelineSpecifiedDocumentContextParameter.Contains(":") Then
                    ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameterSTR = forecedGuidelineSpecifiedDocumentContextParameter
                End If
            End If
            ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator = TestIndicator
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Returns 0 when the terms array is Nothing, so callers can loop from 0 to count - 1
        ''' without checking for Nothing themselves.
        ''' </summary>
        Public ReadOnly Property TradePaymentTermsCount() As Integer
            Get
                Dim termCount As Integer = 0
                If ZUGFeRDData.TradeSettlement.TradePaymentTerms IsNot Nothing Then
                    Try
                        termCount = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
                    Catch ex As Exception
                        termCount = 0
                    End Try
                End If
                Return termCount
            End Get
        End Property

        ''' <summary>
        ''' Every output is reset to "" first, so an index at or past the count returns only empty
        ''' strings; for example, with 2 terms, Index 2 yields all "". A negative index throws, the
        ''' empty Catch swallows the exception, and the already-cleared values are returned.
        ''' </summary>
        Public Sub TradePaymentTerm(ByVal Index As Integer, ByRef Description As String, Optional ByRef ActualDiscountAmount As String = "", Optional ByRef CalculationPercent As String = "", Optional ByRef DirectDebitMandateID As String = "", Optional ByRef BasisDateTime As String = "", Optional ByRef BasisPeriod As String = "", Optional ByRef DueDate As String = "", Optional ByVal DiscountBasisAmount As String = "") Implements iXML.TradePaymentTerm
            Try
                Dim termCount As Integer = 0
                Description = ""
                ActualDiscountAmount = ""
                CalculationPercent = ""
                DirectDebitMandateID = ""
                BasisPeriod = ""
                BasisDateTime = ""
                DueDate = ""
                DiscountBasisAmount = ""
                If ZUGFeRDData.TradeSettlement.TradePaymentTerms IsNot Nothing Then
                    termCount = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
                    If termCount > 0 AndAlso Index < termCount Then
                        ' Reading also normalizes the stored model: each member that is Nothing is
                        ' overwritten with "" in ZUGFeRDData before it is copied out, so a read
                        ' changes what a later save sees.
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).Description Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).Description = ""
                        End If
                        Description = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).Description
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DirectDebitMandateID Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DirectDebitMandateID = ""
                        End If
                        DirectDebitMandateID = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DirectDebitMandateID
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_Date Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_Date = ""
                        End If
                        DueDate = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_Date
                        ' The DueDate format is normalized in the model but is not returned to the
                        ' caller; the BasisDateTime format below is handled the same way.
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_DateFormat Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_DateFormat = ""
                        End If
                        ' The order of these steps does not matter, because each member is
                        ' normalized and then copied out on its own; a new output can be added the
                        ' same way.
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisAmount Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisAmount = ""
                        End If
                        DiscountBasisAmount = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisAmount
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.ActualDiscountAmount Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.ActualDiscountAmount = ""
                        End If
                        ActualDiscountAmount = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.ActualDiscountAmount
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_Date Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_Date = ""
                        End If
                        BasisDateTime = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_Date
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_DateFormat Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_DateFormat = ""
                        End If
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisPeriod Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisPeriod = ""
                        End If
                        BasisPeriod = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.BasisPeriod
                        If ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.CalculationPercent Is Nothing Then
                            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.CalculationPercent = ""
                        End If
                        CalculationPercent = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).ApplicableTradePaymentDiscountTerms.CalculationPercent
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the stored ID as it stands, which is 0 until something assigns the field.
        ''' </summary>
        Public ReadOnly Property LastAddedTrade_ItemID() As Integer
            Get
                On Error Resume Next
                Return LastAddedTradeItemID
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored item as it stands, with no copy made and no check applied.
        ''' </summary>
        Public ReadOnly Property LastAddedTrade_Item() As iXML.TradeItem
            Get
                On Error Resume Next
                Return LastAddedTradeItem
            End Get
        End Property

    End Class
End Namespace
