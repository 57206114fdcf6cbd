Public Class SimpleTests

    <Fact>
    Public Sub TempFolderAfterTempPathIsSet()
        Dim before As String = AlviNia.SelravioSettings.Settings(AlviNia.SelravioSettings.aSetting.TempPath)
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Try
            AlviNia.SelravioSettings.Settings(AlviNia.SelravioSettings.aSetting.TempPath) = folder
            Assert.Equal(folder, AlviNia.Simple.TempFolder)
            Assert.True(IO.Directory.Exists(AlviNia.Simple.TempFolder))
        Finally
            AlviNia.SelravioSettings.Settings(AlviNia.SelravioSettings.aSetting.TempPath) = before
            IO.Directory.Delete(folder)
        End Try
    End Sub

End Class
