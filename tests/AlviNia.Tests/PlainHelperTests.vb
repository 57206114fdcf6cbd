Imports System.Globalization
Imports System.Threading

Public Class PlainHelperTests

    <Fact>
    Public Sub NumbersUnderCommaDecimalCulture()
        Dim before As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal(1234.5, AlviNia.PlainHelper.Str2Double("1234.5", False))
            Assert.Equal(1234.5, AlviNia.PlainHelper.Str2Double("1.234,5"))
            Assert.Equal("1234.50", AlviNia.PlainHelper.Double2Str(1234.5, 2))
            Assert.Throws(Of FormatException)(Function() AlviNia.PlainHelper.Str2Double("12 EUR x"))
        Finally
            Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

End Class
