' Reads and writes the invoice's settlement totals, the buyer and seller contact persons, and the
' ship-to and ship-from party details, all on the shared ZUGFeRDData object held by the XML class.
' The write methods take doubles, format them as two-decimal text with a period separator and pass
' them to AddMonetarySummation. The read methods copy the stored text back through ByRef
' parameters and map missing values to "0.00" or "". Errors are swallowed, either by empty Catch
' blocks or by On Error Resume Next followed by Err.Clear, so a failing step leaves its output at
' the caller's prior value instead of raising. Giving either contact a fax number switches
' ZUGFeRD_Profile to extended.
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable

#Region "ZUGFeRDData"
#End Region

#Region "Write Values Variables"

    ''' <summary>
    ''' Fills each ByRef output from the stored monetary summation, falling back to "0.00" when the
    ''' text is Nothing or empty; Currency falls back to "" instead. One Try wraps all the reads, so
    ''' an exception on one field leaves that output and every later one at whatever the caller
    ''' passed in.
    ''' </summary>
    Public Sub getTotals(ByRef NettoTotal As String, Optional ByRef Total As String = "0.00", Optional ByRef DuePayable As String = "0.00", Optional ByRef TaxableTotal As String = "0.00", Optional ByRef TaxTotal As String = "0.00", Optional ByRef DiscountTotal As String = "0.00", Optional ByRef Prepaid As String = "0.00", Optional ByRef RoundingAmount As String = "0.00", Optional ByRef ChargeTotal As String = "0.00", Optional ByRef Currency As String = "") Implements iXML.getTotals

        Try
            ' Runs before the reads so the values below are taken after FixDuePayable has run; a
            ' failure there is ignored and the reads still happen.
            FixDuePayable()
        Catch ex As Exception

        End Try

        Try
            DiscountTotal = ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.f
            If DiscountTotal Is Nothing Then DiscountTotal = "0.00"
            If DiscountTotal = "" Then DiscountTotal = "0.00"

            ChargeTotal = ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.f
            If ChargeTotal Is Nothing Then ChargeTotal = "0.00"
            If ChargeTotal = "" Then ChargeTotal = "0.00"


            DuePayable = ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f
            If DuePayable Is Nothing Then DuePayable = "0.00"
            If DuePayable = "" Then DuePayable = "0.00"

            Total = ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f
            If Total Is Nothing Then Total = "0.00"
            If Total = "" Then Total = "0.00"

            NettoTotal = ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.f
            If NettoTotal Is Nothing Then NettoTotal = "0.00"
            If NettoTotal = "" Then NettoTotal = "0.00"


            TaxableTotal = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.f
            If TaxableTotal Is Nothing Then TaxableTotal = "0.00"
            If TaxableTotal = "" Then TaxableTotal = "0.00"

            TaxTotal = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.f
            If TaxTotal Is Nothing Then TaxTotal = "0.00"
            If TaxTotal = "" Then TaxTotal = "0.00"

            'Neu: Amount paid already (Rechnungsstornierung?) - sonst ist das "TotalPrepaidAmount" immer leer und muss beim Lesen erzeugt werden
            Prepaid = ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f
            If Prepaid Is Nothing Then Prepaid = "0.00"
            If Prepaid = "" Then Prepaid = "0.00"

            RoundingAmount = ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.f
            If RoundingAmount Is Nothing Then RoundingAmount = "0.00"
            If RoundingAmount = "" Then RoundingAmount = "0.00"


            ' Currency comes from the first non-empty CurrencyID among grand total, line total,
            ' tax total and due payable. For example, an empty grand-total currency with "EUR" on
            ' the line total yields "EUR" without checking the rest.
            Currency = ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID
            If Currency Is Nothing Then Currency = ""
            If Currency = "" Then
                Currency = ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID
                If Currency Is Nothing Then Currency = ""
            End If
            If Currency = "" Then
                Currency = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID
                If Currency Is Nothing Then Currency = ""
            End If
            If Currency = "" Then
                Currency = ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID
                If Currency Is Nothing Then Currency = ""
            End If
        Catch ex As Exception

        End Try



    End Sub

#End Region



#Region "Write Values"


    ''' <summary>
    ''' Takes the amounts as doubles and passes all nine summation fields on. Total and then
    ''' DuePayable are derived when passed as 0, in that order, because the due amount is computed
    ''' from the final total.
    ''' </summary>
    Public Sub WriteTotals(NettoTotal As Double, Total As Double, DuePayable As Double, Optional TaxableTotal As Double = 0.0, Optional TaxTotal As Double = 0.0, Optional DiscountTotal As Double = 0.0, Optional Prepaid As Double = 0.0, Optional RoundingAmount As Double = 0.0, Optional ChargeTotal As Double = 0.0) Implements iXML.WriteTotals

        ' A failing statement is skipped and the rest still run, so one bad amount does not stop
        ' the other fields from being written; Err.Clear at the end hides the error from the
        ' caller.
        On Error Resume Next

        Dim ChargeTotal_ As String = "0.00"
        Dim NettoTotal_ As String = ""
        Dim DiscountTotal_ As String = ""
        Dim TaxableTotal_ As String = ""
        Dim TaxTotal_ As String = ""
        Dim Total_ As String = ""
        Dim Prepaid_ As String = ""
        Dim RoundingAmount_ As String = ""
        Dim DuePayable_ As String = ""

        ' Any comma in the Double2Str text is turned into a period, so the stored amounts use a
        ' period decimal separator, e.g. "12,50" becomes "12.50".
        NettoTotal_ = Replace(PlainHelper.Double2Str(NettoTotal, 2), ",", ".")
        DiscountTotal_ = Replace(PlainHelper.Double2Str(DiscountTotal, 2), ",", ".")
        TaxableTotal_ = Replace(PlainHelper.Double2Str(TaxableTotal, 2), ",", ".")
        TaxTotal_ = Replace(PlainHelper.Double2Str(TaxTotal, 2), ",", ".")
        ChargeTotal_ = Replace(PlainHelper.Double2Str(ChargeTotal, 2), ",", ".")
        RoundingAmount_ = Replace(PlainHelper.Double2Str(RoundingAmount, 2), ",", ".")
        DuePayable_ = Replace(PlainHelper.Double2Str(DuePayable, 2), ",", ".")

        NormalizeAmount(ChargeTotal_, 2, False)
        NormalizeAmount(NettoTotal_, 2, False)
        NormalizeAmount(DiscountTotal_, 2, False)
        NormalizeAmount(TaxableTotal_, 2, False)
        NormalizeAmount(TaxTotal_, 2, False)
        ' Total_ and Prepaid_ are still empty here; their real text is produced further down,
        ' after Total may have been derived.
        NormalizeAmount(Total_, 2, False)
        NormalizeAmount(Prepaid_, 2, False)
        NormalizeAmount(DuePayable_, 2, False)
        NormalizeAmount(RoundingAmount_, 2, False)

        ' A zero total counts as "not given" and is rebuilt as net minus allowances plus charges
        ' plus tax, e.g. 100.00 - 10.00 + 0.00 + 17.10 = 107.10. A caller cannot store a real zero here.
        If Total = 0 Then

            ' Invoice net + sales tax at 1 tax rate only
            Total = NettoTotal - DiscountTotal + ChargeTotal + TaxTotal

        End If

        ' Normalizes the possibly derived total before it is formatted, so the stored grand total
        ' comes from the final value.
        NormalizeAmount(Total, 2)

        Total_ = Replace(PlainHelper.Double2Str(Total, 2), ",", ".")

        '08.07.2019 Neu: Amount paid already (Rechnungsstornierung?) - sonst ist das immer leer und muss beim Lesen erzeugt werden
        NormalizeAmount(Prepaid, 2)

        Prepaid_ = Replace(PlainHelper.Double2Str(Prepaid, 2), ",", ".")

        ' A zero due amount is rebuilt as total minus prepaid, e.g. 107.10 - 7.10 = 100.00. As
        ' with the total, a zero passed in is stored as zero only when total minus prepaid is
        ' itself zero.
        If DuePayable = 0 Then

            DuePayable = Total - Prepaid

        End If
        NormalizeAmount(DuePayable, 2)

        ' Overwrites the text that was formatted and normalized earlier, so the stored due amount
        ' includes any derivation above.
        DuePayable_ = Replace(PlainHelper.Double2Str(DuePayable, 2), ",", ".")

        ' Each amount goes in as text with an empty third argument; all nine are passed, zero
        ' amounts included.
        AddMonetarySummation(NettoTotal_, iXML.SummationType.LineTotalAmount, "")
        AddMonetarySummation(ChargeTotal_, iXML.SummationType.ChargeTotalAmount, "")
        AddMonetarySummation(DiscountTotal_, iXML.SummationType.AllowanceTotalAmount, "")
        AddMonetarySummation(TaxableTotal_, iXML.SummationType.TaxBasisTotalAmount, "")
        AddMonetarySummation(TaxTotal_, iXML.SummationType.TaxTotalAmount, "")
        AddMonetarySummation(Total_, iXML.SummationType.GrandTotalAmount, "")
        AddMonetarySummation(Prepaid_, iXML.SummationType.TotalPrepaidAmount, "")
        AddMonetarySummation(DuePayable_, iXML.SummationType.DuePayableAmount, "")
        AddMonetarySummation(RoundingAmount_, iXML.SummationType.RoundingAmount, "")

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Sets the buyer contact only when the trimmed name is non-empty. Department, email and
    ''' telephone are written only when they are non-blank, so blanks keep the earlier values, while
    ''' a blank fax clears the stored fax.
    ''' </summary>
    Public Sub WriteBuyerContactPerson(Person_Name As String, Optional Department As String = "", Optional email As String = "", Optional Telephone As String = "", Optional FAX As String = "") Implements iXML.WriteBuyerContactPerson
        On Error Resume Next
        ' Nothing inputs become "" so the Trim comparisons below always work on strings.
        If Person_Name Is Nothing Then Person_Name = ""
        If Department Is Nothing Then Department = ""
        If email Is Nothing Then email = ""
        If Telephone Is Nothing Then Telephone = ""
        If FAX Is Nothing Then FAX = ""

        If Trim(Person_Name) <> "" Then

            ZUGFeRDData.Buyer.PersonName = Trim(Person_Name)
            If Trim(Department) <> "" Then ZUGFeRDData.Buyer.Department = Trim(Department)
            If Trim(email) <> "" Then ZUGFeRDData.Buyer.email = Trim(email)
            If Trim(Telephone) <> "" Then ZUGFeRDData.Buyer.Telephone = Trim(Telephone)

            If Trim(FAX) <> "" Then
                ZUGFeRDData.Buyer.FAX = Trim(FAX)
                ' A fax number raises the profile to extended. A later call without a fax clears
                ' the number but does not lower the profile again.
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            Else
                ZUGFeRDData.Buyer.FAX = ""
            End If

        Else
            ' A blank name clears only the person name; any department, email, telephone and fax
            ' stored earlier remain.
            ZUGFeRDData.Buyer.PersonName = ""
        End If

        Err.Clear()

    End Sub


    ''' <summary>
    ''' Mirrors WriteBuyerContactPerson for the seller, with the same blank handling; a fax here
    ''' also forces the extended profile.
    ''' </summary>
    Public Sub WriteSellerContactPerson(Person_Name As String, Optional Department As String = "", Optional email As String = "", Optional Telephone As String = "", Optional FAX As String = "") Implements iXML.WriteSellerContactPerson
        On Error Resume Next

        If Person_Name Is Nothing Then Person_Name = ""
        If Department Is Nothing Then Department = ""
        If email Is Nothing Then email = ""
        If Telephone Is Nothing Then Telephone = ""
        If FAX Is Nothing Then FAX = ""

        If Trim(Person_Name) <> "" Then

            ZUGFeRDData.Seller.PersonName = Trim(Person_Name)
            If Trim(Department) <> "" Then ZUGFeRDData.Seller.Department = Trim(Department)
            If Trim(email) <> "" Then ZUGFeRDData.Seller.email = Trim(email)
            If Trim(Telephone) <> "" Then ZUGFeRDData.Seller.Telephone = Trim(Telephone)

            If Trim(FAX) <> "" Then
                ZUGFeRDData.Seller.FAX = Trim(FAX)
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            Else
                ZUGFeRDData.Seller.FAX = ""
            End If


        Else
            ZUGFeRDData.Seller.PersonName = ""

        End If

        Err.Clear()

    End Sub

#End Region

#Region "ShipTo"


    ''' <summary>
    ''' Copies the ship-to party fields into the ByRef outputs, trimmed. Calling .Trim() on a field
    ''' that is Nothing raises an error that On Error Resume Next skips, so that output keeps the
    ''' caller's value; the checks at the end then turn Nothing outputs into "".
    ''' </summary>
    Public Sub GetShipToTradeParty(ByRef CompanyName As String, ByRef PostCode As String, ByRef City As String, ByRef Streetline1 As String, Optional ByRef Streetline2 As String = "", Optional ByRef CountryCode_2Letter_ISO As String = "", Optional ByRef CustomerNo As String = "", Optional ByRef VAT_No As String = "", Optional ByRef Leitweg_ID As String = "", Optional ByRef Streetline3 As String = "", Optional ByRef GlobalID As String = "", Optional ByRef GlobalIDSchemeID As String = "") Implements iXML.GetShipToTradeParty
        On Error Resume Next

        CompanyName = ZUGFeRDData.SupplyChain.ShipToTradeParty.Name.Trim()
        PostCode = ZUGFeRDData.SupplyChain.ShipToTradeParty.PostCode.Trim()
        City = ZUGFeRDData.SupplyChain.ShipToTradeParty.City.Trim()
        Streetline1 = ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine1.Trim()
        Streetline2 = ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine2.Trim()
        Streetline3 = ZUGFeRDData.SupplyChain.ShipToTradeParty.AddressLine3.Trim()
        CountryCode_2Letter_ISO = ZUGFeRDData.SupplyChain.ShipToTradeParty.Country.Trim()

        CustomerNo = ZUGFeRDData.SupplyChain.ShipToTradeParty.ID.Trim()

        GlobalID = ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value.Trim()
        GlobalIDSchemeID = ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type.Trim()


        ' The Leitweg_ID output is taken from the ship-to party's buyer reference.
        Leitweg_ID = ZUGFeRDData.SupplyChain.ShipToTradeParty.BuyerReference.Trim()
        Dim ID, IDType As String
        ' Scans the tax registrations for the first one whose trimmed, upper-cased type is "VA"
        ' and returns its number. For example, entries (FC, A) then (VA, B) with an empty VAT_No
        ' give B. If the caller passes a non-empty VAT_No, a non-VA entry met before any VA entry
        ' ends the search and keeps the caller's value.
        If ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX IsNot Nothing Then
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX.Length > 0 Then
                For iTax As Integer = 0 To ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX.Length - 1

                    ID = Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(iTax).TAXNumber)
                    IDType = Trim(ZUGFeRDData.SupplyChain.ShipToTradeParty.TAX(iTax).TAXType)

                    If IDType.Trim().ToUpper() = "VA" Then
                        VAT_No = ID
                        Exit For
                    Else
                        If VAT_No.Trim() <> "" Then
                            Exit For
                        End If
                    End If
                Next iTax
            End If
        End If
        ' Outputs that are still Nothing, because the caller passed Nothing or the read failed,
        ' are replaced by "" so callers get strings.
        If VAT_No Is Nothing Then VAT_No = ""
        If Leitweg_ID Is Nothing Then Leitweg_ID = ""
        If GlobalIDSchemeID Is Nothing Then GlobalIDSchemeID = ""

        If CustomerNo Is Nothing Then CustomerNo = ""
        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If Streetline1 Is Nothing Then Streetline1 = ""
        If Streetline2 Is Nothing Then Streetline2 = ""

        If Streetline3 Is Nothing Then Streetline3 = ""

        If City Is Nothing Then City = ""
        If PostCode Is Nothing Then PostCode = ""
        If CompanyName Is Nothing Then CompanyName = ""

        Err.Clear()

    End Sub

#End Region

#Region "ShipFrom"


    ''' <summary>
    ''' Works like GetShipToTradeParty but reads the ship-from party, including its buyer reference
    ''' as Leitweg_ID and the same search for a "VA" tax registration.
    ''' </summary>
    Public Sub GetShipFromTradeParty(ByRef CompanyName As String, ByRef PostCode As String, ByRef City As String, ByRef Streetline1 As String, Optional ByRef Streetline2 As String = "", Optional ByRef CountryCode_2Letter_ISO As String = "", Optional ByRef CustomerNo As String = "", Optional ByRef VAT_No As String = "", Optional ByRef Leitweg_ID As String = "", Optional ByRef Streetline3 As String = "", Optional ByRef GlobalID As String = "", Optional ByRef GlobalIDSchemeID As String = "") Implements iXML.GetShipFromTradeParty
        On Error Resume Next

        CompanyName = ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name.Trim()
        PostCode = ZUGFeRDData.SupplyChain.ShipFromTradeParty.PostCode.Trim()
        City = ZUGFeRDData.SupplyChain.ShipFromTradeParty.City.Trim()
        Streetline1 = ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine1.Trim()
        Streetline2 = ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine2.Trim()
        Streetline3 = ZUGFeRDData.SupplyChain.ShipFromTradeParty.AddressLine3.Trim()
        CountryCode_2Letter_ISO = ZUGFeRDData.SupplyChain.ShipFromTradeParty.Country.Trim()

        CustomerNo = ZUGFeRDData.SupplyChain.ShipFromTradeParty.ID.Trim()

        GlobalID = ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Value.Trim()
        GlobalIDSchemeID = ZUGFeRDData.SupplyChain.ShipFromTradeParty.GlobalID.Type.Trim()


        Leitweg_ID = ZUGFeRDData.SupplyChain.ShipFromTradeParty.BuyerReference.Trim()
        Dim ID, IDType As String
        ' Same first-"VA" rule: a non-empty VAT_No from the caller survives only when a non-VA
        ' entry comes before any VA entry.
        If ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX IsNot Nothing Then
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX.Length > 0 Then
                For iTax As Integer = 0 To ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX.Length - 1

                    ID = Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(iTax).TAXNumber)
                    IDType = Trim(ZUGFeRDData.SupplyChain.ShipFromTradeParty.TAX(iTax).TAXType)

                    If IDType.Trim().ToUpper() = "VA" Then
                        VAT_No = ID
                        Exit For
                    Else
                        If VAT_No.Trim() <> "" Then
                            Exit For
                        End If
                    End If
                Next iTax
            End If
        End If

        If VAT_No Is Nothing Then VAT_No = ""
        If Leitweg_ID Is Nothing Then Leitweg_ID = ""
        If GlobalIDSchemeID Is Nothing Then GlobalIDSchemeID = ""

        If CustomerNo Is Nothing Then CustomerNo = ""
        If CountryCode_2Letter_ISO Is Nothing Then CountryCode_2Letter_ISO = ""
        If Streetline1 Is Nothing Then Streetline1 = ""
        If Streetline2 Is Nothing Then Streetline2 = ""

        If Streetline3 Is Nothing Then Streetline3 = ""

        If City Is Nothing Then City = ""
        If PostCode Is Nothing Then PostCode = ""
        If CompanyName Is Nothing Then CompanyName = ""

        Err.Clear()

    End Sub


#End Region

End Class
End Namespace
