' Builds the ship-to trading party element of a ZUGFeRD invoice from
' Me.ZUGFeRDData.SupplyChain.ShipToTradeParty, and separately keeps a per-seller counter in the
' current user's registry. The property reads the party data, replaces Nothing fields with empty
' strings in place, and emits only the child elements whose trimmed values are non-blank. Children
' are created with the class's PrefixRAM prefix and PrefixRAMURI namespace. The counter method
' shares no state with the property: it turns a seller string into a short key and increments a
' numeric string stored under that key.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema

Namespace AlviNia
Partial Public Class XML
    Implements iXML, IDisposable, System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Increments a registry counter keyed by a shortened form of SellerSTR. Every failure is
    ''' absorbed by the outer Catch, so callers never see an exception and at worst the counter is
    ''' left unchanged.
    ''' </summary>
    Private Sub IncreaseSellerHashCounter(ByVal SellerSTR As String)
        Try
            If Not SellerSTR Is Nothing Then
                ' A Nothing, empty or all-blank seller string leaves the registry untouched.
                If SellerSTR.Trim <> "" Then

                    Dim SellersHash As String = ""
                    Try
                        ' The key is the upper-cased output of PlainHelper.GenerateMD5_ASciiHEX,
                        ' cut down to its last 8 characters. With a 32-character hex result, only
                        ' the final 8 survive, so two sellers whose results share that tail also
                        ' share one counter.
                        SellersHash = PlainHelper.GenerateMD5_ASciiHEX(SellerSTR).ToUpper
                        SellersHash = Right(SellersHash, 8)
                    Catch ex As Exception
                        ' If the helper throws, the literal key "null" is used, so every seller
                        ' whose conversion fails increments the same counter.
                        SellersHash = "null"

                    End Try
                    If Not SellersHash Is Nothing Then
                        If SellersHash.Trim <> "" Then
                            Dim Value As Long = 0
                            Try
                                ' A missing key, or a stored value that cannot become a Long,
                                ' throws here and the count starts from 0.
                                Value = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\Performance\" & SellersHash)
                            Catch ex As Exception
                                Value = 0

                            End Try
                            ' A negative stored value is treated as 0, so the first increment
                            ' after it writes 1.
                            If Value < 0 Then
                                Value = 0
                            End If
                            Try
                                ' Adding 1 to Long.MaxValue throws an overflow exception under
                                ' VB's default checked arithmetic, which resets the count to 0
                                ' rather than wrapping to a negative number.
                                Value = Value + 1
                            Catch ex As Exception
                                Value = 0
                            End Try
                            ' The value is written back as text. Example: a stored "41" is read as
                            ' 41, becomes 42, and is saved as "42".
                            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\Performance\" & SellersHash) = CStr(Value)
                        End If
                    End If

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns a new ShipToTradeParty element created by xmlDoc but not inserted into it; the
    ''' caller must append it. The children appear in a fixed order: ID, GlobalID, Name,
    ''' DefinedTradeContact, PostalTradeAddress, then zero or more SpecifiedTaxRegistration. An
    ''' element with no children is still returned when every field is blank.
    ''' </summary>
    Private ReadOnly Property ShipToTradeParty(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            ' Any runtime error makes execution continue at the next statement, so a failing step
            ' drops only that piece of output and the property still returns whatever was built.
            On Error Resume Next
            ShipToTradeParty = xmlDoc.CreateElement(PrefixRAM, "ShipToTradeParty", PrefixRAMURI)

            Dim ShipToTradePartyID As XmlElement = Nothing
            Dim ShipToTradePartyGlobalID As XmlElement = Nothing
            Dim ShipToTradePartyName As XmlElement = Nothing
            Dim ShipToTradePartyDefinedTradeContact As XmlElement = Nothing
            Dim ShipToTradePartyPersonName As XmlElement = Nothing
            Dim ShipToTradePartyDepartmentName As XmlElement = Nothing
            Dim ShipToTradePartyTelephoneUniversalCommunication As XmlElement = Nothing
            Dim ShipToTradePartyTelephoneCompleteNumber As XmlElement = Nothing
            Dim ShipToTradePartyFaxUniversalCommunication As XmlElement = Nothing
            Dim ShipToTradePartyFaxCompleteNumber As XmlElement = Nothing
            Dim ShipToTradePartyEmailURIUniversalCommunication As XmlElement = Nothing
            Dim ShipToTradePartyEmailURIID As XmlElement = Nothing
            Dim ShipToTradePartyPostalTradeAddress As XmlElement = Nothing
            Dim ShipToTradePartyPostcodeCode As XmlElement = Nothing
            Dim ShipToTradePartyLineOne As XmlElement = Nothing
            Dim ShipToTradePartyLineTwo As XmlElement = Nothing
            Dim ShipToTradePartyLineThree As XmlElement = Nothing
            Dim ShipToTradePartyCityName As XmlElement = Nothing
            Dim ShipToTradePartyCountryID As XmlElement = Nothing
            Dim tmpHave As Boolean = False
            ' Nothing fields are replaced with "" directly on the shared ZUGFeRDData, so reading
            ' this property also changes that data. The later Trim comparisons depend on this
            ' step.
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.ID Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.ID = ""

            End If
            If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.ID) <> "" Then
                ShipToTradePartyID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                ShipToTradePartyID.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.ID)
                ShipToTradeParty.AppendChild(ShipToTradePartyID)
            End If

            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value = ""

            End If
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type = ""

            End If
            ' GlobalID is written only when both value and type are non-blank, with the type going
            ' into schemeID. For example, Value " ABC " with Type "X1" gives <GlobalID
            ' schemeID="X1">ABC</GlobalID>, while a blank type drops the element entirely.
            If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value) <> "" And Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type) <> "" Then
                ShipToTradePartyGlobalID = xmlDoc.CreateElement(PrefixRAM, "GlobalID", PrefixRAMURI)
                ShipToTradePartyGlobalID.SetAttribute("schemeID", Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type))
                ShipToTradePartyGlobalID.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value)
                ShipToTradeParty.AppendChild(ShipToTradePartyGlobalID)
            End If


            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Name Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Name = ""

            End If
            If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Name) <> "" Then
                ShipToTradePartyName = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                ShipToTradePartyName.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Name)
                ShipToTradeParty.AppendChild(ShipToTradePartyName)
            End If

            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.email Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.email = ""

            End If
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Telephone Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Telephone = ""

            End If
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.FAX Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.FAX = ""

            End If
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Department Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Department = ""

            End If
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PersonName Is Nothing Then
                Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PersonName = ""

            End If
            ' PersonName is not part of this test. A person name on its own produces no contact
            ' block, and is written only when e-mail, telephone, fax or department is also
            ' present.
            If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.email) <> "" Or _
                 Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Telephone) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.FAX) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Department) <> "" Then
                ShipToTradePartyDefinedTradeContact = xmlDoc.CreateElement(PrefixRAM, "DefinedTradeContact", PrefixRAMURI)

                ' Inside the block the order is PersonName, DepartmentName, telephone, fax, then
                ' e-mail, whatever order the fields were filled in.
                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PersonName) <> "" Then
                    ShipToTradePartyPersonName = xmlDoc.CreateElement(PrefixRAM, "PersonName", PrefixRAMURI)
                    ShipToTradePartyPersonName.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PersonName)
                    ShipToTradePartyDefinedTradeContact.AppendChild(ShipToTradePartyPersonName)
                    tmpHave = True
                End If

                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Department) <> "" Then
                    ShipToTradePartyDepartmentName = xmlDoc.CreateElement(PrefixRAM, "DepartmentName", PrefixRAMURI)
                    ShipToTradePartyDepartmentName.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Department)
                    ShipToTradePartyDefinedTradeContact.AppendChild(ShipToTradePartyDepartmentName)
                    tmpHave = True
                End If
                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Telephone) <> "" Then
                    ' Telephone and fax each wrap their number in a CompleteNumber child inside
                    ' their own UniversalCommunication element.
                    ShipToTradePartyTelephoneUniversalCommunication = xmlDoc.CreateElement(PrefixRAM, "TelephoneUniversalCommunication", PrefixRAMURI)
                    ShipToTradePartyTelephoneCompleteNumber = xmlDoc.CreateElement(PrefixRAM, "CompleteNumber", PrefixRAMURI)
                    ShipToTradePartyTelephoneCompleteNumber.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Telephone)
                    ShipToTradePartyTelephoneUniversalCommunication.AppendChild(ShipToTradePartyTelephoneCompleteNumber)
                    ShipToTradePartyDefinedTradeContact.AppendChild(ShipToTradePartyTelephoneUniversalCommunication)
                    tmpHave = True
                End If
                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.FAX) <> "" Then
                    ShipToTradePartyFaxUniversalCommunication = xmlDoc.CreateElement(PrefixRAM, "FaxUniversalCommunication", PrefixRAMURI)
                    ShipToTradePartyFaxCompleteNumber = xmlDoc.CreateElement(PrefixRAM, "CompleteNumber", PrefixRAMURI)
                    ShipToTradePartyFaxCompleteNumber.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.FAX)
                    ShipToTradePartyFaxUniversalCommunication.AppendChild(ShipToTradePartyFaxCompleteNumber)
                    ShipToTradePartyDefinedTradeContact.AppendChild(ShipToTradePartyFaxUniversalCommunication)
                    tmpHave = True
                End If
                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.email) <> "" Then
                    ShipToTradePartyEmailURIUniversalCommunication = xmlDoc.CreateElement(PrefixRAM, "EmailURIUniversalCommunication", PrefixRAMURI)
                    ' The e-mail address goes into a URIID child, not CompleteNumber.
                    ShipToTradePartyEmailURIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                    ShipToTradePartyEmailURIID.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.email)
                    ShipToTradePartyEmailURIUniversalCommunication.AppendChild(ShipToTradePartyEmailURIID)
                    ShipToTradePartyDefinedTradeContact.AppendChild(ShipToTradePartyEmailURIUniversalCommunication)
                    tmpHave = True
                End If

                ' The contact element is attached only after a child has been added to it, so an
                ' empty DefinedTradeContact is never emitted.
                If tmpHave = True Then
                    ShipToTradeParty.AppendChild(ShipToTradePartyDefinedTradeContact)
                End If
            End If

            ' The same in-place normalization is applied to the address fields before the test
            ' below reads them.
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode = ""
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.City Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.City = ""
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Country Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Country = ""

            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1 Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1 = ""
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2 Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2 = ""
            If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3 Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3 = ""

            ' The address block is created when postcode, any address line, city or country is set.
            If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.City) <> "" Or _
                Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Country) <> "" Then
                ' Postcode comes before the address lines, and CountryID comes last. The trimmed
                ' country text is copied as given, with no validation or code lookup.
                ShipToTradePartyPostalTradeAddress = xmlDoc.CreateElement(PrefixRAM, "PostalTradeAddress", PrefixRAMURI)

                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode) <> "" Then
                    ShipToTradePartyPostcodeCode = xmlDoc.CreateElement(PrefixRAM, "PostcodeCode", PrefixRAMURI)
                    ShipToTradePartyPostcodeCode.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode)
                    ShipToTradePartyPostalTradeAddress.AppendChild(ShipToTradePartyPostcodeCode)
                End If
                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1) <> "" Then
                    ShipToTradePartyLineOne = xmlDoc.CreateElement(PrefixRAM, "LineOne", PrefixRAMURI)
                    ShipToTradePartyLineOne.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1)
                    ShipToTradePartyPostalTradeAddress.AppendChild(ShipToTradePartyLineOne)
                End If
                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2) <> "" Then
                    ShipToTradePartyLineTwo = xmlDoc.CreateElement(PrefixRAM, "LineTwo", PrefixRAMURI)
                    ShipToTradePartyLineTwo.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2)
                    ShipToTradePartyPostalTradeAddress.AppendChild(ShipToTradePartyLineTwo)
                End If

                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3) <> "" Then
                    ShipToTradePartyLineThree = xmlDoc.CreateElement(PrefixRAM, "LineThree", PrefixRAMURI)
                    ShipToTradePartyLineThree.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3)
                    ShipToTradePartyPostalTradeAddress.AppendChild(ShipToTradePartyLineThree)
                End If

                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.City) <> "" Then
                    ShipToTradePartyCityName = xmlDoc.CreateElement(PrefixRAM, "CityName", PrefixRAMURI)
                    ShipToTradePartyCityName.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.City)
                    ShipToTradePartyPostalTradeAddress.AppendChild(ShipToTradePartyCityName)
                End If

                If Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Country) <> "" Then
                    ShipToTradePartyCountryID = xmlDoc.CreateElement(PrefixRAM, "CountryID", PrefixRAMURI)
                    ShipToTradePartyCountryID.InnerText = Trim(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.Country)
                    ShipToTradePartyPostalTradeAddress.AppendChild(ShipToTradePartyCountryID)
                End If
                ShipToTradeParty.AppendChild(ShipToTradePartyPostalTradeAddress)
            End If

            ' Clears errors left over from the parts above, so the Err.Number checks below react
            ' only to failures in the tax section.
            Err.Clear()
            Dim myTaxWasSet As Boolean = False
            If Not Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX Is Nothing Then
                If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX.Length > 0 Then
                    ' Only the first entry's number is normalized here. The Array.Exists test is
                    ' still valid for later Nothing numbers, because the Visual Basic Trim
                    ' function returns "" for Nothing.
                    If Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(0).TAXNumber Is Nothing Then Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(0).TAXNumber = ""
                    ' Tax registrations are written when any entry has a number.
                    If Array.Exists(Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX, Function(t As iXML.TAX) Trim(t.TAXNumber) <> "") Then
                        ' If the existence check itself raised an error, no tax registrations are
                        ' written at all.
                        If Err.Number = 0 Then


                            For Each TAX As iXML.TAX In Me.ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX
                                ' Errors are cleared for each entry, so a failure while handling
                                ' one entry does not suppress the entries after it.
                                Err.Clear()
                                If TAX.TAXType Is Nothing Then TAX.TAXType = ""
                                If TAX.TAXNumber Is Nothing Then TAX.TAXNumber = ""
                                ' ID
                                If Trim(TAX.TAXType) <> "" And _
                                Trim(TAX.TAXNumber) <> "" Then

                                    ' An entry is written only when both its type and its number
                                    ' are non-blank. For example, {TAXType "VA", TAXNumber "DE1"}
                                    ' and {"", "X"} give a single registration with schemeID "VA",
                                    ' and the second entry is skipped.
                                    If Err.Number = 0 Then
                                        'Parent
                                        myTaxWasSet = True
                                        ' Each qualifying entry becomes its own
                                        ' SpecifiedTaxRegistration holding one ID, appended after
                                        ' any address block. myTaxWasSet records that at least one
                                        ' was written.
                                        Dim ShippingSpecifiedTaxRegistration As XmlElement = xmlDoc.CreateElement(PrefixRAM, "SpecifiedTaxRegistration", PrefixRAMURI)
                                        Dim ShippingSpecifiedTaxRegistrationID As XmlElement = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                                        ShippingSpecifiedTaxRegistrationID.SetAttribute("schemeID", Trim(TAX.TAXType))
                                        ShippingSpecifiedTaxRegistrationID.InnerText = Trim(TAX.TAXNumber)
                                        ShippingSpecifiedTaxRegistration.AppendChild(ShippingSpecifiedTaxRegistrationID)
                                        ShipToTradeParty.AppendChild(ShippingSpecifiedTaxRegistration)
                                    End If

                                End If
                            Next
                        End If
                    End If
                End If
            End If


            ' Clears any error still pending from the tax loop, so On Error state from this
            ' property does not carry over to the caller's Err object.
            Err.Clear()
            Return ShipToTradeParty
        End Get
    End Property
End Class
End Namespace
