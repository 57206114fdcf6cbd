Imports AlviNia

Public Class CsvImporterTests

    ' csvimporter loads only paths that hold a backslash; MONO_IOMAP=all maps them here.
    Private Shared Function WinPath(name As String, content As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "csv" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim p As String = Path.Combine(dir, name)
        File.WriteAllText(p, content)
        Return p.Replace("/", "\")
    End Function

    <Fact>
    Public Sub LoadsFilesAndReadsValuesByColumnAndLine()
        Dim seller As String = WinPath("seller.csv", "Name;City" & vbCrLf & "Acme GmbH;Berlin" & vbCrLf)
        Dim items As String = WinPath("items.csv", "ItemName;Quantity;Description" & vbCrLf &
                                      "Bolt;10;""steel; M8""" & vbCrLf & "Nut;20;brass" & vbCrLf)
        Dim totals As String = WinPath("totals.csv", "GrandTotal,Currency" & vbLf & "42.50,EUR" & vbLf)
        Dim none As String = ""

        Dim csv As New csvimporter(seller, none, items, none, none, ";")
        Assert.Equal("Acme GmbH", csv.SellerItem("name"))
        Assert.Equal("Berlin", csv.SellerItem(" CITY "))
        Assert.Equal(2, csv.LineItemCount)
        Assert.Equal("Bolt", csv("ItemName", 1))
        Assert.Equal("steel; M8", csv("Description", 1))
        Assert.Equal("20", csv("quantity", 2))
        Assert.Equal("", csv("NoSuchColumn", 1))
        Assert.Equal("", csv("ItemName", 3))
        ' a tab separator is kept
        Dim tabbed As New csvimporter(WinPath("s.csv", "Name" & vbTab & "City" & vbCrLf & "Acme GmbH" & vbTab & "Berlin"), none, none, none, none, vbTab)
        Assert.Equal("Berlin", tabbed.SellerItem("city"))
        ' preparing again without text parses the stored texts: items keep their own rows beside
        ' an allowances file, and the seller text is split once more
        Dim both As New csvimporter(seller, none, items, none, WinPath("allowances.csv", "Reason;Amount" & vbCrLf & "Rabatt;5" & vbCrLf), ";")
        both.PrepareItems()
        both.PrepareSeller()
        Assert.Equal("Bolt", both("ItemName", 1))
        Assert.Equal("Rabatt", both.AllowanceItem("Reason", 1))
        Assert.Equal("Acme GmbH", both.SellerItem("name"))

        ' totals use their own separator: the comma of the parameterless route
        Dim t As New csvimporter()
        t.LoadTotals(totals)
        Assert.Equal("42.50", t.TotalsItem("grandtotal"))
        Assert.Equal("EUR", t.TotalsItem("Currency"))
    End Sub

    <Fact>
    Public Sub MalformedLineFallsBackToPlainSplit()
        Dim csv As New csvimporter()
        ' an unbalanced quote makes the parser give up; the line is split on the separator
        Dim fields As String() = csv.SplitCsvLine("a,""b,c", ","c)
        Assert.Equal(3, fields.Length)
        Assert.Equal("a", fields(0))
        Assert.Equal("c", fields(2))
        Assert.Empty(csv.SplitCsvLine("", ","c))
    End Sub

    <Fact>
    Public Sub PathWithoutBackslashOrMissingFileLoadsNothing()
        Dim items As String = WinPath("items.csv", "ItemName" & vbCrLf & "Bolt" & vbCrLf)
        Dim csv As New csvimporter()
        csv.LoadItems(items.Replace("\", "/"))
        Assert.Equal(0, csv.LineItemCount)
        csv.LoadItems(items.Replace("items.csv", "missing.csv"))
        Assert.Equal(0, csv.LineItemCount)
        csv.LoadItems(items)
        Assert.Equal(1, csv.LineItemCount)
    End Sub
End Class
