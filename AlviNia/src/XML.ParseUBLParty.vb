' Copies one UBL party element's endpoint, name, identifiers, address, contact, legal-entity and
' tax-scheme values into ZUGFeRDData.Seller or ZUGFeRDData.Buyer, depending on the party type it
' is given. ParseUBLParty asks GetUBLXMLValue for one value at a time, passing an element name
' plus a prefilter element that narrows where the value is looked for. GetUBLXMLValue loads the
' node's outer XML into a scratch document and takes the first element matching the prefilter,
' trying the bare name, then "cbc:", then "cac:". It then reads either that element itself or its
' first direct child with the wanted name, and can also return an attribute through ByRef
' arguments. Both methods run under On Error Resume Next, so a failed lookup yields an empty
' string rather than an exception. Step order matters, because later fields fill in gaps left by
' earlier ones.
Imports System.Xml.Serialization
Imports System.Xml.XPath


Namespace AlviNia
    Partial Public Class XML
        Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable


        ''' <summary>
        ''' PartyType is compared against ZUGFeRD_PartyType values. Only Supplier and Buyer write
        ''' anything. Every other listed kind falls into an empty Case, so its values are read and
        ''' then dropped.
        ''' </summary>
        Private Sub ParseUBLParty(Node As System.Xml.XmlNode, PartyType As Integer)

            ' Any runtime error, for example from a Seller or Buyer sub-object that is Nothing,
            ' jumps to the next statement. A failure in one field therefore does not stop the
            ' fields after it.
            On Error Resume Next

            Dim strTmp As String = ""

            ' These two are used only by the PartyTaxScheme loop near the end, which walks Node's
            ' children by hand instead of using GetUBLXMLValue.
            Dim node1, node2 As System.Xml.XmlNode


            ' With no node nothing is written, and the existing Seller or Buyer data stays as it
            ' was.
            If Node Is Nothing = False Then
                '******BEGIN ENDPOINTID************************************************'
                strTmp = ""
                ' The attribute name is passed ByRef. GetUBLXMLValue may overwrite it with the
                ' attribute's name as spelled in the XML, and it fills EndpointIDSchemaValue with
                ' that attribute's value.
                Dim EndpointIDSchema As String = "schemeID"
                Dim EndpointIDSchemaValue As String = ""
                Dim EndpointIDSchemaname As String = ""
                strTmp = Me.GetUBLXMLValue("EndpointID", Node, "EndpointID", EndpointIDSchema, EndpointIDSchemaValue)
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    ' The ByRef value may come back as Nothing. It is normalised so the Trim and
                    ' ToUpper calls below cannot fail.
                    If EndpointIDSchemaValue Is Nothing Then EndpointIDSchemaValue = ""
                    If EndpointIDSchemaValue <> "" Then
                        ' The scheme value is mapped to a scheme name. That name is used only for
                        ' the case-insensitive "vatnumber" test further down; an empty result
                        ' skips that test.
                        EndpointIDSchemaname = GetElectronicAddressSchemeNameFromValue(EndpointIDSchemaValue)
                        If EndpointIDSchemaname Is Nothing Then EndpointIDSchemaname = ""
                    End If
                    Select Case PartyType
                        ' Party kinds other than Supplier and Buyer have an empty Case body here
                        ' and in every later Select, so their endpoint is ignored.
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.URIUniversalCommunication.URIID = strTmp
                            ' The scheme value is stored even when it is empty.
                            ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = EndpointIDSchemaValue
                            If EndpointIDSchemaValue.Trim <> "" Then
                                ' The comparison ignores case, so "em" and "EM" both count as an
                                ' e-mail scheme. The address is copied only when it contains "@",
                                ' and only when the seller has no e-mail with "@" yet. The Contact
                                ' e-mail read later overwrites it without condition.
                                If EndpointIDSchemaValue.ToUpper = "EM" Then
                                    If strTmp.Contains("@") = True Then
                                        If ZUGFeRDData.Seller.email Is Nothing Then ZUGFeRDData.Seller.email = ""
                                        If ZUGFeRDData.Seller.email.Contains("@") = False Then ZUGFeRDData.Seller.email = strTmp
                                    End If
                                End If
                                If EndpointIDSchemaname.Trim <> "" Then
                                    ' When the scheme name contains "vatnumber" and no seller VAT
                                    ' number is known yet, the endpoint ID is added as a seller
                                    ' tax registration with scheme "VA".
                                    If EndpointIDSchemaname.ToLower.Contains("vatnumber") = True Then
                                        ' False selects the seller side of VATNumber, matching the
                                        ' AddSellerTAX call below. The buyer branch passes True.
                                        Dim tmpVAT As String = Me.VATNumber(False)

                                        If tmpVAT Is Nothing Then tmpVAT = ""
                                        If tmpVAT.Trim = "" Then
                                            Me.AddSellerTAX(strTmp, "VA")
                                        End If
                                    End If
                                End If
                            End If
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = strTmp
                            ' The buyer branch mirrors the supplier branch and adds one extra rule
                            ' for the buyer reference.
                            ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = EndpointIDSchemaValue
                            If EndpointIDSchemaValue.Trim <> "" Then
                                If EndpointIDSchemaValue.ToUpper = "EM" Then
                                    If strTmp.Contains("@") = True Then
                                        If ZUGFeRDData.Buyer.email Is Nothing Then ZUGFeRDData.Buyer.email = ""
                                        If ZUGFeRDData.Buyer.email.Contains("@") = False Then ZUGFeRDData.Buyer.email = strTmp
                                    End If
                                End If
                                ' For scheme values "204" or "9958", the endpoint ID becomes the
                                ' buyer reference, but only when no non-blank BuyerReference is
                                ' set yet.
                                If EndpointIDSchemaValue.ToUpper = "204" Or EndpointIDSchemaValue.ToUpper = "9958" Then
                                    If ZUGFeRDData.Buyer.BuyerReference Is Nothing Then ZUGFeRDData.Buyer.BuyerReference = ""
                                    If ZUGFeRDData.Buyer.BuyerReference.Trim = "" Then
                                        ZUGFeRDData.Buyer.BuyerReference = strTmp
                                    End If
                                End If
                                If EndpointIDSchemaname.Trim <> "" Then
                                    ' Same "vatnumber" rule as for the seller. It checks
                                    ' VATNumber(True) and adds the endpoint ID through AddBuyerTAX
                                    ' with scheme "VA".
                                    If EndpointIDSchemaname.ToLower.Contains("vatnumber") = True Then
                                        Dim tmpVAT As String = Me.VATNumber(True)
                                        If tmpVAT Is Nothing Then tmpVAT = ""
                                        If tmpVAT.Trim = "" Then
                                            Me.AddBuyerTAX(strTmp, "VA")

                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If
                '******EMD ENDPOINTID************************************************'

                '******BEGIN INDUSTRYCLASSIFICATION************************************************'
                strTmp = ""
                ' The industry classification code is stored in the party's Description field,
                ' replacing what was there.
                strTmp = Me.GetUBLXMLValue("IndustryClassificationCode", Node, "IndustryClassificationCode")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.Description = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.Description = strTmp
                    End Select
                End If
                '******EMD INDUSTRYCLASSIFICATION************************************************'

                '******BEGIN NAME************************************************'
                strTmp = ""
                ' The prefilter PartyName makes the lookup return the Name child of the first
                ' PartyName element. This keeps it apart from the Contact Name read further down.
                strTmp = Me.GetUBLXMLValue("Name", Node, "PartyName")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ' This sets TradingBusinessName first, so the RegistrationName step
                            ' later only fills it when no PartyName was present.
                            ZUGFeRDData.Seller.TradingBusinessName = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.TradingBusinessName = strTmp
                    End Select
                End If
                '******EMD NAME************************************************'

                '******BEGIN ID************************************************'
                strTmp = ""
                ' Only the first PartyIdentification element and its first direct ID child are
                ' read. Further identifiers are ignored.
                strTmp = Me.GetUBLXMLValue("ID", Node, "PartyIdentification")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then

                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.ID = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.ID = strTmp
                    End Select
                End If
                '******EMD ID************************************************'

                '******BEGIN STREET************************************************'
                strTmp = ""
                ' Street, city and postcode are each looked up as direct children of the first
                ' PostalAddress element found under Node.
                strTmp = Me.GetUBLXMLValue("StreetName", Node, "PostalAddress")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.AddressLine1 = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.AddressLine1 = strTmp
                    End Select
                End If
                '******EMD STREET************************************************'
                '******BEGIN CITY************************************************'
                strTmp = ""
                strTmp = Me.GetUBLXMLValue("CityName", Node, "PostalAddress")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.City = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.City = strTmp
                    End Select
                End If
                '******EMD CITY************************************************'



                '******BEGIN POSTCODE************************************************'
                strTmp = ""
                ' The postal zone is copied as text, so leading zeros are kept.
                strTmp = Me.GetUBLXMLValue("PostalZone", Node, "PostalAddress")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.PostCode = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.PostCode = strTmp
                    End Select
                End If
                '******EMD POSTCODE************************************************'

                '******BEGIN COUNTRY************************************************'
                strTmp = ""
                ' The prefilter Country finds the first Country element at any depth, including
                ' one nested in PostalAddress. Its IdentificationCode child is taken as the
                ' country.
                strTmp = Me.GetUBLXMLValue("IdentificationCode", Node, "Country")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.Country = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.Country = strTmp
                    End Select
                End If
                '******EMD COUNTRY************************************************'
                '******BEGIN Email************************************************'
                strTmp = ""
                ' The Contact e-mail replaces any e-mail set from an "EM" endpoint above, because
                ' it is assigned without a check.
                strTmp = Me.GetUBLXMLValue("ElectronicMail", Node, "Contact")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.email = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.email = strTmp
                    End Select
                End If
                '******EMD Email************************************************'
                '******BEGIN Telephone************************************************'
                strTmp = ""
                strTmp = Me.GetUBLXMLValue("Telephone", Node, "Contact")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.Telephone = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.Telephone = strTmp
                    End Select
                End If
                '******EMD Telephone************************************************'
                '******BEGIN PersonName************************************************'
                strTmp = ""
                ' With prefilter Contact, this Name is the contact person's name, not the party
                ' name read earlier.
                strTmp = Me.GetUBLXMLValue("Name", Node, "Contact")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.PersonName = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.PersonName = strTmp
                    End Select
                End If
                '******EMD PersonName************************************************'


                '******BEGIN TradingBusinessName,Name************************************************'
                strTmp = ""
                ' RegistrationName only fills gaps. With PartyName "A" and RegistrationName "B",
                ' TradingBusinessName stays "A" and Name becomes "B" if it was blank. Without a
                ' PartyName, both become "B".
                strTmp = Me.GetUBLXMLValue("RegistrationName", Node, "PartyLegalEntity")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            If ZUGFeRDData.Seller.TradingBusinessName Is Nothing Then ZUGFeRDData.Seller.TradingBusinessName = ""
                            If ZUGFeRDData.Seller.TradingBusinessName.Trim = "" Then ZUGFeRDData.Seller.TradingBusinessName = strTmp
                            If ZUGFeRDData.Seller.Name Is Nothing Then ZUGFeRDData.Seller.Name = ""
                            If ZUGFeRDData.Seller.Name.Trim = "" Then
                                ZUGFeRDData.Seller.Name = strTmp
                            Else

                            End If
                        Case ZUGFeRD_PartyType.Buyer
                            If ZUGFeRDData.Buyer.TradingBusinessName Is Nothing Then ZUGFeRDData.Buyer.TradingBusinessName = ""
                            If ZUGFeRDData.Buyer.TradingBusinessName.Trim = "" Then ZUGFeRDData.Buyer.TradingBusinessName = strTmp
                            If ZUGFeRDData.Buyer.Name Is Nothing Then ZUGFeRDData.Buyer.Name = ""
                            If ZUGFeRDData.Buyer.Name.Trim = "" Then ZUGFeRDData.Buyer.Name = strTmp
                    End Select
                End If
                '******EMD TradingBusinessName,Name************************************************'

                '******BEGIN LegalID************************************************'
                strTmp = ""
                ' CompanyID is read from PartyLegalEntity, so the tax CompanyID inside
                ' PartyTaxScheme is not picked up here. The schema is cleared because no scheme
                ' attribute is requested.
                strTmp = Me.GetUBLXMLValue("CompanyID", Node, "PartyLegalEntity")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ' This assumes LegalID is already created. If it is Nothing, the error
                            ' is skipped and nothing is stored.
                            ZUGFeRDData.Seller.LegalID.Value = strTmp
                            ZUGFeRDData.Seller.LegalID.Schema = ""
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.LegalID.Value = strTmp
                            ZUGFeRDData.Buyer.LegalID.Schema = ""
                    End Select
                End If
                '******EMD LegalID************************************************'
                '******BEGIN LegalForm************************************************'
                strTmp = ""
                strTmp = Me.GetUBLXMLValue("CompanyLegalForm", Node, "PartyLegalEntity")
                If strTmp Is Nothing Then strTmp = ""
                If strTmp <> "" Then
                    Select Case PartyType
                        Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                        Case ZUGFeRD_PartyType.Supplier
                            ZUGFeRDData.Seller.CompanyLegalForm = strTmp
                        Case ZUGFeRD_PartyType.Buyer
                            ZUGFeRDData.Buyer.CompanyLegalForm = strTmp
                    End Select
                End If
                '******EMD LegalForm************************************************'
                '******BEGIN PartyTaxScheme************************************************'
                For Each node1 In Node.ChildNodes
                    ' Only direct children of Node named Party or cac:Party are scanned, compared
                    ' without case. Node is therefore expected to be the element wrapping the
                    ' Party. If Node is the Party itself, no tax schemes are found.
                    If node1.Name.ToLower = "Party".ToLower Or node1.Name.ToLower = "cac:Party".ToLower Then
                        For Each node2 In node1.ChildNodes
                            ' Every PartyTaxScheme under the Party is handled, so a party with
                            ' several tax registrations gets one Add call per scheme.
                            If node2.Name.ToLower = "PartyTaxScheme".ToLower Or node2.Name.ToLower = "cac:PartyTaxScheme".ToLower Then
                                ' The prefilter matches node2 itself, since it is the root of the
                                ' scratch document, so CompanyID is looked for among its direct
                                ' children.
                                strTmp = Me.GetUBLXMLValue("CompanyID", node2, "PartyTaxScheme")
                                If strTmp Is Nothing Then strTmp = ""
                                If strTmp = "" Then
                                    ' If CompanyID is not a direct child, the second call searches
                                    ' for the first CompanyID element at any depth inside the tax
                                    ' scheme.
                                    strTmp = Me.GetUBLXMLValue("CompanyID", node2, "CompanyID")
                                    If strTmp Is Nothing Then strTmp = ""
                                End If

                                ' The TaxScheme ID, for example "VAT", is passed along as the
                                ' scheme of the tax entry.
                                Dim strScheme As String = Me.GetUBLXMLValue("ID", node2, "TaxScheme")
                                If strScheme Is Nothing Then strScheme = ""

                                Select Case PartyType
                                    Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                                    Case ZUGFeRD_PartyType.Supplier
                                        ' This runs for each PartyTaxScheme even when the
                                        ' CompanyID or scheme came back empty. What happens with
                                        ' empty values is decided by AddSellerTAX.
                                        Me.AddSellerTAX(strTmp, strScheme)
                                    Case ZUGFeRD_PartyType.Buyer
                                        Me.AddBuyerTAX(strTmp, strScheme)
                                End Select


                            End If
                        Next


                    End If
                Next
                '******EMD PartyTaxScheme************************************************'
                Select Case PartyType
                    Case ZUGFeRD_PartyType.Customer, ZUGFeRD_PartyType.Despatch, ZUGFeRD_PartyType.Payee, ZUGFeRD_PartyType.Ship_to, ZUGFeRD_PartyType.Ship_from, ZUGFeRD_PartyType.Tax_representative
                    ' This is the last fallback. If neither RegistrationName nor an earlier value
                    ' set Name, the trading name is copied in, so Name ends up as PartyName when
                    ' only that was given.
                    Case ZUGFeRD_PartyType.Supplier
                        If ZUGFeRDData.Seller.Name Is Nothing Then ZUGFeRDData.Seller.Name = ""
                        If ZUGFeRDData.Seller.Name.Trim = "" Then ZUGFeRDData.Seller.Name = ZUGFeRDData.Seller.TradingBusinessName
                    Case ZUGFeRD_PartyType.Buyer
                        If ZUGFeRDData.Buyer.Name Is Nothing Then ZUGFeRDData.Buyer.Name = ""
                        If ZUGFeRDData.Buyer.Name.Trim = "" Then ZUGFeRDData.Buyer.Name = ZUGFeRDData.Buyer.TradingBusinessName
                End Select
            End If

            ' The error state is cleared so the caller sees no leftover Err from the skipped
            ' failures.
            Err.Clear()
        End Sub


        ''' <summary>
        ''' Returns the trimmed inner text of Valuename, or "" when it is not found. ElemetPrefilter
        ''' names the element to search under and defaults to Valuename. When AttributName is given,
        ''' the matching attribute's value is written to AttributValue, and AttributName is
        ''' rewritten to the attribute's spelling in the XML.
        ''' </summary>
        Private Function GetUBLXMLValue(Valuename As String, Node As System.Xml.XmlNode, Optional ElemetPrefilter As String = "", Optional ByRef AttributName As String = "", Optional ByRef AttributValue As String = "") As String

            ' Errors are skipped statement by statement. Several later checks read Err.Number to
            ' detect a failed step and take a fallback instead.
            On Error Resume Next

            Dim nde As System.Xml.XmlAttribute
            Dim childNode As System.Xml.XmlNode
            Dim xl As System.Xml.XmlNodeList = Nothing
            Dim workNode As System.Xml.XmlNode = Nothing
            Dim tmpVal As String
            ' A separate document is built from the node's own markup. GetElementsByTagName then
            ' searches only this node's subtree, not the whole invoice.
            Dim doc As New System.Xml.XmlDocument
            tmpVal = ""
            childNode = Nothing
            nde = Nothing

            Err.Clear()
            If Trim(Valuename) <> "" Then
                ' With no prefilter, the value element itself is searched for. For example,
                ' "EndpointID" finds the EndpointID element directly.
                If ElemetPrefilter = "" Then ElemetPrefilter = Trim(Valuename)
                If IsNothing(Node) = False Then
                    If Trim(Node.Name) <> "" Then
                        If Err.Number = 0 Then
                            If Trim(ElemetPrefilter) <> "" Then
                                ' The node's outer XML is parsed anew. If parsing fails, xl stays
                                ' Nothing and the Err checks below fall back to Node.
                                doc.LoadXml(Node.OuterXml)

                                ' Tag names are matched on the qualified name. A bare prefilter is
                                ' therefore tried as given, then with "cbc:", then with "cac:".
                                ' For example, "PostalAddress" finds "cac:PostalAddress" on the
                                ' third try.
                                xl = doc.GetElementsByTagName(Trim(ElemetPrefilter))
                                If xl Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then xl = doc.GetElementsByTagName("cbc:" & Trim(ElemetPrefilter))
                                If xl Is Nothing And InStr(ElemetPrefilter, ":") = 0 Then xl = doc.GetElementsByTagName("cac:" & Trim(ElemetPrefilter))
                                If xl Is Nothing Then
                                Else
                                    ' The prefix retries run only while nothing has matched and
                                    ' the prefilter has no colon of its own. A prefilter such as
                                    ' "cac:Contact" is tried exactly as given.
                                    If xl.Count = 0 And InStr(ElemetPrefilter, ":") = 0 Then xl = doc.GetElementsByTagName("cbc:" & Trim(ElemetPrefilter))
                                    If xl.Count = 0 And InStr(ElemetPrefilter, ":") = 0 Then xl = doc.GetElementsByTagName("cac:" & Trim(ElemetPrefilter))
                                End If
                                ' The error state is cleared first, so that an error raised by
                                ' reading xl.Count on the next line can be told apart from earlier
                                ' ones.
                                Err.Clear()
                                If xl.Count > 0 Then
                                    If Err.Number = 0 Then

                                        ' The first match in document order wins, and the scratch
                                        ' root counts too. So a prefilter naming the node's own
                                        ' element selects the node itself.
                                        workNode = xl(0)
                                    Else
                                        workNode = Node
                                    End If

                                Else
                                    ' If nothing matches the prefilter, the search runs directly
                                    ' on Node's children instead.
                                    workNode = Node
                                End If
                            Else
                                workNode = Node
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()

            If Trim(Valuename) <> "" Then
                ' If no work node was chosen, reading its Name raises an error. The Err check that
                ' follows then skips the lookup and the result stays "".
                If workNode.Name <> "" Then
                    If Err.Number = 0 Then
                        ' The work node is the value element itself, as when the prefilter equals
                        ' Valuename. The name may be bare, "cbc:" or "cac:", compared without
                        ' case.
                        If LCase(Trim(workNode.Name)) = LCase(Trim(Valuename)) Or LCase(Trim(workNode.Name)) = LCase("cbc:" & Trim(Valuename)) Or LCase(Trim(workNode.Name)) = LCase("cac:" & Trim(Valuename)) Then


                            tmpVal = Trim(workNode.InnerText)
                            ' Boolean text is lowercased, so "TRUE" comes back as "true". All
                            ' other values keep their case.
                            If tmpVal.ToLower = "true" Then tmpVal = "true"
                            If tmpVal.ToLower = "false" Then tmpVal = "false"

                            If AttributName <> "" Then
                                Err.Clear()
                                If workNode Is Nothing = False Then
                                    If workNode.Attributes Is Nothing = False Then
                                        If workNode.Attributes.Count > 0 Then
                                            If Err.Number = 0 Then
                                                For Each nde In workNode.Attributes
                                                    Err.Clear()
                                                    ' Attributes are matched without case. On a match,
                                                    ' the caller's AttributName is replaced by the exact
                                                    ' name found.
                                                    If LCase(Trim(nde.Name)) = LCase(Trim(AttributName)) Then
                                                        AttributName = nde.Name
                                                        AttributValue = nde.InnerText
                                                    Else
                                                        ' If reading an attribute fails, the scan stops.
                                                        ' Attributes already found stay in effect.
                                                        If Err.Number <> 0 Then

                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If IsNothing(workNode) = False Then
                                ' Only direct children of the work node are examined, never deeper
                                ' descendants. The first child whose name matches stops the scan
                                ' at the Exit For below.
                                For Each childNode In workNode
                                    Err.Clear()
                                    ' Text and comment children have names such as "#text", so
                                    ' they are passed over rather than ending the scan. An empty
                                    ' name or an error does end it.
                                    If childNode.Name <> "" Then
                                        If Err.Number = 0 Then
                                            If LCase(Trim(childNode.Name)) = LCase(Trim(Valuename)) Or LCase(Trim(childNode.Name)) = LCase("cbc:" & Trim(Valuename)) Or LCase(Trim(childNode.Name)) = LCase("cac:" & Trim(Valuename)) Then


                                                tmpVal = Trim(childNode.InnerText)
                                                If tmpVal.ToLower = "true" Then tmpVal = "true"
                                                If tmpVal.ToLower = "false" Then tmpVal = "false"

                                                If AttributName <> "" Then
                                                    Err.Clear()
                                                    ' Only the matched child's own attributes are
                                                    ' searched here, in the same case-insensitive way as
                                                    ' above.
                                                    If childNode.Attributes.Count > 0 Then
                                                        If Err.Number = 0 Then
                                                            For Each nde In childNode.Attributes
                                                                Err.Clear()
                                                                If LCase(Trim(nde.Name)) = LCase(Trim(AttributName)) Then
                                                                    AttributName = nde.Name
                                                                    AttributValue = nde.InnerText
                                                                Else
                                                                    If Err.Number <> 0 Then

                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                                Exit For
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
                        ' When a value was found but the attribute loop left AttributValue blank,
                        ' findAttribute is asked as a second attempt. It gets the work node's
                        ' outer XML, not the matched child's.
                        If tmpVal Is Nothing = False And workNode Is Nothing = False Then
                            If AttributName Is Nothing = False Then
                                If tmpVal <> "" Then
                                    If AttributName.Trim <> "" Then
                                        If AttributValue Is Nothing Then AttributValue = ""
                                        If AttributValue.Trim = "" Then
                                            Dim AttVal As String = Me.findAttribute(workNode.OuterXml, AttributName)
                                            If AttVal Is Nothing = False Then
                                                If AttVal.Trim <> "" Then
                                                    AttributValue = AttVal
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The result is "" whenever any earlier step failed or found no match. Callers only
            ' need to guard against Nothing.
            GetUBLXMLValue = tmpVal

            ' The error state is cleared so the calling method's own Err checks are not triggered
            ' by errors skipped here.
            Err.Clear()
        End Function
    End Class
End Namespace
