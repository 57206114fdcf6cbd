' Copies the invoicee party, the payee party and the delivery-note reference of a ZUGFeRD invoice
' from XML nodes into the ZUGFeRDData structure of the XML class. Each sub reads its values
' through GetXMLValue, first with the ram: prefixed element name and then, if the result is blank,
' with the bare name, so input with or without that prefix is read. The payee parser also passes
' its tax registration nodes to Parse_PayeeTAX. All three subs run under On Error Resume Next and
' clear Err before returning, so a failing lookup skips only that statement instead of ending the
' parse.
Imports System.XML
Imports System.Text.UTF8Encoding
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary


Namespace AlviNia
Partial Public Class XML
    Implements System.Runtime.Serialization.ISerializable
    Implements iXML
    Implements IDisposable

#Region "ZUGFeRD - New"

    ''' <summary>
    ''' Fills ZUGFeRDData.TradeSettlement.InvoiceeTradeParty from the given party node. A field is
    ''' written only when its looked-up value is non-blank after trimming, so fields absent from the
    ''' node keep whatever value the structure already holds.
    ''' </summary>
    Private Sub Parse_InvoiceeTradeParty(ByVal Node As System.Xml.XmlNode)
        ' Any runtime error continues with the next statement, and the Err.Clear at the end leaves
        ' no pending error for the caller.
        On Error Resume Next

        Dim schemeID, SchemeValue, sTemp, Format, ID, DepartmentName, PersonName, PostCode, AddressLine1, AddressLine2, AddressLine3, City, Country, TelephoneUniversalCommunication, FAX As String
        Dim Name As String

        schemeID = "schemeID"
        SchemeValue = ""

        'Global ID
        schemeID = "schemeID"
        ' The attribute named by schemeID is requested along with the GlobalID text, and
        ' SchemeValue is checked afterwards to decide whether the identifier is stored.
        sTemp = GetXMLValue("ram:GlobalID", Node, "ram:GlobalID", schemeID, SchemeValue)
        If Trim(sTemp) = "" Then
            sTemp = GetXMLValue("GlobalID", Node, "GlobalID", schemeID, SchemeValue)
        End If

        ' Both parts are required. An identifier without a scheme, or a scheme without an
        ' identifier, stores nothing; for example a GlobalID of 4000001123452 with an empty scheme
        ' attribute is dropped.
        If Not Trim(SchemeValue) = "" And Not sTemp = "" Then
            ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.GlobalID.Type = SchemeValue
            ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.GlobalID.Value = sTemp
        End If

        'Name
        schemeID = ""
        Name = GetXMLValue("ram:Name", Node, "ram:Name", schemeID, SchemeValue)

        If Trim(Name) = "" Then Name = GetXMLValue("Name", Node, "Name", schemeID, SchemeValue)
        If Not Trim(Name) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Name = Name

        ' The third argument names the enclosing element, which is how the two CompleteNumber
        ' lookups below are told apart, telephone versus fax. The party ID gets no retry with the
        ' bare name, unlike the fields after it.
        ID = GetXMLValue("ram:ID", Node, "ram:ID", "", "")
        DepartmentName = GetXMLValue("ram:DepartmentName", Node, "ram:DefinedTradeContact", "", "")
        PersonName = GetXMLValue("ram:PersonName", Node, "ram:DefinedTradeContact", "", "")
        PostCode = GetXMLValue("ram:PostcodeCode", Node, "ram:PostalTradeAddress", "", "")
        AddressLine1 = GetXMLValue("ram:LineOne", Node, "ram:PostalTradeAddress", "", "")
        AddressLine2 = GetXMLValue("ram:LineTwo", Node, "ram:PostalTradeAddress", "", "")
        AddressLine3 = GetXMLValue("ram:LineThree", Node, "ram:PostalTradeAddress", "", "")
        City = GetXMLValue("ram:CityName", Node, "ram:PostalTradeAddress", "", "")
        Country = GetXMLValue("ram:CountryID", Node, "ram:PostalTradeAddress", "", "")
        TelephoneUniversalCommunication = GetXMLValue("ram:CompleteNumber", Node, "ram:TelephoneUniversalCommunication", "", "")
        FAX = GetXMLValue("ram:CompleteNumber", Node, "ram:FaxUniversalCommunication", "", "")

        ' Second pass: each field still blank after the prefixed lookup is retried with bare
        ' element names. A value already found with the prefix is never replaced here.
        If Trim(PostCode) = "" Then PostCode = GetXMLValue("PostcodeCode", Node, "PostalTradeAddress", "", "")
        If Trim(AddressLine1) = "" Then AddressLine1 = GetXMLValue("LineOne", Node, "PostalTradeAddress", "", "")
        If Trim(AddressLine2) = "" Then AddressLine2 = GetXMLValue("LineTwo", Node, "PostalTradeAddress", "", "")
        If Trim(AddressLine3) = "" Then AddressLine3 = GetXMLValue("LineThree", Node, "PostalTradeAddress", "", "")
        If Trim(City) = "" Then City = GetXMLValue("CityName", Node, "PostalTradeAddress", "", "")
        If Trim(Country) = "" Then Country = GetXMLValue("CountryID", Node, "PostalTradeAddress", "", "")

        If Trim(PersonName) = "" Then PersonName = GetXMLValue("PersonName", Node, "DefinedTradeContact", "", "")
        If Trim(DepartmentName) = "" Then DepartmentName = GetXMLValue("DepartmentName", Node, "DefinedTradeContact", "", "")
        If Trim(TelephoneUniversalCommunication) = "" Then TelephoneUniversalCommunication = GetXMLValue("CompleteNumber", Node, "TelephoneUniversalCommunication", "", "")
        If Trim(FAX) = "" Then FAX = GetXMLValue("CompleteNumber", Node, "FaxUniversalCommunication", "", "")

        'PLZ
        If Not Trim(PostCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.PostCode = PostCode

        'Anschrift Zeile 1-3
        If AddressLine1 Is Nothing Then AddressLine1 = ""
        ' Trim already treats Nothing as an empty string, so the explicit Nothing checks only make
        ' the empty case visible.
        If Not Trim(AddressLine1) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.AddressLine1 = AddressLine1
        If AddressLine2 Is Nothing Then AddressLine2 = ""
        If Not Trim(AddressLine2) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.AddressLine2 = AddressLine2
        If AddressLine3 Is Nothing Then AddressLine3 = ""
        If Not Trim(AddressLine3) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.AddressLine3 = AddressLine3

        'Ort
        If Not Trim(City) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.City = City

        'Land
        If Not Trim(Country) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Country = Country

        'Abteilung
        If Not Trim(DepartmentName) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Department = DepartmentName

        'Kontaktperson
        If Not Trim(PersonName) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.PersonName = PersonName

        'Telefon
        If Not Trim(TelephoneUniversalCommunication) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.Telephone = TelephoneUniversalCommunication

        'FAX
        If Not Trim(FAX) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.FAX = FAX

        'ID
        If Not Trim(ID) = "" Then ZUGFeRDData.TradeSettlement.InvoiceeTradeParty.ID = ID


        ' Clears any error swallowed above so later code does not see it.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same flow as Parse_InvoiceeTradeParty, but for PayeeTradeParty. It adds the subdivision
    ''' name, e-mail URI and role code, and its last step hands the party's tax registrations to
    ''' Parse_PayeeTAX.
    ''' </summary>
    Private Sub Parse_PayeeTradeParty(ByVal Node As System.Xml.XmlNode)
        On Error Resume Next

        ' Separate document used only for the tax registration search at the end. Loading the
        ' party's own XML into it limits GetElementsByTagName to this node's subtree.
        Dim xmlAddRef As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim schemeID, SchemeValue, Name, sTemp, PersonName, PostCode, CountrySubDivisionName, AddressLine3, DepartmentName, PayeeTradePartyID As String
        Dim ID, AddressLine2, AddressLine1, City, Country, TelephoneUniversalCommunication, FAX, email, RoleCode As String
        Dim NodeList As System.Xml.XmlNodeList = Nothing

        schemeID = "schemeID"
        SchemeValue = ""

        sTemp = GetXMLValue("ram:GlobalID", Node, "ram:GlobalID", schemeID, SchemeValue)
        If Trim(sTemp) = "" Then sTemp = GetXMLValue("GlobalID", Node, "GlobalID", schemeID, SchemeValue)

        If Not Trim(SchemeValue) = "" And Not sTemp = "" Then
            ZUGFeRDData.TradeSettlement.PayeeTradeParty.GlobalID.Type = SchemeValue
            ZUGFeRDData.TradeSettlement.PayeeTradeParty.GlobalID.Value = sTemp
        End If

        schemeID = ""

        Name = GetXMLValue("ram:Name", Node, "ram:Name", schemeID, SchemeValue)

        If Trim(Name) = "" Then Name = GetXMLValue("Name", Node, "Name", schemeID, SchemeValue)
        If Not Trim(Name) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.Name = Name

        PayeeTradePartyID = GetXMLValue("ram:ID", Node, "ram:ID", "", "")
        DepartmentName = GetXMLValue("ram:DepartmentName", Node, "ram:DefinedTradeContact", "", "")
        PersonName = GetXMLValue("ram:PersonName", Node, "ram:DefinedTradeContact", "", "")
        PostCode = GetXMLValue("ram:PostcodeCode", Node, "ram:PostalTradeAddress", "", "")
        AddressLine1 = GetXMLValue("ram:LineOne", Node, "ram:PostalTradeAddress", "", "")
        AddressLine2 = GetXMLValue("ram:LineTwo", Node, "ram:PostalTradeAddress", "", "")
        AddressLine3 = GetXMLValue("ram:LineThree", Node, "ram:PostalTradeAddress", "", "")
        City = GetXMLValue("ram:CityName", Node, "ram:PostalTradeAddress", "", "")
        Country = GetXMLValue("ram:CountryID", Node, "ram:PostalTradeAddress", "", "")
        TelephoneUniversalCommunication = GetXMLValue("ram:CompleteNumber", Node, "ram:TelephoneUniversalCommunication", "", "")
        FAX = GetXMLValue("ram:CompleteNumber", Node, "ram:FaxUniversalCommunication", "", "")
        CountrySubDivisionName = GetXMLValue("ram:CountrySubDivisionName", Node, "ram:PostalTradeAddress", "", "")
        ' The e-mail address is the URIID child of EmailURIUniversalCommunication.
        email = GetXMLValue("ram:URIID", Node, "ram:EmailURIUniversalCommunication", "", "")
        RoleCode = GetXMLValue("ram:RoleCode", Node, "ram:RoleCode", "", "")

        If Trim(PostCode) = "" Then PostCode = GetXMLValue("PostcodeCode", Node, "PostalTradeAddress", "", "")
        If Trim(AddressLine1) = "" Then AddressLine1 = GetXMLValue("LineOne", Node, "PostalTradeAddress", "", "")
        If Trim(AddressLine2) = "" Then AddressLine2 = GetXMLValue("LineTwo", Node, "PostalTradeAddress", "", "")
        If Trim(AddressLine3) = "" Then AddressLine3 = GetXMLValue("LineThree", Node, "PostalTradeAddress", "", "")
        If Trim(City) = "" Then City = GetXMLValue("CityName", Node, "PostalTradeAddress", "", "")
        If Trim(Country) = "" Then Country = GetXMLValue("CountryID", Node, "PostalTradeAddress", "", "")
        If Trim(CountrySubDivisionName) = "" Then CountrySubDivisionName = GetXMLValue("CountrySubDivisionName", Node, "PostalTradeAddress", "", "")

        If Trim(PersonName) = "" Then PersonName = GetXMLValue("PersonName", Node, "DefinedTradeContact", "", "")
        If Trim(DepartmentName) = "" Then DepartmentName = GetXMLValue("DepartmentName", Node, "DefinedTradeContact", "", "")
        If Trim(TelephoneUniversalCommunication) = "" Then TelephoneUniversalCommunication = GetXMLValue("CompleteNumber", Node, "TelephoneUniversalCommunication", "", "")
        If Trim(FAX) = "" Then FAX = GetXMLValue("CompleteNumber", Node, "FaxUniversalCommunication", "", "")
        If Trim(email) = "" Then email = GetXMLValue("URIID", Node, "EmailURIUniversalCommunication", "", "")
        If Trim(RoleCode) = "" Then RoleCode = GetXMLValue("RoleCode", Node, "RoleCode", "", "")

        'PLZ
        If PostCode Is Nothing Then PostCode = ""
        If Not Trim(PostCode) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.PostCode = PostCode

        'EMail
        If email Is Nothing Then email = ""
        If Not Trim(email) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.email = email

        If RoleCode Is Nothing Then RoleCode = ""
        If Not Trim(RoleCode) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.RoleCode = RoleCode

        'Bundesland/District
        If CountrySubDivisionName Is Nothing Then CountrySubDivisionName = ""
        ' Unlike the other fields, this test does not trim, so a whitespace-only subdivision name
        ' is still stored.
        If Not CountrySubDivisionName = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.CountrySubDivisionName = CountrySubDivisionName
        'Anschrift Zeile 1-3
        If AddressLine1 Is Nothing Then AddressLine1 = ""
        If Not Trim(AddressLine1) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.AddressLine1 = AddressLine1
        If AddressLine2 Is Nothing Then AddressLine2 = ""
        If Not Trim(AddressLine2) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.AddressLine2 = AddressLine2
        If AddressLine3 Is Nothing Then AddressLine3 = ""
        If Not Trim(AddressLine3) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.AddressLine3 = AddressLine3

        'Ort
        If Not Trim(City) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.City = City

        'Land
        If Not Trim(Country) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.Country = Country

        'Abteilung
        If Not Trim(DepartmentName) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.Department = DepartmentName

        'Kontaktperson
        If Not Trim(PersonName) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.PersonName = PersonName

        'Telefon
        If Not Trim(TelephoneUniversalCommunication) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.Telephone = TelephoneUniversalCommunication

        'FAX
        If Not Trim(FAX) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.FAX = FAX

        'ID
        If Not Trim(PayeeTradePartyID) = "" Then ZUGFeRDData.TradeSettlement.PayeeTradeParty.ID = PayeeTradePartyID


        'UST-Nr.
        NodeList = Nothing
        ' LoadXml re-parses the node's outer XML. If that fails, Resume Next leaves xmlAddRef
        ' empty and the searches below find no elements.
        xmlAddRef.LoadXml(Node.OuterXml)

        ' GetElementsByTagName matches the qualified name literally, so
        ' ram:SpecifiedTaxRegistration and SpecifiedTaxRegistration need separate searches.
        NodeList = xmlAddRef.GetElementsByTagName("ram:SpecifiedTaxRegistration")
        If NodeList Is Nothing Then NodeList = xmlAddRef.GetElementsByTagName("SpecifiedTaxRegistration")
        ' When the prefixed search matches nothing, the bare name is tried.
        If NodeList.Count < 1 Then NodeList = xmlAddRef.GetElementsByTagName("SpecifiedTaxRegistration")
        ' Clears errors from the load and the searches so the check below reflects only the Count
        ' test.
        Err.Clear()

        If NodeList.Count > 0 Then
            ' If reading Count in the test above raised an error, Resume Next would continue
            ' inside this If block. The Err.Number test keeps Parse_PayeeTAX from running in that
            ' case.
            If Err.Number = 0 Then
                ' All matching registration nodes are passed together, in document order.
                Parse_PayeeTAX(NodeList)
            End If
        End If

        Err.Clear()
    End Sub

    'Delivery Note
    Private Sub Parse_DeliveryNoteReferencedDocument(ByVal Node As System.Xml.XmlNode)
        ' Fills ZUGFeRDData.SupplyChain.DeliveryNote. Unlike the party parsers, each field is
        ' reset to an empty string when nothing is found, so no value from an earlier parse
        ' remains. Errors continue with the next statement and are cleared at the end.
        On Error Resume Next

        ' Name of the attribute whose value each lookup may return in Format. Only the date step
        ' uses Format, to record the date's format next to it.
        Dim FormatAttribute As String = "format"
        Dim Format As String = ""
        Dim ID As String = ""
        Dim IssuerAssignedID As String = ""

        ' The prefixed name is tried first, then the bare name. A Nothing result is turned into an
        ' empty string after each call, so the Trim and comparisons below always work on a string.
        IssuerAssignedID = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", FormatAttribute, Format)
        If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        If IssuerAssignedID = "" Then
            IssuerAssignedID = GetXMLValue("IssuerAssignedID", Node, "IssuerAssignedID", FormatAttribute, Format)
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        End If
        If Not IssuerAssignedID.Trim() = "" Then
            ZUGFeRDData.SupplyChain.DeliveryNote.IssuerAssignedID = IssuerAssignedID
        Else
            ZUGFeRDData.SupplyChain.DeliveryNote.IssuerAssignedID = ""
        End If

        ' ID starts empty, so the prefixed lookup always runs, and the bare name is tried only
        ' when that lookup returns blank.
        If ID = "" Then
            ID = GetXMLValue("ram:ID", Node, "ram:ID", FormatAttribute, Format)
            If ID Is Nothing Then ID = ""
        End If
        If ID = "" Then
            ID = GetXMLValue("ID", Node, "ID", FormatAttribute, Format)
            If ID Is Nothing Then ID = ""
        End If
        If Not ID.Trim() = "" Then
            ZUGFeRDData.SupplyChain.DeliveryNote.ID = ID
        Else
            ZUGFeRDData.SupplyChain.DeliveryNote.ID = ""
        End If

        ' Four names are tried in order: ram:IssueDateTime, IssueDateTime,
        ' ram:FormattedIssueDateTime, then FormattedIssueDateTime. The first non-blank result is
        ' used; for example, if only FormattedIssueDateTime is present, the first three lookups
        ' return blank and the fourth supplies the date.
        Dim sTemp As String = GetXMLValue("ram:IssueDateTime", Node, "ram:IssueDateTime", FormatAttribute, Format)

        If sTemp Is Nothing Then sTemp = ""
        If Trim(sTemp) = "" Then sTemp = GetXMLValue("IssueDateTime", Node, "IssueDateTime", FormatAttribute, Format)
        If sTemp Is Nothing Then sTemp = ""
        If Trim(sTemp) = "" Then sTemp = GetXMLValue("ram:FormattedIssueDateTime", Node, "ram:FormattedIssueDateTime", FormatAttribute, Format)
        If sTemp Is Nothing Then sTemp = ""
        If Trim(sTemp) = "" Then sTemp = GetXMLValue("FormattedIssueDateTime", Node, "FormattedIssueDateTime", FormatAttribute, Format)
        If sTemp Is Nothing Then sTemp = ""

        ' This test does not trim, so a whitespace-only date is stored as it is. With no date,
        ' both the date and its format are emptied.
        If Not sTemp = "" Then
            ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date = sTemp
            If Format Is Nothing Then Format = ""
            If Not Format = "" Then
                ' Format holds whatever the date lookups left in it for the format attribute; it
                ' is stored only together with a date.
                ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat = Format
            Else
                ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat = ""
            End If
        Else
            ZUGFeRDData.SupplyChain.DeliveryNote.Document_Date = ""
            ZUGFeRDData.SupplyChain.DeliveryNote.Document_DateFormat = ""
        End If

        ' Clears any error swallowed above before returning to the caller.
        Err.Clear()
    End Sub

#End Region

End Class
End Namespace
