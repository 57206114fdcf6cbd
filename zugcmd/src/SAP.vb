Imports System.Text

''' <summary>
''' The -a mode: reads a text file of records and builds the invoice through the library's CSV
''' route. The file has no header line: its first record holds the master data in the columns
''' that StammdatenHeader names, every further record one line item in the columns that
''' PostenHeader names. Blank lines are skipped. The column names are those of the CSV files of
''' the CSV import (Totals.csv names as they are, Seller.csv, Buyer.csv, deliverto.csv and deliverfrom.csv
''' names after "seller.", "buyer.", "deliverto." or "deliverfrom."), and the records use the
''' separator of the headers (";" if StammdatenHeader holds one, else ","). The records are
''' written into temporary CSV files that XML.ImportCSV reads, and SaveXML writes the invoice
''' with XML.SaveXML, so the library's rules and licence check apply unchanged.
''' </summary>
Class SAP

    ''' <summary>
    ''' Column prefixes of the master-data record and the CSV file each one goes to; a name
    ''' without one of these prefixes is a Totals.csv column.
    ''' </summary>
    Private Shared ReadOnly Sections As String() = {"seller.", "buyer.", "deliverto.", "deliverfrom."}

    Private LicenseKey As String = ""
    Private Invoice As AlviNia.XML = Nothing

    ''' <summary>
    ''' Why the last ImportASCII or SaveXML failed; "" after a success.
    ''' </summary>
    Public LastError As String = ""

    Public Sub New(ByVal LicenseKey As String)
        If LicenseKey Is Nothing Then
            LicenseKey = ""
        End If
        Me.LicenseKey = LicenseKey
    End Sub

    Public Function ImportASCII(ByVal FilePath As String, ByVal StammdatenHeader As String, ByVal PostenHeader As String) As Boolean
        Dim tempFiles As New List(Of String)
        LastError = ""
        Invoice = Nothing
        Try
            If FilePath Is Nothing OrElse Not IO.File.Exists(FilePath) Then
                LastError = "File not found: " & FilePath
                Return False
            End If
            If StammdatenHeader Is Nothing OrElse StammdatenHeader.Trim() = "" OrElse PostenHeader Is Nothing OrElse PostenHeader.Trim() = "" Then
                LastError = "No column headers for the master-data and line-item records"
                Return False
            End If

            Dim separator As String = If(StammdatenHeader.Contains(";"), ";", ",")
            Dim records As New List(Of String)
            For Each line As String In ReadText(FilePath).Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                If line.Trim() <> "" Then
                    records.Add(line)
                End If
            Next
            If records.Count < 2 Then
                LastError = "A master-data record and at least one line-item record are needed in: " & FilePath
                Return False
            End If

            ' Each CSV file gets the master-data record unchanged, under a header that names only
            ' its own columns; the importer skips columns without a name. Index 4 is Totals.csv.
            Dim names As String() = New AlviNia.csvimporter().SplitCsvLine(StammdatenHeader.Trim(), separator)
            Dim paths(Sections.Length) As String
            For s As Integer = 0 To Sections.Length
                Dim header(names.Length - 1) As String
                Dim found As Boolean = False
                For c As Integer = 0 To names.Length - 1
                    Dim name As String = names(c).Trim()
                    Dim owner As Integer = Sections.Length
                    For k As Integer = 0 To Sections.Length - 1
                        If name.ToLower().StartsWith(Sections(k)) Then
                            owner = k
                            name = name.Substring(Sections(k).Length)
                        End If
                    Next
                    header(c) = If(owner = s, name, "")
                    found = found Or owner = s
                Next
                paths(s) = If(found, WriteTemp(String.Join(separator, header) & vbCrLf & records(0), tempFiles), "")
            Next
            Dim items As String = WriteTemp(PostenHeader.Trim() & vbCrLf & String.Join(vbCrLf, records.Skip(1)), tempFiles)
            Dim allowances As String = ""

            Invoice = New AlviNia.XML(LicenseKey)
            If Not Invoice.ImportCSV(paths(0), paths(1), items, paths(4), allowances, separator, "utf8", paths(2), paths(3)) Then
                LastError = "Could not import " & FilePath & ": " & Invoice.Last_Error
                Invoice = Nothing
                Return False
            End If
            Return True
        Catch ex As Exception
            LastError = "Could not import " & FilePath & ": " & ex.Message
            Invoice = Nothing
            Return False
        Finally
            For Each tempFile As String In tempFiles
                Try
                    IO.File.Delete(tempFile)
                Catch ex As Exception
                End Try
            Next
        End Try
    End Function

    ''' <summary>
    ''' Writes the invoice read by ImportASCII. UseASCII goes to the library's UseASIIOnSave; an
    ''' empty LicenseKey means the key given to New. The library's licence check decides whether
    ''' anything is written.
    ''' </summary>
    Public Function SaveXML(ByVal XMLPath As String, ByVal UseASCII As Boolean, ByVal LicenseKey As String) As Boolean
        LastError = ""
        Try
            If Invoice Is Nothing Then
                LastError = "No invoice imported"
                Return False
            End If
            If LicenseKey Is Nothing OrElse LicenseKey.Trim() = "" Then
                LicenseKey = Me.LicenseKey
            End If
            Invoice.UseASIIOnSave = UseASCII
            If Invoice.SaveXML(XMLPath, LicenseKey) AndAlso IO.File.Exists(XMLPath) Then
                Return True
            End If
            LastError = Invoice.Last_Error
            If LastError Is Nothing OrElse LastError.Trim() = "" Then
                LastError = XMLPath & " was not written"
            End If
            Return False
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' UTF-8 (with or without byte order mark) if the bytes are valid UTF-8, else the system code
    ''' page.
    ''' </summary>
    Private Shared Function ReadText(ByVal FilePath As String) As String
        Dim bytes As Byte() = IO.File.ReadAllBytes(FilePath)
        Try
            Return New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))
        Catch ex As DecoderFallbackException
            Return Encoding.Default.GetString(bytes)
        End Try
    End Function

    ''' <summary>
    ''' The library's CSV loaders take only paths that hold a backslash (csvimporter.LoadTotals),
    ''' so the temp folder gets one at its end, as DoWork does for its temporary XML.
    ''' </summary>
    Private Shared Function WriteTemp(ByVal Text As String, ByVal TempFiles As List(Of String)) As String
        Dim folder As String = IO.Path.GetTempPath()
        If Not folder.EndsWith("\") Then
            folder = folder & "\"
        End If
        Dim tempFile As String = folder & "zugcmd_" & Guid.NewGuid().ToString("N") & ".csv"
        TempFiles.Add(tempFile)
        IO.File.WriteAllText(tempFile, Text, Encoding.UTF8)
        Return tempFile
    End Function

End Class
