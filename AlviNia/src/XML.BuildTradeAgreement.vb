' Builds the trade-agreement branch of a ZUGFeRD / xInvoice XML document from the shared
' ZUGFeRDData model, using PrefixRAM and PrefixRAMURI for every element.
' ApplicableSupplyChainTradeAgreement is the entry point. It always appends the seller party
' (built by SellerTradeParty) and the buyer party, then adds optional referenced documents and the
' procuring project only when their source fields hold text. Building the branch also changes the
' model: null strings are replaced with "", and emitting any optional reference raises the profile
' from basic to comfort. Both properties run under On Error Resume Next and clear Err between
' sections, so a failing step is skipped instead of stopping the build.
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Security.Cryptography.pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel

Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "Declarations"

#End Region

#Region "ApplicableSupplyChainTradeAgreement"

    ''' <summary>
    ''' Works like a factory function that takes the target document: each read builds and returns a
    ''' new, unattached element and rewrites parts of ZUGFeRDData along the way. Children appear in
    ''' append order: BuyerReference, seller party, buyer party, seller order, buyer order,
    ''' contract, additional documents, ultimate customer orders, procuring project. Any code that
    ''' reads GuidelineSpecifiedDocumentContextParameter must run after this property to see the
    ''' comfort upgrade.
    ''' </summary>
    Private ReadOnly Property ApplicableSupplyChainTradeAgreement(xmlDoc As XmlDocument) As XmlElement
        Get
            ' A runtime error moves on to the next statement. A helper that fails therefore leaves
            ' its variable Nothing, and the IsNot Nothing tests below keep such a result out of
            ' the tree.
            On Error Resume Next
            ' The root name depends on the version. xInvoice gets ApplicableHeaderTradeAgreement,
            ' and every other version gets ApplicableSupplyChainTradeAgreement. Both use the same
            ' namespace URI.
            If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                ApplicableSupplyChainTradeAgreement = xmlDoc.CreateElement(PrefixRAM, "ApplicableHeaderTradeAgreement", PrefixRAMURI)
            Else
                ApplicableSupplyChainTradeAgreement = xmlDoc.CreateElement(PrefixRAM, "ApplicableSupplyChainTradeAgreement", PrefixRAMURI)
            End If

            ' Null is normalised to "" in the model itself, so later code, including other
            ' builders that read the same data, finds a string instead of Nothing.
            If ZUGFeRDData.Buyer.BuyerReference Is Nothing Then
                ZUGFeRDData.Buyer.BuyerReference = ""
            End If
            Dim buyerReference As XmlElement
            ' The test trims, but the stored text is not trimmed. For example, "  4711 " is
            ' emitted with its spaces, while "   " emits nothing.
            If Trim(ZUGFeRDData.Buyer.BuyerReference) <> "" Then
                buyerReference = xmlDoc.CreateElement(PrefixRAM, "BuyerReference", PrefixRAMURI)
                buyerReference.InnerText = ZUGFeRDData.Buyer.BuyerReference
                ApplicableSupplyChainTradeAgreement.AppendChild(buyerReference)
            End If

            ' Seller comes before buyer, and both are appended unconditionally. If a party builder
            ' returned Nothing, AppendChild would fail and the resume-next handler would skip that
            ' line.
            ApplicableSupplyChainTradeAgreement.AppendChild(SellerTradeParty(xmlDoc))
            ApplicableSupplyChainTradeAgreement.AppendChild(BuyerTradeParty(xmlDoc))

            If ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = ""
            End If
            If ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date Is Nothing Then
                ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date = ""
            End If
            Dim sellerOrderDocument As XmlElement
            ' A seller order reference is emitted when either the date or the issuer ID is
            ' non-blank. Because Or does not short-circuit, both Trim calls always run; this is
            ' why both fields were normalised first.
            If Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date) = "" Or Not Trim(ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID) = "" Then
                Err.Clear()
                sellerOrderDocument = SellerOrderReferencedDocument(xmlDoc)
                If sellerOrderDocument IsNot Nothing Then
                    ' Adding any optional reference upgrades the profile, but only from basic to
                    ' comfort. Any other profile value is left as it is. This pattern repeats for
                    ' every optional block below.
                    If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                    End If
                    ApplicableSupplyChainTradeAgreement.AppendChild(sellerOrderDocument)
                End If
            End If
            ' Clears any error left by the seller-order block so the next section starts with
            ' Err.Number at 0.
            Err.Clear()

            'BUYER ORDER REFERENCED DOCUMENT
            If ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID Is Nothing Then
                ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = ""
            End If
            If ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date Is Nothing Then
                ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date = ""
            End If
            Dim buyerOrderDocument As XmlElement
            ' Unlike the seller block, the buyer order can also be triggered by its ID alone, even
            ' when both the date and the issuer ID are blank.
            If Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date) = "" Or Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID) = "" Or Not Trim(ZUGFeRDData.Buyer.OrderReferencedDocument.ID) = "" Then
                Err.Clear()
                buyerOrderDocument = BuyerOrderReferencedDocument(xmlDoc)
                If buyerOrderDocument IsNot Nothing Then
                    If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                    End If
                    ApplicableSupplyChainTradeAgreement.AppendChild(buyerOrderDocument)
                End If
            End If
            Err.Clear()

            ' IssuerAssignedID, Document_Date and Document_DateFormat are normalised before
            ' ContractReferencedDocument runs, which reads the same data.
            If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID Is Nothing Then
                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID = ""
            End If
            If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date Is Nothing Then
                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date = ""
            End If
            If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat Is Nothing Then
                ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat = ""
            End If
            Dim contractDocument As XmlElement
            ' Only the issuer ID decides whether a contract reference appears. A date or format
            ' without an ID produces nothing.
            If Trim(ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID) <> "" Then
                Err.Clear()
                contractDocument = ContractReferencedDocument(xmlDoc)
                If contractDocument IsNot Nothing Then
                    If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                    End If
                    ApplicableSupplyChainTradeAgreement.AppendChild(contractDocument)
                End If
            End If
            Err.Clear()
            Err.Clear()

            Dim additionalIndex As Integer
            Dim additionalDocument As XmlElement
            Dim ultimateIndex As Integer
            Dim ultimateDocument As XmlElement
            Dim procuringProject As XmlElement
            ' Both the Nothing test and the Length test are needed: a missing array and an empty
            ' array each skip the loop. For example, an array of 3 calls
            ' AdditionalReferencedDocument with indexes 0, 1 and 2.
            If ZUGFeRDData.Buyer.AdditionalReferencedDocument IsNot Nothing Then
                If ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length > 0 Then
                    For additionalIndex = 0 To ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length - 1
                        additionalDocument = AdditionalReferencedDocument(xmlDoc, additionalIndex)
                        ' This promotion runs on every iteration before the result is checked. Any
                        ' non-empty array therefore moves basic to comfort, even if no element is
                        ' actually built.
                        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                            ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                        End If
                        ' Both operands are evaluated because And does not short-circuit. The
                        ' element is appended only when no error is pending and the helper
                        ' returned something.
                        If Err.Number = 0 And Not (additionalDocument Is Nothing) Then
                            ApplicableSupplyChainTradeAgreement.AppendChild(additionalDocument)
                        End If
                    Next
                End If
            End If
            ' Clears the error state so a failure in the last additional document does not block
            ' the ultimate-customer loop below.
            Err.Clear()

            If ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument IsNot Nothing Then
                If ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument.Length > 0 Then
                    For ultimateIndex = 0 To ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument.Length - 1
                        ' The shared ReferencedDocument builder is told which list to read through
                        ' the WhichReferencedDocument selector. The index picks the entry within
                        ' that list.
                        ultimateDocument = ReferencedDocument(xmlDoc, ultimateIndex, iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument)
                        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                            ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                        End If
                        ' Uses the same append rule as the additional documents: no pending error
                        ' and a non-Nothing element. The profile promotion above has already
                        ' happened by this point.
                        If Err.Number = 0 And Not (ultimateDocument Is Nothing) Then
                            ApplicableSupplyChainTradeAgreement.AppendChild(ultimateDocument)
                        End If
                    Next
                End If
            End If
            Err.Clear()

            If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID Is Nothing Then
                ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID = ""
            End If
            If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name Is Nothing Then
                ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name = ""
            End If
            ' The project block appears when either the project ID or the name is non-blank.
            ' SpecifiedProcuringProject then builds it from the same normalised fields.
            If Not Trim(ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID) = "" Or Not Trim(ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name) = "" Then
                Err.Clear()
                procuringProject = SpecifiedProcuringProject(xmlDoc)
                If procuringProject IsNot Nothing Then
                    If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                        ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                    End If
                    ApplicableSupplyChainTradeAgreement.AppendChild(procuringProject)
                End If
            End If
            ' The caller receives the built element with Err cleared, so errors skipped inside the
            ' build do not show after the property returns.
            Err.Clear()
            Err.Clear()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Builds the seller party. Its children follow a fixed order: ID, GlobalID, Name, Description,
    ''' SpecifiedLegalOrganization, DefinedTradeContact, PostalTradeAddress,
    ''' URIUniversalCommunication, then one SpecifiedTaxRegistration per usable tax entry. Every
    ''' child is optional, so blank seller data still yields an empty SellerTradeParty element.
    ''' Seller text values are trimmed before they are written, and null strings in
    ''' ZUGFeRDData.Seller are rewritten to "".
    ''' </summary>
    Private ReadOnly Property SellerTradeParty(xmlDoc As XmlDocument) As XmlElement
        Get
            On Error Resume Next
            ' Tracks whether DefinedTradeContact received at least one child, so an empty contact
            ' element is never appended.
            Dim contactAdded As Boolean = False
            Dim lineOne As XmlElement = Nothing
            Dim lineTwo As XmlElement = Nothing
            Dim lineThree As XmlElement = Nothing
            ' Set once the legal organisation has an ID or a trading name. Only then is the
            ' prebuilt element attached.
            Dim legalAdded As Boolean
            Dim cityName As XmlElement = Nothing
            Dim countryID As XmlElement = Nothing
            Dim subDivisionName As XmlElement = Nothing
            Dim tradeContact As XmlElement = Nothing
            Dim departmentName As XmlElement = Nothing
            Dim emailURIID As XmlElement = Nothing
            Dim emailCommunication As XmlElement = Nothing
            Dim faxNumber As XmlElement = Nothing
            Dim faxCommunication As XmlElement = Nothing
            Dim globalID As XmlElement = Nothing
            Dim taxAdded As Boolean = False
            Dim sellerID As XmlElement = Nothing
            Dim personName As XmlElement = Nothing
            Dim postalAddress As XmlElement = Nothing
            Dim postcode As XmlElement = Nothing
            Dim description As XmlElement = Nothing
            Dim sellerName As XmlElement = Nothing
            Dim legalOrganization As XmlElement = Nothing
            Dim taxRegistration As XmlElement = Nothing
            Dim telephoneNumber As XmlElement = Nothing
            Dim telephoneCommunication As XmlElement = Nothing
            Dim uriCommunication As XmlElement = Nothing

            SellerTradeParty = xmlDoc.CreateElement(PrefixRAM, "SellerTradeParty", PrefixRAMURI)

            If ZUGFeRDData.Seller.ID Is Nothing Then
                ZUGFeRDData.Seller.ID = ""
            End If
            ' The seller ID is written trimmed, for example " S-01 " becomes "S-01", and a blank
            ' ID is omitted.
            If Trim(ZUGFeRDData.Seller.ID) <> "" Then
                sellerID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                sellerID.InnerText = Trim(ZUGFeRDData.Seller.ID)
                SellerTradeParty.AppendChild(sellerID)
            End If

            If ZUGFeRDData.Seller.GlobalID.Value Is Nothing Then
                ZUGFeRDData.Seller.GlobalID.Value = ""
            End If
            ' GlobalID needs both a value and a type. The type becomes the schemeID attribute, so
            ' a value without a type is dropped.
            If Not Trim(ZUGFeRDData.Seller.GlobalID.Value) = "" And Not Trim(ZUGFeRDData.Seller.GlobalID.Type) = "" Then
                globalID = xmlDoc.CreateElement(PrefixRAM, "GlobalID", PrefixRAMURI)
                globalID.SetAttribute("schemeID", Trim(ZUGFeRDData.Seller.GlobalID.Type))
                globalID.InnerText = Trim(ZUGFeRDData.Seller.GlobalID.Value)
                SellerTradeParty.AppendChild(globalID)
            End If

            If ZUGFeRDData.Seller.Name Is Nothing Then
                ZUGFeRDData.Seller.Name = ""
            End If
            If Trim(ZUGFeRDData.Seller.Name) <> "" Then
                sellerName = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                sellerName.InnerText = Trim(ZUGFeRDData.Seller.Name)
                SellerTradeParty.AppendChild(sellerName)
            End If

            If ZUGFeRDData.Seller.Description Is Nothing Then
                ZUGFeRDData.Seller.Description = ""
            End If
            If Trim(ZUGFeRDData.Seller.Description) <> "" Then
                description = xmlDoc.CreateElement(PrefixRAM, "Description", PrefixRAMURI)
                description.InnerText = Trim(ZUGFeRDData.Seller.Description)
                SellerTradeParty.AppendChild(description)
            End If

            ' The container is created before its contents are known and attached only if
            ' legalAdded is set. An element created but never appended stays outside the document
            ' tree.
            legalOrganization = xmlDoc.CreateElement(PrefixRAM, "SpecifiedLegalOrganization", PrefixRAMURI)
            legalAdded = False
            If ZUGFeRDData.Seller.LegalID.Value Is Nothing Then
                ZUGFeRDData.Seller.LegalID.Value = ""
            End If
            If ZUGFeRDData.Seller.LegalID.Schema Is Nothing Then
                ZUGFeRDData.Seller.LegalID.Schema = ""
            End If
            If Trim(ZUGFeRDData.Seller.LegalID.Value) <> "" Then
                legalAdded = True
                Dim legalID As XmlElement = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                legalID.InnerText = Trim(ZUGFeRDData.Seller.LegalID.Value)
                ' The schemeID attribute is added only when Schema is non-empty. The attribute
                ' value is written trimmed.
                If ZUGFeRDData.Seller.LegalID.Schema <> "" Then
                    legalID.SetAttribute("schemeID", Trim(ZUGFeRDData.Seller.LegalID.Schema))
                End If
                legalOrganization.AppendChild(legalID)
            End If
            If ZUGFeRDData.Seller.TradingBusinessName Is Nothing Then
                ZUGFeRDData.Seller.TradingBusinessName = ""
            End If
            ' A trading name alone is enough to emit SpecifiedLegalOrganization, even when there
            ' is no legal ID.
            If Trim(ZUGFeRDData.Seller.TradingBusinessName) <> "" Then
                legalAdded = True
                Dim tradingName As XmlElement = xmlDoc.CreateElement(PrefixRAM, "TradingBusinessName", PrefixRAMURI)
                tradingName.InnerText = Trim(ZUGFeRDData.Seller.TradingBusinessName)
                legalOrganization.AppendChild(tradingName)
            End If
            If legalAdded Then
                SellerTradeParty.AppendChild(legalOrganization)
            End If

            If ZUGFeRDData.Seller.PersonName Is Nothing Then
                ZUGFeRDData.Seller.PersonName = ""
            End If
            If ZUGFeRDData.Seller.email Is Nothing Then
                ZUGFeRDData.Seller.email = ""
            End If
            If ZUGFeRDData.Seller.Telephone Is Nothing Then
                ZUGFeRDData.Seller.Telephone = ""
            End If
            If ZUGFeRDData.Seller.FAX Is Nothing Then
                ZUGFeRDData.Seller.FAX = ""
            End If
            ' Any one of five contact fields opens the contact block. Inside it, children follow a
            ' fixed order: PersonName, DepartmentName, telephone, fax, email. Department is not
            ' normalised here but is still passed through Trim.
            If Not Trim(ZUGFeRDData.Seller.email) = "" Or Not Trim(ZUGFeRDData.Seller.Telephone) = "" Or Not Trim(ZUGFeRDData.Seller.FAX) = "" Or Not Trim(ZUGFeRDData.Seller.PersonName) = "" Or Not Trim(ZUGFeRDData.Seller.Department) = "" Then
                tradeContact = xmlDoc.CreateElement(PrefixRAM, "DefinedTradeContact", PrefixRAMURI)
                If Trim(ZUGFeRDData.Seller.PersonName) <> "" Then
                    personName = xmlDoc.CreateElement(PrefixRAM, "PersonName", PrefixRAMURI)
                    personName.InnerText = Trim(ZUGFeRDData.Seller.PersonName)
                    tradeContact.AppendChild(personName)
                    contactAdded = True
                End If
                If Trim(ZUGFeRDData.Seller.Department) <> "" Then
                    departmentName = xmlDoc.CreateElement(PrefixRAM, "DepartmentName", PrefixRAMURI)
                    departmentName.InnerText = Trim(ZUGFeRDData.Seller.Department)
                    tradeContact.AppendChild(departmentName)
                    contactAdded = True
                End If
                If Trim(ZUGFeRDData.Seller.Telephone) <> "" Then
                    ' The telephone and fax numbers each sit in a CompleteNumber child of their
                    ' own wrapper, while the email goes into a URIID child.
                    telephoneCommunication = xmlDoc.CreateElement(PrefixRAM, "TelephoneUniversalCommunication", PrefixRAMURI)
                    telephoneNumber = xmlDoc.CreateElement(PrefixRAM, "CompleteNumber", PrefixRAMURI)
                    telephoneNumber.InnerText = Trim(ZUGFeRDData.Seller.Telephone)
                    telephoneCommunication.AppendChild(telephoneNumber)
                    tradeContact.AppendChild(telephoneCommunication)
                    contactAdded = True
                End If
                If Trim(ZUGFeRDData.Seller.FAX) <> "" Then
                    faxCommunication = xmlDoc.CreateElement(PrefixRAM, "FaxUniversalCommunication", PrefixRAMURI)
                    faxNumber = xmlDoc.CreateElement(PrefixRAM, "CompleteNumber", PrefixRAMURI)
                    faxNumber.InnerText = Trim(ZUGFeRDData.Seller.FAX)
                    faxCommunication.AppendChild(faxNumber)
                    tradeContact.AppendChild(faxCommunication)
                    contactAdded = True
                End If
                If Trim(ZUGFeRDData.Seller.email) <> "" Then
                    emailCommunication = xmlDoc.CreateElement(PrefixRAM, "EmailURIUniversalCommunication", PrefixRAMURI)
                    emailURIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                    emailURIID.InnerText = Trim(ZUGFeRDData.Seller.email)
                    emailCommunication.AppendChild(emailURIID)
                    tradeContact.AppendChild(emailCommunication)
                    contactAdded = True
                End If
                If contactAdded Then
                    SellerTradeParty.AppendChild(tradeContact)
                End If
            End If

            If ZUGFeRDData.Seller.AddressLine1 Is Nothing Then
                ZUGFeRDData.Seller.AddressLine1 = ""
            End If
            If ZUGFeRDData.Seller.AddressLine2 Is Nothing Then
                ZUGFeRDData.Seller.AddressLine2 = ""
            End If
            If ZUGFeRDData.Seller.AddressLine3 Is Nothing Then
                ZUGFeRDData.Seller.AddressLine3 = ""
            End If
            ' Any one of seven address fields opens PostalTradeAddress. Children follow the order
            ' postcode, three address lines, city, CountryID, then subdivision, and each one is
            ' added only when non-blank.
            If Not Trim(ZUGFeRDData.Seller.PostCode) = "" Or Not Trim(ZUGFeRDData.Seller.AddressLine1) = "" Or Not Trim(ZUGFeRDData.Seller.AddressLine2) = "" Or Not Trim(ZUGFeRDData.Seller.AddressLine3) = "" Or Not Trim(ZUGFeRDData.Seller.City) = "" Or Not Trim(ZUGFeRDData.Seller.CountrySubDivisionName) = "" Or Not Trim(ZUGFeRDData.Seller.Country) = "" Then
                postalAddress = xmlDoc.CreateElement(PrefixRAM, "PostalTradeAddress", PrefixRAMURI)
                If Trim(ZUGFeRDData.Seller.PostCode) <> "" Then
                    postcode = xmlDoc.CreateElement(PrefixRAM, "PostcodeCode", PrefixRAMURI)
                    postcode.InnerText = Trim(ZUGFeRDData.Seller.PostCode)
                    postalAddress.AppendChild(postcode)
                End If
                ' Repeats the normalisation from before the outer test. By this point the value is
                ' already "" when it was null, so this check does not change the result.
                If ZUGFeRDData.Seller.AddressLine1 Is Nothing Then
                    ZUGFeRDData.Seller.AddressLine1 = ""
                End If
                If Trim(ZUGFeRDData.Seller.AddressLine1) <> "" Then
                    lineOne = xmlDoc.CreateElement(PrefixRAM, "LineOne", PrefixRAMURI)
                    lineOne.InnerText = Trim(ZUGFeRDData.Seller.AddressLine1)
                    postalAddress.AppendChild(lineOne)
                End If
                If ZUGFeRDData.Seller.AddressLine2 Is Nothing Then
                    ZUGFeRDData.Seller.AddressLine2 = ""
                End If
                If Trim(ZUGFeRDData.Seller.AddressLine2) <> "" Then
                    lineTwo = xmlDoc.CreateElement(PrefixRAM, "LineTwo", PrefixRAMURI)
                    lineTwo.InnerText = Trim(ZUGFeRDData.Seller.AddressLine2)
                    postalAddress.AppendChild(lineTwo)
                End If
                If ZUGFeRDData.Seller.AddressLine3 Is Nothing Then
                    ZUGFeRDData.Seller.AddressLine3 = ""
                End If
                If Trim(ZUGFeRDData.Seller.AddressLine3) <> "" Then
                    lineThree = xmlDoc.CreateElement(PrefixRAM, "LineThree", PrefixRAMURI)
                    lineThree.InnerText = Trim(ZUGFeRDData.Seller.AddressLine3)
                    postalAddress.AppendChild(lineThree)
                End If
                If ZUGFeRDData.Seller.City Is Nothing Then
                    ZUGFeRDData.Seller.City = ""
                End If
                If Trim(ZUGFeRDData.Seller.City) <> "" Then
                    cityName = xmlDoc.CreateElement(PrefixRAM, "CityName", PrefixRAMURI)
                    cityName.InnerText = Trim(ZUGFeRDData.Seller.City)
                    postalAddress.AppendChild(cityName)
                End If
                ' Country is normalised here, inside the block, so a null country that reaches
                ' this point is stored back as "".
                If ZUGFeRDData.Seller.Country Is Nothing Then
                    ZUGFeRDData.Seller.Country = ""
                End If
                If Trim(ZUGFeRDData.Seller.Country) <> "" Then
                    countryID = xmlDoc.CreateElement(PrefixRAM, "CountryID", PrefixRAMURI)
                    countryID.InnerText = Trim(ZUGFeRDData.Seller.Country)
                    postalAddress.AppendChild(countryID)
                End If
                If ZUGFeRDData.Seller.CountrySubDivisionName Is Nothing Then
                    ZUGFeRDData.Seller.CountrySubDivisionName = ""
                End If
                If Trim(ZUGFeRDData.Seller.CountrySubDivisionName) <> "" Then
                    subDivisionName = xmlDoc.CreateElement(PrefixRAM, "CountrySubDivisionName", PrefixRAMURI)
                    subDivisionName.InnerText = Trim(ZUGFeRDData.Seller.CountrySubDivisionName)
                    postalAddress.AppendChild(subDivisionName)
                End If
                SellerTradeParty.AppendChild(postalAddress)
            End If

            ' A Nothing URIID skips the whole block, so the .Trim() call below never runs on null.
            If ZUGFeRDData.Seller.URIUniversalCommunication.URIID IsNot Nothing Then
                If ZUGFeRDData.Seller.URIUniversalCommunication.URIID.Trim() <> "" Then
                    uriCommunication = xmlDoc.CreateElement(PrefixRAM, "URIUniversalCommunication", PrefixRAMURI)
                    If ZUGFeRDData.Seller.URIUniversalCommunication.schemeID Is Nothing Then
                        ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = ""
                    End If
                    Dim uriID As XmlElement = Nothing
                    uriID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                    ' The schemeID attribute is attached only when the model supplies one. A null
                    ' scheme was turned into "" just above so this comparison can run.
                    If ZUGFeRDData.Seller.URIUniversalCommunication.schemeID <> "" Then
                        uriID.SetAttribute("schemeID", Trim(ZUGFeRDData.Seller.URIUniversalCommunication.schemeID))
                    End If
                    uriID.InnerText = Trim(ZUGFeRDData.Seller.URIUniversalCommunication.URIID.Trim())
                    uriCommunication.AppendChild(uriID)
                    SellerTradeParty.AppendChild(uriCommunication)
                End If
            End If
            ' Clears any earlier error so that the Err.Number test in the tax block reflects only
            ' the Array.Exists check.
            Err.Clear()

            taxAdded = False
            If ZUGFeRDData.Seller.TAX IsNot Nothing Then
                If ZUGFeRDData.Seller.TAX.Length > 0 Then
                    ' The tax block is entered only if at least one entry has a non-blank
                    ' TAXNumber. Entries without a number are ignored below.
                    If Array.Exists(ZUGFeRDData.Seller.TAX, Function(t As iXML.TAX) Trim(t.TAXNumber) <> "") Then
                        ' Under On Error Resume Next, a failure while evaluating the test above
                        ' can still let execution continue into this block. Checking Err.Number
                        ' skips it in that case.
                        If Err.Number = 0 Then
                            Dim taxID As XmlElement
                            ' Each entry with both a type and a number becomes its own
                            ' SpecifiedTaxRegistration, in array order, with the type as schemeID.
                            ' For example, entries (VA, "DE123") and ("", "X") pass the Exists
                            ' test, but only the first is emitted.
                            For Each tax As iXML.TAX In ZUGFeRDData.Seller.TAX
                                ' The error is reset per entry, so a failing Trim on one entry
                                ' skips only that entry and not the ones after it.
                                Err.Clear()
                                If Not Trim(tax.TAXType) = "" And Not Trim(tax.TAXNumber) = "" Then
                                    If Err.Number = 0 Then
                                        taxAdded = True
                                        taxID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                                        taxRegistration = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTaxRegistration", PrefixRAMURI)
                                        taxID.SetAttribute("schemeID", Trim(tax.TAXType))
                                        taxID.InnerText = Trim(tax.TAXNumber)
                                        taxRegistration.AppendChild(taxID)
                                        SellerTradeParty.AppendChild(taxRegistration)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            ' Clears any tax-loop error so that ApplicableSupplyChainTradeAgreement receives the
            ' party with no pending error.
            Err.Clear()
        End Get
    End Property

End Class
End Namespace
