' Copies seller party details, the seller's tax registrations and the buyer's order reference from
' ZUGFeRD invoice XML nodes into ZUGFeRDData. Each value is looked up first under the "ram:"
' prefixed element names and then, if that gives nothing, under the bare names, so both prefixed
' and unprefixed documents are read. Only non-empty results overwrite a field, so whatever
' ZUGFeRDData already held stays when an element is absent. Parse_SellerTradeParty re-parses its
' node into a standalone document to find tax registrations and hands that list to
' Parse_SellerTAX. Every method runs under On Error Resume Next, so a failing step is skipped
' rather than stopping the parse.
Imports System.Xml
Imports Microsoft.Xades
Imports System.Xml.XPath
Imports System.Xml.Serialization


Namespace AlviNia
Partial Public Class XML
    Implements iXML



    ''' <summary>
    ''' Expects the seller party node and fills ZUGFeRDData.Seller in three phases: a lookup of
    ''' every field, then a fallback lookup for fields that came back blank, then guarded
    ''' assignment. After that it searches a copy of the node for URI communication and tax
    ''' registration elements.
    ''' </summary>
    Private Sub Parse_SellerTradeParty(Node As XmlNode)

        ' Any runtime error skips to the next statement, so a lookup or assignment that fails
        ' leaves its field as it was and the method carries on.
        On Error Resume Next

        Dim XmlAttributeName As String
        Dim XmlAttributeValue As String
        Dim GlobalIDAttributeName As String


        Dim Cities As String
        Dim Countries As String
        Dim LineOne As String
        Dim PostcodeCode As String
        Dim LineTwo As String
        Dim LineThree As String
        Dim Names As String
        Dim Descriptions As String
        Dim Departments As String
        Dim Phones As String
        Dim Faxes As String

        Dim ID As String = ""
        Dim GlobalID As String
        Dim StateCountry As String
        Dim xmlFullBody As New XmlDocument
        Dim nodeList As XmlNodeList
        Dim ContactPerson As String
        Dim email As String

        Dim LEID As String
        Dim LEIDScheme As String


        Dim TradingBusinessName As String


        XmlAttributeName = "schemeID"
        LEIDScheme = ""

        LEID = GetXMLValue("ram:ID", Node, "ram:SpecifiedLegalOrganization", XmlAttributeName, LEIDScheme)


        TradingBusinessName = GetXMLValue("ram:TradingBusinessName", Node, "ram:SpecifiedLegalOrganization", "", "")

        ' Address parts are all read from beneath PostalTradeAddress. Name, description and ID are
        ' read from beneath SellerTradeParty.
        PostcodeCode = GetXMLValue("ram:PostcodeCode", Node, "ram:PostalTradeAddress", "", "")
        LineOne = GetXMLValue("ram:LineOne", Node, "ram:PostalTradeAddress", "", "")
        LineTwo = GetXMLValue("ram:LineTwo", Node, "ram:PostalTradeAddress", "", "")
        LineThree = GetXMLValue("ram:LineThree", Node, "ram:PostalTradeAddress", "", "")
        Cities = GetXMLValue("ram:CityName", Node, "ram:PostalTradeAddress", "", "")
        Countries = GetXMLValue("ram:CountryID", Node, "ram:PostalTradeAddress", "", "")
        Names = GetXMLValue("ram:Name", Node, "ram:SellerTradeParty", "", "")
        Descriptions = GetXMLValue("ram:Description", Node, "ram:SellerTradeParty", "", "")
        ContactPerson = GetXMLValue("ram:PersonName", Node, "ram:DefinedTradeContact", "", "")
        Departments = GetXMLValue("ram:DepartmentName", Node, "ram:DefinedTradeContact", "", "")
        ' Phone and fax share the element name CompleteNumber; only the parent element passed as
        ' the third argument tells them apart.
        Phones = GetXMLValue("ram:CompleteNumber", Node, "ram:TelephoneUniversalCommunication", "", "")
        Faxes = GetXMLValue("ram:CompleteNumber", Node, "ram:FaxUniversalCommunication", "", "")
        email = GetXMLValue("ram:URIID", Node, "ram:EmailURIUniversalCommunication", "", "")
        ID = GetXMLValue("ram:ID", Node, "ram:SellerTradeParty", "", "")

        GlobalIDAttributeName = "schemeID"
        XmlAttributeValue = ""

        GlobalID = GetXMLValue("ram:GlobalID", Node, "ram:SellerTradeParty", GlobalIDAttributeName, XmlAttributeValue)
        StateCountry = GetXMLValue("ram:CountrySubDivisionName", Node, "ram:PostalTradeAddress", GlobalIDAttributeName, XmlAttributeValue)
        ' Lookups may give Nothing. Each field read here is set to an empty string, so the blank
        ' tests below compare plain strings.
        If StateCountry Is Nothing Then StateCountry = ""

        If ContactPerson Is Nothing Then ContactPerson = ""
        If Departments Is Nothing Then Departments = ""
        If Phones Is Nothing Then Phones = ""
        If Faxes Is Nothing Then Faxes = ""
        If email Is Nothing Then email = ""
        If ID Is Nothing Then ID = ""
        If Descriptions Is Nothing Then Descriptions = ""
        If Names Is Nothing Then Names = ""
        If GlobalID Is Nothing Then GlobalID = ""
        If LEID Is Nothing Then LEID = ""
        If TradingBusinessName Is Nothing Then TradingBusinessName = ""


        ' The fallback uses names without the prefix. VB's Trim returns "" for Nothing, so the
        ' address fields, which were not normalised above, are also retried when missing.
        If Trim(PostcodeCode) = "" Then PostcodeCode = GetXMLValue("PostcodeCode", Node, "PostalTradeAddress", "", "")
        If Trim(LineOne) = "" Then LineOne = GetXMLValue("LineOne", Node, "PostalTradeAddress", "", "")
        If Trim(LineTwo) = "" Then LineTwo = GetXMLValue("LineTwo", Node, "PostalTradeAddress", "", "")
        If Trim(LineThree) = "" Then LineThree = GetXMLValue("LineThree", Node, "PostalTradeAddress", "", "")
        If Trim(Cities) = "" Then Cities = GetXMLValue("CityName", Node, "PostalTradeAddress", "", "")
        If Trim(Countries) = "" Then Countries = GetXMLValue("CountryID", Node, "PostalTradeAddress", "", "")

        If Trim(Names) = "" Then Names = GetXMLValue("Name", Node, "SellerTradeParty", "", "")
        If Trim(Descriptions) = "" Then Descriptions = GetXMLValue("Description", Node, "SellerTradeParty", "", "")
        If Trim(ContactPerson) = "" Then ContactPerson = GetXMLValue("PersonName", Node, "DefinedTradeContact", "", "")
        If Trim(Departments) = "" Then Departments = GetXMLValue("DepartmentName", Node, "DefinedTradeContact", "", "")
        If Trim(Phones) = "" Then Phones = GetXMLValue("CompleteNumber", Node, "TelephoneUniversalCommunication", "", "")
        If Trim(Faxes) = "" Then Faxes = GetXMLValue("CompleteNumber", Node, "FaxUniversalCommunication", "", "")
        If Trim(email) = "" Then email = GetXMLValue("URIID", Node, "EmailURIUniversalCommunication", "", "")
        If Trim(ID) = "" Then ID = GetXMLValue("ID", Node, "SellerTradeParty", "", "")

        If Trim(GlobalID) = "" Then GlobalID = GetXMLValue("GlobalID", Node, "SellerTradeParty", GlobalIDAttributeName, XmlAttributeValue)
        If Trim(StateCountry) = "" Then StateCountry = GetXMLValue("CountrySubDivisionName", Node, "PostalTradeAddress", GlobalIDAttributeName, XmlAttributeValue)
        If Trim(LEID) = "" Then LEID = GetXMLValue("ID", Node, "SpecifiedLegalOrganization", XmlAttributeName, LEIDScheme)

        If Trim(TradingBusinessName) = "" Then TradingBusinessName = GetXMLValue("TradingBusinessName", Node, "SpecifiedLegalOrganization", "", "")


        ' A global ID is stored only when it has a value. Its type is set only when a non-empty
        ' scheme was returned, so an existing Type survives otherwise.
        If Not GlobalID = "" Then
            ZUGFeRDData.Seller.GlobalID.Value = GlobalID
            If Not XmlAttributeValue = "" Then
                ZUGFeRDData.Seller.GlobalID.Type = XmlAttributeValue
            End If
        End If


        ' Each assignment is guarded by a non-empty check, so a missing element never clears a
        ' value that ZUGFeRDData.Seller already held.
        If Not ID = "" Then Me.ZUGFeRDData.Seller.ID = ID
        If Not email = "" Then Me.ZUGFeRDData.Seller.email = email
        If Not Faxes = "" Then Me.ZUGFeRDData.Seller.FAX = Faxes
        If Not Phones = "" Then Me.ZUGFeRDData.Seller.Telephone = Phones
        If Not Departments = "" Then Me.ZUGFeRDData.Seller.Department = Departments
        If Not ContactPerson = "" Then Me.ZUGFeRDData.Seller.PersonName = ContactPerson
        If Not Names = "" Then Me.ZUGFeRDData.Seller.Name = Names
        If Not Descriptions = "" Then Me.ZUGFeRDData.Seller.Description = Descriptions

        ' Address values are trimmed on the way in, while the identity and contact fields above
        ' are stored exactly as read.
        If Not PostcodeCode = "" Then Me.ZUGFeRDData.Seller.PostCode = Trim(PostcodeCode)
        If Not LineOne = "" Then Me.ZUGFeRDData.Seller.AddressLine1 = Trim(LineOne)
        If Not LineTwo = "" Then Me.ZUGFeRDData.Seller.AddressLine2 = Trim(LineTwo)
        If Not LineThree = "" Then Me.ZUGFeRDData.Seller.AddressLine3 = Trim(LineThree)
        If Not Cities = "" Then Me.ZUGFeRDData.Seller.City = Trim(Cities)
        If Not Countries = "" Then Me.ZUGFeRDData.Seller.Country = Trim(Countries)
        If Not StateCountry = "" Then Me.ZUGFeRDData.Seller.CountrySubDivisionName = Trim(StateCountry)

        ' These four address fields are forced to empty strings when nothing set them, so later
        ' code reading them never sees Nothing.
        If Me.ZUGFeRDData.Seller.AddressLine1 Is Nothing Then Me.ZUGFeRDData.Seller.AddressLine1 = ""
        If Me.ZUGFeRDData.Seller.AddressLine2 Is Nothing Then Me.ZUGFeRDData.Seller.AddressLine2 = ""
        If Me.ZUGFeRDData.Seller.AddressLine3 Is Nothing Then Me.ZUGFeRDData.Seller.AddressLine3 = ""
        If Me.ZUGFeRDData.Seller.CountrySubDivisionName Is Nothing Then Me.ZUGFeRDData.Seller.CountrySubDivisionName = ""

        If TradingBusinessName Is Nothing Then TradingBusinessName = ""
        If Not TradingBusinessName = "" Then Me.ZUGFeRDData.Seller.TradingBusinessName = TradingBusinessName

        If LEID Is Nothing Then LEID = ""
        ' The legal ID value and its scheme are set separately. A value with no scheme leaves any
        ' existing Schema untouched.
        If Not LEID = "" Then
            Me.ZUGFeRDData.Seller.LegalID.Value = LEID
            If LEIDScheme Is Nothing Then LEIDScheme = ""
            If Not LEIDScheme = "" Then
                Me.ZUGFeRDData.Seller.LegalID.Schema = LEIDScheme
            End If
        End If


        ' Loading the node's outer XML into a new document limits the GetElementsByTagName
        ' searches below to this seller element and its descendants, not the whole invoice.
        xmlFullBody.LoadXml(Node.OuterXml)
        nodeList = Nothing
        ' GetElementsByTagName matches the qualified name as written, so
        ' "ram:URIUniversalCommunication" only finds elements written with that prefix.
        nodeList = xmlFullBody.GetElementsByTagName("ram:URIUniversalCommunication")
        If nodeList Is Nothing Then nodeList = xmlFullBody.GetElementsByTagName("URIUniversalCommunication")
        ' An empty prefixed result is retried with the bare tag name, for documents that write
        ' these elements without a prefix.
        If nodeList.Count < 1 Then nodeList = xmlFullBody.GetElementsByTagName("URIUniversalCommunication")

        Err.Clear()

        If nodeList.Count > 0 Then
            If Err.Number = 0 Then
                Dim EMAIL2 As String
                XmlAttributeName = "schemeID"
                XmlAttributeValue = ""

                ' The list only decides whether to look. The value is read from Node, first under
                ' the prefixed names and then under the unprefixed ones.
                EMAIL2 = GetXMLValue("ram:URIID", Node, "ram:URIUniversalCommunication", XmlAttributeName, XmlAttributeValue)
                If Trim(EMAIL2) = "" Then EMAIL2 = GetXMLValue("URIID", Node, "URIUniversalCommunication", XmlAttributeName, XmlAttributeValue)

                ' The scheme is normalised so URIUniversalCommunication.schemeID is set to a
                ' string, possibly empty, whenever a URI is stored.
                If XmlAttributeValue Is Nothing Then XmlAttributeValue = ""
                If Not EMAIL2 = "" Then
                    Me.ZUGFeRDData.Seller.URIUniversalCommunication.URIID = EMAIL2
                    Me.ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = XmlAttributeValue
                End If
            End If
        End If


        Err.Clear()

        nodeList = Nothing
        ' The same prefixed-then-bare search is used for tax registrations. Every match within the
        ' seller copy is collected, whatever its nesting depth.
        nodeList = xmlFullBody.GetElementsByTagName("ram:SpecifiedTaxRegistration")
        If nodeList Is Nothing Then nodeList = xmlFullBody.GetElementsByTagName("SpecifiedTaxRegistration")
        If nodeList.Count < 1 Then nodeList = xmlFullBody.GetElementsByTagName("SpecifiedTaxRegistration")


        Err.Clear()

        If nodeList.Count > 0 Then
            If Err.Number = 0 Then
                ' The whole list is passed on, and Parse_SellerTAX rebuilds Seller.TAX from it.
                Parse_SellerTAX(nodeList)

            End If
        End If


        ' Err is cleared so no error from this parse is left for the caller to see.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Replaces ZUGFeRDData.Seller.TAX with one slot per registration node and fills the slots in
    ''' order with the IDs found, skipping nodes without an ID.
    ''' </summary>
    Private Sub Parse_SellerTAX(Nodes As XmlNodeList)

        On Error Resume Next
        ' Despite its name, this variable receives the schemeID attribute value, which becomes the
        ' TAXType.
        Dim XmlAttributeName As String = "" ' It is a TAXType if exists
        Dim SpecifiedTAXRegistrationNode As XmlNode
        Dim index As Integer
        Dim LocalTAXNUmber As String = ""

        index = 0


        Err.Clear()
        If Nodes Is Nothing = False Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    index = 0
                    ' ReDim without Preserve discards any earlier tax entries. The array gets
                    ' Count slots even if some nodes later give no ID.
                    ReDim ZUGFeRDData.Seller.TAX(Nodes.Count - 1)

                    For Each SpecifiedTAXRegistrationNode In Nodes
                        ' Reset for each node so a type found on one registration is not carried
                        ' over to the next.
                        XmlAttributeName = "" ' It is a TAXType if exists
                        ' Up to four lookups are tried in turn: prefixed ID directly under the
                        ' node, bare ID, ID under a SpecifiedTaxRegistration parent, and ID under
                        ' an ID parent. The first non-blank one wins.
                        LocalTAXNUmber = GetXMLValue("ram:ID", SpecifiedTAXRegistrationNode, "", "schemeID", XmlAttributeName)
                        If Trim(LocalTAXNUmber) = "" Then
                            LocalTAXNUmber = GetXMLValue("ID", SpecifiedTAXRegistrationNode, "", "schemeID", XmlAttributeName)
                        End If

                        If Trim(LocalTAXNUmber) = "" Then
                            LocalTAXNUmber = GetXMLValue("ID", SpecifiedTAXRegistrationNode, "SpecifiedTaxRegistration", "schemeID", XmlAttributeName)
                        End If

                        If Trim(LocalTAXNUmber) = "" Then
                            LocalTAXNUmber = GetXMLValue("ID", SpecifiedTAXRegistrationNode, "ID", "schemeID", XmlAttributeName)
                        End If

                        ' index advances only for a found ID, so filled entries are packed at the
                        ' front. For example, with three nodes where the second has no ID, TAX
                        ' gets three slots and the two IDs land in TAX(0) and TAX(1).
                        If Not LocalTAXNUmber = "" Then

                            If XmlAttributeName Is Nothing Then XmlAttributeName = ""
                            If Not XmlAttributeName = "" Then
                                ZUGFeRDData.Seller.TAX(index).TAXType = XmlAttributeName
                            End If
                            ZUGFeRDData.Seller.TAX(index).TAXNumber = LocalTAXNUmber
                            index = index + 1
                        End If
                    Next SpecifiedTAXRegistrationNode
                End If
            End If
        End If


        Err.Clear()

    End Sub

    ''' <summary>
    ''' Mirror of Parse_SellerTAX for the buyer: rebuilds ZUGFeRDData.Buyer.TAX from the
    ''' registration nodes with the same four-step ID lookup and packed indexing.
    ''' </summary>
    Private Sub Parse_BuyerTAX(Nodes As XmlNodeList)

        On Error Resume Next
        Dim XmlAttributeName As String = "" ' It is a TAXType if exists
        Dim SpecifiedTAXRegistrationNode As XmlNode
        Dim index As Integer
        Dim LocalTAXNUmber As String = ""

        index = 0


        Err.Clear()
        If Nodes Is Nothing = False Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    index = 0
                    ' Sized to the node count, so any earlier buyer tax entries are discarded.
                    ReDim ZUGFeRDData.Buyer.TAX(Nodes.Count - 1)

                    For Each SpecifiedTAXRegistrationNode In Nodes
                        XmlAttributeName = "" ' It is a TAXType if exists
                        LocalTAXNUmber = GetXMLValue("ram:ID", SpecifiedTAXRegistrationNode, "", "schemeID", XmlAttributeName)
                        If Trim(LocalTAXNUmber) = "" Then
                            LocalTAXNUmber = GetXMLValue("ID", SpecifiedTAXRegistrationNode, "", "schemeID", XmlAttributeName)
                        End If

                        If Trim(LocalTAXNUmber) = "" Then
                            LocalTAXNUmber = GetXMLValue("ID", SpecifiedTAXRegistrationNode, "SpecifiedTaxRegistration", "schemeID", XmlAttributeName)
                        End If

                        If Trim(LocalTAXNUmber) = "" Then
                            LocalTAXNUmber = GetXMLValue("ID", SpecifiedTAXRegistrationNode, "ID", "schemeID", XmlAttributeName)
                        End If

                        If Not LocalTAXNUmber = "" Then

                            If Not XmlAttributeName = "" Then
                                ZUGFeRDData.Buyer.TAX(index).TAXType = XmlAttributeName
                            End If
                            ZUGFeRDData.Buyer.TAX(index).TAXNumber = LocalTAXNUmber
                            index = index + 1
                        End If
                    Next SpecifiedTAXRegistrationNode
                End If
            End If
        End If


        Err.Clear()

    End Sub


    ''' <summary>
    ''' Reads the buyer's order reference (issuer ID, type codes, line ID, document ID, issue date
    ''' and its format) from the node into ZUGFeRDData.Buyer.OrderReferencedDocument. Each part is
    ''' written only when found.
    ''' </summary>
    Private Sub Parse_BuyerOrderReferencedDocuments(Node As XmlNode)

        On Error Resume Next

        Dim XmlAttributeName As String
        Dim XmlAttributeValue As String
        Dim ReferencedDocument As String
        Dim Document_Date As String = ""
        Dim Document_ID As String
        Dim Document_LineID As String = ""
        Dim Document_ReferenceTypeCode As String = ""
        Dim Document_TypeCode As String = ""


        XmlAttributeName = "format"
        XmlAttributeValue = ""

        ReferencedDocument = ""


        If Trim(Document_Date) = "" Then Document_Date = GetXMLValue("ram:DateTimeString", Node, "ram:FormattedIssueDateTime", XmlAttributeName, XmlAttributeValue)
        If Trim(Document_Date) = "" Then Document_Date = GetXMLValue("DateTimeString", Node, "FormattedIssueDateTime", XmlAttributeName, XmlAttributeValue)
        If Trim(Document_Date) = "" Then Document_Date = GetXMLValue("ram:IssueDateTime", Node, "ram:IssueDateTime", XmlAttributeName, XmlAttributeValue)
        Document_ID = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", XmlAttributeName, XmlAttributeValue)
        If Trim(Document_Date) = "" Then Document_Date = GetXMLValue("IssueDateTime", Node, "IssueDateTime", XmlAttributeName, XmlAttributeValue)
        If Trim(Document_ID) = "" Then Document_ID = GetXMLValue("IssuerAssignedID", Node, "IssuerAssignedID", XmlAttributeName, XmlAttributeValue)

        If Not Trim(Document_ID) = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = Document_ID
        ' TypeCode and ReferenceTypeCode are looked up only by bare name here. A prefixed TypeCode
        ' is tried later, and only when a date was found.
        If Trim(Document_TypeCode) = "" Then Document_TypeCode = GetXMLValue("TypeCode", Node, "TypeCode", XmlAttributeName, XmlAttributeValue)
        If Not Trim(Document_TypeCode) = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode = Document_TypeCode
        If Trim(Document_ReferenceTypeCode) = "" Then Document_ReferenceTypeCode = GetXMLValue("ReferenceTypeCode", Node, "ReferenceTypeCode", XmlAttributeName, XmlAttributeValue)
        If Not Trim(Document_ReferenceTypeCode) = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.ReferenceTypeCode = Document_ReferenceTypeCode

        If Trim(Document_LineID) = "" Then Document_LineID = GetXMLValue("LineID", Node, "", "", "")
        If Trim(Document_LineID) = "" Then Document_LineID = GetXMLValue("LineID", Node, "", "", "")

        If Document_LineID Is Nothing Then Document_LineID = ""
        ' LineID is trimmed only for the test; the stored value keeps any surrounding spaces.
        If Not Document_LineID.Trim = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.LineID = Document_LineID

        ' The document ID comes from URIID if present, otherwise from ID.
        ReferencedDocument = GetXMLValue("ram:URIID", Node, "ram:URIID", XmlAttributeName, XmlAttributeValue)
        If Not ReferencedDocument = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.ID = ReferencedDocument

        ' .Trim is called as a method on the next line and would fail on Nothing, so the value is
        ' normalised first.
        If ReferencedDocument Is Nothing Then ReferencedDocument = ""
        If ReferencedDocument.Trim = "" Then
            ReferencedDocument = GetXMLValue("ram:ID", Node, "ram:ID", XmlAttributeName, XmlAttributeValue)
            If Not ReferencedDocument = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.ID = ReferencedDocument
        End If


        ' The date and format are written only when some date was found; without a date the
        ' prefixed TypeCode retry is also skipped.
        If Not Document_Date = "" Then
            If Document_TypeCode.Trim = "" Then
                Document_TypeCode = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode", XmlAttributeName, XmlAttributeValue)
                If Not Document_TypeCode = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.TypeCode = Document_TypeCode
            End If

            Me.ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date = Document_Date
            If XmlAttributeValue Is Nothing Then XmlAttributeValue = ""
            ' The format is stored only when non-empty, so an existing Document_DateFormat
            ' survives when no format attribute came back.
            If Not XmlAttributeValue = "" Then Me.ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat = XmlAttributeValue

        End If

        ' Clears any error left by a skipped step so the caller does not inherit it.
        Err.Clear()
    End Sub


End Class
End Namespace
