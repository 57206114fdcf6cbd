' Fills bracketed placeholders in a LorbeLio.docx template with values from a ZUGFeRD invoice
' structure: one routine covers invoice-level data (dates, tax rates and amounts, totals, payment
' terms, references) and the other covers buyer and debtor bank data. Both walk a fixed list of
' numbered groups with a For loop over a Select Case. Each group reads a field, turns Nothing into
' "", and passes the key and value to doc.ReplaceText. Both run under On Error Resume Next, so a
' missing branch of the data or an index past an array's end does not stop the run; the affected
' placeholder is replaced with an empty string. Dates stored as yyyyMMdd are rewritten as
' dd.MM.yyyy, and rates and amounts can have their decimal dot turned into a comma. The two
' routines share only the document they edit, and their key sets differ, so neither replaces the
' other's placeholders.
Imports System.Xml
Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

Namespace AlviNia

    Partial Public Class XML
        Inherits _XML
        Implements iXML
        Implements ISerializable
        Implements IDisposable



        ''' <summary>
        ''' Runs 27 placeholder groups against the document, reading from HeaderExchangedDocument,
        ''' SupplyChain, TradeSettlement (TradeTAX, MonetarySummation, TradePaymentTerms,
        ''' BillingSpecifiedPeriod, PaymentReference) and Buyer. ConverDecimalDot2Comma is passed to
        ''' ConvertDot2Comma for every VAT rate and amount; dates and plain texts are written
        ''' without that conversion.
        ''' </summary>
        Private Sub Docx_Meta(ByRef ZUGFeRDImportData As iXML.ZUGFeRD, ByRef doc As LorbeLio.docx, Optional ByVal ConverDecimalDot2Comma As Boolean = False)
            ' Every group relies on this handler. A property chain with a Nothing link, an index
            ' past the end of TradeTAX, TradePaymentTerms or Document_Note, or a failed ParseExact
            ' raises an error that is swallowed, and execution resumes at the next statement.
            ' Because ReplacementString is reset to "" at the start of each group, a read that
            ' fails leaves it empty, so the placeholder is still replaced, with nothing.
            On Error Resume Next

            Dim PlaceholderGroup As Integer = 0
            Dim ReplacementString As String = ""
            ' Captured once so the long, short and dotted date placeholders in group 5 all show
            ' the same instant, even if the loop runs across midnight.
            Dim SystemNow As Date = Now
            Dim Tmp As String


            ' Index for the payment-terms loop in group 19.
            Dim i As Integer = 0


            ' With no document the method returns before reading any invoice data.
            If doc Is Nothing Then Exit Sub

            ' Each pass runs exactly one Case, in ascending order. Order matters where two groups
            ' hand the same key to ReplaceText (groups 4 and 18). Every key ends with "]", so
            ' [VatRate] is not a substring of [VatRate1], and [VatRate1] is not a substring of
            ' [VatRate10]. Replacing one key therefore leaves the longer numbered keys intact.
            For PlaceholderGroup = 1 To 27


                ' Reset so that, when the read below fails, a value from the previous group cannot
                ' carry over into this group's placeholder.
                ReplacementString = ""


                Select Case PlaceholderGroup

                    Case 1
                        'Dokumentdatum
                        ReplacementString = ZUGFeRDImportData.HeaderExchangedDocument.Document_Date
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        ' Invoice dates arrive as eight digits in yyyyMMdd order. Only non-empty
                        ' values are converted; an empty or missing date replaces the placeholder
                        ' with "".
                        If ReplacementString <> "" Then
                            ' Spaces are removed anywhere in the string, not just at the ends, so
                            ' digits split by spaces still match the exact pattern.
                            ReplacementString = Replace(ReplacementString, " ", "").Trim
                            Dim fmt As IFormatProvider = System.Globalization.CultureInfo.InvariantCulture
                            ' Clears any error left by an earlier group so that the Err.Number
                            ' test below reflects only this parse.
                            Err.Clear()
                            ' InvariantCulture with an exact pattern accepts only eight digits in
                            ' year, month, day order. Anything else, such as a value already in
                            ' dd.MM.yyyy form, raises a FormatException that the handler swallows.
                            Dim tmpDate As Date = Date.ParseExact(ReplacementString, "yyyyMMdd", fmt)
                            Tmp = tmpDate.ToString("dd.MM.yyyy")
                            If Tmp IsNot Nothing Then
                                ' After a failed parse Err.Number is nonzero, so the raw text,
                                ' with its spaces removed, is kept rather than a date formatted
                                ' from an unparsed value.
                                If Err.Number = 0 Then
                                    If Tmp <> "" Then ReplacementString = Tmp
                                End If
                            End If
                        End If
                        doc.ReplaceText("[Document_Date]", ReplacementString)

                    Case 2
                        'Rechnungsnummer
                        ReplacementString = ZUGFeRDImportData.HeaderExchangedDocument.Document_ID
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Document_ID]", ReplacementString)

                    ' Uses the same yyyyMMdd to dd.MM.yyyy conversion as group 1. A SupplyChain or
                    ' ActualDeliveryDate that is Nothing makes the read fail, and
                    ' [ActualDeliveryDate] is blanked.
                    Case 3
                        'Lieferdatum
                        ReplacementString = ZUGFeRDImportData.SupplyChain.ActualDeliveryDate.Document_Date
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString <> "" Then
                            ReplacementString = Replace(ReplacementString, " ", "").Trim
                            Dim fmt As IFormatProvider = System.Globalization.CultureInfo.InvariantCulture
                            Err.Clear()
                            Dim tmpDate As Date = Date.ParseExact(ReplacementString, "yyyyMMdd", fmt)
                            Tmp = tmpDate.ToString("dd.MM.yyyy")
                            If Tmp IsNot Nothing Then
                                If Err.Number = 0 Then
                                    If Tmp <> "" Then ReplacementString = Tmp
                                End If
                            End If
                        End If
                        doc.ReplaceText("[ActualDeliveryDate]", ReplacementString)

                    ' Group 18 passes this same key and the same value to ReplaceText again.
                    Case 4
                        'InvoiceCurrencyCode
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.InvoiceCurrencyCode
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[InvoiceCurrencyCode]", ReplacementString)

                    ' The long and short forms use the current culture, so their wording and order
                    ' depend on the machine's settings. The custom pattern always gives two-digit
                    ' day, two-digit month and four-digit year joined by dots, because "." is a
                    ' literal in .NET custom date formats.
                    Case 5
                        '[LongDateString(), Actual system date in long-date format, ShortDateString(), Actual system date in short-date format, FormattedDateString(), Actual system date in format like 01.02.2010, Weekday
                        ReplacementString = SystemNow.ToLongDateString
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[LongDateString]", ReplacementString)

                        ReplacementString = SystemNow.ToShortDateString
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[ShortDateString]", ReplacementString)

                        ReplacementString = SystemNow.ToString("dd.MM.yyyy")
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[FormattedDateString]", ReplacementString)

                    ' Entry 0 of TradeTAX supplies [VatRate]. ApplicablePercent is tried first,
                    ' and RateApplicablePercent is used when the first is Nothing or whitespace.
                    ' If TradeTAX is Nothing or empty, indexing it raises an error and [VatRate]
                    ' is replaced with "".
                    Case 6
                        'VAT-Rate
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.TradeTAX(0).ApplicablePercent
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        ' Whitespace-only values become "" so that the fallback to
                        ' RateApplicablePercent below is taken.
                        If ReplacementString.Trim = "" Then ReplacementString = ""
                        If ReplacementString = "" Then
                            ReplacementString = ZUGFeRDImportData.TradeSettlement.TradeTAX(0).RateApplicablePercent
                            If ReplacementString Is Nothing Then ReplacementString = ""
                            If ReplacementString.Trim = "" Then ReplacementString = ""
                        End If
                        ' Converted after the fallback, so the rate gets the same dot-to-comma
                        ' treatment whichever field supplied it.
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        doc.ReplaceText("[VatRate]", ReplacementString)

                        'Hier kommt wenn Inudstriestandard 2005 oder höher die Möglichkeit mehrere Steuersätze anzugeben !!!!
                        If ReplacementString.Trim <> "" Then
                            ' When [VatRate] stays blank, this whole block is skipped, so
                            ' [VatRate1] to [VatRate10] stay in the document as literal text.
                            Dim tmpI As Integer
                            ' Entries 1 onward of TradeTAX fill the numbered placeholders
                            ' [VatRate1] upward; entry 0 already filled [VatRate]. This block runs
                            ' only when [VatRate] got a value.
                            If ZUGFeRDImportData.TradeSettlement.TradeTAX.Length > 1 Then
                                For tmpI = 1 To ZUGFeRDImportData.TradeSettlement.TradeTAX.Length - 1
                                    Tmp = ""
                                    ' Numbered entries read only RateApplicablePercent, with no
                                    ' ApplicablePercent fallback.
                                    Tmp = ZUGFeRDImportData.TradeSettlement.TradeTAX(tmpI).RateApplicablePercent
                                    Tmp = Me.ConvertDot2Comma(Tmp, ConverDecimalDot2Comma)
                                    If Tmp Is Nothing Then Tmp = ""
                                    If Tmp.Trim = "" Then Tmp = ""
                                    doc.ReplaceText("[VatRate" & tmpI & "]", Tmp)
                                    ' The first blank entry stops the loop after its own
                                    ' placeholder has been blanked, and later entries are not
                                    ' read. For example, if entry 1 holds a rate, entry 2 is blank
                                    ' and entry 3 holds a rate, then [VatRate1] gets the rate,
                                    ' [VatRate2] gets "", and entry 3 never reaches [VatRate3].
                                    If Tmp.Trim = "" Then Exit For
                                Next
                            End If
                            ' Blanks the numbered keys 1 to 10 that the loop above did not fill,
                            ' so a template with more slots than the invoice has rates shows
                            ' nothing in the extras. For example, a TradeTAX with 3 entries fills
                            ' [VatRate1] and [VatRate2], and this loop then clears [VatRate3]
                            ' through [VatRate10]. Keys above 10 are not covered.
                            For tmpI = 1 To 10
                                doc.ReplaceText("[VatRate" & tmpI & "]", "")
                            Next
                        End If

                    ' Follows the same layout as group 6, for the tax basis. Entry 0 fills
                    ' [BasisAmount], numbered entries fill [BasisAmount1] upward until a blank
                    ' one, and leftover slots up to 10 are blanked. The numbered part runs only
                    ' when [BasisAmount] is non-blank.
                    Case 7
                        'Taxable Amount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.TradeTAX(0).BasisAmount.f
                        ' Only the first entry's amount passes through NormalizeAmount with 2 and
                        ' False. The numbered entries in the loop below go straight to
                        ' ConvertDot2Comma.
                        NormalizeAmount(ReplacementString, 2, False)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString.Trim = "" Then ReplacementString = ""
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        doc.ReplaceText("[BasisAmount]", ReplacementString)

                        'NEU APRIL 2010: Hier kommt wenn Inudstriestandard 2005 oder höher die Möglichkeit mehrere Basisbeträge anzugeben !!!!
                        If ReplacementString.Trim <> "" Then
                            Dim tmpI As Integer

                            If ZUGFeRDImportData.TradeSettlement.TradeTAX.Length > 1 Then
                                For tmpI = 1 To ZUGFeRDImportData.TradeSettlement.TradeTAX.Length - 1
                                    Tmp = ""
                                    Tmp = ZUGFeRDImportData.TradeSettlement.TradeTAX(tmpI).BasisAmount.f
                                    Tmp = Me.ConvertDot2Comma(Tmp, ConverDecimalDot2Comma)
                                    If Tmp Is Nothing Then Tmp = ""
                                    If Tmp.Trim = "" Then Tmp = ""
                                    doc.ReplaceText("[BasisAmount" & tmpI & "]", Tmp)
                                    If Tmp.Trim = "" Then Exit For
                                Next
                            End If
                            For tmpI = 1 To 10
                                doc.ReplaceText("[BasisAmount" & tmpI & "]", "")
                            Next
                        End If

                    ' Same layout as group 7, for LineTotalBasisAmount and its numbered keys, with
                    ' the same dependence on entry 0 being non-blank.
                    Case 8
                        'Taxable Amount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.TradeTAX(0).LineTotalBasisAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString.Trim = "" Then ReplacementString = ""
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        doc.ReplaceText("[LineTotalBasisAmount]", ReplacementString)

                        'NEU APRIL 2010: Hier kommt wenn Inudstriestandard 2005 oder höher die Möglichkeit mehrere Basisbeträge anzugeben !!!!
                        If ReplacementString.Trim <> "" Then
                            Dim tmpI As Integer

                            If ZUGFeRDImportData.TradeSettlement.TradeTAX.Length > 1 Then
                                For tmpI = 1 To ZUGFeRDImportData.TradeSettlement.TradeTAX.Length - 1
                                    Tmp = ""
                                    Tmp = ZUGFeRDImportData.TradeSettlement.TradeTAX(tmpI).LineTotalBasisAmount.f
                                    Tmp = Me.ConvertDot2Comma(Tmp, ConverDecimalDot2Comma)
                                    If Tmp Is Nothing Then Tmp = ""
                                    If Tmp.Trim = "" Then Tmp = ""
                                    doc.ReplaceText("[LineTotalBasisAmount" & tmpI & "]", Tmp)
                                    If Tmp.Trim = "" Then Exit For
                                Next
                            End If
                            For tmpI = 1 To 10
                                doc.ReplaceText("[LineTotalBasisAmount" & tmpI & "]", "")
                            Next
                        End If

                    ' Same layout as group 7, for the calculated tax amount per TradeTAX entry and
                    ' its numbered keys [CalculatedAmount1] to [CalculatedAmount10].
                    Case 9
                        'Tax Amount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.TradeTAX(0).CalculatedAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString.Trim = "" Then ReplacementString = ""
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        doc.ReplaceText("[CalculatedAmount]", ReplacementString)

                        'NEU APRIL 2010: Hier kommt wenn Inudstriestandard 2005 oder höher die Möglichkeit mehrere Basisbeträge anzugeben !!!!
                        If ReplacementString.Trim <> "" Then
                            Dim tmpI As Integer

                            If ZUGFeRDImportData.TradeSettlement.TradeTAX.Length > 1 Then
                                For tmpI = 1 To ZUGFeRDImportData.TradeSettlement.TradeTAX.Length - 1
                                    Tmp = ""
                                    Tmp = ZUGFeRDImportData.TradeSettlement.TradeTAX(tmpI).CalculatedAmount.f
                                    Tmp = Me.ConvertDot2Comma(Tmp, ConverDecimalDot2Comma)
                                    If Tmp Is Nothing Then Tmp = ""
                                    If Tmp.Trim = "" Then Tmp = ""
                                    doc.ReplaceText("[CalculatedAmount" & tmpI & "]", Tmp)
                                    If Tmp.Trim = "" Then Exit For
                                Next
                            End If
                            For tmpI = 1 To 10
                                doc.ReplaceText("[CalculatedAmount" & tmpI & "]", "")
                            Next
                        End If

                    ' Groups 10 to 17 each write one MonetarySummation total to a single key with
                    ' no numbered variants. If MonetarySummation is Nothing, every read fails and
                    ' all eight keys are blanked.
                    Case 10
                        'AllowanceTotalAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.AllowanceTotalAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        doc.ReplaceText("[AllowanceTotalAmount]", ReplacementString)

                    Case 11
                        'ChargeTotalAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.ChargeTotalAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[ChargeTotalAmount]", ReplacementString)

                    Case 12
                        'DuePayableAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.DuePayableAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[DuePayableAmount]", ReplacementString)

                    Case 13
                        'GrandTotalAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.GrandTotalAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[GrandTotalAmount]", ReplacementString)

                    Case 14
                        'LineTotalAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.LineTotalAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[LineTotalAmount]", ReplacementString)

                    Case 15
                        'TaxBasisTotalAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.TaxBasisTotalAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[TaxBasisTotalAmount]", ReplacementString)

                    Case 16
                        'TaxTotalAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.TaxTotalAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[TaxTotalAmount]", ReplacementString)

                    Case 17
                        'TotalPrepaidAmount
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f
                        NormalizeAmount(ReplacementString, 2, False)
                        ReplacementString = Me.ConvertDot2Comma(ReplacementString, ConverDecimalDot2Comma)
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[TotalPrepaidAmount]", ReplacementString)

                    ' By the time this group runs, group 4 has already handed
                    ' [InvoiceCurrencyCode] and the same value to ReplaceText.
                    Case 18
                        'Payment
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.InvoiceCurrencyCode
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[InvoiceCurrencyCode]", ReplacementString)

                    ' Builds one multi-line text from all payment-terms descriptions and writes it
                    ' to [PaymentTerms].
                    Case 19
                        'Payment terms
                        ReplacementString = ""
                        ' Cleared so that the Err.Number test below sees only an error raised
                        ' while reading entry 0.
                        Err.Clear()
                        If Not ZUGFeRDImportData.TradeSettlement.TradePaymentTerms Is Nothing Then
                            ' Reading entry 0 fails on an empty array, and the Err.Number test
                            ' keeps the loop from running in that case. The join also starts only
                            ' when entry 0's description is non-blank; if it is blank,
                            ' descriptions in later entries are not used at all.
                            If Trim(ZUGFeRDImportData.TradeSettlement.TradePaymentTerms(0).Description) <> "" Then
                                If Err.Number = 0 Then
                                    ' LBound to UBound covers every entry. Blank descriptions are
                                    ' skipped, and the rest are trimmed and joined in index order
                                    ' with vbNewLine. For example, descriptions "Net 30 days", " "
                                    ' and "2% within 10 days" give two lines: "Net 30 days", then
                                    ' "2% within 10 days".
                                    For i = LBound(ZUGFeRDImportData.TradeSettlement.TradePaymentTerms) To UBound(ZUGFeRDImportData.TradeSettlement.TradePaymentTerms)
                                        If Trim(ZUGFeRDImportData.TradeSettlement.TradePaymentTerms(i).Description) <> "" Then
                                            If ReplacementString = "" Then
                                                ReplacementString = Trim(ZUGFeRDImportData.TradeSettlement.TradePaymentTerms(i).Description)
                                            Else
                                                ReplacementString = ReplacementString & vbNewLine & Trim(ZUGFeRDImportData.TradeSettlement.TradePaymentTerms(i).Description)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' Clears the error state this group may have left before the next group
                        ' runs.
                        Err.Clear()
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[PaymentTerms]", ReplacementString)

                    Case 20
                        'Payment Reference
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.PaymentReference
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[PaymentReference]", ReplacementString)

                    Case 21
                        'BuyerReference
                        ReplacementString = ZUGFeRDImportData.Buyer.BuyerReference
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[BuyerReference]", ReplacementString)


                    ' Groups 21 and 22 both read Buyer.BuyerReference, so [BuyerReference] and
                    ' [LeitwegID] always receive the same text.
                    Case 22
                        'LeitwegID
                        ReplacementString = ZUGFeRDImportData.Buyer.BuyerReference
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[LeitwegID]", ReplacementString)

                    ' The due date comes from the first payment-terms entry only. If
                    ' TradePaymentTerms is Nothing or empty, the read fails and [DueDate] is
                    ' blanked; otherwise it gets the same yyyyMMdd conversion as group 1.
                    Case 23
                        'Fälligkeitsdatum
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.TradePaymentTerms(0).DueDate.Document_Date
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString <> "" Then
                            ReplacementString = Replace(ReplacementString, " ", "").Trim
                            Dim fmt As IFormatProvider = System.Globalization.CultureInfo.InvariantCulture
                            Err.Clear()
                            Dim tmpDate As Date = Date.ParseExact(ReplacementString, "yyyyMMdd", fmt)
                            Tmp = tmpDate.ToString("dd.MM.yyyy")
                            If Tmp IsNot Nothing Then
                                If Err.Number = 0 Then
                                    If Tmp <> "" Then ReplacementString = Tmp
                                End If
                            End If
                        End If
                        doc.ReplaceText("[DueDate]", ReplacementString)

                    ' Only the first note's Content is written, and further notes are ignored. An
                    ' empty or missing Document_Note array makes the read fail and blanks
                    ' [Document_Note].
                    Case 24
                        'Document-Note
                        ReplacementString = ZUGFeRDImportData.HeaderExchangedDocument.Document_Note(0).Content
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Document_Note]", ReplacementString)

                    Case 25
                        'Document-Name
                        ReplacementString = ZUGFeRDImportData.HeaderExchangedDocument.Document_Name
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Document_Name]", ReplacementString)

                    ' Groups 26 and 27 convert the billing period's start and end with the group 1
                    ' date logic. A BillingSpecifiedPeriod of Nothing leaves both keys blank.
                    Case 26
                        'Billing-Period-Start
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString <> "" Then
                            ReplacementString = Replace(ReplacementString, " ", "").Trim
                            Dim fmt As IFormatProvider = System.Globalization.CultureInfo.InvariantCulture
                            Err.Clear()
                            Dim tmpDate As Date = Date.ParseExact(ReplacementString, "yyyyMMdd", fmt)
                            Tmp = tmpDate.ToString("dd.MM.yyyy")
                            If Tmp IsNot Nothing Then
                                If Err.Number = 0 Then
                                    If Tmp <> "" Then ReplacementString = Tmp
                                End If
                            End If
                        End If
                        doc.ReplaceText("[BillingPeriodStart]", ReplacementString)

                    Case 27
                        'Billing-Period-End
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        If ReplacementString <> "" Then
                            ReplacementString = Replace(ReplacementString, " ", "").Trim
                            Dim fmt As IFormatProvider = System.Globalization.CultureInfo.InvariantCulture
                            Err.Clear()
                            Dim tmpDate As Date = Date.ParseExact(ReplacementString, "yyyyMMdd", fmt)
                            Tmp = tmpDate.ToString("dd.MM.yyyy")
                            If Tmp IsNot Nothing Then
                                If Err.Number = 0 Then
                                    If Tmp <> "" Then ReplacementString = Tmp
                                End If
                            End If
                        End If
                        doc.ReplaceText("[BillingPeriodEnd]", ReplacementString)

                End Select

                ReplacementString = ""

            Next PlaceholderGroup

            ' Resets Err after the loop so that an error swallowed in the last groups is not left
            ' in Err.Number when control returns.
            Err.Clear()

        End Sub

        ''' <summary>
        ''' Runs 23 groups that write buyer identity, address, contact, tax numbers and debtor bank
        ''' data into keys beginning with [Buyer. or [Debtor.. Values are written as stored, with no
        ''' date or decimal conversion; only Nothing is turned into "".
        ''' </summary>
        Private Sub Docx_Buyer(ByRef ZUGFeRDImportData As iXML.ZUGFeRD, ByRef doc As LorbeLio.docx, Optional ByVal ConverDecimalDot2Comma As Boolean = False)
            ' As in Docx_Meta, a failed read is swallowed: a Buyer, TAX, GlobalID, PaymentMeans or
            ' FinancialInstitution that is Nothing, or an index out of range. ReplacementString
            ' has just been reset to "", so the affected key is replaced with an empty string.
            On Error Resume Next
            Dim PlaceholderGroup As Integer = 0
            Dim ReplacementString As String

            ' With no document the method returns before reading any buyer data.
            If doc Is Nothing Then Exit Sub

            ' Each pass runs exactly one Case. No two groups here share a key, so the order only
            ' decides when each read happens.
            For PlaceholderGroup = 1 To 23

                ReplacementString = ""

                Select Case PlaceholderGroup

                    Case 1
                        'Buyer-Name
                        ReplacementString = ZUGFeRDImportData.Buyer.Name
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.Name]", ReplacementString)

                    Case 2
                        'Buyer Contact
                        ReplacementString = ZUGFeRDImportData.Buyer.PersonName
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.PersonName]", ReplacementString)

                    Case 3
                        'Buyer-Address
                        ReplacementString = ZUGFeRDImportData.Buyer.AddressLine1
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.AddressLine1]", ReplacementString)

                    Case 4
                        ReplacementString = ZUGFeRDImportData.Buyer.AddressLine2
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.AddressLine2]", ReplacementString)

                    Case 5
                        ReplacementString = ZUGFeRDImportData.Buyer.AddressLine3
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.AddressLine3]", ReplacementString)

                    Case 6
                        ReplacementString = ZUGFeRDImportData.Buyer.PostCode
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.PostCode]", ReplacementString)

                    Case 7
                        ReplacementString = ZUGFeRDImportData.Buyer.City
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.City]", ReplacementString)

                    Case 8
                        ReplacementString = ZUGFeRDImportData.Buyer.Country
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.Country]", ReplacementString)

                    Case 9
                        ReplacementString = ZUGFeRDImportData.Buyer.Department
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.Department]", ReplacementString)

                    ' Groups 10 and 11 write TAX(0) to [Buyer.TAXNumber] and TAX(1) to
                    ' [Buyer.TAXNumber1]. With a single TAX entry, index 1 is out of range and
                    ' [Buyer.TAXNumber1] is blanked. Entries after index 1 are never written.
                    Case 10
                        'Buyer-TAX
                        ReplacementString = ZUGFeRDImportData.Buyer.TAX(0).TAXNumber
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.TAXNumber]", ReplacementString)

                    Case 11
                        'Zweite USt-IdNr
                        ReplacementString = ZUGFeRDImportData.Buyer.TAX(1).TAXNumber
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.TAXNumber1]", ReplacementString)

                    Case 12
                        ' Buyer Phone number
                        ReplacementString = ZUGFeRDImportData.Buyer.Telephone
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.Telephone]", ReplacementString)

                    Case 13
                        ' Buyer email
                        ReplacementString = ZUGFeRDImportData.Buyer.email
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.Email]", ReplacementString)

                    ' Groups 14 to 17 take bank data from the first PaymentMeans entry only,
                    ' through DebtorFinancialAccount and its FinancialInstitution. A Nothing
                    ' anywhere in that chain blanks the affected key.
                    Case 14
                        ' IBAN
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).DebtorFinancialAccount.IBANID
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Debtor.IBAN]", ReplacementString)

                    Case 15
                        ' Name of the Bank
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).DebtorFinancialAccount.FinancialInstitution.Name
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Debtor.Bankname]", ReplacementString)

                    Case 16
                        ' BIC of the Bank
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).DebtorFinancialAccount.FinancialInstitution.BICID
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Debtor.BIC]", ReplacementString)

                    Case 17
                        ' BankCodeID
                        ReplacementString = ZUGFeRDImportData.TradeSettlement.PaymentMeans(0).DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Debtor.BLZ]", ReplacementString)

                    Case 18
                        'Buyer-ID
                        ReplacementString = ZUGFeRDImportData.Buyer.ID
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.ID]", ReplacementString)

                    Case 19
                        'Buyer-BuyerReference
                        ReplacementString = ZUGFeRDImportData.Buyer.BuyerReference
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.BuyerReference]", ReplacementString)

                    ' A GlobalID that is Nothing makes reading Value fail, and [Buyer.GlobalID] is
                    ' blanked.
                    Case 20
                        'Buyer-Global-ID
                        ReplacementString = ZUGFeRDImportData.Buyer.GlobalID.Value
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.GlobalID]", ReplacementString)

                    Case 21
                        'Buyer-URIUniversalCommunication
                        ReplacementString = ZUGFeRDImportData.Buyer.URIUniversalCommunication.URIID
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.URIUniversalCommunication]", ReplacementString)

                    ' The key is spelled [Buyer.fax] with a lowercase f, unlike [Buyer.Email] and
                    ' [Buyer.Telephone]. Template text has to match the key exactly as it is
                    ' passed to ReplaceText here.
                    Case 22
                        'Buyer-Fax
                        ReplacementString = ZUGFeRDImportData.Buyer.FAX
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.fax]", ReplacementString)

                    ' Groups 19 and 23 both read Buyer.BuyerReference, so [Buyer.BuyerReference]
                    ' and [Buyer.LeitwegID] always get the same text, matching what Docx_Meta
                    ' writes to [BuyerReference] and [LeitwegID].
                    Case 23
                        'Buyer-LeitwegID
                        ReplacementString = ZUGFeRDImportData.Buyer.BuyerReference
                        If ReplacementString Is Nothing Then ReplacementString = ""
                        doc.ReplaceText("[Buyer.LeitwegID]", ReplacementString)

                End Select

                ReplacementString = ""

            Next PlaceholderGroup

            ' Resets Err after the loop so that an error swallowed in the last groups is not left
            ' in Err.Number when control returns.
            Err.Clear()

        End Sub

    End Class

End Namespace
