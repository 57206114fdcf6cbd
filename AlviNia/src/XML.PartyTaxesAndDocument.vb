' Part of the XML class that collects invoice data in the shared ZUGFeRDData structure: tax
' registrations for the invoicee, ship-to, ship-from, buyer and seller parties, plus document
' header fields, the buyer reference and the format version string. The five Add methods follow
' one pattern: count the existing entries, scan them for a matching tax number, and append a new
' entry only if it is not a duplicate and both inputs are non-blank. The ship-to and ship-from
' adders and the BuyerReference setter also raise the profile as a side effect. Helpers read and
' write files, pull embedded XML out of a PDF, list referenced invoice documents and map scheme
' codes to enum names. ApplyLocale and RestorLocale share the LocaleBackup and LocaleSet fields,
' so each ApplyLocale call must be paired with a later RestorLocale.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Web
Imports System.IO
Imports System.Linq
Imports System.Net.Mail
Imports Microsoft.Xades
Imports Microsoft.Xades.XmlDSig
Imports System.Threading
Imports System.Globalization
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Text

Imports AlviNia.PDF

Namespace AlviNia
Partial Public Class XML
    Implements iXML
    Implements System.Runtime.Serialization.ISerializable
    Implements IDisposable

    ''' <summary>
    ''' Undoes ApplyLocale by putting back the culture it saved. It acts only when both the saved
    ''' culture and the flag are present, and it clears both afterwards, so calling it a second time
    ''' does nothing.
    ''' </summary>
    Private Sub RestorLocale()
        On Error Resume Next
        If LocaleBackup IsNot Nothing Then
            If LocaleSet = True Then
                Thread.CurrentThread.CurrentCulture = LocaleBackup
                LocaleBackup = Nothing
                LocaleSet = False
            End If
        End If
    End Sub



    ''' <summary>
    ''' Appends a tax registration to the invoicee party unless one with the same tax number is
    ''' already there. The array grows by one slot per accepted call.
    ''' </summary>
    Public Sub AddInvoiceeTradePartyTAX(ByVal TAXNumber As String, ByVal TAXType As String) Implements iXML.AddInvoiceeTradePartyTAX

        On Error Resume Next

        Dim Items As Integer = 0
        Dim Counter As Integer = 0
        Dim alreadyPresent As Boolean = False

        Err.Clear()
        ' A null array counts as zero entries. With On Error Resume Next, any error while reading
        ' Length also resets the count to zero.
        If ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX IsNot Nothing Then
            Items = ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX.Length
        End If
        If Err.Number <> 0 Then Items = 0

        Err.Clear()
        If Items > 0 Then
            ' The scan is trimmed and case-insensitive. It stops at the first entry whose
            ' TAXNumber is empty or Nothing, because VB string comparison treats Nothing as "".
            ' Entries after such a gap are never compared.
            For Counter = 0 To Items - 1
                If Not ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX(Counter).TAXNumber = "" Then
                    If Err.Number = 0 Then '<- Previos Error Clear´d
                        If Trim(LCase(ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX(Counter).TAXNumber)) = Trim(LCase(TAXNumber)) Then
                            If Err.Number = 0 Then
                                alreadyPresent = True
                            Else
                                Exit For
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
        Err.Clear()
        ' Both the number and the type must be non-blank. Example: with existing entries "DE123"
        ' and "FR9", passing " de123 " matches and nothing is added, while "AT1" grows the array
        ' to length 3 and writes slot 2.
        If Not Trim(TAXNumber) = "" And Not Trim(TAXType) = "" And Not alreadyPresent Then
            ReDim Preserve ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX(Items)
            ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX(Items).TAXNumber = TAXNumber
            ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.TAX(Items).TAXType = TAXType
        End If

    End Sub


    ''' <summary>
    ''' Same append-if-new logic as AddInvoiceeTradePartyTAX, applied to the ship-to party.
    ''' </summary>
    Public Sub AddShipToTradePartyTAX(ByVal TAXNumber As String, ByVal TAXType As String) Implements iXML.AddShipToTradePartyTAX

        On Error Resume Next

        Dim Items As Integer = 0
        Dim Counter As Integer = 0
        Dim alreadyPresent As Boolean = False

        Err.Clear()
        If ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX IsNot Nothing Then
            Items = ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX.Length
        End If
        If Err.Number <> 0 Then Items = 0

        Err.Clear()
        If Items > 0 Then
            For Counter = 0 To Items - 1
                If Not ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(Counter).TAXNumber = "" Then
                    If Err.Number = 0 Then '<- Previos Error Clear´d
                        If Trim(LCase(ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(Counter).TAXNumber)) = Trim(LCase(TAXNumber)) Then
                            If Err.Number = 0 Then
                                alreadyPresent = True
                            Else
                                Exit For
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
        Err.Clear()
        If Not Trim(TAXNumber) = "" And Not Trim(TAXType) = "" And Not alreadyPresent Then
            ' Switches ZUGFeRD_Profile to extended only when an entry is actually added.
            ' Duplicates and blank input leave the profile as it was.
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended 'pass #Change from comfort to extended 
            ReDim Preserve ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(Items)
            ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(Items).TAXNumber = TAXNumber
            ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(Items).TAXType = TAXType
        End If

    End Sub

    ''' <summary>
    ''' Same append-if-new logic for the ship-from party, including the switch to the extended
    ''' profile.
    ''' </summary>
    Public Sub AddShipFromTradePartyTAX(ByVal TAXNumber As String, ByVal TAXType As String) Implements iXML.AddShipFromTradePartyTAX

        On Error Resume Next

        Dim Items As Integer = 0
        Dim Counter As Integer = 0
        Dim alreadyPresent As Boolean = False

        Err.Clear()
        If ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX IsNot Nothing Then
            Items = ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX.Length
        End If
        If Err.Number <> 0 Then Items = 0

        Err.Clear()
        If Items > 0 Then
            For Counter = 0 To Items - 1
                If Not ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(Counter).TAXNumber = "" Then
                    If Err.Number = 0 Then '<- Previos Error Clear´d
                        If Trim(LCase(ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(Counter).TAXNumber)) = Trim(LCase(TAXNumber)) Then
                            If Err.Number = 0 Then
                                alreadyPresent = True
                            Else
                                Exit For
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
        Err.Clear()
        If Not Trim(TAXNumber) = "" And Not Trim(TAXType) = "" And Not alreadyPresent Then
            ' As with ship-to, the profile change happens only on a successful append.
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended 'pass #Change from comfort to extended 
            ReDim Preserve ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(Items)
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(Items).TAXNumber = TAXNumber
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(Items).TAXType = TAXType
        End If

    End Sub

    ''' <summary>
    ''' Buyer variant of the pattern. Nothing arguments are turned into "" first, so the trimmed
    ''' comparisons and the blank check below work on real strings.
    ''' </summary>
    Public Sub AddBuyerTAX(ByVal TAXNumber As String, ByVal TAXType As String) Implements iXML.AddBuyerTAX

        On Error Resume Next

        Dim Items As Integer = 0
        Dim Counter As Integer = 0
        Dim alreadyPresent As Boolean = False

        If TAXNumber Is Nothing Then TAXNumber = ""
        If TAXType Is Nothing Then TAXType = ""

        Err.Clear()
        If ZUGFeRDData.Buyer.TAX IsNot Nothing Then
            Err.Clear()
            If ZUGFeRDData.Buyer.TAX IsNot Nothing Then Items = ZUGFeRDData.Buyer.TAX.Length
            If Err.Number <> 0 Then Items = 0
            Err.Clear()
        End If

        ' The duplicate scan runs only on a non-null array. An empty array has Items = 0, so ReDim
        ' Preserve below creates its first slot at index 0.
        If ZUGFeRDData.Buyer.TAX IsNot Nothing Then
            If Items > 0 Then
                For Counter = 0 To Items - 1
                    If Not ZUGFeRDData.Buyer.TAX(Counter).TAXNumber = "" Then
                        If Err.Number = 0 Then '<- Previos Error Clear´d
                            If Trim(LCase(ZUGFeRDData.Buyer.TAX(Counter).TAXNumber)) = Trim(LCase(TAXNumber)) Then
                                If Err.Number = 0 Then
                                    alreadyPresent = True
                                Else
                                    Exit For
                                End If
                            End If
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                Next
            End If
        End If
        Err.Clear()
        ' Unlike the ship-to and ship-from adders, adding a buyer tax entry does not change the
        ' profile.
        If Not Trim(TAXNumber) = "" And Not Trim(TAXType) = "" And Not alreadyPresent Then

            ReDim Preserve ZUGFeRDData.Buyer.TAX(Items)
            ZUGFeRDData.Buyer.TAX(Items).TAXNumber = TAXNumber
            ZUGFeRDData.Buyer.TAX(Items).TAXType = TAXType

        End If

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Seller variant, identical to AddBuyerTAX except that it works on ZUGFeRDData.Seller.TAX.
    ''' </summary>
    Public Sub AddSellerTAX(ByVal TAXNumber As String, ByVal TAXType As String) Implements iXML.AddSellerTAX

        On Error Resume Next

        Dim Items As Integer = 0
        Dim Counter As Integer = 0
        Dim alreadyPresent As Boolean = False

        If TAXNumber Is Nothing Then TAXNumber = ""
        If TAXType Is Nothing Then TAXType = ""


        Err.Clear()
        If ZUGFeRDData.Seller.TAX IsNot Nothing Then
            Items = ZUGFeRDData.Seller.TAX.Length
            If Err.Number <> 0 Then Items = 0
            Err.Clear()
        End If

        If ZUGFeRDData.Seller.TAX IsNot Nothing Then
            If Items > 0 Then
                For Counter = 0 To Items - 1
                    If Not ZUGFeRDData.Seller.TAX(Counter).TAXNumber = "" Then
                        If Err.Number = 0 Then '<- Previos Error Clear´d
                            If Trim(LCase(ZUGFeRDData.Seller.TAX(Counter).TAXNumber)) = Trim(LCase(TAXNumber)) Then
                                If Err.Number = 0 Then
                                    alreadyPresent = True
                                Else
                                    Exit For
                                End If
                            End If
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                Next
            End If

        End If
        Err.Clear()
        ' Example: passing Nothing for TAXType becomes "" above, so this check fails and no entry
        ' is appended.
        If Not Trim(TAXNumber) = "" And Not Trim(TAXType) = "" And Not alreadyPresent Then

            ReDim Preserve ZUGFeRDData.Seller.TAX(Items)
            ZUGFeRDData.Seller.TAX(Items).TAXNumber = TAXNumber
            ZUGFeRDData.Seller.TAX(Items).TAXType = TAXType

        End If

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Optional buyer reference. It is trimmed on set, and Nothing is returned as "".
    ''' </summary>
    Public Property BuyerReference As String Implements iXML.BuyerReference

        Get
            'Not Mandatory
            On Error Resume Next
            ' The getter writes "" back into the data when the stored value is Nothing, so a read
            ' can change the stored state.
            If ZUGFeRDData.Buyer.BuyerReference Is Nothing Then ZUGFeRDData.Buyer.BuyerReference = ""
            Return ZUGFeRDData.Buyer.BuyerReference
        End Get

        Set(value As String)
            'Not Mandatory
            On Error Resume Next
            If value Is Nothing Then value = ""
            ZUGFeRDData.Buyer.BuyerReference = Trim(value)

            ' Setting any reference, including "", promotes a document in the basic profile to
            ' comfort. Other profiles are left unchanged.
            If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
            End If

            Err.Clear()
        End Set

    End Property

    ''' <summary>
    ''' Version string. A blank value falls back to "2p0" when ZUGFeRD_Version is xInvoice and to
    ''' "1p0" otherwise. The getter stores that default in Version as well.
    ''' </summary>
    Public Property ferdVersion As String Implements iXML.ferdVersion

        Get
            On Error Resume Next
            ' The default is fixed at the first read. If ZUGFeRD_Version changes later, a Version
            ' that was already filled in keeps its old value.
            If Trim(Version) = "" Then
                If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                    Version = "2p0"
                Else
                    Version = "1p0"
                End If
            End If
            Return Version
        End Get

        Set(value As String)
            On Error Resume Next
            If Trim(value) = "" Then
                If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                    Version = "2p0"
                Else
                    Version = "1p0"
                End If
            Else
                Version = value
            End If
        End Set

    End Property


    ''' <summary>
    ''' Mandatory document number, trimmed on set. The getter returns the stored value unchanged.
    ''' </summary>
    Public Property Document_ID As String Implements iXML.Document_ID

        Get
            'Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_ID
        End Get

        Set(value As String)
            'Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_ID = Trim(value)
            ' PaymentReference takes the ID only while it is empty or Nothing. Example: setting ID
            ' "R-1" and then "R-2" leaves PaymentReference at "R-1".
            If ZUGFeRDData.TradeSettlement.PaymentReference = "" Then 'If NO Payment Reference set then Set is to ID as Payment Reference
                ZUGFeRDData.TradeSettlement.PaymentReference = Trim(value)
            End If
        End Set

    End Property

    ''' <summary>
    ''' Optional document name, trimmed both when stored and when read.
    ''' </summary>
    Public Property Document_Name As String Implements iXML.Document_Name

        Get
            'Not Mandatory
            Return Trim(ZUGFeRDData.HeaderExchangedDocument.Document_Name)
        End Get

        Set(value As String)
            'Not Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_Name = Trim(value)
        End Set

    End Property

    ''' <summary>
    ''' Document type held as the enum. It shares storage with Document_TypeINT.
    ''' </summary>
    Public Property Document_Type As iXML.DocumentType Implements iXML.Document_Type

        Get
            'Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_Type
        End Get

        Set(value As iXML.DocumentType)
            'Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_Type = value
        End Set

    End Property

    ''' <summary>
    ''' Integer view of the same Document_Type field. Option Strict Off allows the implicit
    ''' conversion between Integer and the enum, and the setter does no range check.
    ''' </summary>
    Public Property Document_TypeINT As Integer Implements iXML.Document_TypeINT

        Get
            'Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_Type
        End Get

        Set(value As Integer)
            'Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_Type = value
        End Set

    End Property

    ''' <summary>
    ''' Mandatory document date, kept as trimmed text. No parsing or validation happens here.
    ''' </summary>
    Public Property Document_Date As String Implements iXML.Document_Date

        Get
            'Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_Date
        End Get

        Set(value As String)
            'Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_Date = Trim(value)
        End Set

    End Property

    ''' <summary>
    ''' Optional format string that describes how Document_Date is written, trimmed on set.
    ''' </summary>
    Public Property Document_DateFormat As String Implements iXML.Document_DateFormat

        Get
            'Not Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat
        End Get

        Set(value As String)
            'Not Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = Trim(value)
        End Set

    End Property

    ''' <summary>
    ''' The language code is stored and returned in upper case. For example, "de-de " is stored as
    ''' "DE-DE".
    ''' </summary>
    Public Property Document_Language As String Implements iXML.Document_Language

        Get
            'Not Mandatory
            Return UCase(ZUGFeRDData.HeaderExchangedDocument.Document_Language)
        End Get

        Set(value As String)
            'Not Mandatory
            'The Value must fit an IETF BCP 47 Code (en-US, de-DE, de-AT de-CH , fr-CA, en-GB,...)
            ZUGFeRDData.HeaderExchangedDocument.Document_Language = UCase(Trim(value))
        End Set

    End Property

    ''' <summary>
    ''' Optional copy flag, passed straight through to the header.
    ''' </summary>
    Public Property Document_IsCopy As Boolean Implements iXML.Document_IsCopy

        Get
            'Not Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy
        End Get

        Set(value As Boolean)
            'Not Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy = value
        End Set

    End Property

    ''' <summary>
    ''' Gives out the notes array itself rather than a copy, so changes a caller makes to its
    ''' elements go into the header directly.
    ''' </summary>
    Public Property Document_Note As iXML.DocumentNote() Implements iXML.Document_Note

        Get
            'Not Mandatory
            Return ZUGFeRDData.HeaderExchangedDocument.Document_Note
        End Get

        Set(value As iXML.DocumentNote())
            'Not Mandatory
            ZUGFeRDData.HeaderExchangedDocument.Document_Note = value
        End Set

    End Property

    ''' <summary>
    ''' Returns True only when the bytes are non-empty, the write succeeds and the file exists
    ''' afterwards. Any exception is swallowed and reported as False.
    ''' </summary>
    Public Function WriteAllBytes(path As String, bytes() As Byte) As Boolean Implements iXML.WriteAllBytes
        Dim ret As Boolean = False

        Try
            If bytes IsNot Nothing Then
                If bytes.Length > 0 Then

                    File.WriteAllBytes(path, bytes)

                    ret = File.Exists(path)

                End If
            End If

        Catch ex As Exception

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Returns a zero-length array, never Nothing, when reading is not possible.
    ''' </summary>
    Public Function ReadAllBytes(path As String) As Byte() Implements iXML.ReadAllBytes
        Dim _ret() As Byte = Nothing

        Try

            ReDim _ret(-1)

            If path IsNot Nothing Then
                If Not path = "" Then
                    ' The path must contain a backslash. A bare name such as "a.pdf" is treated as
                    ' not found and gives an empty result.
                    If path.Contains("\") = True Then
                        If File.Exists(path) = True Then

                            _ret = File.ReadAllBytes(path)

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ReDim _ret(-1)
        End Try

        Return _ret
    End Function


    ''' <summary>
    ''' Returns the XML embedded in the PDF as a UTF-8 decoded string. An empty result or any
    ''' exception gives "".
    ''' </summary>
    Public Function ExtractXML(ByVal InvoicePath As String) As String Implements iXML.ExtractXML

        Dim bytesUTF8() As Byte = Nothing
        Dim ret As String = ""

        Try
            ReDim bytesUTF8(-1)

            bytesUTF8 = GetZUGFeRD_XMLfromPDF(InvoicePath, "", 0)

            If bytesUTF8 IsNot Nothing Then
                If bytesUTF8.Length > 0 Then
                    ret = System.Text.Encoding.UTF8.GetString(bytesUTF8)
                End If
            End If

        Catch ex As Exception
            ret = ""
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Number of referenced invoice documents. A null array or an error gives 0.
    ''' </summary>
    Public Function InvoiceReferencedDocuments() As Integer Implements iXML.InvoiceReferencedDocuments
        Dim ret As Integer = 0

        Try

            If ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument IsNot Nothing Then
                If ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument.Length > 0 Then
                    ret = ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument.Length
                End If
            End If

        Catch ex As Exception
            ret = 0
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Copies one referenced document into the ByRef arguments. Indexes outside 0 to count-1 leave
    ''' the arguments untouched, as does any swallowed exception.
    ''' </summary>
    Public Sub GetInvoiceReferencedDocument(ByVal Index As Integer, ByRef InvoiceReferencedDocument As String, ByRef InvoiceReferencedDocumentDate As String, Optional ByRef InvoiceReferencedDocumentDateFormat As String = "", Optional ByRef TypeCode As String = "") Implements iXML.GetInvoiceReferencedDocument


        Try


            If Me.InvoiceReferencedDocuments > 0 Then
                If Index > -1 And Index < Me.InvoiceReferencedDocuments Then

                    ' TypeCode is passed through untrimmed, while ID, date and date format are
                    ' trimmed.
                    TypeCode = ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).TypeCode
                    InvoiceReferencedDocument = Trim(ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).ID)
                    InvoiceReferencedDocumentDate = Trim(ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).IssueDateTime)
                    InvoiceReferencedDocumentDateFormat = Trim(ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).IssueDateTimeFormat)

                    ' These checks ensure that every output the call assigns is at least "", never
                    ' Nothing.
                    If InvoiceReferencedDocument Is Nothing Then InvoiceReferencedDocument = ""
                    If InvoiceReferencedDocumentDate Is Nothing Then InvoiceReferencedDocumentDate = ""
                    If InvoiceReferencedDocumentDateFormat Is Nothing Then InvoiceReferencedDocumentDateFormat = ""
                    If TypeCode Is Nothing Then TypeCode = ""

                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps a numeric code held in a string to its member name in ElectronicAddressSchemes.
    ''' Non-numeric input such as "abc", or a number with no matching member, returns "".
    ''' </summary>
    Public Function GetElectronicAddressSchemeNameFromValue(value As String) As String Implements iXML.GetElectronicAddressSchemeNameFromValue
        Dim __Value As Integer
        Dim ret_name As String
        Dim allOK As Boolean

        allOK = Integer.TryParse(value, __Value)

        If allOK = True Then
            ret_name = [Enum].GetName(GetType(iXML.ElectronicAddressSchemes), __Value)

            If Not String.IsNullOrEmpty(ret_name) Then
                Return ret_name
            End If
        End If
        'setting default
        Return ""
    End Function


    ''' <summary>
    ''' Read-only view of the isUBL field. Nothing here sets it.
    ''' </summary>
    Public ReadOnly Property is_UBL As Boolean Implements iXML.is_UBL
        Get
            Return isUBL
        End Get
    End Property

    ''' <summary>
    ''' Sets the thread culture to locale_name unless a registry switch says to skip it. It saves
    ''' the previous culture for RestorLocale to put back.
    ''' </summary>
    Private Sub ApplyLocale(locale_name As String)
        On Error Resume Next

        Dim locale_def As CultureInfo = CultureInfo.GetCultureInfo("en-US")
        Dim locale_his As CultureInfo
        Dim locale_SkipSet As String = ""

        Err.Clear()
        locale_SkipSet = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\ZUGFeRD\SkipApplyLocale", True, False)
        If locale_SkipSet Is Nothing Then locale_SkipSet = ""
        ' Any stored value other than "1" or "0", including a missing one, is normalised to "0"
        ' and written back. As a result the locale is applied unless the switch was explicitly set
        ' to "1".
        If Not locale_SkipSet = "1" And Not locale_SkipSet = "0" Then
            locale_SkipSet = "0"
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\ZUGFeRD\SkipApplyLocale", True, False) = locale_SkipSet
        End If
        Err.Clear()

        ' The backup and the flag are set even when applying is skipped. A second ApplyLocale
        ' before RestorLocale would overwrite the backup with the culture this call applied.
        LocaleBackup = Threading.Thread.CurrentThread.CurrentCulture
        LocaleSet = True
        Err.Clear()

        If Not locale_SkipSet = "1" Then
            If locale_name Is Nothing Then locale_name = ""
            ' A blank name leaves the thread culture unchanged. An unknown culture name raises an
            ' error that On Error Resume Next passes over, so the current culture also stays as it
            ' is.
            If Not locale_name.Trim = "" Then
                locale_his = New CultureInfo(locale_name)
                Threading.Thread.CurrentThread.CurrentCulture = locale_his
                Err.Clear()
            Else
                locale_his = locale_def
            End If
        End If

        Err.Clear()


    End Sub

End Class
End Namespace
