Public Class INIDateiTests

    <Fact>
    Public Sub WritesFlushesAndReadsBack()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        Try
            Dim ini As New AlviNia.INIDatei(path, False, False, Nothing)
            ini.WertSchreiben("Certificate", "TSAURL", "none", "")
            ini.WertSchreiben("Settings", "SignPage", "3", "")
            ini.WertSchreiben("Certificate", "TSAURL", "http://127.0.0.1/tsa", "")
            ini.FlushObject2Disk()

            Dim again As New AlviNia.INIDatei(path, False, False, Nothing)
            Assert.Equal("http://127.0.0.1/tsa", again.WertLesen("certificate", "tsaurl", "", 10240, Nothing, ""))
            Assert.Equal("3", again.WertLesen("Settings", "SignPage", "", 10240, Nothing, ""))
            Assert.Equal("9999", again.WertLesen("Settings", "SignatureLeft", "9999", 10240, Nothing, ""))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
