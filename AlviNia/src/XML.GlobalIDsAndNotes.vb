' Converts between the class's scheme enumerations and the four-digit code strings used in invoice
' XML. It also exposes parts of the in-memory invoice held in ZUGFeRDData: header document notes,
' trade line items and the payee trade party. The conversion functions are plain lookups with no
' shared state. The note, trade item and payee members all read or write the same ZUGFeRDData
' graph, so a value set through one is seen by the others. The ByRef getters fill caller variables
' and swallow errors, handing back empty strings instead of exceptions, while the indexed
' properties have no such guard, so a bad index reaches the caller.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Xades
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports JalroMex7

Imports System.Xml
Imports System.Xml.XPath

Imports AlviNia.ZUGFeRD16.Profile
Imports AlviNia.ZUGFeRD16.Interface

Namespace AlviNia
    Partial Public Class XML
        Implements iXML

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Convert a string to GlobalID
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Function GlobalIDFromString(ByVal s As String) As iXML.GlobalIDSchemas Implements iXML.GlobalIDFromString
            ' Matching is an exact string comparison, so the code must be the four characters as
            ' listed: '88' or ' 0088' fall through to Unknown. So does Nothing, which Visual Basic
            ' compares as equal to an empty string.
            Select Case s
                Case "0002" : Return iXML.GlobalIDSchemas.Sirene
                Case "0009" : Return iXML.GlobalIDSchemas.SiretCode
                Case "0021" : Return iXML.GlobalIDSchemas.Swift
                Case "0060" : Return iXML.GlobalIDSchemas.DUNS
                Case "0088" : Return iXML.GlobalIDSchemas.GLN
                Case "0160" : Return iXML.GlobalIDSchemas.EAN
                Case "0177" : Return iXML.GlobalIDSchemas.ODETTE
                Case "0208" : Return iXML.GlobalIDSchemas.CompanyNumber
                ' Any code not listed maps to Unknown rather than failing, so callers must check
                ' for Unknown before trusting the scheme.
                Case Else : Return iXML.GlobalIDSchemas.Unknown
            End Select
        End Function

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Convert a GlobalID to string
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Function GlobalID2String(ByVal c As iXML.GlobalIDSchemas) As String Implements iXML.GlobalID2String
            ' Inverse of GlobalIDFromString: each member listed here returns the code that
            ' GlobalIDFromString maps back to the same member, so both lists must change together
            ' when a scheme is added.
            Select Case c
                Case iXML.GlobalIDSchemas.Sirene : Return "0002"
                Case iXML.GlobalIDSchemas.SiretCode : Return "0009"
                Case iXML.GlobalIDSchemas.Swift : Return "0021"
                Case iXML.GlobalIDSchemas.DUNS : Return "0060"
                Case iXML.GlobalIDSchemas.GLN : Return "0088"
                Case iXML.GlobalIDSchemas.EAN : Return "0160"
                Case iXML.GlobalIDSchemas.ODETTE : Return "0177"
                Case iXML.GlobalIDSchemas.CompanyNumber : Return "0208"
                ' Unknown and any other unlisted member fall back to '0000', which
                ' GlobalIDFromString turns into Unknown, so an unmapped scheme never produces a
                ' code that converts to a real scheme.
                Case Else : Return "0000"
            End Select
        End Function

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Convert string to ElectronicAddressScheme
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Function ElectronicAddressSchemeFromString(ByVal s As String) As iXML.ElectronicAddressSchemes Implements iXML.ElectronicAddressSchemeFromString
            '0088
            'EAN Location Code.
            '0204
            'Leitweg ID German public sector
            '9930
            'German USt-IdNr.
            '9910
            'Ungarische Steuernummer
            '9914
            'österreichische UID-Nummer
            '9922
            'Andorra VAT number
            '9923
            'Albania Tax identification number
            '9924
            'Bosnia and Herzegovina USt.-Nr.
            '9925
            'Belgien USt.-Nr.
            '9926
            'Bulgarien USt.-Nr.
            '9927
            'Schweizer UID-Nr.
            '9928
            'Zypern USt.-Nr.
            '9929
            'Tschechische USt.-Nr.
            '9931
            'Estnische USt.-Nr.
            '9932
            'UK VAT number (without GB-prefix)
            '9933
            'Griechische USt.-Nr.
            '9934
            'Kroatische USt.-Nr.
            '9935
            'Irische USt.-Nr.
            '9936
            'Liechtensteinische UID-Nr.
            '9937
            'Litauische USt.-Nr.
            '9938
            'Luxemburgische USt.-Nr.
            '9939
            'Lettische USt.-Nr.
            '9940
            'Monaco VAT number
            '9941
            'USt.-Nr. Montenegro
            '9942
            'USt.-Nr. Mazedonien
            '9943
            'Maltesische USt.-Nr.
            '9944
            'Niederlande USt-Nr.
            '9945
            'Polnische USt.-Nr.
            '9946
            'Portugiesische USt.-Nr.
            '9947
            'Rumänien USt.-Nr.
            '9948
            'Serbien USt.-Nr.
            '9949
            'Slowenien USt.-Nr.
            '9950
            'Slowakei USt.-Nr.
            '9951
            'San Marino USt.-Nr.
            '9952
            'Türkei USt.-Nr.
            '9953
            'Vatikanstadt USt.-Nr.
            '9955
            'Schwedische USt.-Nr.
            '9957
            'Französische USt.-Nr.
            '9956
            'Belgians Crossroad Bank of Enterprises
            '9958
            'German Leitweg Id
            '9959
            'Employer Identification Number
            Select Case s
                ' Each string case mirrors a member in ElectronicAddressSchemeToString, and the
                ' comparison is exact. Codes with spaces or without leading zeros, such as '88'
                ' instead of '0088', match nothing.
                Case "0088" : Return iXML.ElectronicAddressSchemes.EanLocationCode
                Case "0204" : Return iXML.ElectronicAddressSchemes.LeitwegID
                Case "9910" : Return iXML.ElectronicAddressSchemes.HungaryVatNumber
                Case "9914" : Return iXML.ElectronicAddressSchemes.AustriaVatNumber
                Case "9922" : Return iXML.ElectronicAddressSchemes.AndorraVatNumber
                Case "9923" : Return iXML.ElectronicAddressSchemes.AlbaniaVatNumber
                Case "9924" : Return iXML.ElectronicAddressSchemes.BosniaAndHerzegovinaVatNumber
                Case "9925" : Return iXML.ElectronicAddressSchemes.BelgiumVatNumber
                Case "9926" : Return iXML.ElectronicAddressSchemes.BulgariaVatNumber
                Case "9927" : Return iXML.ElectronicAddressSchemes.SwitzerlandVatNumber
                Case "9928" : Return iXML.ElectronicAddressSchemes.CyprusVatNumber
                Case "9929" : Return iXML.ElectronicAddressSchemes.CzechRepublicVatNumber
                Case "9930" : Return iXML.ElectronicAddressSchemes.GermanyVatNumber
                Case "9931" : Return iXML.ElectronicAddressSchemes.EstoniaVatNumber
                Case "9932" : Return iXML.ElectronicAddressSchemes.UnitedKingdomVatNumber
                Case "9933" : Return iXML.ElectronicAddressSchemes.GreeceVatNumber
                Case "9934" : Return iXML.ElectronicAddressSchemes.CroatiaVatNumber
                Case "9935" : Return iXML.ElectronicAddressSchemes.IrelandVatNumber
                Case "9936" : Return iXML.ElectronicAddressSchemes.LiechtensteinVatNumber
                Case "9937" : Return iXML.ElectronicAddressSchemes.LithuaniaVatNumber
                Case "9938" : Return iXML.ElectronicAddressSchemes.LuxemburgVatNumber
                Case "9939" : Return iXML.ElectronicAddressSchemes.LatviaVatNumber
                Case "9940" : Return iXML.ElectronicAddressSchemes.MonacoVatNumber
                Case "9941" : Return iXML.ElectronicAddressSchemes.MontenegroVatNumber
                Case "9942" : Return iXML.ElectronicAddressSchemes.MacedoniaVatNumber
                Case "9943" : Return iXML.ElectronicAddressSchemes.MaltaVatNumber
                Case "9944" : Return iXML.ElectronicAddressSchemes.NetherlandsVatNumber
                Case "9945" : Return iXML.ElectronicAddressSchemes.PolandVatNumber
                Case "9946" : Return iXML.ElectronicAddressSchemes.PortugalVatNumber
                Case "9947" : Return iXML.ElectronicAddressSchemes.RomaniaVatNumber
                Case "9948" : Return iXML.ElectronicAddressSchemes.SerbiaVatNumber
                Case "9949" : Return iXML.ElectronicAddressSchemes.SloveniaVatNumber
                Case "9950" : Return iXML.ElectronicAddressSchemes.SlovakiaVatNumber
                Case "9951" : Return iXML.ElectronicAddressSchemes.SanMarinoVatNumber
                Case "9952" : Return iXML.ElectronicAddressSchemes.TurkeyVatNumber
                Case "9953" : Return iXML.ElectronicAddressSchemes.HolySeeVatNumber
                Case "9955" : Return iXML.ElectronicAddressSchemes.SwedishVatNumber
                Case "9957" : Return iXML.ElectronicAddressSchemes.FrenchVatNumber

                ' These three codes sit after the VAT group and out of numeric order. That has no
                ' effect on the result, because no code appears in more than one case.
                Case "9956" : Return iXML.ElectronicAddressSchemes.BelgianCrossroad
                Case "9958" : Return iXML.ElectronicAddressSchemes.GermanLeitwegID
                Case "9959" : Return iXML.ElectronicAddressSchemes.EmployerIdentificationNumber
                Case Else
                    ' Returning Nothing from a function typed as an enum gives the enum's default
                    ' value, numeric zero. An unrecognised code, including a Nothing input,
                    ' therefore yields zero rather than raising an error.
                    Return Nothing
            End Select
        End Function

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Convert a TaxExemptionReasonCodes enum to the appropriate string code
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Function TaxExemptionReasonCodeStr(WhichCode As iXML.TaxExemptionReasonCodes) As String
            ' Starts empty so the function returns an empty string if the conversion below fails.
            Dim ReturnValue As String = ""


            Try
                ' Enum ToString gives the member's name, or the number as digits when the value
                ' matches no member. The resulting code therefore comes from the enum's member
                ' names, not from a lookup table.
                ReturnValue = WhichCode.ToString
                ' Identifiers cannot contain hyphens, so every underscore in the name becomes one:
                ' a member named AB_1 yields 'AB-1'.
                ReturnValue = ReturnValue.Replace("_", "-")

            Catch ex As Exception
                ' Any failure yields an empty string instead of propagating to the caller.
                ReturnValue = ""
            End Try

            Return ReturnValue
        End Function

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Convert ElectronicAddressScheme to string
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Function ElectronicAddressSchemeToString(ByVal eas As iXML.ElectronicAddressSchemes) As String Implements iXML.ElectronicAddressSchemeToString
            'EA-13 0088
            'EAN Location Code.
            'EA-13 0204
            'Leitweg ID German public sector
            'EA-13 9930
            'German USt-IdNr.
            'EA-13 9910
            'Ungarische Steuernummer
            'EA-13 9914
            'österreichische UID-Nummer
            'EA-13 9922
            'Andorra VAT number
            'EA-13 9923
            'Albania Tax identification number
            'EA-13 9924
            'Bosnia and Herzegovina USt.-Nr.
            'EA-13 9925
            'Belgien USt.-Nr.
            'EA-13 9926
            'Bulgarien USt.-Nr.
            'EA-13 9927
            'Schweizer UID-Nr.
            'EA-13 9928
            'Zypern USt.-Nr.
            'EA-13 9929
            'Tschechische USt.-Nr.
            'EA-13 9931
            'Estnische USt.-Nr.
            'EA-13 9932
            'UK VAT number (without GB-prefix)
            'EA-13 9933
            'Griechische USt.-Nr.
            'EA-13 9934
            'Kroatische USt.-Nr.
            'EA-13 9935
            'Irische USt.-Nr.
            'EA-13 9936
            'Liechtensteinische UID-Nr.
            'EA-13 9937
            'Litauische USt.-Nr.
            'EA-13 9938
            'Luxemburgische USt.-Nr.
            'EA-13 9939
            'Lettische USt.-Nr.
            'EA-13 9940
            'Monaco VAT number
            'EA-13 9941
            'USt.-Nr. Montenegro
            'EA-13 9942
            'USt.-Nr. Mazedonien
            'EA-13 9943
            'Maltesische USt.-Nr.
            'EA-13 9944
            'Niederlande USt-Nr.
            'EA-13 9945
            'Polnische USt.-Nr.
            'EA-13 9946
            'Portugiesische USt.-Nr.
            'EA-13 9947
            'Rumänien USt.-Nr.
            'EA-13 9948
            'Serbien USt.-Nr.
            'EA-13 9949
            'Slowenien USt.-Nr.
            'EA-13 9950
            'Slowakei USt.-Nr.
            'EA-13 9951
            'San Marino USt.-Nr.
            'EA-13 9952
            'Türkei USt.-Nr.
            'EA-13 9953
            'Vatikanstadt USt.-Nr.
            'EA-13 9955
            'Schwedische USt.-Nr.
            'EA-13 9957
            'Französische USt.-Nr.
            'EA-13 9956
            'Belgians Crossroad Bank of Enterprises
            'EA-13 9958
            'German Leitweg Id
            'EA-13 9959
            'Employer Identification Number


            Select Case eas
                ' Each member listed maps to the code that ElectronicAddressSchemeFromString maps
                ' back to the same member, so both lists must change together.
                Case iXML.ElectronicAddressSchemes.EanLocationCode : Return "0088"
                Case iXML.ElectronicAddressSchemes.LeitwegID : Return "0204"
                Case iXML.ElectronicAddressSchemes.HungaryVatNumber : Return "9910"
                Case iXML.ElectronicAddressSchemes.AustriaVatNumber : Return "9914"
                Case iXML.ElectronicAddressSchemes.AndorraVatNumber : Return "9922"
                Case iXML.ElectronicAddressSchemes.AlbaniaVatNumber : Return "9923"
                Case iXML.ElectronicAddressSchemes.BosniaAndHerzegovinaVatNumber : Return "9924"
                Case iXML.ElectronicAddressSchemes.BelgiumVatNumber : Return "9925"
                Case iXML.ElectronicAddressSchemes.BulgariaVatNumber : Return "9926"
                Case iXML.ElectronicAddressSchemes.SwitzerlandVatNumber : Return "9927"
                Case iXML.ElectronicAddressSchemes.CyprusVatNumber : Return "9928"
                Case iXML.ElectronicAddressSchemes.CzechRepublicVatNumber : Return "9929"
                Case iXML.ElectronicAddressSchemes.GermanyVatNumber : Return "9930"
                Case iXML.ElectronicAddressSchemes.EstoniaVatNumber : Return "9931"
                Case iXML.ElectronicAddressSchemes.UnitedKingdomVatNumber : Return "9932"
                Case iXML.ElectronicAddressSchemes.GreeceVatNumber : Return "9933"
                Case iXML.ElectronicAddressSchemes.CroatiaVatNumber : Return "9934"
                Case iXML.ElectronicAddressSchemes.IrelandVatNumber : Return "9935"
                Case iXML.ElectronicAddressSchemes.LiechtensteinVatNumber : Return "9936"
                Case iXML.ElectronicAddressSchemes.LithuaniaVatNumber : Return "9937"
                Case iXML.ElectronicAddressSchemes.LuxemburgVatNumber : Return "9938"
                Case iXML.ElectronicAddressSchemes.LatviaVatNumber : Return "9939"
                Case iXML.ElectronicAddressSchemes.MonacoVatNumber : Return "9940"
                Case iXML.ElectronicAddressSchemes.MontenegroVatNumber : Return "9941"
                Case iXML.ElectronicAddressSchemes.MacedoniaVatNumber : Return "9942"
                Case iXML.ElectronicAddressSchemes.MaltaVatNumber : Return "9943"
                Case iXML.ElectronicAddressSchemes.NetherlandsVatNumber : Return "9944"
                Case iXML.ElectronicAddressSchemes.PolandVatNumber : Return "9945"
                Case iXML.ElectronicAddressSchemes.PortugalVatNumber : Return "9946"
                Case iXML.ElectronicAddressSchemes.RomaniaVatNumber : Return "9947"
                Case iXML.ElectronicAddressSchemes.SerbiaVatNumber : Return "9948"
                Case iXML.ElectronicAddressSchemes.SloveniaVatNumber : Return "9949"
                Case iXML.ElectronicAddressSchemes.SlovakiaVatNumber : Return "9950"
                Case iXML.ElectronicAddressSchemes.SanMarinoVatNumber : Return "9951"
                Case iXML.ElectronicAddressSchemes.TurkeyVatNumber : Return "9952"
                Case iXML.ElectronicAddressSchemes.HolySeeVatNumber : Return "9953"
                Case iXML.ElectronicAddressSchemes.SwedishVatNumber : Return "9955"
                Case iXML.ElectronicAddressSchemes.FrenchVatNumber : Return "9957"
                ' These three members are grouped apart, as in the reverse function. Their codes
                ' are out of numeric order, which does not matter because each member appears
                ' once.
                Case iXML.ElectronicAddressSchemes.BelgianCrossroad : Return "9956"
                Case iXML.ElectronicAddressSchemes.GermanLeitwegID : Return "9958"
                Case iXML.ElectronicAddressSchemes.EmployerIdentificationNumber : Return "9959"
            End Select
            ' Unlisted members fall through to an empty string, unlike GlobalID2String, which
            ' returns '0000'. Callers should treat an empty result as no scheme.
            Return String.Empty
        End Function

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets a note of the document.
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Property Invoice_Document_Note(ByVal Index As Integer) As iXML.DocumentNote Implements iXML.Note
            Get
                ' Indexes straight into the header's Document_Note with no guard. An index outside
                ' 0 to DocumentNotesCount minus one, or a missing note array, raises an exception
                ' to the caller, unlike getDocumentNote.
                Return ZUGFeRDData.HeaderExchangedDocument.Document_Note(Index)
            End Get
            Set(ByVal value As iXML.DocumentNote)
                ' Writes into the existing slot at Index and adds no slots, so Index must already
                ' lie below DocumentNotesCount.
                ZUGFeRDData.HeaderExchangedDocument.Document_Note(Index) = value
            End Set
        End Property

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Get an single note
        ''' </summary>
        ''' <param name="Index">Index of the note</param>
        ''' <param name="Content">Content of the note, can contain crlf</param>
        ''' <param name="ContentCode">Code of the note</param>
        ''' <param name="SubjectCode">Subjectcode of the note</param>
        '''----------------------------------------------------------------------------------------------------
        Public Sub getDocumentNote(ByVal Index As Integer, ByRef Content As String, _
                                   Optional ByRef ContentCode As String = "", Optional ByRef SubjectCode As String = "") _
            Implements iXML.getDocumentNote

            ' Every error is swallowed, so a bad index or missing note array leaves the outputs as
            ' they stand after the Nothing checks below. Callers should read DocumentNotesCount
            ' first to tell a missing note from an empty one.
            Try
                ' Nothing arguments become empty strings first, so no output is Nothing even if
                ' the lookup fails. Any other values passed in are not cleared and survive a
                ' failed lookup.
                If Content Is Nothing Then Content = ""
                If ContentCode Is Nothing Then ContentCode = ""
                If SubjectCode Is Nothing Then SubjectCode = ""

                Dim Note As iXML.DocumentNote = Nothing
                Note = ZUGFeRDData.HeaderExchangedDocument.Document_Note(Index)

                ' A field is copied only when present. When a note field is Nothing, the caller's
                ' incoming value stays: a ContentCode of 'X' passed in remains 'X' if the note has
                ' none.
                If Not Note.Content Is Nothing Then Content = Note.Content
                If Not Note.ContentCode Is Nothing Then ContentCode = Note.ContentCode
                If Not Note.SubjectCode Is Nothing Then SubjectCode = Note.SubjectCode
            Catch ex As Exception

            End Try
        End Sub

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Number of notes
        ''' </summary>
        ''' 
        ''' <returns>Number of notes in the invoice.
        ''' </returns>
        '''----------------------------------------------------------------------------------------------------
        Public ReadOnly Property DocumentNotesCount() As Integer Implements iXML.DocumentNotesCount
            Get
                ' Zero is the fallback result when the notes cannot be read.
                Dim ReturnValue As Integer = 0
                Try
                    ' If HeaderExchangedDocument or its note array is Nothing, reading Length
                    ' throws, and the catch turns that into zero. A zero result therefore means
                    ' either no notes or no array.
                    ReturnValue = ZUGFeRDData.HeaderExchangedDocument.Document_Note.Length
                Catch ex As Exception
                    ReturnValue = 0
                End Try
                Return ReturnValue
            End Get
        End Property

        '''----------------------------------------------------------------------------------------------------
        '''<summary>
        ''' Access a TradeItem by its index
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Property Invoice_TradeItem(ByVal Index As Integer) As InvoiceTradeItems.InvoiceTradeItem
            Get
                ' Each read builds a new InvoiceTradeItems around the current TradeItems and
                ' returns its item at Index; nothing is cached between reads.
                Dim Items As New InvoiceTradeItems(ZUGFeRDData.TradeItems)
                Return Items.Item(Index)
            End Get
            Set(ByVal value As InvoiceTradeItems.InvoiceTradeItem)
                ' Stores the item's Item into the existing TradeItems slot at Index. No slot is
                ' added here, so Index must already lie within the collection.
                ZUGFeRDData.TradeItems(Index) = value.Item
            End Set
        End Property

        '''----------------------------------------------------------------------------------------------------
        '''<summary>
        ''' Access a list of TradeItem
        ''' </summary>
        '''----------------------------------------------------------------------------------------------------
        Public Property Invoice_TradeItems() As InvoiceTradeItems
            Get
                ' A new wrapper is built around the same TradeItems on every read.
                Return (New InvoiceTradeItems(ZUGFeRDData.TradeItems))
            End Get
            Set(ByVal value As InvoiceTradeItems)
                ' Replaces the whole TradeItems collection with the wrapper's Items. Passing
                ' Nothing raises an exception, because Items is read from it.
                ZUGFeRDData.TradeItems = value.Items
            End Set
        End Property

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Sets the name of the log file
        ''' </summary>
        ''' <returns>1</returns>
        '''----------------------------------------------------------------------------------------------------
        Public Function info() As Integer Implements iXML.info
            ' With On Error Resume Next, a failure while setting the log file name is skipped
            ' silently, so the function returns 1 in every case.
            On Error Resume Next
            ' Set before the log file name so the return value is fixed even if the next line
            ' fails.
            info = 1
            PlainHelper.LogFileName = "ZUGFeRD.log"
            ' Clears the Err object so a skipped error is not left visible to the caller after
            ' return.
            Err.Clear()
        End Function

        '''----------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' get infos about the payee
        ''' </summary>
        ''' <param name="ID">The ID of the payee.</param>
        ''' <param name="GlobalID">The global ID of the payee.</param>
        ''' <param name="GlobalIDScheme">The globalIDSchene of the global ID of the payee. 
        ''' See the GlobalIDFromString-function for the supported schemes.</param>
        ''' <param name="CompanyName">The company name of the payee.</param>
        ''' <param name="RoleCode">The RoleCode of the payee.</param>
        '''----------------------------------------------------------------------------------------------------
        Public Overloads Sub GetPayeeTradeParty(Optional ByRef ID As String = "", Optional ByRef GlobalID As String = "",
                                             Optional ByRef GlobalIDScheme As String = "", Optional ByRef CompanyName As String = "",
                                             Optional ByRef RoleCode As String = "",
                                             Optional ByRef VAT As String = "",
                                              Optional ByRef PersonName As String = "",
                                               Optional ByRef DepartmentName As String = "",
                                               Optional ByRef PhoneNumber As String = "",
                                               Optional ByRef FAXNumber As String = "",
                                              Optional ByRef email As String = "",
                                              Optional ByRef Street1 As String = "",
                                              Optional ByRef Street2 As String = "",
                                              Optional ByRef Street3 As String = "",
                                              Optional ByRef PostCode As String = "",
                                              Optional ByRef City As String = "",
                                              Optional ByRef Country As String = "",
                                              Optional ByRef CountrySubDivisionName As String = "") _
            Implements iXML.GetPayeeTradeParty

            ' With On Error Resume Next, a statement that fails is skipped. If PayeeTradeParty is
            ' Nothing, every read below fails and each output keeps its incoming value until the
            ' Nothing checks at the end.
            On Error Resume Next

            ' Each line copies one payee field on its own, so the lines that succeed keep their
            ' values even when others fail.
            ID = ZUGFeRDData.TradeSettlement.PayeeTradeParty.ID
            ' GlobalIDScheme receives the raw scheme code string, not an enum; pass it to
            ' GlobalIDFromString for a GlobalIDSchemas value. If GlobalID itself is Nothing, this
            ' line and the next are both skipped.
            GlobalIDScheme = ZUGFeRDData.TradeSettlement.PayeeTradeParty.GlobalID.Type
            GlobalID = ZUGFeRDData.TradeSettlement.PayeeTradeParty.GlobalID.Value
            CompanyName = ZUGFeRDData.TradeSettlement.PayeeTradeParty.Name
            PersonName = ZUGFeRDData.TradeSettlement.PayeeTradeParty.PersonName
            DepartmentName = ZUGFeRDData.TradeSettlement.PayeeTradeParty.Department
            FAXNumber = ZUGFeRDData.TradeSettlement.PayeeTradeParty.FAX
            PhoneNumber = ZUGFeRDData.TradeSettlement.PayeeTradeParty.Telephone
            email = ZUGFeRDData.TradeSettlement.PayeeTradeParty.email
            Street1 = ZUGFeRDData.TradeSettlement.PayeeTradeParty.AddressLine1
            Street2 = ZUGFeRDData.TradeSettlement.PayeeTradeParty.AddressLine2
            Street3 = ZUGFeRDData.TradeSettlement.PayeeTradeParty.AddressLine3
            PostCode = ZUGFeRDData.TradeSettlement.PayeeTradeParty.PostCode
            City = ZUGFeRDData.TradeSettlement.PayeeTradeParty.City
            Country = ZUGFeRDData.TradeSettlement.PayeeTradeParty.Country
            CountrySubDivisionName = ZUGFeRDData.TradeSettlement.PayeeTradeParty.CountrySubDivisionName
            RoleCode = ZUGFeRDData.TradeSettlement.PayeeTradeParty.RoleCode

            ' VAT is set only from the TAX list. With no TAX entries, or none of a matching type,
            ' VAT keeps whatever the caller passed in.
            If ZUGFeRDData.TradeSettlement.PayeeTradeParty.TAX IsNot Nothing Then
                If ZUGFeRDData.TradeSettlement.PayeeTradeParty.TAX.Length > 0 Then
                    For Each d As iXML.TAX In ZUGFeRDData.TradeSettlement.PayeeTradeParty.TAX
                        ' The type is trimmed and lower-cased before matching, so ' VAT ', 'Va'
                        ' and 'vat' all match. Entries with a Nothing TAXType are passed over by
                        ' the AndAlso guard before ToLower is reached.
                        If d.TAXType IsNot Nothing AndAlso (d.TAXType.ToLower.Trim = "va" Or d.TAXType.ToLower.Trim = "vat") Then
                            ' Exit For keeps the first matching entry, so any later VAT entries
                            ' are ignored.
                            VAT = d.TAXNumber
                            Exit For
                        End If
                    Next
                End If
            End If

            ' These checks run last, so any field read as Nothing, and any output passed in as
            ' Nothing and left untouched, comes back as an empty string. As a result, none of the
            ' eighteen outputs is returned as Nothing.
            If RoleCode Is Nothing Then RoleCode = ""
            If ID Is Nothing Then ID = ""
            If GlobalID Is Nothing Then GlobalID = ""
            If GlobalIDScheme Is Nothing Then GlobalIDScheme = ""
            If CompanyName Is Nothing Then CompanyName = ""
            If PersonName Is Nothing Then PersonName = ""
            If DepartmentName Is Nothing Then DepartmentName = ""
            If PhoneNumber Is Nothing Then PhoneNumber = ""
            If email Is Nothing Then email = ""
            If FAXNumber Is Nothing Then FAXNumber = ""
            If Street1 Is Nothing Then Street1 = ""
            If Street2 Is Nothing Then Street2 = ""
            If Street3 Is Nothing Then Street3 = ""
            If PostCode Is Nothing Then PostCode = ""
            If City Is Nothing Then City = ""
            If Country Is Nothing Then Country = ""
            If CountrySubDivisionName Is Nothing Then CountrySubDivisionName = ""
            If VAT Is Nothing Then VAT = ""

            ' Clears any error skipped above so the caller does not see leftover Err state.
            Err.Clear()
        End Sub

    End Class
End Namespace
