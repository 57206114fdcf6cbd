' No key is known, so a made-up key and an empty one are refused by the key check and by
' each class that asks it.
Public Class LicKeyTests

    <Theory>
    <InlineData("ZUGFERD-7Q2K-9XW4-LM3P")>
    <InlineData("")>
    Public Sub RefusesKey(key As String)
        Dim lk As New AlviNia.LicKey("seed")
        Assert.Equal(AlviNia.LicKey.Products.unknown, lk.LicenseProduct(key, False))
        Assert.Equal(AlviNia.LicKey.LicenseType.none, AlviNia.LicKey.License_Type(key))
        Assert.False(New AlviNia.XML().Licensed(key))
        Assert.False(New AlviNia.XML().is_Licensed(key))
        Assert.False(New AlviNia.PDF(key).Licensed(key))
        Assert.False(New AlviNia.PDFForms().Licensed(key))
    End Sub

End Class
