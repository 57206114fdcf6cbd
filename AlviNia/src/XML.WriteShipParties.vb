' Copies ship-to and ship-from address data from plain string arguments into the shared
' ZUGFeRDData model, either for the whole document's supply chain or for one trade item's
' delivery. Each method cleans its inputs the same way: VAT numbers and country codes lose their
' spaces and are uppercased, and blank or Nothing values are skipped so that earlier data stays.
' The remaining values are stored, most of them trimmed. Some fields also raise the shared
' ZUGFeRD_Profile to extended. When a VAT number is given and no country is set yet, a non-numeric
' two-letter VAT prefix becomes the country, and errors are swallowed and cleared before each
' method returns.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates


Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "ShipToTradeParty"
    ''' <summary>
    ''' Fills the document-level ship-to party. Blank arguments leave existing fields untouched, so
    ''' repeated calls can add fields without wiping earlier ones. Unlike the other two methods, it
    ''' never changes ZUGFeRD_Profile.
    ''' </summary>
    Sub WriteShipToTradeParty(ByVal CompanyName As String, ByVal PostCode As String, ByVal City As String, ByVal Streetline1 As String, Optional ByVal Streetline2 As String = "", Optional ByVal CountryCode_2Letter_ISO As String = "", Optional ByVal LocationID As String = "", Optional ByVal VAT_No As String = "", Optional ByVal Leitweg_ID As String = "", Optional ByVal Streetline3 As String = "", Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDSchemeID As String = "") Implements iXML.WriteShipToTradeParty
        ' A failing statement is skipped and the next one runs, so a bad value costs only its own
        ' field; the Err.Clear at the end hides any error from the caller.
        On Error Resume Next
        Dim sVat As String = ""
        Dim lngVAT As Integer = 0

        ' For example, " de 123 456 789 " becomes "DE123456789", which is the form the VAT block
        ' below relies on.
        VAT_No = UCase(Trim(Replace(VAT_No, " ", "")))

        CountryCode_2Letter_ISO = UCase(Trim(Replace(CountryCode_2Letter_ISO, " ", "")))
        ' Only exactly two characters survive. "d e" becomes "DE" and is kept, while "DEU" or "D"
        ' is dropped and no country is written from this argument.
        If Len(CountryCode_2Letter_ISO) <> 2 Then
            CountryCode_2Letter_ISO = ""
        End If

        ' Nothing becomes "" so that Trim works, and a blank or whitespace-only name leaves any
        ' name from an earlier call in place. The same pattern repeats for each field below.
        If CompanyName Is Nothing Then CompanyName = ""
        If Trim(CompanyName) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.Name = Trim(CompanyName)
        End If

        If PostCode Is Nothing Then PostCode = ""
        If Trim(PostCode) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode = Trim(PostCode)
        End If

        If City Is Nothing Then City = ""
        If Trim(City) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.City = Trim(City)
        End If

        If Streetline2 Is Nothing Then Streetline2 = ""
        If Trim(Streetline2) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2 = Trim(Streetline2)
        End If

        If Streetline3 Is Nothing Then Streetline3 = ""
        If Trim(Streetline3) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3 = Trim(Streetline3)
        End If

        If Streetline1 Is Nothing Then Streetline1 = ""
        If Trim(Streetline1) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1 = Trim(Streetline1)
        End If

        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If Trim(CountryCode_2Letter_ISO) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.Country = Trim(CountryCode_2Letter_ISO)
        End If

        If LocationID Is Nothing Then LocationID = ""
        If Trim(LocationID) <> "" Then
            ' LocationID is stored as passed, because Trim only decides whether it is written, so
            ' surrounding spaces are kept. The same holds for GlobalID, its scheme and Leitweg_ID.
            ZUGFeRDData.SupplyChain.ShipToTradeParty.ID = LocationID
        End If

        If GlobalID Is Nothing Then GlobalID = ""
        If Trim(GlobalID) <> "" Then
            ' Value and Type are set independently, so a scheme without an ID, or the reverse, is
            ' stored as given.
            ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value = GlobalID
        End If

        If GlobalIDSchemeID Is Nothing Then GlobalIDSchemeID = ""
        If Trim(GlobalIDSchemeID) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type = GlobalIDSchemeID
        End If

        If Leitweg_ID Is Nothing Then Leitweg_ID = ""
        If Trim(Leitweg_ID) <> "" Then
            ZUGFeRDData.SupplyChain.ShipToTradeParty.BuyerReference = Leitweg_ID
        End If

        ' This runs after the explicit country has been stored, so the deduction below only fills
        ' an empty Country and never overrides a valid CountryCode_2Letter_ISO.
        If Trim(Replace(VAT_No, " ", "")) <> "" Then
            'VAT-No.
            AddShipToTradePartyTAX(Trim(Replace(VAT_No, " ", "")), "VA")
            'Deduce Country
            sVat = Mid(Trim(Replace(VAT_No, " ", "")), 1, 2)
            If sVat <> "" Then
                If Len(sVat) = 2 Then
                    ' Clearing first ensures that an error left by an earlier skipped statement is
                    ' not mistaken for a failed conversion.
                    Err.Clear()
                    ' Assigning the prefix to an Integer is the letter test. "DE" fails
                    ' conversion, sets Err and leaves lngVAT at 0, so it is used. "12" converts to
                    ' 12, so no country is deduced.
                    lngVAT = sVat
                    If Err.Number <> 0 Or lngVAT = 0 Then
                        ' VB string comparison treats Nothing as "", so an unset Country also
                        ' counts as empty here.
                        If ZUGFeRDData.SupplyChain.ShipToTradeParty.Country = "" Then
                            ZUGFeRDData.SupplyChain.ShipToTradeParty.Country = UCase(sVat)
                        End If
                    End If
                    Err.Clear()
                End If
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Uses the same cleaning as WriteShipToTradeParty but targets the ship-to party of the trade
    ''' item ItemID. Supplying CompanyName, CustomerNo or GlobalID switches ZUGFeRD_Profile to
    ''' extended.
    ''' </summary>
    Sub WriteShipToTradePartyItem(ByVal ItemID As String, ByVal CompanyName As String, ByVal PostCode As String, ByVal City As String, ByVal Streetline1 As String, Optional ByVal Streetline2 As String = "", Optional ByVal CountryCode_2Letter_ISO As String = "", Optional ByVal CustomerNo As String = "", Optional ByVal VAT_No As String = "", Optional ByVal Leitweg_ID As String = "", Optional ByVal Streetline3 As String = "", Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDSchemeID As String = "") Implements iXML.WriteShipToTradePartyItem
        On Error Resume Next
        ' An ItemID that matches no trade item writes nothing, leaves the profile as it is and
        ' says so in Last_Error.
        Dim oTradeItem As iXML.TradeItem
        ' Clears any stale error so that only a failure of this lookup causes the exit.
        Err.Clear()
        oTradeItem = ZUGFeRDData.TradeItems(ItemID)
        If Err.Number <> 0 Then
            Err.Clear()
            Last_Error = "No trade item matches the given ItemID."
            Exit Sub
        End If
        Dim sVat As String = ""
        Dim lngVAT As Integer = 0

        VAT_No = UCase(Trim(Replace(VAT_No, " ", "")))

        CountryCode_2Letter_ISO = UCase(Trim(Replace(CountryCode_2Letter_ISO, " ", "")))
        If Len(CountryCode_2Letter_ISO) <> 2 Then
            CountryCode_2Letter_ISO = ""
        End If

        If CompanyName Is Nothing Then CompanyName = ""
        If Trim(CompanyName) <> "" Then
            ' The profile is only ever raised to extended here, never lowered.
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            ' Every write goes through ZUGFeRDData.TradeItems(ItemID); oTradeItem serves only the
            ' existence check above.
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.Name = Trim(CompanyName)
        End If

        If PostCode Is Nothing Then PostCode = ""
        If Trim(PostCode) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.PostCode = Trim(PostCode)
        End If

        If City Is Nothing Then City = ""
        If Trim(City) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.City = Trim(City)
        End If

        If Streetline2 Is Nothing Then Streetline2 = ""
        If Trim(Streetline2) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.AddressLine2 = Trim(Streetline2)
        End If

        If Streetline3 Is Nothing Then Streetline3 = ""
        If Trim(Streetline3) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.AddressLine3 = Trim(Streetline3)
        End If

        If Streetline1 Is Nothing Then Streetline1 = ""
        If Trim(Streetline1) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.AddressLine1 = Trim(Streetline1)
        End If

        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If Trim(CountryCode_2Letter_ISO) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.Country = Trim(CountryCode_2Letter_ISO)
        End If

        If CustomerNo Is Nothing Then CustomerNo = ""
        If Trim(CustomerNo) <> "" Then
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            ' CustomerNo fills the party ID here, where the document-level ship-to method takes
            ' LocationID instead.
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.ID = CustomerNo
        End If

        If GlobalID Is Nothing Then GlobalID = ""
        If Trim(GlobalID) <> "" Then
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.GlobalID.Value = GlobalID
        End If

        If GlobalIDSchemeID Is Nothing Then GlobalIDSchemeID = ""
        If Trim(GlobalIDSchemeID) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.GlobalID.Type = GlobalIDSchemeID
        End If

        If Leitweg_ID Is Nothing Then Leitweg_ID = ""
        If Trim(Leitweg_ID) <> "" Then
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.BuyerReference = Leitweg_ID
        End If

        If Trim(Replace(VAT_No, " ", "")) <> "" Then
            'VAT-No.
            Array.Resize(ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.TAX, 1)
            ' VAT_No was already stripped and uppercased at the top, so it is stored in that form.
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.TAX(0).TAXNumber = VAT_No
            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.TAX(0).TAXType = "VA"
            'Deduce Country
            sVat = Mid(Trim(Replace(VAT_No, " ", "")), 1, 2)
            If sVat <> "" Then
                If Len(sVat) = 2 Then
                    Err.Clear()
                    ' This is the same letter test as in WriteShipToTradeParty. "AT" fails
                    ' conversion and may fill an empty country, and "00" converts to 0, so it is
                    ' also taken as a prefix.
                    lngVAT = sVat
                    If Err.Number <> 0 Or lngVAT = 0 Then
                        ' The country can only still be empty if CountryCode_2Letter_ISO was
                        ' dropped or omitted above.
                        If ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.Country = "" Then
                            ZUGFeRDData.TradeItems(ItemID).TradeDelivery.ShipToTradeParty.Country = UCase(sVat)
                        End If
                    End If
                    Err.Clear()
                End If
            End If
        End If

        ' Clears the error state so callers never see errors from skipped steps.
        Err.Clear()
    End Sub
#End Region

#Region "ShipFromTradeParty"
    ''' <summary>
    ''' Fills the document-level ship-from party. A name, CustomerNo or GlobalID switches the
    ''' profile to extended, and blank arguments leave existing fields as they are.
    ''' </summary>
    Sub WriteShipFromTradeParty(ByVal CompanyName As String, ByVal PostCode As String, ByVal City As String, ByVal Streetline1 As String, Optional ByVal Streetline2 As String = "", Optional ByVal CountryCode_2Letter_ISO As String = "", Optional ByVal CustomerNo As String = "", Optional ByVal VAT_No As String = "", Optional ByVal Leitweg_ID As String = "", Optional ByVal Streetline3 As String = "", Optional ByVal GlobalID As String = "", Optional ByVal GlobalIDSchemeID As String = "") Implements iXML.WriteShipFromTradeParty
        On Error Resume Next
        Dim sVat As String = ""
        Dim lngVAT As Integer = 0

        VAT_No = UCase(Trim(Replace(VAT_No, " ", "")))

        CountryCode_2Letter_ISO = UCase(Trim(Replace(CountryCode_2Letter_ISO, " ", "")))
        If Len(CountryCode_2Letter_ISO) <> 2 Then
            CountryCode_2Letter_ISO = ""
        End If

        If CompanyName Is Nothing Then CompanyName = ""
        If Trim(CompanyName) <> "" Then
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name = Trim(CompanyName)
        End If

        If PostCode Is Nothing Then PostCode = ""
        If Trim(PostCode) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.PostCode = Trim(PostCode)
        End If

        If City Is Nothing Then City = ""
        If Trim(City) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.City = Trim(City)
        End If

        If Streetline2 Is Nothing Then Streetline2 = ""
        If Trim(Streetline2) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine2 = Trim(Streetline2)
        End If

        If Streetline3 Is Nothing Then Streetline3 = ""
        If Trim(Streetline3) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine3 = Trim(Streetline3)
        End If

        If Streetline1 Is Nothing Then Streetline1 = ""
        If Trim(Streetline1) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine1 = Trim(Streetline1)
        End If

        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If Trim(CountryCode_2Letter_ISO) <> "" Then
            ' A code that was dropped earlier for not having two characters reaches this point as
            ' "" and is skipped.
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.Country = Trim(CountryCode_2Letter_ISO)
        End If

        If CustomerNo Is Nothing Then CustomerNo = ""
        If Trim(CustomerNo) <> "" Then
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID = CustomerNo
        End If

        If GlobalID Is Nothing Then GlobalID = ""
        If Trim(GlobalID) <> "" Then
            ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value = GlobalID
        End If

        If GlobalIDSchemeID Is Nothing Then GlobalIDSchemeID = ""
        If Trim(GlobalIDSchemeID) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Type = GlobalIDSchemeID
        End If

        If Leitweg_ID Is Nothing Then Leitweg_ID = ""
        If Trim(Leitweg_ID) <> "" Then
            ZUGFeRDData.SupplyChain.ShipFromTradeParty.BuyerReference = Leitweg_ID
        End If

        If Trim(Replace(VAT_No, " ", "")) <> "" Then
            'VAT-No.
            AddShipFromTradePartyTAX(Trim(Replace(VAT_No, " ", "")), "VA")
            'Deduce Country
            sVat = Mid(Trim(Replace(VAT_No, " ", "")), 1, 2)
            If sVat <> "" Then
                If Len(sVat) = 2 Then
                    Err.Clear()
                    ' Letters in the prefix make this conversion fail, which is the signal to use
                    ' the prefix as a country, for example "FR" from "FR12345678901".
                    lngVAT = sVat
                    If Err.Number <> 0 Or lngVAT = 0 Then
                        If ZUGFeRDData.SupplyChain.ShipFromTradeParty.Country = "" Then
                            ZUGFeRDData.SupplyChain.ShipFromTradeParty.Country = UCase(sVat)
                        End If
                    End If
                    Err.Clear()
                End If
            End If
        End If

        ' Leaves Err empty so that errors swallowed by On Error Resume Next do not reach the
        ' caller.
        Err.Clear()
    End Sub
#End Region


End Class
End Namespace
