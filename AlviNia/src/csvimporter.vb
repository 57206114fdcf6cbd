' Reads a set of CSV files, one per section (seller, buyer, deliver-to, deliver-from, line items,
' totals, allowances), and serves their cells by column name. For each section a Load method
' checks the path, reads the whole file with the chosen encoding and passes the text to the
' matching Prepare method. That method splits the text into lines, HTML-decodes them, turns the
' first line into a map from trimmed lowercase header name to column index, and parses the
' following line or lines through SplitCsvLine. Single-record sections keep only the first data
' line, while items and allowances keep every data line keyed by its line position. The indexed
' properties look a name up in the map, pick that column from the stored values and decode
' line-break entities; the setters change stored values in memory only, and encoding and separator
' must be set before any file is parsed, which the full constructor does first.
Imports System.Text

Namespace AlviNia
	Public Class csvimporter
		''' <summary>
		''' Each path field is set only after its file was read and found non-empty, so it names the
		''' last file a Load method accepted for that section.
		''' </summary>
		Private BuyerPath As String = ""
		Private SellerPath As String = ""
		Private ItemsPath As String = ""
		Private totalsPath As String = ""

		Private AllowancesPath As String = ""

		Private delivertopath As String = ""
		Private deliverfrompath As String = ""

		''' <summary>
		''' Each single-record section keeps four pieces: the raw text, the header cells, a map from
		''' trimmed lowercase header name to column index, and the cells of the first data line. The
		''' map and the data array line up by column position.
		''' </summary>
		Private deliverto As String = ""
		Private delivertoHeader As String() = New String(-1) {}
		Private delivertoMapping As New Dictionary(Of String, Integer)
		Private delivertoData As String() = New String(-1) {}

		Private deliverfrom As String = ""
		Private deliverfromHeader As String() = New String(-1) {}
		Private deliverfromMapping As New Dictionary(Of String, Integer)
		Private deliverfromData As String() = New String(-1) {}

		Private Buyer As String = ""
		Private BuyerHeader As String() = New String(-1) {}
		Private BuyerMapping As New Dictionary(Of String, Integer)
		Private BuyerData As String() = New String(-1) {}

		Private Seller As String = ""
		Private SellerHeader As String() = New String(-1) {}
		Private SellerMapping As New Dictionary(Of String, Integer)
		Private SellerData As String() = New String(-1) {}

		''' <summary>
		''' Items and Allowances hold many rows. The dictionary key is the row's index among the
		''' split lines, so the header is 0 and the first data row is 1.
		''' </summary>
		Private Items As String = ""
		Private ItemsMapping As New Dictionary(Of String, Integer)
		Private ItemsHeader As String() = New String(-1) {}
		Private ItemsData As New Dictionary(Of Integer, String())

		Private Allowances As String = ""
		Private AllowancesMapping As New Dictionary(Of String, Integer)
		Private AllowancesHeader As String() = New String(-1) {}
		Private AllowancesData As New Dictionary(Of Integer, String())


		Private Totals As String = ""
		Private TotalsMapping As New Dictionary(Of String, Integer)
		Private TotalsHeader As String() = New String(-1) {}
		Private TotalsData As String() = New String(-1) {}

		''' <summary>
		''' These defaults apply with the parameterless constructor: a comma separator and the
		''' platform default encoding. The full constructor falls back to UTF-8 instead when no
		''' character set is given.
		''' </summary>
		Private SeparatorChar As Char = ","C
		Private ImportEncoding As System.Text.Encoding = System.Text.Encoding.[Default]


		''' <summary>
		''' Leaves separator and encoding at their field defaults; sections can then be filled by
		''' calling the Load or Prepare methods directly.
		''' </summary>
		Public Sub New()
			Try
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' Encoding and separator are set before any section is loaded, because every Load reads
		''' with ImportEncoding and every Prepare splits with SeparatorChar. Each section sits in
		''' its own Try, so a missing or broken file leaves that section empty without stopping the
		''' rest. Paths are passed ByRef, so a Nothing argument comes back to the caller's variable
		''' as an empty string.
		''' </summary>
		Public Sub New(ByRef _SellerPath As [String], ByRef _BuyerPath As [String], ByRef _ItemsPath As [String], ByRef _TotalsPath As [String], ByRef _AllowancesPath As [String], Optional _SeparationCharacter As [String] = ",", Optional ImportCharacterSet As [String] = "", Optional _delivertoPath As [String] = "", Optional _deliverfromPath As [String] = "")

			Try
				If ImportCharacterSet Is Nothing Then
					ImportCharacterSet = ""
				End If
				' A blank or missing name selects UTF-8. An unrecognised one, for example latin1,
				' falls to the platform default encoding in the Case Else branch.
				If ImportCharacterSet.Trim() = "" Then
					ImportCharacterSet = "utf8"
				End If
				ImportCharacterSet = ImportCharacterSet.Trim().ToLower()

				Select Case ImportCharacterSet
					Case "unicode"
						ImportEncoding = Encoding.Unicode
						Exit Select
					Case "default"
						ImportEncoding = Encoding.Default
						Exit Select
					Case "ansi"
						ImportEncoding = Encoding.Default
						Exit Select
					Case "ascii"
						ImportEncoding = Encoding.ASCII
						Exit Select
					Case "asc"
						ImportEncoding = Encoding.ASCII
						Exit Select
					Case "utf"
						ImportEncoding = Encoding.UTF8
						Exit Select
					Case "utf8"
						ImportEncoding = Encoding.UTF8
						Exit Select
					Case "utf7"
						ImportEncoding = Encoding.UTF7
						Exit Select
					Case "utf32"
						ImportEncoding = Encoding.UTF32
						Exit Select
					Case Else
						ImportEncoding = Encoding.Default
						Exit Select
				End Select
			Catch ex As Exception

			End Try
			Try
				If _SeparationCharacter Is Nothing Then
					_SeparationCharacter = ""
				End If
				' Only blanks are trimmed, so a tab separator is kept; a blank one leaves the comma
				' in effect.
				_SeparationCharacter = _SeparationCharacter.Trim(" "c)
				' Assigning the string to a Char keeps only its first character, so a value of two
				' semicolons becomes a single semicolon separator.
				If _SeparationCharacter <> "" Then
					SeparatorChar = _SeparationCharacter
				End If
			Catch ex As Exception

			End Try
			Try
				If _SellerPath Is Nothing Then
					_SellerPath = ""
				End If
				If _SellerPath <> "" Then
					LoadSeller(_SellerPath)
				End If
			Catch ex As Exception

			End Try

			Try
				If _BuyerPath Is Nothing Then
					_BuyerPath = ""
				End If
				If _BuyerPath <> "" Then
					LoadBuyer(_BuyerPath)
				End If
			Catch ex As Exception

			End Try
			Try
				If _delivertoPath Is Nothing Then
					_delivertoPath = ""
				End If
				If _delivertoPath <> "" Then
					Loaddeliverto(_delivertoPath)
				End If
			Catch ex As Exception

			End Try
			Try
				If _deliverfromPath Is Nothing Then
					_deliverfromPath = ""
				End If
				If _deliverfromPath <> "" Then
					Loaddeliverfrom(_deliverfromPath)
				End If
			Catch ex As Exception

			End Try

			Try
				If _ItemsPath Is Nothing Then
					_ItemsPath = ""
				End If
				If _ItemsPath <> "" Then
					LoadItems(_ItemsPath)
				End If
			Catch ex As Exception

			End Try

			Try
				If _TotalsPath Is Nothing Then
					_TotalsPath = ""
				End If
				If _TotalsPath <> "" Then
					LoadTotals(_TotalsPath)
				End If
			Catch ex As Exception

			End Try

			Try
				If _AllowancesPath Is Nothing Then
					_AllowancesPath = ""
				End If
				If _AllowancesPath <> "" Then
					LoadAllowances(_AllowancesPath)
				End If
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' The file is read only when the path contains a backslash and exists, so a bare name such
		''' as totals.csv or a forward-slash path is skipped without notice. An empty file does not
		''' reach PrepareTotals, so previously parsed totals stay in place.
		''' </summary>
		Public Sub LoadTotals(ByRef TPath As String)
			Try
				If TPath IsNot Nothing Then
					If TPath <> "" Then
						If TPath.Contains("\") Then
							If System.IO.File.Exists(TPath) Then
								Totals = System.IO.File.ReadAllText(TPath, Me.ImportEncoding)
								If Totals IsNot Nothing Then
									If Totals <> "" Then
										totalsPath = TPath

										PrepareTotals(Totals)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub
		''' <summary>
		''' Same guards as LoadTotals. The Allowances text is overwritten by the read even when it
		''' is empty, but the rows parsed earlier are only rebuilt for non-empty text.
		''' </summary>
		Public Sub LoadAllowances(ByRef IPath As String)
			Try
				If IPath IsNot Nothing Then
					If IPath <> "" Then
						If IPath.Contains("\") Then
							If System.IO.File.Exists(IPath) Then
								Allowances = System.IO.File.ReadAllText(IPath, Me.ImportEncoding)
								If Allowances IsNot Nothing Then
									If Allowances <> "" Then
										AllowancesPath = IPath

										PrepareAllowances(Allowances)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' Rebuilds the allowances map and rows from scratch on every call. A non-blank argument
		''' replaces the stored text; a blank or omitted one re-parses the text already stored.
		''' Blank lines are not skipped here; an empty line gives an empty array from SplitCsvLine
		''' and is therefore not stored.
		''' </summary>
		Public Sub PrepareAllowances(Optional ByRef _Allowances As String = "")
			Dim AllowancesLines As String() = New String(-1) {}
			Dim AllowancesDataSplit As String() = New String(-1) {}


			AllowancesMapping = New Dictionary(Of String, Integer)
			AllowancesData = New Dictionary(Of Integer, String())
			Try
				If _Allowances IsNot Nothing Then
					If _Allowances.Trim() <> "" Then
						Allowances = _Allowances
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If Allowances IsNot Nothing Then
					If Allowances.Trim() <> "" Then
						' Breaks are tried in the order CRLF, then CR, then LF, and only the first
						' kind found is used; in mixed text, such as CRLF lines plus a lone LF,
						' the LF stays inside a line. Text without any break leaves the array
						' empty.
						If Allowances.Contains(vbCrLf) Then
							AllowancesLines = Split(Allowances, vbCrLf)
						ElseIf Allowances.Contains(vbCr) Then
							AllowancesLines = Split(Allowances, vbCr)
						ElseIf Allowances.Contains(vbLf) Then
							AllowancesLines = Split(Allowances, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If AllowancesLines IsNot Nothing Then
					' With no line break the array is empty and this index throws; the final Catch
					' then leaves both map and rows empty, so a header-only file without a
					' trailing break yields nothing.
					If AllowancesLines(0) IsNot Nothing Then
						' Lines are HTML-decoded before splitting, so an entity such as &quot;
						' becomes a real quote character that the CSV parser then treats as
						' quoting.
						AllowancesLines(0) = System.Web.HttpUtility.HtmlDecode(AllowancesLines(0))
						AllowancesHeader = SplitCsvLine(AllowancesLines(0), SeparatorChar)

						If AllowancesHeader IsNot Nothing Then
							If AllowancesHeader.Length > 0 Then
								For i As Integer = 0 To AllowancesHeader.Length - 1
									Dim t As String = AllowancesHeader(i).Trim().ToLower()
									Try
										If t <> "" Then
											' A repeated header name makes Add throw and the inner
											' Catch skips it, so the first column with that name
											' wins. Example: headers Amount and " amount" both
											' reduce to amount, which maps to column 0.
											AllowancesMapping.Add(AllowancesHeader(i).Trim().ToLower(), i)
										End If
									Catch innerEx As Exception
									End Try
								Next
							End If
						End If

						' Rows are read only when the second line is non-blank. A header-only file
						' ending in a line break splits into the header and an empty string, so no
						' rows are stored.
						If AllowancesLines(1).Trim() <> "" Then
							For j As Integer = 1 To AllowancesLines.Length - 1
								AllowancesLines(j) = System.Web.HttpUtility.HtmlDecode(AllowancesLines(j))

								AllowancesDataSplit = SplitCsvLine(AllowancesLines(j), SeparatorChar)
								If AllowancesDataSplit IsNot Nothing Then
									If AllowancesDataSplit.Length > 0 Then
										Try
											' Key j is the line position, which is the row number
											' AllowanceItem expects; each j is unique, so Add does
											' not fail on duplicates here.
											AllowancesData.Add(j, AllowancesDataSplit)
										Catch innerEx As Exception
										End Try

									End If
								End If
							Next
						End If

					End If
				End If

			Catch

			End Try
		End Sub

		''' <summary>
		''' Same guards as LoadTotals: backslash in the path, existing file, non-empty text, then
		''' PrepareItems.
		''' </summary>
		Public Sub LoadItems(ByRef IPath As String)
			Try
				If IPath IsNot Nothing Then
					If IPath <> "" Then
						If IPath.Contains("\") Then
							If System.IO.File.Exists(IPath) Then
								Items = System.IO.File.ReadAllText(IPath, Me.ImportEncoding)
								If Items IsNot Nothing Then
									If Items <> "" Then
										ItemsPath = IPath

										PrepareItems(Items)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' Same guards as LoadTotals, feeding PrepareDeliverto.
		''' </summary>
		Public Sub Loaddeliverto(ByRef BPath As String)
			Try
				If BPath IsNot Nothing Then
					If BPath <> "" Then
						If BPath.Contains("\") Then
							If System.IO.File.Exists(BPath) Then
								deliverto = System.IO.File.ReadAllText(BPath, Me.ImportEncoding)
								If deliverto IsNot Nothing Then
									If deliverto <> "" Then
										delivertopath = BPath

										PrepareDeliverto(deliverto)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' Header comes from the first line and values from the second; later lines are ignored.
		''' The map is rebuilt on each call, but delivertoData is only replaced when a non-blank
		''' second line is present, otherwise the earlier array stays.
		''' </summary>
		Public Sub PrepareDeliverto(Optional ByRef _Deliverto As String = "")
			Dim delivertoLines() As String = New String(-1) {}

			delivertoMapping = New Dictionary(Of String, Integer)
			Try
				If _Deliverto IsNot Nothing Then
					If _Deliverto.Trim() <> "" Then
						deliverto = _Deliverto
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If deliverto IsNot Nothing Then
					If deliverto.Trim() <> "" Then
						If deliverto.Contains(vbCrLf) Then
							delivertoLines = Split(deliverto, vbCrLf)
						ElseIf deliverto.Contains(vbCr) Then
							delivertoLines = Split(deliverto, vbCr)
						ElseIf deliverto.Contains(vbLf) Then
							delivertoLines = Split(deliverto, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If delivertoLines IsNot Nothing Then
					If delivertoLines(0) IsNot Nothing Then
						' A blank first line leaves the freshly reset map empty, so every lookup
						' returns an empty string even when a data line is parsed.
						If delivertoLines(0).Trim() <> "" Then
							delivertoLines(0) = System.Web.HttpUtility.HtmlDecode(delivertoLines(0))
							delivertoHeader = SplitCsvLine(delivertoLines(0), SeparatorChar)

							If delivertoHeader IsNot Nothing Then
								If delivertoHeader.Length > 0 Then
									For i As Integer = 0 To delivertoHeader.Length - 1
										Dim t As String = delivertoHeader(i).Trim().ToLower()
										Try
											If t <> "" Then
												delivertoMapping.Add(delivertoHeader(i).Trim().ToLower(), i)
											End If
										Catch innerEx As Exception
										End Try
									Next
								End If
							End If
						End If

						' A one-line text with a trailing break gives an empty second line and no
						' data; without any break the earlier index already threw into the Catch.
						If delivertoLines(1).Trim() <> "" Then
							delivertoLines(1) = System.Web.HttpUtility.HtmlDecode(delivertoLines(1))

							delivertoData = SplitCsvLine(delivertoLines(1), SeparatorChar)
						End If
					End If
				End If

			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' Same guards as LoadTotals, feeding PrepareDeliverfrom.
		''' </summary>
		Public Sub Loaddeliverfrom(ByRef BPath As String)
			Try
				If BPath IsNot Nothing Then
					If BPath <> "" Then
						If BPath.Contains("\") Then
							If System.IO.File.Exists(BPath) Then
								deliverfrom = System.IO.File.ReadAllText(BPath, Me.ImportEncoding)
								If deliverfrom IsNot Nothing Then
									If deliverfrom <> "" Then
										deliverfrompath = BPath

										PrepareDeliverfrom(deliverfrom)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub
		''' <summary>
		''' Mirrors PrepareDeliverto step for step, filling the deliver-from header, map and data
		''' array.
		''' </summary>
		Public Sub PrepareDeliverfrom(Optional ByRef _Deliverfrom As String = "")
			Dim deliverfromLines() As String = New String(-1) {}

			deliverfromMapping = New Dictionary(Of String, Integer)
			Try
				If _Deliverfrom IsNot Nothing Then
					If _Deliverfrom.Trim() <> "" Then
						deliverfrom = _Deliverfrom
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If deliverfrom IsNot Nothing Then
					If deliverfrom.Trim() <> "" Then
						If deliverfrom.Contains(vbCrLf) Then
							deliverfromLines = Split(deliverfrom, vbCrLf)
						ElseIf deliverfrom.Contains(vbCr) Then
							deliverfromLines = Split(deliverfrom, vbCr)
						ElseIf deliverfrom.Contains(vbLf) Then
							deliverfromLines = Split(deliverfrom, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If deliverfromLines IsNot Nothing Then
					If deliverfromLines(0) IsNot Nothing Then
						If deliverfromLines(0).Trim() <> "" Then
							deliverfromLines(0) = System.Web.HttpUtility.HtmlDecode(deliverfromLines(0))
							deliverfromHeader = SplitCsvLine(deliverfromLines(0), SeparatorChar)

							If deliverfromHeader IsNot Nothing Then
								If deliverfromHeader.Length > 0 Then
									For i As Integer = 0 To deliverfromHeader.Length - 1
										Dim t As String = deliverfromHeader(i).Trim().ToLower()
										Try
											If t <> "" Then
												deliverfromMapping.Add(deliverfromHeader(i).Trim().ToLower(), i)
											End If
										Catch innerEx As Exception
										End Try
									Next
								End If
							End If
						End If

						If deliverfromLines(1).Trim() <> "" Then
							deliverfromLines(1) = System.Web.HttpUtility.HtmlDecode(deliverfromLines(1))

							deliverfromData = SplitCsvLine(deliverfromLines(1), SeparatorChar)
						End If
					End If
				End If

			Catch ex As Exception

			End Try
		End Sub



		''' <summary>
		''' Same guards as LoadTotals, feeding PrepareBuyer.
		''' </summary>
		Public Sub LoadBuyer(ByRef BPath As String)
			Try
				If BPath IsNot Nothing Then
					If BPath <> "" Then
						If BPath.Contains("\") Then
							If System.IO.File.Exists(BPath) Then
								Buyer = System.IO.File.ReadAllText(BPath, Me.ImportEncoding)
								If Buyer IsNot Nothing Then
									If Buyer <> "" Then
										BuyerPath = BPath

										PrepareBuyer(Buyer)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub
		''' <summary>
		''' Same guards as LoadTotals, feeding PrepareSeller.
		''' </summary>
		Public Sub LoadSeller(ByRef SPath As String)
			Try
				If SPath IsNot Nothing Then
					If SPath <> "" Then
						If SPath.Contains("\") Then
							If System.IO.File.Exists(SPath) Then
								Seller = System.IO.File.ReadAllText(SPath, Me.ImportEncoding)
								If Seller IsNot Nothing Then
									If Seller <> "" Then
										SellerPath = SPath

										PrepareSeller(Seller)
									End If
								End If
							End If
						End If
					End If
				End If
			Catch ex As Exception

			End Try
		End Sub


		''' <summary>
		''' Single-record parsing like PrepareDeliverto, with two differences: the first line is
		''' used even when blank, and header names are added without an inner Try.
		''' </summary>
		Public Sub PrepareTotals(Optional ByRef _Totals As String = "")
			Dim TotalsLines() As String = New String(-1) {}

			TotalsMapping = New Dictionary(Of String, Integer)
			Try
				If _Totals IsNot Nothing Then
					If _Totals.Trim() <> "" Then
						Totals = _Totals
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If Totals IsNot Nothing Then
					If Totals.Trim() <> "" Then
						If Totals.Contains(vbCrLf) Then
							TotalsLines = Split(Totals, vbCrLf)
						ElseIf Totals.Contains(vbCr) Then
							TotalsLines = Split(Totals, vbCr)
						ElseIf Totals.Contains(vbLf) Then
							TotalsLines = Split(Totals, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If TotalsLines IsNot Nothing Then
					If TotalsLines(0) IsNot Nothing Then
						TotalsLines(0) = System.Web.HttpUtility.HtmlDecode(TotalsLines(0))
						TotalsHeader = SplitCsvLine(TotalsLines(0), SeparatorChar)

						If TotalsHeader IsNot Nothing Then
							If TotalsHeader.Length > 0 Then
								For i As Integer = 0 To TotalsHeader.Length - 1
									Dim t As String = TotalsHeader(i).Trim().ToLower()
									If t <> "" Then
										' A repeated header name throws out of the loop to the
										' final Catch, so the map keeps only names before the
										' duplicate and the data line is not parsed. Example:
										' headers net, tax, Net map net and tax, and TotalsData
										' keeps its earlier value.
										TotalsMapping.Add(TotalsHeader(i).Trim().ToLower(), i)
									End If
								Next
							End If
						End If
					End If

					' Only the line after the header is read; any further lines are ignored.
					If TotalsLines(1).Trim() <> "" Then
						TotalsLines(1) = System.Web.HttpUtility.HtmlDecode(TotalsLines(1))
						TotalsData = SplitCsvLine(TotalsLines(1), SeparatorChar)

					End If
				End If

			Catch
			End Try
		End Sub


		''' <summary>
		''' Break apart a Quoted CSV line (also checks for unquoted)
		''' </summary>
		Public Function SplitCsvLine(ByVal line As String, Optional ByVal seperationChar As Char = ","C) As String()
			Dim _retval As String() = New String(-1) {}
			Try
				' TextFieldParser handles quoted fields, so the line a,"b,c",d gives three cells:
				' a, then b,c, then d. Only the first record is read, which is enough because
				' callers pass single lines.
				Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(New IO.StringReader(line))
					parser.SetDelimiters(New String() {seperationChar.ToString()})
					parser.HasFieldsEnclosedInQuotes = True
					' An empty line has no data and yields an empty array, which the Prepare
					' methods treat as no row.
					If Not parser.EndOfData Then
						_retval = parser.ReadFields()
						_retval = CleanQuotesArray(_retval)
						Return _retval
					End If
					Return New String(-1) {}
				End Using
			Catch ex As Exception
				' The parser throws on a malformed line such as a,"b,c with an unclosed quote. The
				' fallback splits at every separator, giving a, "b and c, and CleanQuotes keeps "b
				' as it is because it does not both start and end with a quote.
				Try
					_retval = line.Split(New [Char]() {seperationChar})
					_retval = CleanQuotesArray(_retval)
					Return _retval
				Catch exx As Exception
					' A Nothing line ends here, since both the StringReader and Split fail, so the
					' result is an empty array.
					Return New String(-1) {}
				End Try

			End Try
		End Function

		''' <summary>
		''' Works like PrepareAllowances but skips blank lines explicitly, and j still advances past
		''' them, so row keys follow line positions rather than a running count. Example: header,
		''' row, blank line, row gives keys 1 and 3 while LineItemCount is 2.
		''' </summary>
		Public Sub PrepareItems(Optional ByRef _Items As String = "")
			Dim ItemsLines As String() = New String(-1) {}
			Dim ItemsDataSplit As String() = New String(-1) {}


			ItemsMapping = New Dictionary(Of String, Integer)
			ItemsData = New Dictionary(Of Integer, String())
			Try
				If _Items IsNot Nothing Then
					If _Items.Trim() <> "" Then
						Items = _Items
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If Items IsNot Nothing Then
					If Items.Trim() <> "" Then
						If Items.Contains(vbCrLf) Then
							ItemsLines = Split(Items, vbCrLf)
						ElseIf Items.Contains(vbCr) Then
							ItemsLines = Split(Items, vbCr)
						ElseIf Items.Contains(vbLf) Then
							ItemsLines = Split(Items, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If ItemsLines IsNot Nothing Then
					If ItemsLines(0) IsNot Nothing Then
						ItemsLines(0) = System.Web.HttpUtility.HtmlDecode(ItemsLines(0))
						ItemsHeader = SplitCsvLine(ItemsLines(0), SeparatorChar)

						If ItemsHeader IsNot Nothing Then
							If ItemsHeader.Length > 0 Then
								For i As Integer = 0 To ItemsHeader.Length - 1
									Dim t As String = ItemsHeader(i).Trim().ToLower()
									Try
										If t <> "" Then
											ItemsMapping.Add(ItemsHeader(i).Trim().ToLower(), i)
										End If
									Catch innerEx As Exception
									End Try
								Next
							End If
						End If

						If ItemsLines(1).Trim() <> "" Then
							For j As Integer = 1 To ItemsLines.Length - 1
								' Blank lines, including the empty string left by a trailing line
								' break, are skipped before decoding and parsing.
								If ItemsLines(j).Trim() <> "" Then
									ItemsLines(j) = System.Web.HttpUtility.HtmlDecode(ItemsLines(j))
									ItemsDataSplit = SplitCsvLine(ItemsLines(j), SeparatorChar)
									If ItemsDataSplit IsNot Nothing Then
										If ItemsDataSplit.Length > 0 Then
											Try
												ItemsData.Add(j, ItemsDataSplit)
											Catch innerEx As Exception
											End Try
										End If
									End If
								End If
							Next
						End If

					End If
				End If

			Catch

			End Try
		End Sub
		''' <summary>
		''' Counts stored rows, not the highest key; when blank lines left gaps the two differ.
		''' </summary>
		Public ReadOnly Property LineItemCount() As Integer
			Get
				Dim item As Integer = 0
				If ItemsData IsNot Nothing AndAlso ItemsData.Count > 0 Then
					item = ItemsData.Count
				End If
				Return item
			End Get
		End Property

		Public ReadOnly Property AllowanceItemCount() As Integer
			Get
				Dim item As Integer = 0
				If AllowancesData IsNot Nothing AndAlso AllowancesData.Count > 0 Then
					item = AllowancesData.Count
				End If
				Return item
			End Get
		End Property

		''' <summary>
		''' Default property, so an instance can be indexed as obj(name, line). Line is a row key
		''' from PrepareItems, where 1 is the first line after the header. Unknown names, missing
		''' lines and rows too short for the column all give an empty string; found values are
		''' trimmed and then passed through replaceCRLFrevert.
		''' </summary>
		Default Public ReadOnly Property LineItem(ByVal ItemName As String, ByVal Line As Integer) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If ItemsData.ContainsKey(Line) Then
					If ItemsMapping.ContainsKey(ItemName) Then
						pos = ItemsMapping(ItemName)
						If pos > -1 Then
							Dim rt As String = ""
							Try
								Dim RawArray As String() = ItemsData(Line)
								' A row with fewer cells than the header position throws here, and
								' the Catch leaves rVal empty.
								rt = RawArray(pos)
								If rt Is Nothing Then
									rt = ""
								End If
								rt = rt.Trim()
								rVal = rt
							Catch ex As Exception
							End Try
						End If
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
		End Property

		''' <summary>
		''' Decodes HTML entities once more on top of the decode done at parse time, but the decoded
		''' text is returned only when it contains one of the three line-break entities. Otherwise
		''' the original value comes back, so a&amp;amp;b stays a&amp;amp;b, while a&amp;amp;#xA;b
		''' decodes to a&amp;#xA;b and is then returned with a real LF. On Error Resume Next means
		''' any failure returns the last value assigned, at least the input.
		''' </summary>
		Private Function replaceCRLFrevert(Datastr As String) As String
			' The input is the default result; the later assignments replace it only after a
			' replacement has been made.
			replaceCRLFrevert = Datastr
			On Error Resume Next
			If Datastr IsNot Nothing Then
				If Datastr <> "" Then
					Datastr = System.Web.HttpUtility.HtmlDecode(Datastr)
					If Datastr.Contains("&#xD;&#xA;") Then
						Datastr = Replace(Datastr, "&#xD;&#xA;", vbCrLf)
						replaceCRLFrevert = Datastr
					End If
					If Datastr.Contains("&#xA;") Then
						Datastr = Replace(Datastr, "&#xA;", vbLf)
						replaceCRLFrevert = Datastr
					End If
					If Datastr.Contains("&#xD;") Then
						Datastr = Replace(Datastr, "&#xD;", vbCr)
						replaceCRLFrevert = Datastr
					End If
				End If
			End If
			Err.Clear()
		End Function

		''' <summary>
		''' Same lookup rules as LineItem, against the allowances map and rows; it is not the
		''' default property, so callers must name it.
		''' </summary>
		Public ReadOnly Property AllowanceItem(ByVal ItemName As String, ByVal Line As Integer) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If AllowancesData.ContainsKey(Line) Then
					If AllowancesMapping.ContainsKey(ItemName) Then
						pos = AllowancesMapping(ItemName)
						If pos > -1 Then
							Dim rt As String = ""
							Try
								Dim RawArray As String() = AllowancesData(Line)
								rt = RawArray(pos)
								If rt Is Nothing Then
									rt = ""
								End If
								rt = rt.Trim()
								rVal = rt
							Catch ex As Exception
							End Try
						End If
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
		End Property

		''' <summary>
		''' Single-record parse for the buyer section, following the same steps and edge cases as
		''' PrepareDeliverto.
		''' </summary>
		Public Sub PrepareBuyer(Optional ByRef _Buyer As String = "")
			Dim BuyerLines() As String = New String(-1) {}


			BuyerMapping = New Dictionary(Of String, Integer)
			Try
				If _Buyer IsNot Nothing Then
					If _Buyer.Trim() <> "" Then
						Buyer = _Buyer
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If Buyer IsNot Nothing Then
					If Buyer.Trim() <> "" Then
						If Buyer.Contains(vbCrLf) Then
							BuyerLines = Split(Buyer, vbCrLf)
						ElseIf Buyer.Contains(vbCr) Then
							BuyerLines = Split(Buyer, vbCr)
						ElseIf Buyer.Contains(vbLf) Then
							BuyerLines = Split(Buyer, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If BuyerLines IsNot Nothing Then
					If BuyerLines(0) IsNot Nothing Then
						If BuyerLines(0).Trim() <> "" Then
							BuyerLines(0) = System.Web.HttpUtility.HtmlDecode(BuyerLines(0))
							BuyerHeader = SplitCsvLine(BuyerLines(0), SeparatorChar)

							If BuyerHeader IsNot Nothing Then
								If BuyerHeader.Length > 0 Then
									For i As Integer = 0 To BuyerHeader.Length - 1
										Dim t As String = BuyerHeader(i).Trim().ToLower()
										Try
											If t <> "" Then
												BuyerMapping.Add(BuyerHeader(i).Trim().ToLower(), i)
											End If
										Catch innerEx As Exception
										End Try
									Next
								End If
							End If
						End If

						If BuyerLines(1).Trim() <> "" Then
							BuyerLines(1) = System.Web.HttpUtility.HtmlDecode(BuyerLines(1))

							BuyerData = SplitCsvLine(BuyerLines(1), SeparatorChar)
						End If
					End If
				End If

			Catch ex As Exception

			End Try
		End Sub


		''' <summary>
		''' The getter returns the trimmed, decoded cell for a header name, or an empty string when
		''' the name, the data line or the column is missing. The setter writes into TotalsData in
		''' memory only; nothing goes back to the file.
		''' </summary>
		Public Property TotalsItem(ByVal ItemName As String) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If TotalsMapping.ContainsKey(ItemName) Then
					pos = TotalsMapping(ItemName)
					If pos > -1 Then
						Dim rt As String = ""
						Try
							If TotalsData IsNot Nothing Then
								If TotalsData.Length > 0 Then
									rt = TotalsData(pos)
									If rt Is Nothing Then
										rt = ""
									End If
									rt = rt.Trim()
									rVal = rt
								End If
							End If
						Catch ex As Exception
						End Try
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
			Set
				Dim pos As Integer = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If

				If value Is Nothing Then
					value = ""
				End If
				value = value.Trim()
				' A blank value is ignored, so this setter cannot clear a cell; an unknown name is
				' ignored as well.
				If value = "" Then
					Exit Property
				End If

				ItemName = ItemName.Trim().ToLower()
				If TotalsMapping.ContainsKey(ItemName) Then
					pos = TotalsMapping(ItemName)
					If pos > -1 Then
						Try
							If TotalsData IsNot Nothing Then
								If TotalsData.Length > 0 Then
									' A column past the end of the data line is ignored. Example:
									' with three header names and a data line of two cells,
									' setting the third name leaves TotalsData unchanged.
									If TotalsData.Length > pos Then
										TotalsData(pos) = value
									End If
								End If
							End If
						Catch ex As Exception
						End Try
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' Same get and set rules as TotalsItem, against the buyer map and BuyerData; an
		''' out-of-range column in the getter is caught and gives an empty string.
		''' </summary>
		Public Property BuyerItem(ByVal ItemName As String) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If BuyerMapping.ContainsKey(ItemName) Then
					pos = BuyerMapping(ItemName)
					If pos > -1 Then
						Dim rt As String = ""
						Try
							rt = BuyerData(pos)
							If rt Is Nothing Then
								rt = ""
							End If
							rt = rt.Trim()
							rVal = rt
						Catch ex As Exception
						End Try
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
			Set
				Dim pos As Integer = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If

				If value Is Nothing Then
					value = ""
				End If
				value = value.Trim()
				If value = "" Then
					Exit Property
				End If

				ItemName = ItemName.Trim().ToLower()
				If BuyerMapping.ContainsKey(ItemName) Then
					pos = BuyerMapping(ItemName)
					If pos > -1 Then
						Try
							If BuyerData IsNot Nothing Then
								If BuyerData.Length > 0 Then
									If BuyerData.Length > pos Then
										BuyerData(pos) = value
									End If
								End If
							End If
						Catch ex As Exception
						End Try
					End If
				End If
			End Set
		End Property


		''' <summary>
		''' Same get and set rules as TotalsItem, against the deliver-to map and delivertoData.
		''' </summary>
		Public Property DeliverToItem(ByVal ItemName As String) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If delivertoMapping.ContainsKey(ItemName) Then
					pos = delivertoMapping(ItemName)
					If pos > -1 Then
						Dim rt As String = ""
						Try
							rt = delivertoData(pos)
							If rt Is Nothing Then
								rt = ""
							End If
							rt = rt.Trim()
							rVal = rt
						Catch ex As Exception
						End Try
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
			Set
				Dim pos As Integer = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If

				If value Is Nothing Then
					value = ""
				End If
				value = value.Trim()
				If value = "" Then
					Exit Property
				End If

				ItemName = ItemName.Trim().ToLower()
				If delivertoMapping.ContainsKey(ItemName) Then
					pos = delivertoMapping(ItemName)
					If pos > -1 Then
						Try
							If delivertoData IsNot Nothing Then
								If delivertoData.Length > 0 Then
									If delivertoData.Length > pos Then
										delivertoData(pos) = value
									End If
								End If
							End If
						Catch ex As Exception
						End Try
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' Same get and set rules as TotalsItem, against the deliver-from map and deliverfromData.
		''' </summary>
		Public Property DeliverFromItem(ByVal ItemName As String) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If deliverfromMapping.ContainsKey(ItemName) Then
					pos = deliverfromMapping(ItemName)
					If pos > -1 Then
						Dim rt As String = ""
						Try
							rt = deliverfromData(pos)
							If rt Is Nothing Then
								rt = ""
							End If
							rt = rt.Trim()
							rVal = rt
						Catch ex As Exception
						End Try
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
			Set
				Dim pos As Integer = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If

				If value Is Nothing Then
					value = ""
				End If
				value = value.Trim()
				If value = "" Then
					Exit Property
				End If

				ItemName = ItemName.Trim().ToLower()
				If deliverfromMapping.ContainsKey(ItemName) Then
					pos = deliverfromMapping(ItemName)
					If pos > -1 Then
						Try
							If deliverfromData IsNot Nothing Then
								If deliverfromData.Length > 0 Then
									If deliverfromData.Length > pos Then
										deliverfromData(pos) = value
									End If
								End If
							End If
						Catch ex As Exception
						End Try
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' Same get and set rules as TotalsItem, against the seller map and SellerData.
		''' </summary>
		Public Property SellerItem(ByVal ItemName As String) As String
			Get
				Dim pos As Integer
				Dim rVal As String = ""
				pos = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If
				ItemName = ItemName.Trim().ToLower()
				If SellerMapping.ContainsKey(ItemName) Then
					pos = SellerMapping(ItemName)
					If pos > -1 Then
						Dim rt As String = ""
						Try
							rt = SellerData(pos)
							If rt Is Nothing Then
								rt = ""
							End If
							rt = rt.Trim()
							rVal = rt
						Catch ex As Exception
						End Try
					End If
				End If
				Return replaceCRLFrevert(rVal)
			End Get
			Set
				Dim pos As Integer = -1
				If ItemName Is Nothing Then
					ItemName = ""
				End If

				If value Is Nothing Then
					value = ""
				End If
				value = value.Trim()
				If value = "" Then
					Exit Property
				End If

				ItemName = ItemName.Trim().ToLower()
				If SellerMapping.ContainsKey(ItemName) Then
					pos = SellerMapping(ItemName)
					If pos > -1 Then
						Try
							If SellerData IsNot Nothing Then
								If SellerData.Length > 0 Then
									If SellerData.Length > pos Then
										SellerData(pos) = value
									End If
								End If
							End If
						Catch ex As Exception
						End Try
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' Unlike the other single-record sections, header and data are parsed first and the map is
		''' built afterwards from SellerHeader. If the first line is blank, SellerHeader keeps its
		''' earlier value, so the map is rebuilt from the previous header.
		''' </summary>
		Public Sub PrepareSeller(Optional ByRef _Seller As String = "")
			Dim SellerLines() As String = New String(-1) {}

			SellerMapping = New Dictionary(Of String, Integer)
			Try
				If _Seller IsNot Nothing Then
					If _Seller.Trim() <> "" Then
						Seller = _Seller
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If Seller IsNot Nothing Then
					If Seller.Trim() <> "" Then
						If Seller.Contains(vbCrLf) Then
							SellerLines = Split(Seller, vbCrLf)
						ElseIf Seller.Contains(vbCr) Then
							SellerLines = Split(Seller, vbCr)
						ElseIf Seller.Contains(vbLf) Then
							SellerLines = Split(Seller, vbLf)
						End If
					End If
				End If
			Catch ex As Exception

			End Try

			Try
				If SellerLines IsNot Nothing Then
					If SellerLines(0) IsNot Nothing Then
						If SellerLines(0).Trim() <> "" Then
							SellerLines(0) = System.Web.HttpUtility.HtmlDecode(SellerLines(0))
							SellerHeader = SplitCsvLine(SellerLines(0), SeparatorChar)

						End If
					End If
					' A header-only file ending in a line break gives an empty second line, so
					' SellerData keeps its earlier value while the map is still built below.
					If SellerLines(1) IsNot Nothing Then
						If SellerLines(1).Trim() <> "" Then
							SellerLines(1) = System.Web.HttpUtility.HtmlDecode(SellerLines(1))
							SellerData = SplitCsvLine(SellerLines(1), SeparatorChar)

						End If
					End If

					' SellerHeader starts as an empty array, so before any header has been parsed
					' this loop adds nothing; duplicate names are skipped by the inner Catch and
					' the first one wins.
					If SellerHeader.Length > 0 Then
						For i As Integer = 0 To SellerHeader.Length - 1
							Dim t As String = SellerHeader(i).Trim().ToLower()
							Try
								If t <> "" Then
									SellerMapping.Add(SellerHeader(i).Trim().ToLower(), i)
								End If
							Catch innerEx As Exception
							End Try
						Next
					End If
				End If
			Catch ex As Exception
			End Try
		End Sub

		''' <summary>
		''' Builds a new array of the same length with each cell passed through CleanQuotes; a
		''' Nothing input returns Nothing.
		''' </summary>
		Private Function CleanQuotesArray(fields As String()) As String()
			If fields Is Nothing Then
				Return Nothing
			End If
			Dim retval As String() = New [String](fields.Length - 1) {}
			For i As Integer = 0 To fields.Length - 1
				retval(i) = CleanQuotes(fields(i))
			Next
			Return retval
		End Function

		''' <summary>
		''' Whatever the count of quotes, a cell that both starts and ends with a quote loses one
		''' quote at each end. Examples: "abc" becomes abc, "a""b" becomes a""b with its inner
		''' quotes kept, and a"b is returned as it is. A Nothing cell comes back as an empty string.
		''' </summary>
		Private Function CleanQuotes(input As String) As String
			If input Is Nothing Then
				input = ""
			End If
			If Not input.Contains("""") Then
				Return input
			End If
			Dim looking As Char = """"c
			Dim found As Integer = 0
			For Each q As Char In input
				If q = looking Then

					found += 1
				End If
			Next

			If found = 2 AndAlso input.StartsWith(looking) AndAlso input.EndsWith(looking) Then
				Return input.Substring(1, input.Length - 2)
			Else
				If input.StartsWith(looking) AndAlso input.EndsWith(looking) Then
					Return input.Substring(1, input.Length - 2)
				Else
					Return input
				End If
			End If
		End Function
	End Class
End Namespace
