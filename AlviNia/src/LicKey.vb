Namespace AlviNia
    ''' <summary>
    ''' The licence-key check. This build knows no key format: every key, empty or not, answers
    ''' Products.unknown, LicenseType.none and 0 users. Stored keys are kept in the registry
    ''' (HKCU, or HKLM when asked for) under Software\Selravio\License, one value per product.
    ''' No member throws: callers test these answers under On Error Resume Next.
    ''' </summary>
    Public Class LicKey

        Public Enum Products
            unknown
            PDFCrypter
            PDFViewer
            Timestamper
            ZUGFeRD
            ZUGFeRDsdk
        End Enum

        Public Enum LicenseType
            none
            eval
            sdk
            unlimited
        End Enum

        Private Const LicenseRegistryKey As String = "Software\Selravio\License\"

        Private ReadOnly _Seed As String

        Public Sub New(ByVal Seed As String)
            _Seed = Seed
        End Sub

        ''' <summary>The product a key is for: unknown for every key.</summary>
        Public Function LicenseProduct(ByVal LicenseKey As String, Optional ByVal StoreKey As Boolean = False) As Products
            Return Products.unknown
        End Function

        ''' <summary>The product a key is for: unknown for every key.</summary>
        Public Shared Function Licensed_Product(ByVal LicenseKey As String, Optional ByVal StoreKey As Boolean = False) As Products
            Return Products.unknown
        End Function

        ''' <summary>Number of users a key licenses for a product: 0 for every key.</summary>
        Public Shared Function Licensed_User(ByVal LicenseKey As String, Optional ByVal Product As Products = Products.unknown) As Integer
            Return 0
        End Function

        ''' <summary>Kind of licence of a key: none for every key.</summary>
        Public Shared Function License_Type(ByVal LicenseKey As String) As LicenseType
            Return LicenseType.none
        End Function

        ''' <summary>Whether any licence holds for this process without a key: never.</summary>
        Public Shared ReadOnly Property IsAnythingLicensed() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Name of a calling program that is exempt from the key check: none, "" for every program.</summary>
        Public Shared ReadOnly Property Calling_exe() As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The key stored for a product, or DefaultValue when none is. Writing stores a key.
        ''' </summary>
        ''' <param name="MachineWide">HKLM instead of HKCU.</param>
        Public Shared Property Registry_LicenseCSV(ByVal Product As Products, Optional ByVal DefaultValue As String = "", Optional ByVal MachineWide As Boolean = False) As String
            Get
                Try
                    Dim Value As String = PlainHelper.RegistryRW_STR(LicensePath(Product, MachineWide))
                    If Value Is Nothing OrElse Value.Trim() = "" Then Return If(DefaultValue, "")
                    Return Value
                Catch ex As Exception
                    Return ""
                End Try
            End Get
            Set(ByVal value As String)
                Try
                    PlainHelper.RegistryRW_STR(LicensePath(Product, MachineWide)) = value
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>Removes a key from every product it is stored under, in HKCU and HKLM.</summary>
        Public Shared Sub RemoveKey(ByVal LicenseKey As String)
            Try
                If LicenseKey Is Nothing OrElse LicenseKey.Trim() = "" Then Exit Sub
                For Each Product As Products In [Enum].GetValues(GetType(Products))
                    For Each MachineWide As Boolean In {False, True}
                        Dim Stored As String = PlainHelper.RegistryRW_STR(LicensePath(Product, MachineWide))
                        If String.Equals(Stored.Trim(), LicenseKey.Trim(), StringComparison.OrdinalIgnoreCase) Then
                            PlainHelper.RegistryRW_STR(LicensePath(Product, MachineWide)) = ""
                        End If
                    Next
                Next
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Function LicensePath(ByVal Product As Products, ByVal MachineWide As Boolean) As String
            Return If(MachineWide, "HKLM\", "HKCU\") & LicenseRegistryKey & Product.ToString()
        End Function

    End Class
End Namespace
