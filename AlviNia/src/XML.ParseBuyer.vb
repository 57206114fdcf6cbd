' Reads one buyer party element of an invoice document and copies its identifiers, names, contact
' data, postal address, URI and tax registrations into Me.ZUGFeRDData.Buyer. Parse_BuyerTradeParty
' first reads every field through GetXMLValue using "ram:"-prefixed tag names. For each field
' still blank, it retries with the bare tag names, so documents written without that prefix are
' also read. Only non-empty results are written, so Buyer values set before the call survive when
' the XML lacks them. The node is then copied into a standalone XmlDocument to find URI and tax
' registration elements, and the tax list is handed to Parse_BuyerTAX.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web

Namespace AlviNia
Partial Public Class XML
    Implements AlviNia.iXML


    ''' <summary>
    ''' Fills the buyer from Node, which is expected to be the party element itself, because every
    ''' lookup below names its parent tag relative to that node.
    ''' </summary>
    Private Sub Parse_BuyerTradeParty(ByVal Node As System.Xml.XmlNode)
        ' Any runtime error, such as a failing lookup or LoadXml, jumps to the next statement
        ' instead of leaving the method, so a broken field leaves its variable or Buyer member
        ' unchanged and parsing goes on.
        On Error Resume Next
        ' Holds a standalone copy of Node later on, so tag-name searches cover only this party's
        ' subtree and not the whole invoice.
        Dim XMLSubDoc As New System.Xml.XmlDocument
        Dim URITagArr As System.Xml.XmlNodeList = Nothing

        ' Name of the attribute read next to the ID; the scheme found there ends up in
        ' LegalIDScheme, which is read afterwards as the legal ID's scheme.
        Dim LegalIDSchemeAttribute As String = "schemeID"
        Dim LegalIDScheme As String = ""
        ' First pass uses the "ram:"-prefixed tag names; each call names the element, the node to
        ' search, its parent element, and optionally an attribute name plus the variable that
        ' receives that attribute's value.
        Dim LegalIDValue As String = Me.GetXMLValue("ram:ID", Node, _
                                                            "ram:SpecifiedLegalOrganization", _
                                                            LegalIDSchemeAttribute, _
                                                            LegalIDScheme)

        Dim TradingBusinessName As String = Me.GetXMLValue("ram:TradingBusinessName", Node, _
                                                    "ram:SpecifiedLegalOrganization", _
                                                    "", _
                                                    "")

        Dim PostCode As String = Me.GetXMLValue("ram:PostcodeCode", Node, _
                                                 "ram:PostalTradeAddress", _
                                                 "", _
                                                 "")
        Dim AddressLine1 As String = Me.GetXMLValue("ram:LineOne", Node, _
                                                 "ram:PostalTradeAddress", _
                                                 "", _
                                                 "")
        Dim AddressLine2 As String = Me.GetXMLValue("ram:LineTwo", Node, _
                                                 "ram:PostalTradeAddress", _
                                                 "", _
                                                 "")
        Dim AddressLine3 As String = Me.GetXMLValue("ram:LineThree", Node, _
                                                 "ram:PostalTradeAddress", _
                                                 "", _
                                                 "")
        Dim City As String = Me.GetXMLValue("ram:CityName", Node, _
                                                 "ram:PostalTradeAddress", _
                                                 "", _
                                                 "")
        Dim Country As String = Me.GetXMLValue("ram:CountryID", Node, _
                                                         "ram:PostalTradeAddress", _
                                                         "", _
                                                         "")
        Dim CountrySubDivisionName As String = Me.GetXMLValue("ram:CountrySubDivisionName", Node, _
                                                                 "ram:PostalTradeAddress", _
                                                                 "", _
                                                                 "")


        ' Same attribute pattern as the legal ID: GlobalID_schemeIDSchema is later read as the
        ' scheme of the global ID.
        Dim GlobalID_schemeID As String = "schemeID"
        Dim GlobalID_schemeIDSchema As String = ""

        Dim BuyerIDValue As String = Me.GetXMLValue("ram:ID", Node, _
                                                            "ram:BuyerTradeParty", _
                                                            "", _
                                                            "")
        Dim Name As String = Me.GetXMLValue("ram:Name", Node, _
                                                            "ram:BuyerTradeParty", _
                                                            "", _
                                                            "")
        Dim Description As String = Me.GetXMLValue("ram:Description", Node, _
                                                            "ram:BuyerTradeParty", _
                                                            "", _
                                                            "")
        Dim GlobalID As String = Me.GetXMLValue("ram:GlobalID", Node, _
                                                     "ram:BuyerTradeParty", _
                                                     GlobalID_schemeID, _
                                                     GlobalID_schemeIDSchema)

        Dim PersonName As String = Me.GetXMLValue("ram:PersonName", Node, _
                                                       "ram:DefinedTradeContact", _
                                                       "", _
                                                       "")

        Dim Department As String = Me.GetXMLValue("ram:DepartmentName", Node, _
                                                      "ram:DefinedTradeContact", _
                                                      "", _
                                                      "")


        Dim Telephone As String = Me.GetXMLValue("ram:CompleteNumber", Node, _
                                                               "ram:TelephoneUniversalCommunication", _
                                                               "", _
                                                               "")

        Dim FAX As String = Me.GetXMLValue("ram:CompleteNumber", Node, _
                                                              "ram:FaxUniversalCommunication", _
                                                              "", _
                                                              "")

        Dim email As String = Me.GetXMLValue("URIID", Node, _
                                                              "ram:EmailURIUniversalCommunication", _
                                                              "", _
                                                              "")

        ' Lookups may return Nothing; these fields are turned into "" so later "<> """ tests treat
        ' a missing value the same as an empty one. Address fields are not listed here, but VB's
        ' Trim returns "" for Nothing, so their fallback tests below still work.
        If LegalIDValue Is Nothing Then LegalIDValue = ""
        If TradingBusinessName Is Nothing Then TradingBusinessName = ""
        If PersonName Is Nothing Then PersonName = ""
        If Department Is Nothing Then Department = ""
        If Telephone Is Nothing Then Telephone = ""
        If FAX Is Nothing Then FAX = ""
        If email Is Nothing Then email = ""
        If BuyerIDValue Is Nothing Then BuyerIDValue = ""
        If Name Is Nothing Then Name = ""
        If Description Is Nothing Then Description = ""
        If GlobalID Is Nothing Then GlobalID = ""
        If CountrySubDivisionName Is Nothing Then CountrySubDivisionName = ""


        If Trim(PersonName) = "" Then PersonName = Me.GetXMLValue("PersonName", Node, _
                                                            "DefinedTradeContact", _
                                                            "", _
                                                            "")
        If Trim(Department) = "" Then Department = Me.GetXMLValue("DepartmentName", Node, _
                                                      "DefinedTradeContact", _
                                                      "", _
                                                      "")
        If Trim(Telephone) = "" Then Telephone = Me.GetXMLValue("CompleteNumber", Node, _
                                                               "TelephoneUniversalCommunication", _
                                                               "", _
                                                               "")

        If Trim(FAX) = "" Then FAX = Me.GetXMLValue("CompleteNumber", Node, _
                                                              "FaxUniversalCommunication", _
                                                              "", _
                                                              "")

        If Trim(email) = "" Then email = Me.GetXMLValue("URIID", Node, _
                                                              "EmailURIUniversalCommunication", _
                                                              "", _
                                                              "")

        If Trim(BuyerIDValue) = "" Then BuyerIDValue = Me.GetXMLValue("ID", Node, _
                                                            "BuyerTradeParty", _
                                                            "", _
                                                            "")
        If Trim(Name) = "" Then Name = Me.GetXMLValue("Name", Node, _
                                                            "BuyerTradeParty", _
                                                            "", _
                                                            "")

        If Trim(Description) = "" Then Description = Me.GetXMLValue("Description", Node, _
                                                            "BuyerTradeParty", _
                                                            "", _
                                                            "")
        If Trim(GlobalID) = "" Then GlobalID = Me.GetXMLValue("GlobalID", Node, _
                                                     "BuyerTradeParty", _
                                                     GlobalID_schemeID, _
                                                     GlobalID_schemeIDSchema)

        If Trim(CountrySubDivisionName) = "" Then CountrySubDivisionName = Me.GetXMLValue("CountrySubDivisionName", Node, _
                                                     "BuyerTradeParty", _
                                                     GlobalID_schemeID, _
                                                     GlobalID_schemeIDSchema)

        If Trim(PostCode) = "" Then PostCode = Me.GetXMLValue("PostcodeCode", Node, _
                                                 "PostalTradeAddress", _
                                                 "", _
                                                 "")
        If Trim(AddressLine1) = "" Then AddressLine1 = Me.GetXMLValue("LineOne", Node, _
                                                 "PostalTradeAddress", _
                                                 "", _
                                                 "")
        If Trim(AddressLine2) = "" Then AddressLine2 = Me.GetXMLValue("LineTwo", Node, _
                                                 "PostalTradeAddress", _
                                                 "", _
                                                 "")
        If Trim(AddressLine3) = "" Then AddressLine3 = Me.GetXMLValue("LineThree", Node, _
                                                 "PostalTradeAddress", _
                                                 "", _
                                                 "")
        If Trim(City) = "" Then City = Me.GetXMLValue("CityName", Node, _
                                                 "PostalTradeAddress", _
                                                 "", _
                                                 "")
        If Trim(Country) = "" Then Country = Me.GetXMLValue("CountryID", Node, _
                                                         "PostalTradeAddress", _
                                                         "", _
                                                         "")
        If Trim(CountrySubDivisionName) = "" Then CountrySubDivisionName = Me.GetXMLValue("CountrySubDivisionName", Node, _
                                                                 "PostalTradeAddress", _
                                                                 "", _
                                                                 "")
        ' Legal ID fallback passes the same attribute name and scheme variable as the first pass,
        ' so the scheme may come from either pass.
        If Trim(LegalIDValue) = "" Then LegalIDValue = Me.GetXMLValue("ID", Node, _
                                                            "SpecifiedLegalOrganization", _
                                                            LegalIDSchemeAttribute, _
                                                            LegalIDScheme)

        If Trim(TradingBusinessName) = "" Then TradingBusinessName = Me.GetXMLValue("TradingBusinessName", Node, _
                                                    "SpecifiedLegalOrganization", _
                                                    "", _
                                                    "")


        ' The global ID type is only overwritten when a scheme was found; a value with no scheme
        ' keeps whatever Type the buyer already had.
        If GlobalID <> "" Then
            Me.ZUGFeRDData.Buyer.GlobalID.Value = GlobalID
            If GlobalID_schemeIDSchema <> "" Then
                Me.ZUGFeRDData.Buyer.GlobalID.Type = GlobalID_schemeIDSchema
            End If
        End If
        ' Each Buyer member is only assigned when a value was found, so a blank field never clears
        ' data already present. Identifier and contact fields are stored as read, with their
        ' whitespace kept.
        If BuyerIDValue <> "" Then Me.ZUGFeRDData.Buyer.ID = BuyerIDValue
        If email <> "" Then Me.ZUGFeRDData.Buyer.email = email
        If FAX <> "" Then Me.ZUGFeRDData.Buyer.FAX = FAX
        If Telephone <> "" Then Me.ZUGFeRDData.Buyer.Telephone = Telephone
        If Department <> "" Then Me.ZUGFeRDData.Buyer.Department = Department
        If PersonName <> "" Then Me.ZUGFeRDData.Buyer.PersonName = PersonName
        If Name <> "" Then Me.ZUGFeRDData.Buyer.Name = Name
        If Description <> "" Then Me.ZUGFeRDData.Buyer.Description = Description

        ' Address parts are trimmed on assignment, unlike the fields above. A value of only spaces
        ' passes the "<> """ test and is stored as "".
        If PostCode <> "" Then Me.ZUGFeRDData.Buyer.PostCode = Trim(PostCode)
        If AddressLine1 <> "" Then Me.ZUGFeRDData.Buyer.AddressLine1 = Trim(AddressLine1)
        If AddressLine2 <> "" Then Me.ZUGFeRDData.Buyer.AddressLine2 = Trim(AddressLine2)
        If AddressLine3 <> "" Then Me.ZUGFeRDData.Buyer.AddressLine3 = Trim(AddressLine3)

        If City <> "" Then Me.ZUGFeRDData.Buyer.City = Trim(City)
        If Country <> "" Then Me.ZUGFeRDData.Buyer.Country = Trim(Country)
        If CountrySubDivisionName <> "" Then Me.ZUGFeRDData.Buyer.CountrySubDivisionName = Trim(CountrySubDivisionName)

        ' After this block these four address members are never Nothing, whether or not the XML
        ' supplied them, so later code can use them as strings without a null check.
        If Me.ZUGFeRDData.Buyer.AddressLine1 Is Nothing Then Me.ZUGFeRDData.Buyer.AddressLine1 = ""
        If Me.ZUGFeRDData.Buyer.AddressLine2 Is Nothing Then Me.ZUGFeRDData.Buyer.AddressLine2 = ""
        If Me.ZUGFeRDData.Buyer.AddressLine3 Is Nothing Then Me.ZUGFeRDData.Buyer.AddressLine3 = ""
        If Me.ZUGFeRDData.Buyer.CountrySubDivisionName Is Nothing Then Me.ZUGFeRDData.Buyer.CountrySubDivisionName = ""

        If TradingBusinessName Is Nothing Then TradingBusinessName = ""
        If TradingBusinessName <> "" Then Me.ZUGFeRDData.Buyer.TradingBusinessName = TradingBusinessName
        If LegalIDValue Is Nothing Then LegalIDValue = ""
        ' The scheme is only written together with a legal ID value; a scheme without a value is
        ' dropped.
        If LegalIDValue <> "" Then
            Me.ZUGFeRDData.Buyer.LegalID.Value = LegalIDValue
            If LegalIDScheme Is Nothing Then LegalIDScheme = ""
            If LegalIDScheme <> "" Then Me.ZUGFeRDData.Buyer.LegalID.Schema = LegalIDScheme
        End If

        ' Reparses the node's markup as its own document. An error here is swallowed by Resume
        ' Next, and the searches below then have no elements to find.
        XMLSubDoc.LoadXml(Node.OuterXml)

        URITagArr = Nothing
        ' GetElementsByTagName matches the element's qualified name anywhere below the root, so
        ' the prefixed and bare spellings need separate searches.
        URITagArr = XMLSubDoc.GetElementsByTagName("ram:URIUniversalCommunication")
        If URITagArr Is Nothing Then URITagArr = XMLSubDoc.GetElementsByTagName("URIUniversalCommunication")


        ' If the prefixed search finds no element, the bare name is searched instead. For example,
        ' a document using <URIUniversalCommunication> gives Count 0 on the first search and 1 on
        ' this one.
        If URITagArr.Count < 1 Then URITagArr = XMLSubDoc.GetElementsByTagName("URIUniversalCommunication")

        ' Err is cleared so the inner Err.Number test reflects only reading Count. Under Resume
        ' Next, an error raised in an If condition continues into that If's body, and the inner
        ' test stops the block from running in that case.
        Err.Clear()
        If URITagArr.Count > 0 Then
            If Err.Number = 0 Then
                Dim URI_schemeID As String = "schemeID"
                Dim URI_schemeIDSchema As String = ""
                ' The element list only decides whether to look; the value itself is read again
                ' through GetXMLValue from Node, with its schemeID attribute captured into
                ' URI_schemeIDSchema.
                Dim URIID As String = Me.GetXMLValue("ram:URIID", Node, _
                                                                    "ram:URIUniversalCommunication", _
                                                                    URI_schemeID, _
                                                                    URI_schemeIDSchema)

                If Trim(URIID) = "" Then URIID = Me.GetXMLValue("URIID", Node, _
                                                                    "URIUniversalCommunication", _
                                                                    URI_schemeID, _
                                                                    URI_schemeIDSchema)
                ' Makes the stored schemeID "" rather than Nothing when the URI has no scheme
                ' attribute.
                If URI_schemeIDSchema Is Nothing Then URI_schemeIDSchema = ""
                ' URIID and schemeID are written together, so a found URI always replaces any
                ' earlier scheme, even with an empty one.
                If URIID <> "" Then
                    Me.ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = URIID
                    Me.ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = URI_schemeIDSchema
                End If
            End If
        End If

        Err.Clear()

        ' The same search pattern, prefixed name then bare name, is used for tax registrations,
        ' reusing the URI list variable.
        URITagArr = Nothing
        URITagArr = XMLSubDoc.GetElementsByTagName("ram:SpecifiedTaxRegistration")
        If URITagArr Is Nothing Then URITagArr = XMLSubDoc.GetElementsByTagName("SpecifiedTaxRegistration")
        If URITagArr.Count < 1 Then URITagArr = XMLSubDoc.GetElementsByTagName("SpecifiedTaxRegistration")
        Err.Clear()
        If URITagArr.Count > 0 Then
            If Err.Number = 0 Then
                ' Receives every tax registration element found in this party's subtree, not just
                ' the first.
                Parse_BuyerTAX(URITagArr)
            End If
        End If

        ' Clears any error swallowed above so the Err state this method leaves behind does not
        ' reach the caller.
        Err.Clear()

        Exit Sub

    End Sub

End Class
End Namespace
