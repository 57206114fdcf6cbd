' Fills in the invoice's party data from two sources: a public call that sets the payee party, and
' private helpers that read buyer, seller, ship-to and ship-from columns from a csvimporter.
' SetPayeeTradeParty writes straight into ZUGFeRDData.TradeSettlement.PayeeTradeParty and raises
' ZUGFeRD_Profile to extended when certain fields are non-blank. addbuyerseller turns each
' looked-up column into a string, never Nothing, and sets a buyer or seller property only when the
' value is non-blank, so values set earlier survive blank columns. adddelivertofrom reads its
' columns and hands them to one write call. All three swallow errors, so a run that fails partway
' keeps whatever it had already set.
Imports JalroMex
Imports System.Xml
Imports LorbeLio.Office
Imports XAdES

Namespace AlviNia
Partial Public Class XML
    Implements iXML


#Region "new UI Like Methods new in Version 10"


    ''' <summary>
    ''' Fills the payee party from plain arguments. Unlike the CSV helpers below, it assigns every
    ''' field even when the argument is blank, so calling it again replaces the whole payee record
    ''' rather than merging into it.
    ''' </summary>
    Public Sub SetPayeeTradeParty(ByVal ID As String, ByVal GlobalID As String, ByVal GlobalIDScheme As String, ByVal CompanyName As String, ByVal RoleCode As String, ByVal VAT As String, ByVal PersonName As String, ByVal DepartmentName As String, ByVal PhoneNumber As String, ByVal FAXNumber As String, ByVal email As String, ByVal Street1 As String, ByVal Street2 As String, ByVal Street3 As String, ByVal PostCode As String, ByVal City As String, ByVal Country As String, ByVal CountrySubDivisionName As String) Implements iXML.SetPayeeTradeParty
        ' With Resume Next, a failing statement is skipped and the method carries on with the next
        ' one, so one bad field does not stop the rest from being written.
        On Error Resume Next
        ' Nothing arguments become empty strings so the .Trim checks below compare text instead of
        ' failing on a null reference; a caller may pass Nothing for any field it does not have.
        If ID Is Nothing Then ID = ""
        If GlobalID Is Nothing Then GlobalID = ""
        If GlobalIDScheme Is Nothing Then GlobalIDScheme = ""
        If CompanyName Is Nothing Then CompanyName = ""
        If RoleCode Is Nothing Then RoleCode = ""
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


        ' Writes go into the payee object held inside ZUGFeRDData, which the rest of the class
        ' reads when it builds the document.
        With ZUGFeRDData.TradeSettlement.PayeeTradeParty
            .ID = ID
            .Name = CompanyName
            .RoleCode = RoleCode
            ' The profile is only ever set to extended here, never lowered. A call with all of
            ' these fields blank leaves an earlier extended profile in place, and whitespace such
            ' as "  " trims to "" and does not count.
            If RoleCode.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            ' GlobalID type and value are stored as given, with no default scheme and no profile
            ' change, unlike addbuyerseller, which fills in "0088" when the scheme is blank.
            .GlobalID.Type = GlobalIDScheme
            .GlobalID.Value = GlobalID

            ' Person name, department, fax, phone, the three street lines, post code, city and
            ' country each force the extended profile when non-blank. ID, name, GlobalID, email
            ' and CountrySubDivisionName do not.
            .PersonName = PersonName
            If PersonName.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .Department = DepartmentName
            If DepartmentName.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .FAX = FAXNumber
            If FAXNumber.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .Telephone = PhoneNumber
            If PhoneNumber.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            ' Email is stored but never changes the profile, so a payee with only ID, name and
            ' email keeps the current profile.
            .email = email
            .AddressLine1 = Street1
            If Street1.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .AddressLine2 = Street2
            If Street2.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .AddressLine3 = Street3
            If Street3.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .PostCode = PostCode
            If PostCode.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .City = City
            If City.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            .Country = Country
            If Country.Trim <> "" Then
                Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If
            ' The subdivision name is stored without a profile check, unlike city and country just
            ' above.
            .CountrySubDivisionName = CountrySubDivisionName

            ' ReDim Preserve sizes TAX to one slot, index 0, keeping that slot's existing contents
            ' and dropping any later ones. Slot 0 then always gets the VAT argument with type
            ' "VA", even when VAT is blank, so the payee ends up with one tax entry per call.
            ReDim Preserve .TAX(0)
            .TAX(0).TAXNumber = VAT
            .TAX(0).TAXType = "VA"


        End With

        ' Clearing Err hides any error skipped above from a caller that checks Err after the call
        ' returns.
        Err.Clear()
    End Sub


#End Region


#Region "Helper functions fo CSV Reading"

    ''' <summary>
    ''' Copies one party's CSV columns into the class through its public setters: buyerOrSeller True
    ''' reads BuyerItem and sets Buyer members, False reads SellerItem and sets Seller members.
    ''' Every value is set only when non-blank, so blank columns never overwrite data set before the
    ''' import.
    ''' </summary>
    Private Sub addbuyerseller(ByRef importer As csvimporter, ByVal buyerOrSeller As Boolean)
        ' The Catch is empty. An exception ends the import of the remaining columns, but every
        ' setter that already ran keeps its value.
        Try


            ' A Nothing importer makes the call do nothing.
            If Not importer Is Nothing Then
                ' All locals start as empty strings, so a branch that never reads a column still
                ' holds "" rather than Nothing.
                Dim globalid As String = ""
                Dim globalidscheme As String = ""
                Dim id As String = ""
                Dim iban As String = ""
                Dim name As String = ""
                Dim personname As String = ""
                Dim department As String = ""
                Dim street1 As String = ""
                Dim street2 As String = ""
                Dim street3 As String = ""
                Dim city As String = ""
                Dim country As String = ""
                Dim state As String = ""
                Dim postcode As String = ""
                Dim phone As String = ""
                Dim fax As String = ""
                Dim email As String = ""
                Dim vat As String = ""
                Dim tax As String = ""
                Dim paybic As String = ""
                Dim paymentmeans As String = ""
                Dim paymentdescription As String = ""
                Dim paybankname As String = ""
                Dim paymentdirectdebitID As String = ""
                Dim paymentdirectdebitagencyid As String = ""
                Dim payaccounname As String = ""

                If buyerOrSeller Then


                    ' The scheme column is read only when a GlobalID is present. A blank scheme
                    ' falls back to "0088", so a row with globalid "X1" and no scheme calls
                    ' AddBuyerGlobalID("X1", "0088").
                    globalid = importer.BuyerItem("globalid")
                    If globalid Is Nothing Then globalid = ""
                    If globalid.Trim <> "" Then
                        globalidscheme = importer.BuyerItem("globalidscheme")
                        If globalidscheme Is Nothing Then globalidscheme = ""
                        If globalidscheme.Trim = "" Then globalidscheme = "0088"
                        AddBuyerGlobalID(globalid, globalidscheme)
                    End If


                    id = importer.BuyerItem("id")
                    If id Is Nothing Then id = ""

                    ' A blank id leaves BuyerID unchanged rather than clearing it.
                    If id.Trim <> "" Then
                        Me.BuyerID = id

                    End If

                    ' All payment columns are read first. They are used only as a group in the
                    ' AddPaymentMeans call below, never set one by one.
                    iban = importer.BuyerItem("iban")
                    If iban Is Nothing Then iban = ""
                    paybic = importer.BuyerItem("bic")
                    If paybic Is Nothing Then paybic = ""
                    paymentmeans = importer.BuyerItem("paymentmeans")
                    If paymentmeans Is Nothing Then paymentmeans = ""
                    paymentdescription = importer.BuyerItem("paymentdescription")
                    If paymentdescription Is Nothing Then paymentdescription = ""
                    paybankname = importer.BuyerItem("bankname")
                    If paybankname Is Nothing Then paybankname = ""
                    paymentdirectdebitID = importer.BuyerItem("directdebitID")
                    If paymentdirectdebitID Is Nothing Then paymentdirectdebitID = ""
                    paymentdirectdebitagencyid = importer.BuyerItem("DirectDebitAgencyID")
                    If paymentdirectdebitagencyid Is Nothing Then paymentdirectdebitagencyid = ""
                    payaccounname = importer.BuyerItem("accountname")
                    If payaccounname Is Nothing Then payaccounname = ""

                    ' Payment means are added when either IBAN or BIC is non-blank. A row with
                    ' only a BIC still adds an entry, with blank IBAN, means code and bank name
                    ' passed through. The ninth argument, True, marks the buyer side; the seller
                    ' branch passes False.
                    If iban.Trim <> "" Or paybic.Trim <> "" Then
                        AddPaymentMeans(paymentmeans, paymentdescription, iban, payaccounname, "", paybic, "", paybankname, True, paymentdirectdebitID, paymentdirectdebitagencyid)
                    End If

                    ' From here on each column follows the same rule: read it, turn Nothing into
                    ' "", and set the matching Buyer property only when the trimmed value is
                    ' non-blank.
                    name = importer.BuyerItem("name")
                    If name Is Nothing Then name = ""
                    If name.Trim <> "" Then
                        Me.BuyerName = name

                    End If



                    personname = importer.BuyerItem("personname")
                    If personname Is Nothing Then personname = ""
                    If personname.Trim <> "" Then
                        Me.BuyerPersonalName = personname

                    End If


                    department = importer.BuyerItem("department")
                    If department Is Nothing Then department = ""
                    If department.Trim <> "" Then
                        Me.BuyerDepartment = department

                    End If

                    street1 = importer.BuyerItem("street1")
                    If street1 Is Nothing Then street1 = ""
                    If street1.Trim <> "" Then
                        Me.BuyerAddressLine1 = street1

                    End If

                    street2 = importer.BuyerItem("street2")
                    If street2 Is Nothing Then street2 = ""
                    If street2.Trim <> "" Then
                        Me.BuyerAddressLine2 = street2

                    End If


                    street3 = importer.BuyerItem("street3")
                    If street3 Is Nothing Then street3 = ""
                    If street3.Trim <> "" Then
                        Me.BuyerAddressLine3 = street3

                    End If


                    city = importer.BuyerItem("city")
                    If city Is Nothing Then city = ""
                    If city.Trim <> "" Then
                        Me.BuyerCity = city

                    End If


                    country = importer.BuyerItem("country")
                    If country Is Nothing Then country = ""
                    If country.Trim <> "" Then
                        Me.BuyerCountry = country

                    End If


                    state = importer.BuyerItem("state")
                    If state Is Nothing Then state = ""
                    If state.Trim <> "" Then
                        Me.BuyerState = state

                    End If


                    postcode = importer.BuyerItem("postcode")
                    If postcode Is Nothing Then postcode = ""
                    If postcode.Trim <> "" Then
                        Me.BuyerPostCode = postcode

                    End If


                    phone = importer.BuyerItem("phone")
                    If phone Is Nothing Then phone = ""
                    If phone.Trim <> "" Then
                        Me.BuyerTelephone = phone

                    End If

                    fax = importer.BuyerItem("fax")
                    If fax Is Nothing Then fax = ""
                    If fax.Trim <> "" Then
                        Me.BuyerFAX = fax

                    End If

                    ' Email goes to two places: BuyerEmail and the universal communication URI
                    ' with "EM" and False. The seller branch passes True for the same call.
                    email = importer.BuyerItem("email")
                    If email Is Nothing Then email = ""
                    If email.Trim <> "" Then
                        Me.BuyerEmail = email
                        Me.URIUniversalCommunication("EM", False) = email

                    End If

                    ' VAT and tax numbers are added as separate tax entries with types "VA" and
                    ' "FC". A row with both columns filled adds two entries through AddBuyerTAX.
                    vat = importer.BuyerItem("vat")
                    If vat Is Nothing Then vat = ""
                    If vat.Trim <> "" Then
                        Me.AddBuyerTAX(vat, "VA")

                    End If

                    tax = importer.BuyerItem("tax")
                    If tax Is Nothing Then tax = ""
                    If tax.Trim <> "" Then
                        Me.AddBuyerTAX(tax, "FC")

                    End If
                Else
#Region "seller"
                    ' seller

                    globalid = importer.SellerItem("globalid")
                    ' Seller branch, parallel to the buyer one: same column names read through
                    ' SellerItem, the same "0088" fallback for a blank scheme, and the same
                    ' non-blank rule for every setter.
                    If globalid Is Nothing Then globalid = ""
                    If globalid.Trim <> "" Then
                        globalidscheme = importer.SellerItem("globalidscheme")
                        If globalidscheme Is Nothing Then globalidscheme = ""
                        If globalidscheme.Trim = "" Then globalidscheme = "0088"
                        AddSellerGlobalID(globalid, globalidscheme)
                    End If


                    ' As on the buyer side, a blank id leaves SellerID as it was.
                    id = importer.SellerItem("id")
                    If id Is Nothing Then id = ""

                    If id.Trim <> "" Then
                        Me.SellerID = id

                    End If

                    ' The payment columns are read in a slightly different order than in the buyer
                    ' branch, but they are only combined in the one call below.
                    iban = importer.SellerItem("iban")
                    If iban Is Nothing Then iban = ""
                    paybic = importer.SellerItem("bic")
                    If paybic Is Nothing Then paybic = ""
                    paybankname = importer.SellerItem("bankname")
                    If paybankname Is Nothing Then paybankname = ""
                    paymentmeans = importer.SellerItem("paymentmeans")
                    If paymentmeans Is Nothing Then paymentmeans = ""
                    paymentdirectdebitID = importer.SellerItem("directdebitID")
                    If paymentdirectdebitID Is Nothing Then paymentdirectdebitID = ""
                    paymentdirectdebitagencyid = importer.SellerItem("DirectDebitAgencyID")
                    If paymentdirectdebitagencyid Is Nothing Then paymentdirectdebitagencyid = ""
                    paymentdescription = importer.SellerItem("paymentdescription")
                    If paymentdescription Is Nothing Then paymentdescription = ""
                    payaccounname = importer.SellerItem("accountname")
                    If payaccounname Is Nothing Then payaccounname = ""

                    ' Same IBAN-or-BIC test as for the buyer. Passing False as the ninth argument
                    ' is what attaches these payment means to the seller side.
                    If iban.Trim <> "" Or paybic.Trim <> "" Then
                        AddPaymentMeans(paymentmeans, paymentdescription, iban, payaccounname, "", paybic, "", paybankname, False, paymentdirectdebitID, paymentdirectdebitagencyid)

                    End If
                    ' Each seller field below is set only when non-blank, so a partial CSV row
                    ' fills gaps without erasing values set earlier.
                    name = importer.SellerItem("name")
                    If name Is Nothing Then name = ""
                    If name.Trim <> "" Then
                        Me.SellerName = name

                    End If



                    personname = importer.SellerItem("personname")
                    If personname Is Nothing Then personname = ""
                    If personname.Trim <> "" Then
                        Me.SellerPersonalName = personname

                    End If


                    department = importer.SellerItem("department")
                    If department Is Nothing Then department = ""
                    If department.Trim <> "" Then
                        Me.SellerDepartment = department

                    End If

                    street1 = importer.SellerItem("street1")
                    If street1 Is Nothing Then street1 = ""
                    If street1.Trim <> "" Then
                        Me.SellerAddressLine1 = street1

                    End If

                    street2 = importer.SellerItem("street2")
                    If street2 Is Nothing Then street2 = ""
                    If street2.Trim <> "" Then
                        Me.SellerAddressLine2 = street2

                    End If

                    street3 = importer.SellerItem("street3")
                    If street3 Is Nothing Then street3 = ""
                    If street3.Trim <> "" Then
                        Me.SellerAddressLine3 = street3

                    End If

                    city = importer.SellerItem("city")
                    If city Is Nothing Then city = ""
                    If city.Trim <> "" Then
                        Me.SellerCity = city

                    End If


                    country = importer.SellerItem("country")
                    If country Is Nothing Then country = ""
                    If country.Trim <> "" Then
                        Me.SellerCountry = country

                    End If


                    state = importer.SellerItem("state")
                    If state Is Nothing Then state = ""
                    If state.Trim <> "" Then
                        Me.SellerState = state

                    End If


                    postcode = importer.SellerItem("postcode")
                    If postcode Is Nothing Then postcode = ""
                    If postcode.Trim <> "" Then
                        Me.SellerPostCode = postcode

                    End If


                    phone = importer.SellerItem("phone")
                    If phone Is Nothing Then phone = ""
                    If phone.Trim <> "" Then
                        Me.SellerTelephone = phone

                    End If

                    fax = importer.SellerItem("fax")
                    If fax Is Nothing Then fax = ""
                    If fax.Trim <> "" Then
                        Me.SellerFAX = fax

                    End If

                    ' The seller email also goes to the universal communication URI, with True as
                    ' the second argument, the opposite flag to the buyer branch.
                    email = importer.SellerItem("email")
                    If email Is Nothing Then email = ""
                    If email.Trim <> "" Then
                        Me.SellerEmail = email
                        Me.URIUniversalCommunication("EM", True) = email

                    End If

                    ' As for the buyer, VAT is added with type "VA" and tax with type "FC"; both
                    ' are added when both columns are filled.
                    vat = importer.SellerItem("vat")
                    If vat Is Nothing Then vat = ""
                    If vat.Trim <> "" Then
                        Me.AddSellerTAX(vat, "VA")

                    End If

                    tax = importer.SellerItem("tax")
                    If tax Is Nothing Then tax = ""
                    If tax.Trim <> "" Then
                        Me.AddSellerTAX(tax, "FC")

                    End If


#End Region

                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the ship-to columns (Isdeliverto True) or ship-from columns (False) and writes them
    ''' with a single call. Unlike addbuyerseller, it has no non-blank checks, so the write call
    ''' runs even when every column is empty and passes "" for each one.
    ''' </summary>
    Private Sub adddelivertofrom(ByRef importer As csvimporter, ByVal Isdeliverto As Boolean)
        ' Errors from the lookups or from the write call are caught and dropped. If a lookup
        ' fails, the write call is never reached and nothing is written for that party.
        Try


            ' A Nothing importer leaves the ship-to and ship-from data untouched.
            If Not importer Is Nothing Then
                Dim globalid As String = ""
                Dim globalidscheme As String = ""
                Dim id As String = ""
                Dim iban As String = ""
                Dim name As String = ""
                Dim personname As String = ""
                Dim department As String = ""
                Dim street1 As String = ""
                Dim street2 As String = ""
                Dim street3 As String = ""
                Dim city As String = ""
                Dim country As String = ""
                Dim state As String = ""
                Dim postcode As String = ""
                Dim phone As String = ""
                Dim fax As String = ""
                Dim email As String = ""
                Dim vat As String = ""
                Dim tax As String = ""

                If Isdeliverto Then
                    ' The global ID and its scheme are both read without conditions, and a blank
                    ' scheme stays blank. There is no "0088" fallback here, unlike the buyer and
                    ' seller import.
                    globalid = importer.DeliverToItem("globalid")
                    If globalid Is Nothing Then globalid = ""

                    globalidscheme = importer.DeliverToItem("globalidscheme")
                    If globalidscheme Is Nothing Then globalidscheme = ""

                    id = importer.DeliverToItem("id")
                    If id Is Nothing Then id = ""

                    name = importer.DeliverToItem("name")
                    If name Is Nothing Then name = ""

                    personname = importer.DeliverToItem("personname")
                    If personname Is Nothing Then personname = ""


                    department = importer.DeliverToItem("department")
                    If department Is Nothing Then department = ""

                    ' Every lookup is followed by a Nothing-to-"" step so that the write call
                    ' below only ever receives strings.
                    street1 = importer.DeliverToItem("street1")
                    If street1 Is Nothing Then street1 = ""

                    street2 = importer.DeliverToItem("street2")
                    If street2 Is Nothing Then street2 = ""


                    street3 = importer.DeliverToItem("street3")
                    If street3 Is Nothing Then street3 = ""


                    city = importer.DeliverToItem("city")
                    If city Is Nothing Then city = ""


                    country = importer.DeliverToItem("country")
                    If country Is Nothing Then country = ""


                    state = importer.DeliverToItem("state")
                    If state Is Nothing Then state = ""


                    postcode = importer.DeliverToItem("postcode")
                    If postcode Is Nothing Then postcode = ""


                    phone = importer.DeliverToItem("phone")
                    If phone Is Nothing Then phone = ""

                    fax = importer.DeliverToItem("fax")
                    If fax Is Nothing Then fax = ""

                    email = importer.DeliverToItem("email")
                    If email Is Nothing Then email = ""

                    vat = importer.DeliverToItem("vat")
                    If vat Is Nothing Then vat = ""

                    tax = importer.DeliverToItem("tax")
                    If tax Is Nothing Then tax = ""

                    ' Arguments go in this order: name, postcode, city, street1, street2, country,
                    ' "", vat, "", street3, globalid, globalidscheme. Street3 comes after the VAT
                    ' slot, not next to street2, so keep this order when editing the call.
                    Me.WriteShipToTradeParty(name, postcode, city, street1, street2, country, "", vat, "", street3, globalid, globalidscheme)
                Else
                    ' The ship-from branch reads the same column names through DeliverFromItem.
                    ' Its global ID scheme is also passed through as is, with no default.
                    globalid = importer.DeliverFromItem("globalid")
                    If globalid Is Nothing Then globalid = ""

                    globalidscheme = importer.DeliverFromItem("globalidscheme")
                    If globalidscheme Is Nothing Then globalidscheme = ""

                    id = importer.DeliverFromItem("id")
                    If id Is Nothing Then id = ""

                    name = importer.DeliverFromItem("name")
                    If name Is Nothing Then name = ""

                    personname = importer.DeliverFromItem("personname")
                    If personname Is Nothing Then personname = ""


                    department = importer.DeliverFromItem("department")
                    If department Is Nothing Then department = ""

                    ' As in the ship-to branch, each value is turned into "" when Nothing and is
                    ' passed to the write call without a blank check.
                    street1 = importer.DeliverFromItem("street1")
                    If street1 Is Nothing Then street1 = ""

                    street2 = importer.DeliverFromItem("street2")
                    If street2 Is Nothing Then street2 = ""


                    street3 = importer.DeliverFromItem("street3")
                    If street3 Is Nothing Then street3 = ""


                    city = importer.DeliverFromItem("city")
                    If city Is Nothing Then city = ""


                    country = importer.DeliverFromItem("country")
                    If country Is Nothing Then country = ""


                    state = importer.DeliverFromItem("state")
                    If state Is Nothing Then state = ""


                    postcode = importer.DeliverFromItem("postcode")
                    If postcode Is Nothing Then postcode = ""


                    phone = importer.DeliverFromItem("phone")
                    If phone Is Nothing Then phone = ""

                    fax = importer.DeliverFromItem("fax")
                    If fax Is Nothing Then fax = ""

                    email = importer.DeliverFromItem("email")
                    If email Is Nothing Then email = ""

                    vat = importer.DeliverFromItem("vat")
                    If vat Is Nothing Then vat = ""

                    tax = importer.DeliverFromItem("tax")
                    If tax Is Nothing Then tax = ""

                    ' Same argument layout as the ship-to call: two empty strings around the VAT
                    ' slot and street3 in tenth position, followed by the global ID and its
                    ' scheme.
                    Me.WriteShipFromTradeParty(name, postcode, city, street1, street2, country, "", vat, "", street3, globalid, globalidscheme)
                End If


            End If

        Catch ex As Exception

        End Try
    End Sub


#End Region


End Class

End Namespace
