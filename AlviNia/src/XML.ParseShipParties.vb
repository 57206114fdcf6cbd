' Copies the ship-from and ship-to party data of a parsed trade document into
' ZUGFeRDData.SupplyChain.ShipFromTradeParty and ShipToTradeParty. Each party routine reads every
' value with GetXMLValue under its "ram:"-prefixed tag and, if the trimmed result is blank, again
' under the bare tag. It writes a field only when the final value is non-blank, so a missing
' element leaves the earlier contents in place. After the scalar fields, the routine loads the
' party node into its own XmlDocument, collects its SpecifiedTaxRegistration elements and passes
' them to the matching TAX routine, which rebuilds that party's TAX array. Every routine runs
' under On Error Resume Next and clears Err before it returns.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml

Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "Parse ShipFrom ShipTo"

    ''' <summary>
    ''' Fills ShipFromTradeParty from one party element, then rebuilds its TAX list through
    ''' Parse_ShipFromTradePartyTAX when the element holds tax registrations.
    ''' </summary>
    Private Sub Parse_ShipFromTradeParty(ByVal Node As XmlNode)
        ' Under Resume Next a lookup that raises leaves its variable Nothing instead of aborting;
        ' VB Trim turns Nothing into "", so the blank tests below treat a failed read like an
        ' absent element and either retry or skip the write.
        On Error Resume Next

        ' A fresh document per call, filled near the end from this party's markup so that tag
        ' searches stay inside this party.
        Dim SupplyChainTradeTransactionDocument As New System.Xml.XmlDocument
        Dim TradePartyTAXNodes As XmlNodeList = Nothing
        Dim TradePartySchemeID As String = "schemeID"
        ' One output variable for the scheme attribute; the GlobalID lookup fills it and the Name
        ' lookup below is handed the same variable.
        Dim TradePartySchemeNAME As String = ""

        TradePartySchemeID = "schemeID"
        'Hole TradeParty GlobalID-Type
        Dim TradePartyGlobalIDValue As String = GetXMLValue("ram:GlobalID", Node, "ram:GlobalID", TradePartySchemeID, TradePartySchemeNAME)
        ' Retry for documents whose elements carry no "ram:" prefix; every field below follows the
        ' same two-step pattern.
        If Trim(TradePartyGlobalIDValue) = "" Then TradePartyGlobalIDValue = GetXMLValue("GlobalID", Node, "GlobalID", TradePartySchemeID, TradePartySchemeNAME)
        ' Type and value are stored together or not at all: if either the scheme name or the
        ' GlobalID comes back blank, both GlobalID fields keep their previous contents.
        If Not Trim(TradePartySchemeNAME) = "" And Not TradePartyGlobalIDValue = "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Type = TradePartySchemeNAME
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value = TradePartyGlobalIDValue
        End If

        'Hole TradeParty Name
        TradePartySchemeID = ""
        ' SchemeID was blanked just before, so no attribute name is requested for the Name lookup.
        Dim TradePartyName As String = GetXMLValue("ram:Name", Node, "ram:Name", TradePartySchemeID, TradePartySchemeNAME)
        If Trim(TradePartyName) = "" Then TradePartyName = GetXMLValue("Name", Node, "Name", TradePartySchemeID, TradePartySchemeNAME)
        If Not Trim(TradePartyName) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name = TradePartyName

        'Hole TradeParty ID
        Dim TradePartyID As String = GetXMLValue("ram:ID", Node, "ram:ID", "", "")
        'Hole Department
        Dim TradePartyDepartmentName As String = GetXMLValue("ram:DepartmentName", Node, "ram:DefinedTradeContact", "", "")
        'Hole PersonName
        Dim TradePartyPersonName As String = GetXMLValue("ram:PersonName", Node, "ram:DefinedTradeContact", "", "")
        'Hole PostCodeCode
        Dim TradePartyPostCodeCode As String = GetXMLValue("ram:PostcodeCode", Node, "ram:PostalTradeAddress", "", "")
        'Hole LineOne
        Dim TradePartyLineOne As String = GetXMLValue("ram:LineOne", Node, "ram:PostalTradeAddress", "", "")
        'Hole LineTwo
        Dim TradePartyLineTwo As String = GetXMLValue("ram:LineTwo", Node, "ram:PostalTradeAddress", "", "")
        'Hole LineThree
        Dim TradePartyLineThree As String = GetXMLValue("ram:LineThree", Node, "ram:PostalTradeAddress", "", "")
        'Hole CityName
        Dim TradePartyCityName As String = GetXMLValue("ram:CityName", Node, "ram:PostalTradeAddress", "", "")
        'Hole CountryID
        Dim TradePartyCountryID As String = GetXMLValue("ram:CountryID", Node, "ram:PostalTradeAddress", "", "")
        'Die restlichen Funktionen
        Dim TradePartyPhone As String = GetXMLValue("ram:CompleteNumber", Node, "ram:TelephoneUniversalCommunication", "", "")
        ' Phone and fax share the child tag CompleteNumber; only the container passed as the third
        ' argument tells them apart, so swapping those arguments would swap the two fields.
        Dim TradePartyFax As String = GetXMLValue("ram:CompleteNumber", Node, "ram:FaxUniversalCommunication", "", "")

        'Fehlerfunktion
        If Trim(TradePartyPostCodeCode) = "" Then TradePartyPostCodeCode = GetXMLValue("PostcodeCode", Node, "PostalTradeAddress", "", "")
        ' Bare-tag retries run only when the prefixed result is blank, so a prefixed value wins
        ' whenever both spellings exist. The party ID is read only under ram:ID and has no such
        ' retry.
        If Trim(TradePartyLineOne) = "" Then TradePartyLineOne = GetXMLValue("LineOne", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyLineTwo) = "" Then TradePartyLineTwo = GetXMLValue("LineTwo", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyLineThree) = "" Then TradePartyLineThree = GetXMLValue("LineThree", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyCityName) = "" Then TradePartyCityName = GetXMLValue("CityName", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyCountryID) = "" Then TradePartyCountryID = GetXMLValue("CountryID", Node, "PostalTradeAddress", "", "")

        If Trim(TradePartyPersonName) = "" Then TradePartyPersonName = GetXMLValue("PersonName", Node, "DefinedTradeContact", "", "")
        If Trim(TradePartyDepartmentName) = "" Then TradePartyDepartmentName = GetXMLValue("DepartmentName", Node, "DefinedTradeContact", "", "")
        If Trim(TradePartyPhone) = "" Then TradePartyPhone = GetXMLValue("CompleteNumber", Node, "TelephoneUniversalCommunication", "", "")
        If Trim(TradePartyFax) = "" Then TradePartyFax = GetXMLValue("CompleteNumber", Node, "FaxUniversalCommunication", "", "")

        ' Only non-blank values are written, so an element absent from this node never clears a
        ' field that ShipFromTradeParty already held.
        If Not Trim(TradePartyPostCodeCode) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.PostCode = TradePartyPostCodeCode
        ' The address lines are turned from Nothing into "" before their test; the other fields
        ' rely on Trim already treating Nothing as "".
        If TradePartyLineOne Is Nothing Then TradePartyLineOne = ""
        If Not Trim(TradePartyLineOne) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine1 = TradePartyLineOne
        If TradePartyLineTwo Is Nothing Then TradePartyLineTwo = ""
        If Not Trim(TradePartyLineTwo) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine2 = TradePartyLineTwo
        If TradePartyLineThree Is Nothing Then TradePartyLineThree = ""
        If Not Trim(TradePartyLineThree) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine3 = TradePartyLineThree
        If Not Trim(TradePartyCityName) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.City = TradePartyCityName
        If Not Trim(TradePartyCountryID) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Country = TradePartyCountryID
        If Not Trim(TradePartyDepartmentName) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Department = TradePartyDepartmentName
        If Not Trim(TradePartyPersonName) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.PersonName = TradePartyPersonName
        If Not Trim(TradePartyPhone) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Telephone = TradePartyPhone
        If Not Trim(TradePartyFax) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.FAX = TradePartyFax
        If Not Trim(TradePartyID) = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID = TradePartyID

        ' If LoadXml raises, Resume Next continues with the empty document, the searches below
        ' find no elements and the TAX array is left unchanged.
        SupplyChainTradeTransactionDocument.LoadXml(Node.OuterXml)
        'get TAX Nodes
        TradePartyTAXNodes = Nothing
        ' GetElementsByTagName matches the qualified name as written and searches descendants at
        ' any depth, so this finds only elements spelled with the "ram" prefix. Example: a party
        ' with two ram:SpecifiedTaxRegistration children gives Count 2.
        TradePartyTAXNodes = SupplyChainTradeTransactionDocument.GetElementsByTagName("ram:SpecifiedTaxRegistration")
        If TradePartyTAXNodes Is Nothing Then TradePartyTAXNodes = SupplyChainTradeTransactionDocument.GetElementsByTagName("SpecifiedTaxRegistration")
        ' When no prefixed element exists, the list is replaced by a search for the bare name; a
        ' document that mixes both spellings therefore yields only its prefixed ones.
        If TradePartyTAXNodes.Count < 1 Then TradePartyTAXNodes = SupplyChainTradeTransactionDocument.GetElementsByTagName("SpecifiedTaxRegistration")

        Err.Clear()
        If TradePartyTAXNodes.Count > 0 Then
            ' Under Resume Next, an error raised while evaluating an If condition resumes at the
            ' first statement of the If body. The Err.Clear above plus this check stop a failed
            ' Count from reaching the TAX call.
            If (Err.Number = 0) Then
                Parse_ShipFromTradePartyTAX(TradePartyTAXNodes)
            End If
        End If
        ' Clears any swallowed error so the caller does not see a stale Err.Number left by this
        ' routine.
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Rebuilds ShipFromTradeParty.TAX from the given registration elements, one array slot per
    ''' element.
    ''' </summary>
    Private Sub Parse_ShipFromTradePartyTAX(ByVal Nodes As XmlNodeList)
        On Error Resume Next

        Dim TradePartySchemeNAME As String = ""
        Dim TradePartyTAXNode As XmlNode
        Dim i As Integer
        Dim TradePartyTAXNumber As String = ""

        i = 0
        Err.Clear()
        ' A list that is Nothing or empty skips the ReDim, so the existing TAX array stays as it
        ' was.
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If (Err.Number = 0) Then
                    i = 0
                    ' ReDim without Preserve discards all earlier entries and sizes the array by
                    ' element count, not by the number of IDs found later.
                    ReDim ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(Nodes.Count - 1)

                    For Each TradePartyTAXNode In Nodes
                        ' Reset for each element so that a scheme name read for an earlier
                        ' registration is not stored as this one's TAXType.
                        TradePartySchemeNAME = ""
                        ' The empty third argument makes the ID be looked up directly under the
                        ' registration element, with schemeID named as the attribute that supplies
                        ' TAXType.
                        TradePartyTAXNumber = GetXMLValue("ram:ID", TradePartyTAXNode, "", "schemeID", TradePartySchemeNAME)
                        If Trim(TradePartyTAXNumber) = "" Then TradePartyTAXNumber = GetXMLValue("ID", TradePartyTAXNode, "", "schemeID", TradePartySchemeNAME)
                        ' i advances only for registrations that have an ID, so entries are packed
                        ' at the front. Example: with three registrations where the second has no
                        ' ID, the array has length 3, slots 0 and 1 hold the first and third, and
                        ' slot 2 stays as ReDim created it.
                        If Not TradePartyTAXNumber = "" Then
                            ' Without a scheme name the TAXType is left unset, but the TAXNumber
                            ' is still stored.
                            If Not TradePartySchemeNAME = "" Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(i).TAXType = TradePartySchemeNAME
                            ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(i).TAXNumber = TradePartyTAXNumber
                            i = i + 1
                        End If
                    Next
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same steps as Parse_ShipFromTradeParty, but it writes to ShipToTradeParty and passes the
    ''' registrations to Parse_ShipToTradePartyTAX; a change to one routine's lookup order needs the
    ''' same change in the other to keep the two parties consistent.
    ''' </summary>
    Private Sub Parse_ShipToTradeParty(ByVal Node As XmlNode)
        On Error Resume Next

        Dim SupplyChainTradeTransactionDocument As New System.Xml.XmlDocument
        Dim TradePartyTAXNodes As XmlNodeList = Nothing
        Dim TradePartySchemeID As String = "schemeID"
        Dim TradePartySchemeNAME As String = ""

        TradePartySchemeID = "schemeID"
        'Hole TradeParty GlobalID-Type
        Dim TradePartyGlobalIDValue As String = GetXMLValue("ram:GlobalID", Node, "ram:GlobalID", TradePartySchemeID, TradePartySchemeNAME)
        If Trim(TradePartyGlobalIDValue) = "" Then TradePartyGlobalIDValue = GetXMLValue("GlobalID", Node, "GlobalID", TradePartySchemeID, TradePartySchemeNAME)
        ' A GlobalID is stored only with a non-blank scheme name; otherwise both ShipTo GlobalID
        ' fields keep their old values.
        If Not Trim(TradePartySchemeNAME) = "" And Not TradePartyGlobalIDValue = "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type = TradePartySchemeNAME
            ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value = TradePartyGlobalIDValue
        End If

        'Hole TradeParty Name
        TradePartySchemeID = ""
        Dim TradePartyName As String = GetXMLValue("ram:Name", Node, "ram:Name", TradePartySchemeID, TradePartySchemeNAME)
        If Trim(TradePartyName) = "" Then TradePartyName = GetXMLValue("Name", Node, "Name", TradePartySchemeID, TradePartySchemeNAME)
        If Not Trim(TradePartyName) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.Name = TradePartyName

        'Hole TradeParty ID
        Dim TradePartyID As String = GetXMLValue("ram:ID", Node, "ram:ID", "", "")
        'Hole Department
        Dim TradePartyDepartmentName As String = GetXMLValue("ram:DepartmentName", Node, "ram:DefinedTradeContact", "", "")
        'Hole PersonName
        Dim TradePartyPersonName As String = GetXMLValue("ram:PersonName", Node, "ram:DefinedTradeContact", "", "")
        'Hole PostCodeCode
        Dim TradePartyPostCodeCode As String = GetXMLValue("ram:PostcodeCode", Node, "ram:PostalTradeAddress", "", "")
        'Hole LineOne
        Dim TradePartyLineOne As String = GetXMLValue("ram:LineOne", Node, "ram:PostalTradeAddress", "", "")
        'Hole LineTwo
        Dim TradePartyLineTwo As String = GetXMLValue("ram:LineTwo", Node, "ram:PostalTradeAddress", "", "")
        'Hole LineThree
        Dim TradePartyLineThree As String = GetXMLValue("ram:LineThree", Node, "ram:PostalTradeAddress", "", "")
        'Hole CityName
        Dim TradePartyCityName As String = GetXMLValue("ram:CityName", Node, "ram:PostalTradeAddress", "", "")
        'Hole CountryID
        Dim TradePartyCountryID As String = GetXMLValue("ram:CountryID", Node, "ram:PostalTradeAddress", "", "")
        'Die restlichen Funktionen
        Dim TradePartyPhone As String = GetXMLValue("ram:CompleteNumber", Node, "ram:TelephoneUniversalCommunication", "", "")
        Dim TradePartyFax As String = GetXMLValue("ram:CompleteNumber", Node, "ram:FaxUniversalCommunication", "", "")

        'Fehlerfunktion
        If Trim(TradePartyPostCodeCode) = "" Then TradePartyPostCodeCode = GetXMLValue("PostcodeCode", Node, "PostalTradeAddress", "", "")
        ' The retries use the same fallback rule as for ship-from: the bare tag is read only when
        ' the prefixed read came back blank.
        If Trim(TradePartyLineOne) = "" Then TradePartyLineOne = GetXMLValue("LineOne", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyLineTwo) = "" Then TradePartyLineTwo = GetXMLValue("LineTwo", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyLineThree) = "" Then TradePartyLineThree = GetXMLValue("LineThree", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyCityName) = "" Then TradePartyCityName = GetXMLValue("CityName", Node, "PostalTradeAddress", "", "")
        If Trim(TradePartyCountryID) = "" Then TradePartyCountryID = GetXMLValue("CountryID", Node, "PostalTradeAddress", "", "")

        If Trim(TradePartyPersonName) = "" Then TradePartyPersonName = GetXMLValue("PersonName", Node, "DefinedTradeContact", "", "")
        If Trim(TradePartyDepartmentName) = "" Then TradePartyDepartmentName = GetXMLValue("DepartmentName", Node, "DefinedTradeContact", "", "")
        If Trim(TradePartyPhone) = "" Then TradePartyPhone = GetXMLValue("CompleteNumber", Node, "TelephoneUniversalCommunication", "", "")
        If Trim(TradePartyFax) = "" Then TradePartyFax = GetXMLValue("CompleteNumber", Node, "FaxUniversalCommunication", "", "")

        ' Blank results keep whatever ShipToTradeParty already held, so calling this twice with
        ' partial nodes merges their fields.
        If Not Trim(TradePartyPostCodeCode) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode = TradePartyPostCodeCode
        If TradePartyLineOne Is Nothing Then TradePartyLineOne = ""
        If Not Trim(TradePartyLineOne) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1 = TradePartyLineOne
        If TradePartyLineTwo Is Nothing Then TradePartyLineTwo = ""
        If Not Trim(TradePartyLineTwo) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2 = TradePartyLineTwo
        If TradePartyLineThree Is Nothing Then TradePartyLineThree = ""
        If Not Trim(TradePartyLineThree) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3 = TradePartyLineThree
        If Not Trim(TradePartyCityName) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.City = TradePartyCityName
        If Not Trim(TradePartyCountryID) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.Country = TradePartyCountryID
        If Not Trim(TradePartyDepartmentName) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.Department = TradePartyDepartmentName
        If Not Trim(TradePartyPersonName) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.PersonName = TradePartyPersonName
        If Not Trim(TradePartyPhone) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.Telephone = TradePartyPhone
        If Not Trim(TradePartyFax) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.FAX = TradePartyFax
        If Not Trim(TradePartyID) = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.ID = TradePartyID

        ' Only this party's markup is loaded, so the tax search below cannot pick up registrations
        ' belonging to other parties in the document.
        SupplyChainTradeTransactionDocument.LoadXml(Node.OuterXml)
        'get TAX Nodes
        TradePartyTAXNodes = Nothing
        TradePartyTAXNodes = SupplyChainTradeTransactionDocument.GetElementsByTagName("ram:SpecifiedTaxRegistration")
        If TradePartyTAXNodes Is Nothing Then TradePartyTAXNodes = SupplyChainTradeTransactionDocument.GetElementsByTagName("SpecifiedTaxRegistration")
        If TradePartyTAXNodes.Count < 1 Then TradePartyTAXNodes = SupplyChainTradeTransactionDocument.GetElementsByTagName("SpecifiedTaxRegistration")

        Err.Clear()
        If TradePartyTAXNodes.Count > 0 Then
            ' Guards the TAX call against an error raised while evaluating Count, for the same
            ' Resume Next reason as in the ship-from routine.
            If (Err.Number = 0) Then
                Parse_ShipToTradePartyTAX(TradePartyTAXNodes)
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Rebuilds ShipToTradeParty.TAX using the same slot rules as the ship-from version: the array
    ''' is sized by element count and filled from the front.
    ''' </summary>
    Private Sub Parse_ShipToTradePartyTAX(ByVal Nodes As XmlNodeList)
        On Error Resume Next

        Dim TradePartySchemeNAME As String = ""
        Dim TradePartyTAXNode As XmlNode
        Dim i As Integer
        Dim TradePartyTAXNumber As String = ""

        i = 0
        Err.Clear()
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If (Err.Number = 0) Then
                    i = 0
                    ' Any TAX entries stored earlier for the ship-to party are discarded here.
                    ReDim ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(Nodes.Count - 1)

                    For Each TradePartyTAXNode In Nodes
                        TradePartySchemeNAME = ""
                        TradePartyTAXNumber = GetXMLValue("ram:ID", TradePartyTAXNode, "", "schemeID", TradePartySchemeNAME)
                        If Trim(TradePartyTAXNumber) = "" Then TradePartyTAXNumber = GetXMLValue("ID", TradePartyTAXNode, "", "schemeID", TradePartySchemeNAME)
                        ' Only registrations with a non-empty number take a slot and advance i.
                        If Not TradePartyTAXNumber = "" Then
                            If Not TradePartySchemeNAME = "" Then ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(i).TAXType = TradePartySchemeNAME
                            ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(i).TAXNumber = TradePartyTAXNumber
                            i = i + 1
                        End If
                    Next
                End If
            End If
        End If
        Err.Clear()
    End Sub


#End Region

End Class
End Namespace
