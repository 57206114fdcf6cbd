Public Class LicKeyTests

    <Theory>
    <InlineData("ZUGFERD-7Q2K-9XW4-LM3P")>
    <InlineData("")>
    Public Sub RefusesKey(key As String)
        Dim lk As New AlviNia.LicKey("seed")
        Assert.Equal(AlviNia.LicKey.Products.unknown, lk.LicenseProduct(key, False))
        Assert.Equal(AlviNia.LicKey.Products.unknown, AlviNia.LicKey.Licensed_Product(key, False))
        Assert.Equal(0, AlviNia.LicKey.Licensed_User(key, AlviNia.LicKey.Products.ZUGFeRD))
        Assert.Equal(AlviNia.LicKey.LicenseType.none, AlviNia.LicKey.License_Type(key))
        Assert.False(AlviNia.PlainHelper.SimpleLicenseValid(key))
        Assert.False(AlviNia.LicKey.IsAnythingLicensed)
    End Sub

End Class
