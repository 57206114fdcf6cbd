' Reads and writes the monetary totals, payment terms and logistics service charges of the invoice
' structure held in ZUGFeRDData, a field that every member here reads or changes in place. Amounts
' pass through the NormalizeAmount overloads, which switch the thread to en-US culture, turn them
' into dot-decimal strings and pad or round them. Payment terms live in an array that grows either
' by index, through the property setters, or by one entry per AddTradePaymentTerms call. Errors
' are swallowed by On Error Resume Next or empty Catch blocks, so callers get defaults such as
' "0.00", "" or 0 instead of exceptions. ZUGFeRDData must be assigned through
' setZUGFeRD_StructureOBJ before the other members can return or store anything.
Imports System.Xml
Imports System.Xml.Serialization

Namespace AlviNia
Partial Public Class XML
    Implements iXML


    ''' <summary>
    ''' returns the provided zugferd object with all the data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property getZUGFeRD_StructureOBJ() As Object Implements iXML.getZUGFeRD_StructureOBJ
        Get
            ' Starts as Nothing so a failed read of ZUGFeRDData still returns Nothing rather than
            ' raising.
            Dim RetVal As Object = Nothing
            Try
                RetVal = ZUGFeRDData
            Catch ex As Exception

            End Try
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Only the field is assigned and the parameter is never reassigned, so ByRef leaves the
    ''' caller's variable unchanged; every other member works on the structure stored here.
    ''' </summary>
    Public Sub setZUGFeRD_StructureOBJ(ByRef ZugferdObj As Object) Implements iXML.setZUGFeRD_StructureOBJ
        On Error Resume Next
        ZUGFeRDData = ZugferdObj
        Err.Clear()
    End Sub

#Region "Monetary Summation"

    ''' <summary>
    ''' Delivers the ZUGFeRD Monetary Summation Values
    ''' </summary>
    ''' <param name="SummationType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMonetarySummation(ByVal SummationType As iXML.SummationType) As String Implements iXML.GetMonetarySummation
        ' With Resume Next, a missing structure or a failed member access leaves RetVal at "",
        ' which the checks below turn into "0.00".
        On Error Resume Next
        Dim RetVal As String = ""


        ' Each enum value maps to the f text of the matching MonetarySummation amount; a value not
        ' listed leaves RetVal empty, so the result is "0.00".
        Select Case SummationType
            Case iXML.SummationType.AllowanceTotalAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.f
            Case iXML.SummationType.ChargeTotalAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.f
            Case iXML.SummationType.DuePayableAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f
            Case iXML.SummationType.GrandTotalAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f
            Case iXML.SummationType.LineTotalAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.f
            Case iXML.SummationType.TaxBasisTotalAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.f
            Case iXML.SummationType.TaxTotalAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.f
            Case iXML.SummationType.TotalPrepaidAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f
            Case iXML.SummationType.RoundingAmount
                RetVal = ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.f
        End Select

        ' Both a Nothing f and a blank one read as "0.00", so callers cannot tell an unset total
        ' from a stored zero.
        If RetVal Is Nothing Then RetVal = "0.00"
        If RetVal.Trim = "" Then RetVal = "0.00"

        Err.Clear()

        Return RetVal
    End Function

    ''' <summary>
    ''' Adds an monetary summation value to the ZUGFeRD invoice
    ''' </summary>
    ''' <param name="Amount"></param>
    ''' <param name="SummationType"></param>
    ''' <param name="CurrencyID">if CurrencyID is empty, then it will be replaced by the transaction currencyCode</param>
    ''' <remarks></remarks>
    Public Sub AddMonetarySummation(ByVal Amount As String, ByVal SummationType As iXML.SummationType, Optional ByVal CurrencyID As String = "") Implements iXML.AddMonetarySummation
        ' Resume Next lets execution reach the culture restore at the end even when a member
        ' assignment below fails.
        On Error Resume Next
        ' The thread culture is switched to en-US for the whole method so number formatting inside
        ' NormalizeAmount uses a dot separator; the previous culture is saved first and put back
        ' at the end.
        Dim myCInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim CurrentCInfo As System.Globalization.CultureInfo = Nothing
        CurrentCInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = myCInfo

        ' Converting a decimal comma to a dot first lets the string NormalizeAmount overload see
        ' the fraction; with two digits "12,5" becomes "12.5" and is then rounded to two places,
        ' while "12" without a separator is padded to "12.00".
        Amount = Trim(Replace(Amount, ",", "."))
        NormalizeAmount(Amount, 2)
        CurrencyID = Trim(UCase(CurrencyID))

        ' The first non-blank currency passed in seeds the invoice currency: with
        ' InvoiceCurrencyCode "" and CurrencyID "eur", both end up "EUR". If both are blank, the
        ' stored CurrencyID stays blank.
        If Trim(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode) = "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = Trim(UCase(CurrencyID))
        If Trim(UCase(CurrencyID)) = "" Then CurrencyID = Trim(UCase(ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode))

        Amount = Trim(Replace(Amount, ",", "."))

        ' The same normalized amount and currency are written to the one total selected by
        ' SummationType; an unlisted value writes nothing.
        Select Case SummationType
            Case iXML.SummationType.AllowanceTotalAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.ChargeTotalAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.ChargeTotalAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.DuePayableAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.GrandTotalAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.LineTotalAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.LineTotalAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.TaxBasisTotalAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.TaxTotalAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.TaxTotalAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.TotalPrepaidAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.CurrencyID = CurrencyID
            Case iXML.SummationType.RoundingAmount
                ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.f = Amount
                ZUGFeRDData.TradeSettlement.MonetarySummation.RoundingAmount.CurrencyID = CurrencyID
        End Select

        ' The saved culture is restored only here, so an early exit before this point would leave
        ' the thread in en-US.
        Threading.Thread.CurrentThread.CurrentCulture = CurrentCInfo
        Err.Clear()
    End Sub

#End Region


#Region "PaymentTerms"
    ''' <summary>
    ''' Index addresses TradePaymentTerms directly; reading past the end returns "" through Resume
    ''' Next, and writing past the end grows the array.
    ''' </summary>
    Public Property PaymentTermsDescription(ByVal Index As Integer) As String Implements iXML.PaymentTermsDescription
        Get
            'Vorgang: PaymentTerms bzw. auszahlungsbezüglich: Abzüge von der Rechnungsforderung, die vom Rechnungsempfänger gemäß den Zahlungsbedingungen direkt bei Zahlung der Rechnung von dem zivilrechtlich geschuldeten Rechnungsbetrag des Verkäufers und/oder des Käufers vorgenommen werden können. Zusätzlich können Angaben hinzugefügt werden, die sich begrenzt nur auf diesen Vorgang beziehen können.
            On Error Resume Next
            Dim RetVal As String = ""
            ' An out-of-range Index or a missing array raises here, the error is skipped, and
            ' RetVal keeps "".
            RetVal = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).Description

            If RetVal Is Nothing Then RetVal = ""
            Err.Clear()
            Return RetVal

        End Get
        Set(ByVal value As String)
            : On Error Resume Next
            ' If TradePaymentTerms is Nothing, reading Length fails and tmpLen stays 0, so the
            ' ReDim Preserve below creates the array.
            Dim tmpLen As Long = 0
            tmpLen = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
            ' Grows the array only when needed: with Length 1 and Index 2, 1 < 3, so it is resized
            ' to three entries (0 to 2). A shorter Index never shrinks it.
            If tmpLen < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index)
            End If

            ' Nothing is stored as "" so the getter and any later trimming see a string.
            If value Is Nothing Then value = ""
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).Description = value
            Err.Clear()
        End Set
    End Property

    Public Property PaymentTermsDate(ByVal Index As Integer) As String Implements iXML.PaymentTermsDate
        Get
            'Vorgang: PaymentTerms bzw. auszahlungsbezüglich: Abzüge von der Rechnungsforderung, die vom Rechnungsempfänger gemäß den Zahlungsbedingungen direkt bei Zahlung der Rechnung von dem zivilrechtlich geschuldeten Rechnungsbetrag des Verkäufers und/oder des Käufers vorgenommen werden können. Zusätzlich können Angaben hinzugefügt werden, die sich begrenzt nur auf diesen Vorgang beziehen können.
            On Error Resume Next
            Dim RetVal As String = ""
            ' Reads the stored text as is; no date parsing or reformatting happens on the way out.
            RetVal = ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_Date

            If RetVal Is Nothing Then RetVal = ""

            Err.Clear()
            Return RetVal

        End Get
        Set(ByVal value As String)
            : On Error Resume Next
            Dim tmpLen As Long = 0
            tmpLen = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
            If tmpLen < Index + 1 Then
                ReDim Preserve ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index)
            End If

            ' The value is stored without validation or conversion, so callers must already pass
            ' it in the shape the comment below names.
            If value Is Nothing Then value = ""

            'All Trade Payment Terms Dates are formated YYYYMMDD
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_Date = value
            ' The format qualifier is written on every set, even when value is empty, and
            ' overwrites any other qualifier stored for that entry.
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(Index).DueDate.Document_DateFormat = "102"

            Err.Clear()
        End Set
    End Property


    ''' <summary>
    ''' Returns 0 both when the array is Nothing and when reading it fails, matching an empty array.
    ''' </summary>
    Public Function PaymentTermsCount() As Integer Implements iXML.PaymentTermsCount
        Dim RetVal As Integer = 0
        Try
            If ZUGFeRDData.TradeSettlement.TradePaymentTerms IsNot Nothing Then
                RetVal = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
            End If
        Catch ex As Exception
            RetVal = 0
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Takes the current length the same way as PaymentTermsCount; when it is 0 (Nothing or empty)
    ''' the array is left exactly as it was.
    ''' </summary>
    Public Sub removeTradePaymentTerms() Implements iXML.removeTradePaymentTerms
        Dim tmp As Integer = 0
        Try
            If ZUGFeRDData.TradeSettlement.TradePaymentTerms IsNot Nothing Then
                tmp = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
            End If
        Catch ex As Exception
            tmp = 0
        End Try

        If tmp > 0 Then
            Try
                ' Resizing an existing array to 0 keeps a zero-length array in place.
                Array.Resize(ZUGFeRDData.TradeSettlement.TradePaymentTerms, 0)
            Catch ex2 As Exception
            End Try

            Try
                ' Setting Nothing and then resizing creates a new empty array, because
                ' Array.Resize builds an array when given Nothing; the field ends as a zero-length
                ' array, not Nothing.
                ZUGFeRDData.TradeSettlement.TradePaymentTerms = Nothing
                Array.Resize(ZUGFeRDData.TradeSettlement.TradePaymentTerms, 0)
            Catch ex3 As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Appends one new payment term after the existing ones and fills its description, due date,
    ''' mandate and a discount-terms object built from the remaining arguments. A term with any
    ''' discount value also raises the shared ZUGFeRD_Profile to extended.
    ''' </summary>
    Public Sub AddTradePaymentTerms(ByVal Description As String, Optional ByVal DueDate As String = "", Optional ByVal DueDateFormat As String = "", Optional ByVal DirectDebitMandateID As String = "", Optional ByVal PeriodUnit As String = "", Optional ByVal Period As String = "", Optional ByVal DiscountPercent As String = "", Optional ByVal DiscountAmount As String = "", Optional ByVal BasisOfDiscountAmount As String = "") Implements iXML.AddTradePaymentTerms
        Dim tmp As Integer = 0

        ' Null arguments become "" so the Trim calls below cannot fail on them.
        If DueDate Is Nothing Then DueDate = ""
        If DirectDebitMandateID Is Nothing Then DirectDebitMandateID = ""
        If Description Is Nothing Then Description = ""
        If PeriodUnit Is Nothing Then PeriodUnit = ""
        If DiscountPercent Is Nothing Then DiscountPercent = ""
        If DiscountAmount Is Nothing Then DiscountAmount = ""
        If BasisOfDiscountAmount Is Nothing Then BasisOfDiscountAmount = ""

        Try
            ' A term with neither description nor due date gets today's date as yyyyMMdd with
            ' format "102", so it never stays fully blank. When a date is passed without a format,
            ' DueDateFormat stays as given, possibly "".
            If DueDate.Trim = "" And Description.Trim = "" Then
                DueDate = Now.ToString("yyyyMMdd")
                DueDateFormat = "102"
            End If
        Catch ex As Exception

        End Try


        ' The new entry goes at index tmp, the current length, or 0 when the array is Nothing or
        ' unreadable.
        Try
            If ZUGFeRDData.TradeSettlement.TradePaymentTerms IsNot Nothing Then
                tmp = ZUGFeRDData.TradeSettlement.TradePaymentTerms.Length
            End If
        Catch ex As Exception
            tmp = 0
        End Try

        Try
            If Description Is Nothing Then Description = ""
            If DueDate Is Nothing Then DueDate = ""
            If DueDateFormat Is Nothing Then DueDateFormat = ""
            If DirectDebitMandateID Is Nothing Then DirectDebitMandateID = ""
        Catch ex As Exception

        End Try

        Try

            ' ReDim Preserve to upper bound tmp adds exactly one slot: with 2 existing terms, tmp
            ' = 2 and the array grows to indices 0 to 2.
            ReDim Preserve ZUGFeRDData.TradeSettlement.TradePaymentTerms(tmp)

            ' If a later step in this block throws, the array keeps the new slot with whatever
            ' fields were already written.
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(tmp).Description = Description
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(tmp).DueDate.Document_Date = Trim(DueDate)
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(tmp).DueDate.Document_DateFormat = Trim(DueDateFormat)

            ZUGFeRDData.TradeSettlement.TradePaymentTerms(tmp).DirectDebitMandateID = Trim(DirectDebitMandateID)

            'Hinzufügen der discount Terms
            Dim ApplicableTPDiscountTerms As New iXML.ApplicableTradePaymentDiscountTerms
            If Period Is Nothing Then Period = ""
            If PeriodUnit Is Nothing Then PeriodUnit = ""
            If DiscountAmount Is Nothing Then DiscountAmount = ""
            If DiscountPercent Is Nothing Then DiscountPercent = ""

            ApplicableTPDiscountTerms.ActualDiscountAmount = DiscountAmount.Trim
            ApplicableTPDiscountTerms.BasisAmount = BasisOfDiscountAmount.Trim
            ApplicableTPDiscountTerms.BasisDateTime.Document_Date = ""
            ApplicableTPDiscountTerms.BasisDateTime.Document_DateFormat = ""
            ApplicableTPDiscountTerms.BasisPeriod = Period.Trim
            ' Unlike the other discount values, the percent is stored without trimming.
            ApplicableTPDiscountTerms.CalculationPercent = DiscountPercent
            ApplicableTPDiscountTerms.UnitCode = PeriodUnit.Trim.ToUpper()

            ' Any non-empty discount amount, period, percent or basis amount switches the profile:
            ' DiscountPercent "2" with Period "14" sets extended. PeriodUnit alone does not, and
            ' the percent and basis checks are untrimmed, so " " also counts.
            If DiscountAmount.Trim <> "" Or Period.Trim <> "" Or DiscountPercent <> "" Or BasisOfDiscountAmount <> "" Then
                'extended profile required
                ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
            End If

            ' The discount terms are attached last, after the profile decision.
            ZUGFeRDData.TradeSettlement.TradePaymentTerms(tmp).ApplicableTradePaymentDiscountTerms = ApplicableTPDiscountTerms
        Catch ex2 As Exception

        End Try
    End Sub
#End Region


#Region "Normalize Zugferd Amount"

    ''' <summary>
    ''' Formats the Double through PlainHelper.Double2Str with the requested digits under en-US
    ''' culture, turns any comma into a dot, and passes the text on to the string overload for
    ''' rounding and padding.
    ''' </summary>
    Private Sub NormalizeAmount(ByRef Amount As Double, Optional ByVal AfterCommaDigits As Integer = 2)
        On Error Resume Next
        Dim myCInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim CurrentCInfo As System.Globalization.CultureInfo = Nothing
        CurrentCInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = myCInfo

        Dim tmp As String = ""
        tmp = PlainHelper.Double2Str(Amount, AfterCommaDigits)

        tmp = tmp.Replace(",", ".")

        ' Only a non-blank formatted text is passed on to the string overload.
        If tmp IsNot Nothing Then
            If tmp.Trim <> "" Then
                NormalizeAmount(tmp, AfterCommaDigits)
            End If
        End If

        ' The caller's culture is put back here; Resume Next ensures this line runs even after an
        ' error above.
        Threading.Thread.CurrentThread.CurrentCulture = CurrentCInfo

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Converts the Long to text under en-US culture and hands it to the string overload; with 2
    ''' digits, 5 becomes "5", which the string overload pads to "5.00".
    ''' </summary>
    Private Sub NormalizeAmount(ByRef Amount As Long, Optional ByVal AfterCommaDigits As Integer = 2)
        On Error Resume Next
        Dim myCInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Dim CurrentCInfo As System.Globalization.CultureInfo = Nothing
        CurrentCInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = myCInfo

        Dim tmp As String = ""
        ' Implicit Long-to-String conversion; a whole number carries no separator, so the string
        ' overload takes its padding branch.
        tmp = Amount
        tmp = tmp.Replace(",", ".")

        If tmp IsNot Nothing Then
            If tmp.Trim <> "" Then
                NormalizeAmount(tmp, AfterCommaDigits)
            End If
        End If

        Threading.Thread.CurrentThread.CurrentCulture = CurrentCInfo

        Err.Clear()
    End Sub

    ''' <summary>
    ''' With previous ZUGFeRD version, fixed point numbers were limited to a comma of 2 digits, starting with ZUGFeRD V2, now 4 digits (or more) after the comma can be present. But only then.
    ''' </summary>
    ''' <param name="Amount"></param>
    ''' <param name="AfterCommaDigits"></param>
    ''' <param name="removeAftercommaZeros"></param>
    ''' <remarks></remarks>
    Private Sub NormalizeAmount(ByRef Amount As String, Optional ByVal AfterCommaDigits As Integer = 2, Optional ByVal removeAftercommaZeros As Boolean = False)
        On Error Resume Next

        ' OriginalAmount is set here but not read again in this method.
        Dim OriginalAmount As String = Amount
        Dim tmpAmount As String = Amount

        Dim tmpAfterCommaDigits As Integer = AfterCommaDigits

        ' When EightAfterKommaDigitsfor4 is set, a request for 4 digits rounds to 8 instead. Only
        ' the rounding branch uses this; the padding branch below still pads with
        ' AfterCommaDigits, so "3" with 4 digits becomes "3.0000".
        If EightAfterKommaDigitsfor4 = True Then
            If tmpAfterCommaDigits = 4 Then
                tmpAfterCommaDigits = 8
            End If
        End If

        ' Null becomes "", and text made only of spaces skips all processing and keeps its spaces.
        If Amount Is Nothing Then Amount = ""
        If Amount.Replace(" ", "").Trim <> "" Then

            Dim myCInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
            Dim CurrentCInfo As System.Globalization.CultureInfo = Nothing
            CurrentCInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = myCInfo

            If Amount IsNot Nothing Then
                If Amount.Trim <> "" Then
                    ' "1 234,5" becomes "1234.5" here, so thousand groups written with spaces
                    ' collapse and the comma becomes the decimal point.
                    Amount = Amount.Replace(",", ".")
                    Amount = Amount.Replace(" ", "")

                    ' Clearing Err here means the Err.Number test below only reflects the rounding
                    ' call.
                    Err.Clear()
                    If Amount.Contains(".") Then
                        ' Takes the text after the last dot; for "12.345" that is "345". A
                        ' trailing dot as in "12." gives "", so no rounding happens and the value
                        ' stays "12.".
                        Dim strAfterComma As String = Split(Amount, ".")(UBound(Split(Amount, ".")))
                        If strAfterComma.Length > 0 Then
                            'auf Nachkomma Stellen reduzieren
                            tmpAmount = PlainHelper.Double2Str(Math.Round(PlainHelper.Str2Double(Amount, False), tmpAfterCommaDigits), tmpAfterCommaDigits)
                            ' If parsing or formatting failed or gave a blank text, Amount keeps
                            ' its dot-normalized input instead of the rounded text.
                            If Err.Number = 0 And tmpAmount.Trim <> "" Then
                                If tmpAmount.Contains(",") Then tmpAmount = tmpAmount.Replace(",", ".")
                                Amount = tmpAmount
                            End If
                        End If
                    Else
                        ' A whole number gets a dot and AfterCommaDigits zeros, so "7" with 2
                        ' digits becomes "7.00"; with 0 digits it stays "7".
                        If AfterCommaDigits > 0 Then
                            Dim NewAmount As String = New String("0"c, AfterCommaDigits)
                            If Amount.Contains(",") Then Amount = Amount.Replace(",", ".")
                            Amount = Amount & "." & NewAmount
                        End If
                    End If

                End If
            End If


            'remove after comma digit zeros
            If AfterCommaDigits > 2 Then
                ' Stripping needs both a digit count above 2 and the flag; with the default False,
                ' 4-digit values keep their trailing zeros.
                If removeAftercommaZeros Then
                    Dim beforecomma As String = ""
                    Dim aftercomma As String = ""
                    Dim commaDot As String = ""

                    ' Split(...)(1) takes only the second segment, so the value is read as one
                    ' integer part and one fraction.
                    If Amount.Contains(",") Then
                        beforecomma = Split(Amount, ",")(0)
                        aftercomma = Split(Amount, ",")(1)
                        commaDot = ","
                    ElseIf Amount.Contains(".") Then
                        beforecomma = Split(Amount, ".")(0)
                        aftercomma = Split(Amount, ".")(1)
                        commaDot = "."
                    End If

                    If beforecomma <> "" And aftercomma <> "" Then
                        ' Only a fraction of exactly four digits ending in "00" is cut to two:
                        ' "12.3400" becomes "12.34", while "12.3450" and an eight-digit
                        ' "12.34000000" are left alone.
                        If aftercomma.Length = 4 And aftercomma.EndsWith("00") Then 'We have 4 aftercomma digits while the last one is 00
                            aftercomma = Left(aftercomma, aftercomma.Length - 2)
                            Amount = beforecomma & commaDot & aftercomma
                        End If
                    End If
                End If
            End If

            ' The culture is restored only inside the non-blank branch, the same branch that
            ' changed it.
            Threading.Thread.CurrentThread.CurrentCulture = CurrentCInfo
        End If

        Err.Clear()
    End Sub
#End Region


#Region "Supply Chain TradeLineItems"
    ''' <summary>
    ''' Returns 0 when LogisticsServiceCharge is Nothing or cannot be read, the same as for an empty
    ''' array.
    ''' </summary>
    Public Function LogisticsServiceChargesCount() As Integer Implements iXML.LogisticsServiceChargesCount
        Dim RetVal As Integer = 0
        Try
            If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge IsNot Nothing Then
                RetVal = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge.Length
            End If
        Catch ex As Exception
            RetVal = 0
        End Try

        Return RetVal
    End Function

    ''' <summary>
    '''   ZUGFeRD20: Description/Bezeichnung(BG-DEX-11/BT-DEX-014)
    ''' '''   ZUGFeRD 2.04: Description/Bezeichnung (H033/BT-110)
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="Description">ZUGFeRD20: Description/Bezeichnung(BG-DEX-11/BT-DEX-014): The description of the trade line item in free text
    ''' '''   ZUGFeRD 2.04: Description/Bezeichnung (H033/BT-110)</param>
    ''' <param name="AppliedAmount">ZUGFeRD20: Net amount (BG-DEX-11/BT-DEX-016) : Total net amount of the item without Value Added Tax in invoicing currency (after subtracting allowances and adding charges), but before applying headerlevel allowances and charges, possibly multiplied by BG-DEX-11/BT-DEX-002. 
    ''' '''   ZUGFeRD 2.04: GROSSPRICE / BRUTTOBETRAG (H037a/BT-118)</param>
    ''' <param name="AppliedAmountCurrencyID"></param>
    ''' <param name="TypeCode">ZUGFeRD20: "VAT" BG-DEX-11/BT-DEX-024)
    ''' ZUGFeRD 2.04: VAT"
    ''' Classification of a VAT", in the code list: UNTDID5153 for preset list "freely text" . </param>
    ''' <param name="CategoryCode">ZUGFeRD20: Business/Geschäftsklasse (BG-DEX-11/BT-DEX-023): Culture code specified in provision by UNCEFACT.
    ''' ZUGFeRD 2.04: Business/Geschäftsklasse (H055a1/BT-117)</param>
    ''' <param name="ApplicablePercent">ZUGFeRD20: VAT rate / MwSt.-Satz (BG-DEX-11/BT-DEX-025, H055a2/BT-119): Value added tax rate as a percentage in decimal format with 4 digits after the separator point.
    ''' For Finnish values 0% the correct TypeCode is LOC and the correct CategoryCode is Z. EXT and BOD are not valid type codes in this context, but they are according to the UNTDID 5153.
    ''' ZUGFeRD 2.04: VAT rate / MwSt.-Satz (H055a2/BT-119) Value added tax rate as a percentage in decimal format. For Finnish values 0% the correct TypeCode is LOC and the correct CategoryCode is Z. EXT and BOD are not valid type codes in this context, but they are according to the UNTDID 5153.</param>
    ''' <remarks></remarks>
    Public Sub GetLogisticsServiceCharge(ByVal Index As Integer, ByRef Description As String, ByRef AppliedAmount As String, ByRef AppliedAmountCurrencyID As String, ByRef TypeCode As String, ByRef CategoryCode As String, ByRef ApplicablePercent As String) Implements iXML.GetLogisticsServiceCharge
        Try
            ' The check covers an empty array and an index past the end; both leave every ByRef
            ' argument as the caller passed it. A negative Index passes the check, throws on
            ' access, and is caught with the arguments still unchanged.
            If LogisticsServiceChargesCount() > 0 AndAlso Index < LogisticsServiceChargesCount() Then

                ' Each field that is Nothing is replaced by "" in the stored structure itself
                ' before it is read, so this getter also changes the data it reads.
                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).Description Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).Description = ""
                Description = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).Description
                If Description Is Nothing Then Description = ""

                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedAmount.f Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedAmount.f = ""
                AppliedAmount = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedAmount.f
                If AppliedAmount Is Nothing Then AppliedAmount = ""

                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedAmount.CurrencyID Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedAmount.CurrencyID = ""
                AppliedAmountCurrencyID = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedAmount.CurrencyID
                If AppliedAmountCurrencyID Is Nothing Then AppliedAmountCurrencyID = ""

                ' Only the first AppliedTradeTax entry is read. If that array is missing or empty,
                ' the exception is caught after description, amount and currency have already been
                ' written to the caller.
                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).TypeCode Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).TypeCode = ""
                TypeCode = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).TypeCode
                If TypeCode Is Nothing Then TypeCode = ""

                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).CategoryCode Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).CategoryCode = ""
                CategoryCode = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).CategoryCode
                If CategoryCode Is Nothing Then CategoryCode = ""

                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).ApplicablePercent Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).ApplicablePercent = ""
                ApplicablePercent = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).ApplicablePercent
                If ApplicablePercent Is Nothing Then ApplicablePercent = ""


                ' A non-blank RateApplicablePercent takes priority over ApplicablePercent and is
                ' returned trimmed; a blank one leaves the ApplicablePercent value in place.
                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).RateApplicablePercent Is Nothing Then ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).RateApplicablePercent = ""
                If ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).RateApplicablePercent.Trim <> "" Then
                    ApplicablePercent = ZUGFeRDData.TradeSettlement.LogisticsServiceCharge(Index).AppliedTradeTax(0).RateApplicablePercent.Trim
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

End Class
End Namespace
