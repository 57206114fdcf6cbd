' Fills the line-item table of a docx invoice template from ZUGFeRD trade items, with an optional
' switch from decimal dot to decimal comma. Items that have a position line ID are copied, in
' order, into a filtered array. The notes of items without a line ID are collected into one text
' for the [Comment] placeholder. A loop of 15 passes then builds one string per kept item for a
' single placeholder column and hands that array to doc.ReplaceInTable. The shared column arrays
' are emptied at the start and end of each pass. Errors are swallowed statement by statement, and
' failed reads end up as empty cells.
Namespace AlviNia
    Partial Public Class XML
        Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable

        ''' <summary>
        ''' ZUGFeRDImportData is read only for the invoice currency code. The ConverDecimalDot2Comma
        ''' flag is forwarded unchanged to ConvertDot2Comma, NormalizePrice and NormalizeQuantity.
        ''' Every ReplaceInTable call receives one array with exactly one entry per kept item.
        ''' </summary>
        Private Sub Docx_items(ByRef InputZUGFeRDTradeItems() As iXML.TradeItem, ByRef ZUGFeRDImportData As iXML.ZUGFeRD, ByRef doc As LorbeLio.docx, Optional ByVal ConverDecimalDot2Comma As Boolean = False)


            ' With Resume Next, a failing statement is skipped and the next one runs. For example,
            ' reading through a Nothing sub-object leaves Temp(iii) as it was. The "Is Nothing Or
            ' = """ checks after each read then turn that into an empty cell.
            On Error Resume Next
            Dim iii As Integer = 0
            Dim j As Integer
            ' Per-column buffer that is reused by every pass. It is resized to the number of kept
            ' items, so its elements start as Nothing.
            Dim Temp() As String = {}
            Dim EnthaeltRabatte As Boolean = False
            ' These per-item arrays are filled only in pass 15. There is one element per kept
            ' item.
            Dim ArrayAllowanceCharge() As Boolean = {}
            Dim ProductAllowancePercent() As String = {}
            Dim Reason() As String = {}
            Dim ProductAllowanceAmount() As String = {}
            Dim ProductAllowanceBasis() As String = {}
            ' Accumulates the notes of items that have no line ID. Notes are separated by
            ' newlines.
            Dim VertragsBestandteilKommentar As String = ""
            Dim AddRows As Boolean = False
            Dim u As Integer = 0
            Dim kk As Integer = 0
            Dim s As String = ""
            ' Holds only the items with a non-empty line ID. Every table column is built from this
            ' array, so all columns have the same length.
            Dim InputZUGFeRDTradeItemsx() As iXML.TradeItem = {}
            Dim Count As Integer = 0
            ' With no document or no items, the method returns before any placeholder, including
            ' [Comment], is replaced.
            If doc Is Nothing Then
                Err.Clear()
                Exit Sub
            End If

            If InputZUGFeRDTradeItems Is Nothing Then
                Err.Clear()
                Exit Sub
            End If

            If InputZUGFeRDTradeItems.Length = 0 Then
                Err.Clear()
                Exit Sub
            End If
            ' Aborts if any preceding statement raised an error that Resume Next swallowed.
            If Not (Err.Number = 0) Then
                Err.Clear()
                Exit Sub
            End If
            For iii = 0 To InputZUGFeRDTradeItems.Length - 1
                ' Or evaluates both sides, and the VB "=" comparison treats Nothing as equal to
                ' "". Example: line IDs "1", "" and "3" give a filtered array of items 0 and 2,
                ' and the notes of item 1 go to [Comment].
                If Not (InputZUGFeRDTradeItems(iii).PositionNumber_LineID = "" Or InputZUGFeRDTradeItems(iii).PositionNumber_LineID Is Nothing) Then
                    Count += 1
                    ' The array grows by one slot per kept item, so the original item order is
                    ' kept.
                    ReDim Preserve InputZUGFeRDTradeItemsx(Count - 1)
                    InputZUGFeRDTradeItemsx(Count - 1) = InputZUGFeRDTradeItems(iii)
                Else
                    If InputZUGFeRDTradeItems(iii).Note IsNot Nothing Then
                        ' An empty Note array has UBound -1, so the loop body does not run.
                        For kk = LBound(InputZUGFeRDTradeItems(iii).Note) To UBound(InputZUGFeRDTradeItems(iii).Note)
                            If InputZUGFeRDTradeItems(iii).Note(kk).Content Is Nothing Then
                                Continue For
                            End If
                            s = ""
                            If InputZUGFeRDTradeItems(iii).Note(kk).Content.Length > 0 Then
                                ' The Content lines of one note are joined with newlines into a
                                ' single block.
                                s = Join(InputZUGFeRDTradeItems(iii).Note(kk).Content, vbNewLine)
                            End If
                            If Not s = "" Then
                                ' The first block is stored without a leading newline, and later
                                ' blocks are appended after a newline.
                                If VertragsBestandteilKommentar = "" Then
                                    VertragsBestandteilKommentar = s
                                Else
                                    VertragsBestandteilKommentar &= vbNewLine & s
                                End If
                            End If
                        Next
                    End If

                End If
            Next
            ' Trim removes leading and trailing spaces before the text is placed.
            doc.ReplaceText("[Comment]", Trim(VertragsBestandteilKommentar))
            ' This value is passed unchanged to every ReplaceInTable call below.
            AddRows = True

            ' Each pass value u selects one column, so the ReplaceInTable calls run in the order
            ' of u from 1 to 15.
            For u = 1 To 15
                ' Emptying the arrays first keeps values from the previous pass out of this pass.
                ReDim Preserve Temp(-1)
                ReDim Preserve ProductAllowancePercent(-1)
                ReDim Preserve Reason(-1)
                ReDim Preserve ProductAllowanceAmount(-1)
                ReDim Preserve ProductAllowanceBasis(-1)
                ReDim Preserve ArrayAllowanceCharge(-1)
                EnthaeltRabatte = False
                ReDim Preserve Temp(InputZUGFeRDTradeItemsx.Length - 1)
                If u = 1 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        ' NormalizeAmount is given the field itself, and the field is read again
                        ' on the next line. Whatever it leaves there is what gets printed.
                        NormalizeAmount(InputZUGFeRDTradeItemsx(iii).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f, 4, False)
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeAgreement.NetPriceProductTradePrice.ChargeAmount.f
                        Temp(iii) = ConvertDot2Comma(Temp(iii), ConverDecimalDot2Comma)
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    ' NormalizePrice receives the whole column and returns the array that is
                    ' written into the table.
                    doc.ReplaceInTable("[NetPriceProductTradePrice]", NormalizePrice(Temp, ConverDecimalDot2Comma), AddRows)
                End If
                If u = 2 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1

                        NormalizeAmount(InputZUGFeRDTradeItemsx(iii).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f, 4, False)
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeAgreement.GrossPriceProductTradePrice.ChargeAmount.f
                        Temp(iii) = ConvertDot2Comma(Temp(iii), ConverDecimalDot2Comma)
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[GrossPriceProductTradePrice]", NormalizePrice(Temp, ConverDecimalDot2Comma), AddRows)
                End If
                If u = 3 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        ' If BasisQuantity is Nothing, the Replace call raises an error that is
                        ' skipped. Temp(iii) then stays Nothing and the fallback on the next lines
                        ' runs.
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.BasisQuantity.Replace(",", ".")
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            ' The fallback is the basis quantity of the first gross-price
                            ' allowance or charge. It does not get the comma-to-dot replacement.
                            ' If that array is Nothing or empty, the error is skipped and the cell
                            ' becomes empty.
                            Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.BasisQuantity

                        End If
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[BasisQuantity]", NormalizePrice(Temp, ConverDecimalDot2Comma), AddRows)
                End If
                If u = 4 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeDelivery.BilledQuantity.BasisQuantity
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    ' Quantities go through NormalizeQuantity instead of NormalizePrice, and
                    ' ConvertDot2Comma is not applied to them beforehand.
                    doc.ReplaceInTable("[BilledQuantity]", NormalizeQuantity(Temp, ConverDecimalDot2Comma), AddRows)
                End If
                If u = 5 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        ' The unit code is tried in three places in turn: the billed quantity, the
                        ' first gross-price allowance or charge, then the net price basis. The
                        ' first non-empty value wins.
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeDelivery.BilledQuantity.UnitCode
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge(0).BasisQuantity.UnitCode
                        End If
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeAgreement.NetPriceProductTradePrice.BasisQuantity.UnitCode
                        End If
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    ' Unit codes are written as they are, without any number formatting.
                    doc.ReplaceInTable("[UnitCode]", Temp, AddRows)
                End If
                If u = 6 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        ' Product description, name and the two IDs (passes 6 to 9) are written as
                        ' raw strings. Missing values become empty cells.
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeProduct.Description.Value
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[Product.Description]", Temp, AddRows)
                End If
                If u = 7 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeProduct.Name.Value
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[Product.Name]", Temp, AddRows)
                End If
                If u = 8 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeProduct.BuyerAssignedID
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[BuyerAssignedID]", Temp, AddRows)
                End If
                If u = 9 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeProduct.SellerAssignedID
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[SellerAssignedID]", Temp, AddRows)
                End If
                If u = 10 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        ' The line total is not passed through NormalizeAmount. It is only
                        ' converted and then formatted by NormalizePrice.
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeSettlement.Monetary_Summation.LineTotalAmount.f
                        Temp(iii) = ConvertDot2Comma(Temp(iii), ConverDecimalDot2Comma)
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[Product.TotalAmount]", NormalizePrice(Temp, ConverDecimalDot2Comma), AddRows)
                End If
                If u = 11 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).TradeSettlement.Monetary_Summation.LineTotalAmount.CurrencyID
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            ' A line without its own currency falls back to the invoice currency
                            ' code.
                            Temp(iii) = ZUGFeRDImportData.TradeSettlement.InvoiceCurrencyCode
                        End If
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[Product.Currency]", Temp, AddRows)
                    ' This also replaces any [Product.Currency] placeholder outside the table with
                    ' the invoice-level currency.
                    doc.ReplaceText("[Product.Currency]", ZUGFeRDImportData.TradeSettlement.InvoiceCurrencyCode)
                End If
                If u = 12 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        s = InputZUGFeRDTradeItemsx(iii).TradeSettlement.TradeTax.ApplicablePercent

                        If s Is Nothing Then
                            s = ""
                        End If
                        ' A whitespace-only ApplicablePercent counts as missing. For example, " "
                        ' becomes "", and RateApplicablePercent such as "19" is used instead.
                        If s.Trim = "" Then
                            s = ""
                        End If
                        If s = "" Then
                            ' If TradeTax is Nothing, this read fails and is skipped. The next
                            ' check then turns s into "".
                            s = InputZUGFeRDTradeItemsx(iii).TradeSettlement.TradeTax.RateApplicablePercent
                        End If
                        If s Is Nothing Then
                            s = ""
                        End If
                        Temp(iii) = s
                        Temp(iii) = ConvertDot2Comma(Temp(iii), ConverDecimalDot2Comma)
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    ' The tax percentage is formatted through NormalizePrice, the same way as the
                    ' amounts.
                    doc.ReplaceInTable("[Product.Tax]", NormalizePrice(Temp, ConverDecimalDot2Comma), AddRows)
                End If
                If u = 13 Then
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        ' The filter above kept only items with a non-empty line ID, so every
                        ' value here is non-empty.
                        Temp(iii) = InputZUGFeRDTradeItemsx(iii).PositionNumber_LineID
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next

                    doc.ReplaceInTable("[Product.LineID]", Temp, AddRows)
                End If
                If u = 14 Then

                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        s = ""
                        If InputZUGFeRDTradeItemsx(iii).Note IsNot Nothing Then
                            If InputZUGFeRDTradeItemsx(iii).Note.Length > 0 Then
                                ' The notes of each kept item are joined into that item's own
                                ' cell. This is separate from [Comment], which only holds notes of
                                ' items without a line ID.
                                For kk = LBound(InputZUGFeRDTradeItemsx(iii).Note) To UBound(InputZUGFeRDTradeItemsx(iii).Note)
                                    If InputZUGFeRDTradeItemsx(iii).Note(kk).Content Is Nothing Then
                                        Continue For
                                    End If
                                    s = ""
                                    If InputZUGFeRDTradeItemsx(iii).Note(kk).Content.Length > 0 Then
                                        s = Join(InputZUGFeRDTradeItemsx(iii).Note(kk).Content, vbNewLine)
                                    End If
                                    If Not s = "" Then
                                        ' Temp(iii) starts as Nothing, which VB's "=" treats as
                                        ' "". The first note is therefore assigned directly and
                                        ' later notes are appended after a newline. Example: notes
                                        ' {"a","b"} and {"c"} give "a", "b" and "c" on separate
                                        ' lines.
                                        If Temp(iii) = "" Then
                                            Temp(iii) = s
                                        Else
                                            Temp(iii) &= vbNewLine & s
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        If Temp(iii) Is Nothing Or Temp(iii) = "" Then
                            Temp(iii) = ""
                        End If
                    Next
                    doc.ReplaceInTable("[Product.Note]", Temp, AddRows)
                End If
                If u = 15 Then
                    EnthaeltRabatte = True
                    ' Each array is sized to the number of kept items. String elements start as
                    ' Nothing and Boolean elements start as False.
                    ReDim Preserve ProductAllowanceAmount(InputZUGFeRDTradeItemsx.Length - 1)
                    ReDim Preserve ProductAllowancePercent(InputZUGFeRDTradeItemsx.Length - 1)
                    ReDim Preserve ProductAllowanceBasis(InputZUGFeRDTradeItemsx.Length - 1)
                    ReDim Preserve Reason(InputZUGFeRDTradeItemsx.Length - 1)
                    ReDim Preserve ArrayAllowanceCharge(InputZUGFeRDTradeItemsx.Length - 1)
                    For iii = 0 To InputZUGFeRDTradeItemsx.Length - 1
                        If InputZUGFeRDTradeItemsx(iii).TradeSettlement.AppliedTradeAllowanceCharge IsNot Nothing Then
                            If InputZUGFeRDTradeItemsx(iii).TradeSettlement.AppliedTradeAllowanceCharge.Length > 0 Then
                                ' Both branches end with Exit For, so only the first entry of each
                                ' item's allowance or charge list is examined.
                                For j = LBound(InputZUGFeRDTradeItemsx(iii).TradeSettlement.AppliedTradeAllowanceCharge) To UBound(InputZUGFeRDTradeItemsx(iii).TradeSettlement.AppliedTradeAllowanceCharge)
                                    Dim appliedTradeCharge As iXML.AppliedTradeAllowanceCharge = InputZUGFeRDTradeItemsx(iii).TradeSettlement.AppliedTradeAllowanceCharge(j)
                                    ' A False ChargeIndicator marks an allowance. Only in this
                                    ' case are the amount, basis, percent and reason filled for
                                    ' the item.
                                    If appliedTradeCharge.ChargeIndicator = False Then
                                        ' Nothing fields are replaced by "" first, so
                                        ' NormalizeAmount never receives Nothing.
                                        If appliedTradeCharge.ActualAmount.f Is Nothing Then appliedTradeCharge.ActualAmount.f = ""
                                        NormalizeAmount(appliedTradeCharge.ActualAmount.f, 4, False)
                                        ProductAllowanceAmount(iii) = appliedTradeCharge.ActualAmount.f
                                        ProductAllowanceAmount(iii) = ConvertDot2Comma(ProductAllowanceAmount(iii), ConverDecimalDot2Comma)
                                        If ProductAllowanceAmount(iii) Is Nothing Or ProductAllowanceAmount(iii) = "" Then
                                            ProductAllowanceAmount(iii) = ""
                                        End If
                                        If appliedTradeCharge.BasisAmount.f Is Nothing Then appliedTradeCharge.BasisAmount.f = ""
                                        NormalizeAmount(appliedTradeCharge.BasisAmount.f, 4, False)
                                        ProductAllowanceBasis(iii) = appliedTradeCharge.BasisAmount.f
                                        ProductAllowanceBasis(iii) = ConvertDot2Comma(ProductAllowanceBasis(iii), ConverDecimalDot2Comma)
                                        If ProductAllowanceBasis(iii) Is Nothing Or ProductAllowanceBasis(iii) = "" Then
                                            ProductAllowanceBasis(iii) = ""
                                        End If
                                        If appliedTradeCharge.CalculationPercent Is Nothing Then appliedTradeCharge.CalculationPercent = ""
                                        ' The percentage is given 2 where the amounts are given 4.
                                        NormalizeAmount(appliedTradeCharge.CalculationPercent, 2, False)
                                        ProductAllowancePercent(iii) = appliedTradeCharge.CalculationPercent
                                        ProductAllowancePercent(iii) = ConvertDot2Comma(ProductAllowancePercent(iii), ConverDecimalDot2Comma)
                                        If ProductAllowancePercent(iii) Is Nothing Or ProductAllowancePercent(iii) = "" Then
                                            ProductAllowancePercent(iii) = ""
                                        End If
                                        If appliedTradeCharge.Reason Is Nothing Then appliedTradeCharge.Reason = ""
                                        Reason(iii) = appliedTradeCharge.Reason
                                        If Reason(iii) Is Nothing Or Reason(iii) = "" Then
                                            Reason(iii) = ""
                                        End If
                                        ArrayAllowanceCharge(iii) = appliedTradeCharge.ChargeIndicator
                                        Exit For
                                    Else
                                        ' When the first entry is a charge, this item's elements
                                        ' keep their initial Nothing or False values. They are
                                        ' passed as they are to NormalizePrice.
                                        Exit For
                                    End If
                                Next
                            Else
                                ' An empty allowance list gives blank cells for this item.
                                ProductAllowancePercent(iii) = ""
                                ProductAllowanceAmount(iii) = ""
                                ProductAllowanceBasis(iii) = ""
                                Reason(iii) = ""
                                ArrayAllowanceCharge(iii) = False
                            End If
                        Else
                            ' A missing allowance list is treated the same as an empty one.
                            ProductAllowancePercent(iii) = ""
                            ProductAllowanceAmount(iii) = ""
                            ProductAllowanceBasis(iii) = ""
                            Reason(iii) = ""
                            ArrayAllowanceCharge(iii) = False
                        End If

                    Next
                    If EnthaeltRabatte Then
                        doc.ReplaceInTable("[ProductAllowancePercent]", NormalizePrice(ProductAllowancePercent, ConverDecimalDot2Comma), AddRows)
                        doc.ReplaceInTable("[ProductAllowanceAmount]", NormalizePrice(ProductAllowanceAmount, ConverDecimalDot2Comma), AddRows)
                        doc.ReplaceInTable("[ProductAllowanceBasis]", NormalizePrice(ProductAllowanceBasis, ConverDecimalDot2Comma), AddRows)
                        doc.ReplaceInTable("[ProductAllowanceReason]", NormalizePrice(Reason, ConverDecimalDot2Comma), AddRows)
                    Else
                        doc.ReplaceInTable("[GrossPriceProductTradePrice]", NormalizePrice(Temp, ConverDecimalDot2Comma), AddRows)
                    End If
                End If
                ' The arrays are emptied again at the end of each pass, so the next pass starts
                ' from empty arrays.
                ReDim Preserve Temp(-1)
                ReDim Preserve ProductAllowanceAmount(-1)
                ReDim Preserve ProductAllowanceBasis(-1)
                ReDim Preserve ProductAllowancePercent(-1)
                ReDim Preserve Reason(-1)
                ReDim Preserve ArrayAllowanceCharge(-1)
                EnthaeltRabatte = False
            Next
            ' Leaves Err.Number at zero on the normal exit path, matching the early exits above.
            Err.Clear()
        End Sub

    End Class
End Namespace
