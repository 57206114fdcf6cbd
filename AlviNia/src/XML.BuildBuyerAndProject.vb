' Builds three pieces of an invoice XML tree from the shared ZUGFeRDData object: the buyer party
' element, the procuring project element and the contract reference element. Each read-only
' property takes the target XmlDocument, creates its elements with PrefixRAM and PrefixRAMURI, and
' hands the built element back to the caller, which must attach it to the document. The project
' and contract properties return Nothing when their key fields are blank, so callers must check
' for Nothing before appending. Every getter replaces Nothing string fields in ZUGFeRDData with
' empty strings as it reads them, so reading a property also changes the shared data. Child
' elements appear in the order their checks run, and each getter runs under On Error Resume Next,
' so a failing statement is skipped rather than stopping the build.
Imports System.Xml

Imports AlviNia.clsStringClass
Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable
#Region "Variables"

#End Region

#Region "BuyerTradeParty"
    ''' <summary>
    ''' Builds the buyer party element in this child order: ID, GlobalID, Name, Description,
    ''' SpecifiedLegalOrganization, DefinedTradeContact, PostalTradeAddress,
    ''' URIUniversalCommunication, then one SpecifiedTaxRegistration per usable tax entry. Each
    ''' child is written only when its source text is non-blank after trimming, and the element is
    ''' returned even when it has no children.
    ''' </summary>
    Private ReadOnly Property BuyerTradeParty(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            ' With Resume Next, a statement that raises is skipped and the getter carries on, so
            ' the returned element can be partial instead of the call failing.
            On Error Resume Next
            Dim SubNode As XmlElement = Nothing
            Dim SubNode1 As XmlElement = Nothing
            Dim BuyerTradePartyNode As XmlElement = Nothing
            Dim SpecifiedLegalOrganizationNode As XmlElement = Nothing
            Dim NameNode As XmlElement = Nothing
            Dim SpecifiedLegalOrganizationIDNode As XmlElement = Nothing
            Dim DefinedTradeContactNode As XmlElement = Nothing
            Dim PersonNameNode As XmlElement = Nothing
            Dim DepartmentNameNode As XmlElement = Nothing
            Dim TelephoneUniversalCommunicationNode As XmlElement = Nothing
            Dim TelephoneCompleteNumberNode As XmlElement = Nothing
            Dim EmailURIUniversalCommunicationNode As XmlElement = Nothing
            Dim EmailURIIDNode As XmlElement = Nothing
            Dim FaxUniversalCommunicationNode As XmlElement = Nothing
            Dim FaxCompleteNumberNode As XmlElement = Nothing
            Dim PostalTradeAddressNode As XmlElement = Nothing
            Dim PostcodeCodeNode As XmlElement = Nothing
            Dim LineOneNode As XmlElement = Nothing
            Dim LineTwoNode As XmlElement = Nothing
            Dim LineThreeNode As XmlElement = Nothing
            Dim CityNameNode As XmlElement = Nothing
            Dim CountryIDNode As XmlElement = Nothing
            Dim CountrySubDivisionNameNode As XmlElement = Nothing
            Dim URINode As XmlElement = Nothing
            Dim SpecifiedTaxRegistrationNode As XmlElement = Nothing
            Dim TaxNode1 As XmlElement = Nothing
            ' Loop variable for the buyer's tax entries in the tax registration block.
            Dim u As iXML.TAX
            ' found is reused: first it records whether the legal organization got any child, then
            ' whether any tax registration was written.
            Dim found As Boolean
            ' Set when any contact child is added; the contact element is appended only if it is
            ' set.
            Dim OK As Boolean

            found = False
            OK = False
            ' Root element that all buyer children are appended to; it is created before any
            ' check, so it exists even if every field is blank.
            BuyerTradePartyNode = xmlDoc.CreateElement(PrefixRAM, "BuyerTradeParty", PrefixRAMURI)
            'ID (optional)
            If ZUGFeRDData.Buyer.ID Is Nothing Then ZUGFeRDData.Buyer.ID = ""
            If Trim(ZUGFeRDData.Buyer.ID) <> "" Then
                SubNode = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                SubNode.InnerText = Trim(ZUGFeRDData.Buyer.ID)
                BuyerTradePartyNode.AppendChild(SubNode)
            End If
            'GlobalID (optional)
            If ZUGFeRDData.Buyer.GlobalID.Value Is Nothing Then ZUGFeRDData.Buyer.GlobalID.Value = ""
            ' A GlobalID needs both a value and a scheme type; if either is blank after trimming,
            ' no GlobalID is written. Type is not normalized here, but the VB Trim function
            ' returns an empty string for Nothing, so the test still works.
            If Trim(ZUGFeRDData.Buyer.GlobalID.Value) <> "" And Trim(ZUGFeRDData.Buyer.GlobalID.Type) <> "" Then
                SubNode1 = xmlDoc.CreateElement(PrefixRAM, "GlobalID", PrefixRAMURI)
                SubNode1.SetAttribute("schemeID", Trim(ZUGFeRDData.Buyer.GlobalID.Type))
                SubNode1.InnerText = Trim(ZUGFeRDData.Buyer.GlobalID.Value)
                BuyerTradePartyNode.AppendChild(SubNode1)
            End If

            'Name (mandatory)
            If ZUGFeRDData.Buyer.Name Is Nothing Then ZUGFeRDData.Buyer.Name = ""
            ' Although marked mandatory, the name is only written when non-blank; an empty name
            ' leaves the party with no Name child rather than an empty one.
            If Trim(ZUGFeRDData.Buyer.Name) <> "" Then
                NameNode = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                NameNode.InnerText = Trim(ZUGFeRDData.Buyer.Name)
                BuyerTradePartyNode.AppendChild(NameNode)
            End If


            'description (optional)
            If ZUGFeRDData.Buyer.Description Is Nothing Then ZUGFeRDData.Buyer.Description = ""
            If Trim(ZUGFeRDData.Buyer.Description) <> "" Then
                SubNode = xmlDoc.CreateElement(PrefixRAM, "Description", PrefixRAMURI)
                SubNode.InnerText = Trim(ZUGFeRDData.Buyer.Description)
                BuyerTradePartyNode.AppendChild(SubNode)
            End If
            '*****************************************************
            '*
            '* Legal organization
            '*
            '******************************************************
            SpecifiedLegalOrganizationNode = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLegalOrganization", PrefixRAMURI)
            ' The legal organization element is built ahead of time and attached only if found
            ' becomes True, which avoids emitting an empty SpecifiedLegalOrganization.
            found = False

            If ZUGFeRDData.Buyer.LegalID.Value Is Nothing Then ZUGFeRDData.Buyer.LegalID.Value = ""
            If ZUGFeRDData.Buyer.LegalID.Schema Is Nothing Then ZUGFeRDData.Buyer.LegalID.Schema = ""
            If Trim(ZUGFeRDData.Buyer.LegalID.Value) <> "" Then
                found = True
                SpecifiedLegalOrganizationIDNode = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                SpecifiedLegalOrganizationIDNode.InnerText = Trim(ZUGFeRDData.Buyer.LegalID.Value)
                ' The schemeID attribute is added only when a schema is given; a legal ID with no
                ' schema is written as a bare ID element.
                If ZUGFeRDData.Buyer.LegalID.Schema <> "" Then
                    SpecifiedLegalOrganizationIDNode.SetAttribute("schemeID", Trim(ZUGFeRDData.Buyer.LegalID.Schema))
                End If

                SpecifiedLegalOrganizationNode.AppendChild(SpecifiedLegalOrganizationIDNode)
            End If
            If ZUGFeRDData.Buyer.TradingBusinessName Is Nothing Then ZUGFeRDData.Buyer.TradingBusinessName = ""
            If Trim(ZUGFeRDData.Buyer.TradingBusinessName) <> "" Then
                found = True
                ' The same variable is reused for the trading name element; this is fine because
                ' the ID element it held has already been appended.
                SpecifiedLegalOrganizationIDNode = xmlDoc.CreateElement(PrefixRAM, "TradingBusinessName", PrefixRAMURI)
                SpecifiedLegalOrganizationIDNode.InnerText = Trim(ZUGFeRDData.Buyer.TradingBusinessName)
                SpecifiedLegalOrganizationNode.AppendChild(SpecifiedLegalOrganizationIDNode)
            End If
            ' Example: LegalID blank but TradingBusinessName "Shop" gives
            ' SpecifiedLegalOrganization holding only TradingBusinessName; with both blank,
            ' nothing is appended.
            If found Then
                BuyerTradePartyNode.AppendChild(SpecifiedLegalOrganizationNode)
            End If

            '*****************************************************
            '*
            '*DefinedTradeContact
            '*
            '******************************************************
            If ZUGFeRDData.Buyer.PersonName Is Nothing Then ZUGFeRDData.Buyer.PersonName = ""
            If ZUGFeRDData.Buyer.email Is Nothing Then ZUGFeRDData.Buyer.email = ""
            If ZUGFeRDData.Buyer.Telephone Is Nothing Then ZUGFeRDData.Buyer.Telephone = ""
            If ZUGFeRDData.Buyer.FAX Is Nothing Then ZUGFeRDData.Buyer.FAX = ""
            ' The contact block is entered when any of five fields is non-blank. Department is not
            ' normalized from Nothing, but Trim maps Nothing to an empty string, so the test still
            ' holds. Inside the block, children follow the order PersonName, DepartmentName,
            ' telephone, fax, email.
            If Trim(ZUGFeRDData.Buyer.email) <> "" Or Trim(ZUGFeRDData.Buyer.Telephone) <> "" Or Trim(ZUGFeRDData.Buyer.FAX) <> "" Or Trim(ZUGFeRDData.Buyer.PersonName) <> "" Or Trim(ZUGFeRDData.Buyer.Department) <> "" Then
                DefinedTradeContactNode = xmlDoc.CreateElement(PrefixRAM, "DefinedTradeContact", PrefixRAMURI)
                If Trim(ZUGFeRDData.Buyer.PersonName) <> "" Then
                    PersonNameNode = xmlDoc.CreateElement(PrefixRAM, "PersonName", PrefixRAMURI)
                    PersonNameNode.InnerText = Trim(ZUGFeRDData.Buyer.PersonName)
                    DefinedTradeContactNode.AppendChild(PersonNameNode)
                    OK = True
                End If
                If Trim(ZUGFeRDData.Buyer.Department) <> "" Then
                    DepartmentNameNode = xmlDoc.CreateElement(PrefixRAM, "DepartmentName", PrefixRAMURI)
                    DepartmentNameNode.InnerText = Trim(ZUGFeRDData.Buyer.Department)
                    DefinedTradeContactNode.AppendChild(DepartmentNameNode)
                    OK = True
                End If
                'TELEPHONE
                If Trim(ZUGFeRDData.Buyer.Telephone) <> "" Then
                    ' Telephone and fax both use a CompleteNumber child inside their own
                    ' communication wrapper; email below uses URIID instead.
                    TelephoneUniversalCommunicationNode = xmlDoc.CreateElement(PrefixRAM, "TelephoneUniversalCommunication", PrefixRAMURI)
                    TelephoneCompleteNumberNode = xmlDoc.CreateElement(PrefixRAM, "CompleteNumber", PrefixRAMURI)
                    TelephoneCompleteNumberNode.InnerText = Trim(ZUGFeRDData.Buyer.Telephone)
                    TelephoneUniversalCommunicationNode.AppendChild(TelephoneCompleteNumberNode)
                    DefinedTradeContactNode.AppendChild(TelephoneUniversalCommunicationNode)
                    OK = True
                End If

                'FAX
                If Trim(ZUGFeRDData.Buyer.FAX) <> "" Then
                    FaxUniversalCommunicationNode = xmlDoc.CreateElement(PrefixRAM, "FaxUniversalCommunication", PrefixRAMURI)
                    FaxCompleteNumberNode = xmlDoc.CreateElement(PrefixRAM, "CompleteNumber", PrefixRAMURI)
                    FaxCompleteNumberNode.InnerText = Trim(ZUGFeRDData.Buyer.FAX)
                    FaxUniversalCommunicationNode.AppendChild(FaxCompleteNumberNode)
                    DefinedTradeContactNode.AppendChild(FaxUniversalCommunicationNode)
                    OK = True
                End If

                'EMAIL
                If Trim(ZUGFeRDData.Buyer.email) <> "" Then
                    EmailURIUniversalCommunicationNode = xmlDoc.CreateElement(PrefixRAM, "EmailURIUniversalCommunication", PrefixRAMURI)
                    EmailURIIDNode = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                    EmailURIIDNode.InnerText = Trim(ZUGFeRDData.Buyer.email)
                    EmailURIUniversalCommunicationNode.AppendChild(EmailURIIDNode)
                    DefinedTradeContactNode.AppendChild(EmailURIUniversalCommunicationNode)
                    OK = True
                End If
                ' Each branch above sets OK when it adds a child, so the contact element is
                ' attached only if at least one child was written.
                If OK Then
                    BuyerTradePartyNode.AppendChild(DefinedTradeContactNode)
                End If
            End If


            '*****************************************************
            '*
            '* POSTAL ADDRESS
            '*
            '******************************************************
            If ZUGFeRDData.Buyer.AddressLine1 Is Nothing Then ZUGFeRDData.Buyer.AddressLine1 = ""
            If ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then ZUGFeRDData.Buyer.AddressLine2 = ""
            If ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then ZUGFeRDData.Buyer.AddressLine3 = ""

            ' The address element is built if any of the seven address fields is non-blank.
            ' PostCode is read here before any Nothing check, which Trim tolerates. Example: only
            ' City set to "Lyon" gives PostalTradeAddress with a single CityName child.
            If Trim(ZUGFeRDData.Buyer.PostCode) <> "" Or
                Trim(ZUGFeRDData.Buyer.AddressLine1) <> "" Or
                Trim(ZUGFeRDData.Buyer.AddressLine2) <> "" Or
                Trim(ZUGFeRDData.Buyer.AddressLine3) <> "" Or
                Trim(ZUGFeRDData.Buyer.City) <> "" Or
                Trim(ZUGFeRDData.Buyer.CountrySubDivisionName) <> "" Or
                Trim(ZUGFeRDData.Buyer.Country) <> "" Then

                ' Address children follow the order PostcodeCode, LineOne, LineTwo, LineThree,
                ' CityName, CountryID, CountrySubDivisionName.
                PostalTradeAddressNode = xmlDoc.CreateElement(PrefixRAM, "PostalTradeAddress", PrefixRAMURI)

                'CODE POSTAL
                If Trim(ZUGFeRDData.Buyer.PostCode) <> "" Then
                    PostcodeCodeNode = xmlDoc.CreateElement(PrefixRAM, "PostcodeCode", PrefixRAMURI)
                    PostcodeCodeNode.InnerText = Trim(ZUGFeRDData.Buyer.PostCode)
                    PostalTradeAddressNode.AppendChild(PostcodeCodeNode)
                End If

                'NOM DE LA RUE
                If ZUGFeRDData.Buyer.AddressLine1 Is Nothing Then ZUGFeRDData.Buyer.AddressLine1 = ""
                ' The Nothing checks repeated inside this block are already covered by the ones
                ' before the outer condition; the trimmed tests decide which lines are emitted.
                If Trim(ZUGFeRDData.Buyer.AddressLine1) <> "" Then
                    LineOneNode = xmlDoc.CreateElement(PrefixRAM, "LineOne", PrefixRAMURI)
                    LineOneNode.InnerText = Trim(ZUGFeRDData.Buyer.AddressLine1)
                    PostalTradeAddressNode.AppendChild(LineOneNode)
                End If
                'INFORMATIONS SUR L'ADRESSE
                If ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then ZUGFeRDData.Buyer.AddressLine2 = ""
                If Trim(ZUGFeRDData.Buyer.AddressLine2) <> "" Then
                    LineTwoNode = xmlDoc.CreateElement(PrefixRAM, "LineTwo", PrefixRAMURI)
                    LineTwoNode.InnerText = Trim(ZUGFeRDData.Buyer.AddressLine2)
                    PostalTradeAddressNode.AppendChild(LineTwoNode)
                End If
                'COMPLEMENT SUR L'ADRESSE EVENTUELLEMENT
                If ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then ZUGFeRDData.Buyer.AddressLine3 = ""
                If Trim(ZUGFeRDData.Buyer.AddressLine3) <> "" Then
                    LineThreeNode = xmlDoc.CreateElement(PrefixRAM, "LineThree", PrefixRAMURI)
                    LineThreeNode.InnerText = Trim(ZUGFeRDData.Buyer.AddressLine3)
                    PostalTradeAddressNode.AppendChild(LineThreeNode)
                End If
                'ville
                If ZUGFeRDData.Buyer.City Is Nothing Then ZUGFeRDData.Buyer.City = ""
                If Trim(ZUGFeRDData.Buyer.City) <> "" Then
                    CityNameNode = xmlDoc.CreateElement(PrefixRAM, "CityName", PrefixRAMURI)
                    CityNameNode.InnerText = Trim(ZUGFeRDData.Buyer.City)
                    PostalTradeAddressNode.AppendChild(CityNameNode)
                End If
                'COUNTRY
                If ZUGFeRDData.Buyer.Country Is Nothing Then ZUGFeRDData.Buyer.Country = ""
                If Trim(ZUGFeRDData.Buyer.Country) <> "" Then
                    CountryIDNode = xmlDoc.CreateElement(PrefixRAM, "CountryID", PrefixRAMURI)
                    CountryIDNode.InnerText = Trim(ZUGFeRDData.Buyer.Country)
                    PostalTradeAddressNode.AppendChild(CountryIDNode)
                End If
                If ZUGFeRDData.Buyer.CountrySubDivisionName Is Nothing Then ZUGFeRDData.Buyer.CountrySubDivisionName = ""
                If Trim(ZUGFeRDData.Buyer.CountrySubDivisionName) <> "" Then
                    CountrySubDivisionNameNode = xmlDoc.CreateElement(PrefixRAM, "CountrySubDivisionName", PrefixRAMURI)
                    CountrySubDivisionNameNode.InnerText = Trim(ZUGFeRDData.Buyer.CountrySubDivisionName)
                    PostalTradeAddressNode.AppendChild(CountrySubDivisionNameNode)
                End If
                ' Appended only after every child is built, so the address sits after the contact
                ' element and before the URI and tax elements.
                BuyerTradePartyNode.AppendChild(PostalTradeAddressNode)
            End If

            'URIUniversalCommunication
            If ZUGFeRDData.Buyer.URIUniversalCommunication.URIID IsNot Nothing Then
                ' URIID is tested for Nothing first because .Trim is a method call and would raise
                ' on Nothing, while the Trim function used elsewhere would not.
                If ZUGFeRDData.Buyer.URIUniversalCommunication.URIID.Trim <> "" Then
                    URINode = xmlDoc.CreateElement(PrefixRAM, "URIUniversalCommunication", PrefixRAMURI)
                    If ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID Is Nothing Then ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = ""
                    Dim uriidNode As XmlElement = Nothing
                    uriidNode = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                    ' The scheme attribute is set only when schemeID is non-empty after
                    ' normalization; otherwise URIID is written without it.
                    If ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID <> "" Then
                        uriidNode.SetAttribute("schemeID", Trim(ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID))
                    End If
                    uriidNode.InnerText = Trim(ZUGFeRDData.Buyer.URIUniversalCommunication.URIID.Trim)
                    URINode.AppendChild(uriidNode)
                    BuyerTradePartyNode.AppendChild(URINode)
                End If
            End If

            ' The error state is cleared so the Err.Number checks in the tax block react only to
            ' errors raised inside it.
            Err.Clear()
            found = False
            If ZUGFeRDData.Buyer.TAX IsNot Nothing Then
                If ZUGFeRDData.Buyer.TAX.Length > 0 Then
                    ' Checks first that at least one entry has a non-blank number; if none does,
                    ' no tax element is written and the loop never runs.
                    If Array.Exists(ZUGFeRDData.Buyer.TAX, Function(t) Trim(t.TAXNumber) <> "") Then
                        ' If the Exists test raised, Resume Next continues into this If body, so
                        ' this check keeps a failed test from acting as success.
                        If Err.Number = 0 Then
                            ' Each entry with both a type and a number gets its own
                            ' SpecifiedTaxRegistration with a schemeID attribute. Example: entries
                            ' (VA, FR123) and (FC, blank) produce one registration for FR123; the
                            ' second is skipped.
                            For Each u In ZUGFeRDData.Buyer.TAX
                                ' Cleared for each entry, so an error while reading one entry
                                ' skips only that entry.
                                Err.Clear()
                                If Trim(u.TAXType) <> "" And Trim(u.TAXNumber) <> "" Then
                                    ' A condition that raises under Resume Next still falls into
                                    ' the body, so this test stops an element from being emitted
                                    ' for an entry that failed to read.
                                    If Err.Number = 0 Then
                                        found = True
                                        SpecifiedTaxRegistrationNode = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTaxRegistration", PrefixRAMURI)
                                        TaxNode1 = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                                        TaxNode1.SetAttribute("schemeID", Trim(u.TAXType))
                                        TaxNode1.InnerText = Trim(u.TAXNumber)
                                        SpecifiedTaxRegistrationNode.AppendChild(TaxNode1)
                                        BuyerTradePartyNode.AppendChild(SpecifiedTaxRegistrationNode)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            ' Leaves no error state behind for the caller.
            Err.Clear()
            Return BuyerTradePartyNode
        End Get
    End Property
#End Region

#Region "SpecifiedProcuringProject"
    ''' <summary>
    ''' Returns a SpecifiedProcuringProject element when the project ID or name is non-blank after
    ''' trimming, otherwise Nothing. Example: ID "P-7" with a blank name gives the element with only
    ''' an ID child.
    ''' </summary>
    Private ReadOnly Property SpecifiedProcuringProject(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            On Error Resume Next
            Dim SpecifiedProcuringProjectNode As XmlElement = Nothing
            Dim IDNode As XmlElement = Nothing
            Dim NameNode As XmlElement = Nothing

            ' Normalizing to empty strings here is needed because the .Trim method calls below
            ' would raise on Nothing.
            If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID Is Nothing Then ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID = ""
            If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name Is Nothing Then ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name = ""

            If Trim(ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID) <> "" Or Trim(ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name) <> "" Then
                ' Cleared before building so errors from the checks above do not carry over.
                Err.Clear()
                SpecifiedProcuringProjectNode = xmlDoc.CreateElement(PrefixRAM, "SpecifiedProcuringProject", PrefixRAMURI)

                '*****************************************************
                '*
                '* ID (mandatory)
                '*
                '******************************************************
                If Trim(ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID) <> "" Then
                    ' The ID is written only when non-blank, so a project given only a name is
                    ' emitted without an ID even though ID is labelled mandatory.
                    IDNode = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                    IDNode.InnerText = ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID.Trim
                    SpecifiedProcuringProjectNode.AppendChild(IDNode)
                End If

                '*****************************************************
                '*
                '* Name(mandatory)
                '*
                '******************************************************
                If Trim(ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name) <> "" Then
                    ' The name follows the ID, so the output order is always ID then Name when
                    ' both are present.
                    NameNode = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                    NameNode.InnerText = ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name.Trim
                    SpecifiedProcuringProjectNode.AppendChild(NameNode)
                End If

                Err.Clear()
                ' Returns from inside the branch; the Nothing return below is reached only when
                ' both fields are blank.
                Return SpecifiedProcuringProjectNode
            End If
            Err.Clear()
            Return (Nothing)
        End Get
    End Property

#End Region

#Region "ContractReferencedDocument"
    ''' <summary>
    ''' Returns a ContractReferencedDocument element when the issuer ID is non-blank after trimming,
    ''' otherwise Nothing. A date given without an issuer ID is dropped. As a side effect, a missing
    ''' date format may be filled into the shared data.
    ''' </summary>
    Private ReadOnly Property ContractReferencedDocument(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            On Error Resume Next
            Dim ContractReferencedDocumentNode As XmlElement = Nothing
            Dim IssuerAssignedIDNode As XmlElement = Nothing
            Dim Document_DateNode As XmlElement = Nothing

            ' All three fields are normalized first, because .Trim is later called on the ID as a
            ' method and would raise on Nothing.
            If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID Is Nothing Then ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID = ""
            If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date Is Nothing Then ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date = ""
            If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat Is Nothing Then ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat = ""

            ' Only the issuer ID decides whether the element exists.
            If Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID) <> "" Then
                Err.Clear()
                ContractReferencedDocumentNode = xmlDoc.CreateElement(PrefixRAM, "ContractReferencedDocument", PrefixRAMURI)

                '*****************************************************
                '*
                '* IssuerAssignedID(mandatory)
                '*
                '******************************************************
                If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID <> "" Then
                    ' The ID is written trimmed, so surrounding spaces never reach the XML.
                    IssuerAssignedIDNode = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                    IssuerAssignedIDNode.InnerText = ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID.Trim
                    ContractReferencedDocumentNode.AppendChild(IssuerAssignedIDNode)
                End If

                '*****************************************************
                '*
                '* Document_Date
                '*
                '******************************************************
                Err.Clear()
                ' If reading the date raises, Resume Next enters this body anyway; the inner
                ' Err.Number test keeps the date element from being built in that case.
                If Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date) <> "" Then
                    If Err.Number = 0 Then
                        ' The date goes in a FormattedIssueDateTime wrapper whose DateTimeString
                        ' child is in a separate namespace under PrefixQDT.
                        Document_DateNode = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)
                        Dim Document_DateValueNode As XmlElement = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                        ' When no format is given, one is obtained from get_DateFormat using the
                        ' date and "102" and is written back into the shared data, so later reads
                        ' see the chosen format.
                        If Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat) = "" Then ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat = get_DateFormat(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date, "102")

                        ' The format attribute is added only when a non-blank format is available;
                        ' otherwise DateTimeString carries just the text.
                        If Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat) <> "" Then Document_DateValueNode.SetAttribute("format", Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat))
                        Document_DateValueNode.InnerText = Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date)
                        Document_DateNode.AppendChild(Document_DateValueNode)
                        ContractReferencedDocumentNode.AppendChild(Document_DateNode)
                    End If

                End If


                Err.Clear()
                ' The element holds IssuerAssignedID and, when a date was given and read without
                ' error, FormattedIssueDateTime after it.
                Return ContractReferencedDocumentNode
            End If
            Err.Clear()
            ' Reached only when the issuer ID is blank; callers must skip appending in that case.
            Return (Nothing)

        End Get
    End Property
#End Region

End Class
End Namespace
