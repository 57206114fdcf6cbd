' Adds one Comfort-profile invoice line item and reads or writes a line item's buyer- and
' seller-assigned product IDs in ZUGFeRDData.TradeItems. AddProduct_Comfort turns each Nothing
' string argument into an empty string, then passes every argument unchanged to
' AddProduct_Comfort_old1. That call does the actual work. If it throws, the exception becomes a
' return value of -1 and a message in Last_Error. The two PositionID-indexed properties never
' throw. Reads that fail give an empty string, and writes that fail are dropped.
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Namespace AlviNia


    Partial Public Class XML

        ''' <summary>
        ''' https://wiki.ferd-net.de/display/ZRE/Comfort
        ''' </summary>
        Public Function AddProduct_Comfort(PositionID As Integer, Note As String, SellerAssignedID As String, BilledQuantity As String, QuantityUnit As String, ProductName As String, ProductDescription As String, GrossPrice As String, GrossPriceCurrency As String, BasisQuantity As String, BasisQuantityUnitCode As String, AllowanceChargeIndicator As Boolean, AllowanceAmount As String, AllowanceAmountCurrencyID As String, AllowanceReason As String, NetPrice As String, NetPriceCurrencyID As String, NetPriceBasisQuantity As String, NetPriceBasisQauntityUnit As String, TaxTypeCode As String, TAXCategoryCode As String, TAXPercent As String, TaxExemptionReason As String, TotalAmount As String, TotalAmountCurrencyID As String, Optional GlobalID As String = "", Optional GlobalIDScheme As String = "") As Integer Implements iXML.AddProduct_Comfort
            ' Stays -1 only if the delegate throws; otherwise the function returns whatever
            ' AddProduct_Comfort_old1 returns.
            Dim ErgebnisWert As Integer = -1
            Try
                ' Every String parameter, the two optional ones included, is normalized here.
                ' PositionID and AllowanceChargeIndicator are value types and need no check. The
                ' delegate therefore never receives Nothing for a string.
                If Note Is Nothing Then Note = ""
                If SellerAssignedID Is Nothing Then SellerAssignedID = ""
                If BilledQuantity Is Nothing Then BilledQuantity = ""
                If QuantityUnit Is Nothing Then QuantityUnit = ""
                If ProductName Is Nothing Then ProductName = ""
                If ProductDescription Is Nothing Then ProductDescription = ""
                If GrossPrice Is Nothing Then GrossPrice = ""
                If GrossPriceCurrency Is Nothing Then GrossPriceCurrency = ""
                If BasisQuantity Is Nothing Then BasisQuantity = ""
                If BasisQuantityUnitCode Is Nothing Then BasisQuantityUnitCode = ""
                If AllowanceAmount Is Nothing Then AllowanceAmount = ""
                If AllowanceAmountCurrencyID Is Nothing Then AllowanceAmountCurrencyID = ""
                If AllowanceReason Is Nothing Then AllowanceReason = ""
                If NetPrice Is Nothing Then NetPrice = ""
                If NetPriceCurrencyID Is Nothing Then NetPriceCurrencyID = ""
                If NetPriceBasisQuantity Is Nothing Then NetPriceBasisQuantity = ""
                If NetPriceBasisQauntityUnit Is Nothing Then NetPriceBasisQauntityUnit = ""
                If TaxTypeCode Is Nothing Then TaxTypeCode = ""
                If TAXCategoryCode Is Nothing Then TAXCategoryCode = ""
                If TAXPercent Is Nothing Then TAXPercent = ""
                If TaxExemptionReason Is Nothing Then TaxExemptionReason = ""
                If TotalAmount Is Nothing Then TotalAmount = ""
                If TotalAmountCurrencyID Is Nothing Then TotalAmountCurrencyID = ""
                If GlobalID Is Nothing Then GlobalID = ""
                If GlobalIDScheme Is Nothing Then GlobalIDScheme = ""
            Catch ex As Exception

            End Try
            Try
                ' The arguments go in the same order as this method's own parameter list, so
                ' adding or reordering a parameter means changing both signatures together.
                ErgebnisWert = Me.AddProduct_Comfort_old1(PositionID, Note, SellerAssignedID, BilledQuantity, QuantityUnit, ProductName, ProductDescription, GrossPrice, GrossPriceCurrency, BasisQuantity, BasisQuantityUnitCode, AllowanceChargeIndicator, AllowanceAmount, AllowanceAmountCurrencyID, AllowanceReason, NetPrice, NetPriceCurrencyID, NetPriceBasisQuantity, NetPriceBasisQauntityUnit, TaxTypeCode, TAXCategoryCode, TAXPercent, TaxExemptionReason, TotalAmount, TotalAmountCurrencyID, GlobalID, GlobalIDScheme)
            Catch ex As Exception
                ' An existing non-blank Last_Error is kept, for example one set inside the
                ' delegate before it threw, so the earliest message survives. Only a blank or
                ' Nothing value is replaced with the exception text.
                If Me.Last_Error Is Nothing Then Me.Last_Error = ""
                If Me.Last_Error.Trim = "" Then Me.Last_Error = ex.Message()
                ErgebnisWert = -1
            End Try
            Return ErgebnisWert
        End Function

        ''' <summary>
        ''' Indexed by PositionID, which is passed straight to TradeItems as its index without any
        ''' translation.
        ''' </summary>
        Public Property TradeProductBuyerAssignedID(PositionID As Integer) As String
            Get
                Dim ErgebnisWert As String = ""
                Try
                    ' Any failure, such as a PositionID not present in TradeItems, is caught and
                    ' returns "". A stored Nothing also becomes "". Callers therefore cannot tell
                    ' a missing position from an empty ID.
                    ErgebnisWert = ZUGFeRDData.TradeItems(PositionID).TradeProduct.BuyerAssignedID
                    If ErgebnisWert Is Nothing Then ErgebnisWert = ""
                Catch ex As Exception
                    ErgebnisWert = ""
                End Try
                Return ErgebnisWert
            End Get
            Set(value As String)
                ' Nothing is stored as "". The assignment's exceptions are swallowed, so writing
                ' to a position that does not exist silently changes nothing.
                If value Is Nothing Then value = ""
                Try
                    ZUGFeRDData.TradeItems(PositionID).TradeProduct.BuyerAssignedID = value
                Catch ex As Exception

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Works exactly like TradeProductBuyerAssignedID but targets
        ''' TradeProduct.SellerAssignedID. It has the same empty-string result on failed reads and
        ''' silently ignores failed writes.
        ''' </summary>
        Public Property TradeProductSellerAssignedID(PositionID As Integer) As String
            Get
                Dim ErgebnisWert As String = ""
                Try
                    ErgebnisWert = ZUGFeRDData.TradeItems(PositionID).TradeProduct.SellerAssignedID
                    If ErgebnisWert Is Nothing Then ErgebnisWert = ""
                Catch ex As Exception
                    ErgebnisWert = ""
                End Try
                Return ErgebnisWert
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                Try
                    ZUGFeRDData.TradeItems(PositionID).TradeProduct.SellerAssignedID = value
                Catch ex As Exception

                End Try
            End Set
        End Property


    End Class


End Namespace
