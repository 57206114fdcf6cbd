' Cleans up the invoice data held in ZUGFeRDData before it is written out: it fills blank buyer
' and seller country codes from VAT number prefixes, turns a few country names into two-letter
' codes, builds missing electronic addresses from email or VAT number, sets a zero due payable
' amount to the grand total, and fills a blank buyer reference from the procuring project. The
' same class also tunes XML serialization tracing, tears down PDF and attachment state, and saves
' the XML document. Save_XMLDoc reports failure through Last_Error. Every fix-up step sits in its
' own Try that swallows errors, so a missing sub-object only skips that one step.
Imports System.Xml.Serialization
Imports System.Xml

Imports JalroMex.NET

Imports System.Runtime.InteropServices


Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.IDisposable




    ''' <summary>
    ''' The first block turns null countries into empty strings, so the later .Trim() and .ToLower()
    ''' calls do not throw. If Buyer or Seller itself is null, each block that touches it fails
    ''' silently and the rest still run.
    ''' </summary>
    Private Sub FixUpStuff()
        Try
            If (ZUGFeRDData.Buyer.Country Is Nothing) Then
                ZUGFeRDData.Buyer.Country = ""
            End If
            If (ZUGFeRDData.Seller.Country Is Nothing) Then
                ZUGFeRDData.Seller.Country = ""
            End If
        Catch ex As Exception
        End Try
        ' A blank buyer country is taken from the first two characters of the buyer VAT number,
        ' uppercased. For example, "de123456789" gives "DE". VATNumber(True) is used for the buyer
        ' and VATNumber(False) for the seller.
        Try
            If ZUGFeRDData.Buyer.Country.Trim() = "" Then
                Dim s As String = VATNumber(True)
                If Not s Is Nothing Then
                    If s.Trim() <> "" Then
                        ZUGFeRDData.Buyer.Country = Left(s, 2).ToUpper()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Same VAT-prefix fallback for the seller country.
        Try
            If ZUGFeRDData.Seller.Country.Trim() = "" Then
                Dim s As String = VATNumber(False)
                If Not s Is Nothing Then
                    If s.Trim() <> "" Then
                        ZUGFeRDData.Seller.Country = Left(s, 2).ToUpper()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' The name match uses ToLower without Trim, so " germany" with a leading space does not
        ' map to "DE" and ends up as "GERMANY" after the final ToUpper.Trim. Any other value, such
        ' as a code already present, is only uppercased and trimmed.
        Try
            If ZUGFeRDData.Buyer.Country.ToLower() = "germany" Then
                ZUGFeRDData.Buyer.Country = "DE"
            End If
            If ZUGFeRDData.Buyer.Country.ToLower() = "deutschland" Then
                ZUGFeRDData.Buyer.Country = "DE"
            End If
            If ZUGFeRDData.Buyer.Country.ToLower() = "malta" Then
                ZUGFeRDData.Buyer.Country = "MT"
            End If
            ZUGFeRDData.Buyer.Country = ZUGFeRDData.Buyer.Country.ToUpper.Trim
        Catch ex As Exception
        End Try
        Try
            If ZUGFeRDData.Seller.Country.ToLower() = "germany" Then
                ZUGFeRDData.Seller.Country = "DE"
            End If
            If ZUGFeRDData.Seller.Country.ToLower() = "deutschland" Then
                ZUGFeRDData.Seller.Country = "DE"
            End If
            If ZUGFeRDData.Seller.Country.ToLower() = "malta" Then
                ZUGFeRDData.Seller.Country = "MT"
            End If
            ZUGFeRDData.Seller.Country = ZUGFeRDData.Seller.Country.ToUpper.Trim
        Catch ex As Exception
        End Try
        ' The electronic address is only filled when URIID is blank. An email containing "@" wins
        ' and gets scheme "EM". Otherwise the VAT number is used, but only when it starts with
        ' "de" or "mt" in any case. Other prefixes leave the address empty.
        Try
            If ZUGFeRDData.Buyer.email Is Nothing Then
                ZUGFeRDData.Buyer.email = ""
            End If
            If ZUGFeRDData.Buyer.URIUniversalCommunication.URIID Is Nothing Then
                ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = ""
            End If
            If ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID Is Nothing Then
                ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = ""
            End If
            If ZUGFeRDData.Buyer.URIUniversalCommunication.URIID.Trim() = "" Then
                If ZUGFeRDData.Buyer.email.Contains("@") = True Then
                    ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = ZUGFeRDData.Buyer.email
                    ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = "EM"
                Else
                    Dim s As String = VATNumber(True)
                    If Not s Is Nothing Then
                        If s.ToLower().StartsWith("de") = True Then
                            ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = s
                            ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = ElectronicAddressSchemeToString(iXML.ElectronicAddressSchemes.GermanyVatNumber)
                            ' The country is set here only if it is still blank after the earlier
                            ' country steps.
                            If ZUGFeRDData.Buyer.Country.Trim() = "" Then
                                ZUGFeRDData.Buyer.Country = "DE"
                            End If
                        End If
                        If s.ToLower().StartsWith("mt") = True Then
                            ZUGFeRDData.Buyer.URIUniversalCommunication.URIID = s
                            ZUGFeRDData.Buyer.URIUniversalCommunication.schemeID = ElectronicAddressSchemeToString(iXML.ElectronicAddressSchemes.MaltaVatNumber)
                            If ZUGFeRDData.Buyer.Country.Trim() = "" Then
                                ZUGFeRDData.Buyer.Country = "MT"
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Same email-then-VAT address fallback for the seller, using the seller VAT number.
        Try
            If ZUGFeRDData.Seller.email Is Nothing Then
                ZUGFeRDData.Seller.email = ""
            End If
            If ZUGFeRDData.Seller.URIUniversalCommunication.URIID Is Nothing Then
                ZUGFeRDData.Seller.URIUniversalCommunication.URIID = ""
            End If
            If ZUGFeRDData.Seller.URIUniversalCommunication.schemeID Is Nothing Then
                ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = ""
            End If
            If ZUGFeRDData.Seller.URIUniversalCommunication.URIID.Trim() = "" Then
                If ZUGFeRDData.Seller.email.Contains("@") = True Then
                    ZUGFeRDData.Seller.URIUniversalCommunication.URIID = ZUGFeRDData.Seller.email
                    ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = "EM"
                Else
                    Dim s As String = VATNumber(False)
                    If Not s Is Nothing Then
                        If s.ToLower().StartsWith("de") = True Then
                            ZUGFeRDData.Seller.URIUniversalCommunication.URIID = s
                            ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = ElectronicAddressSchemeToString(iXML.ElectronicAddressSchemes.GermanyVatNumber)
                            If ZUGFeRDData.Seller.Country.Trim() = "" Then
                                ZUGFeRDData.Seller.Country = "DE"
                            End If
                        End If
                        If s.ToLower().StartsWith("mt") = True Then
                            ZUGFeRDData.Seller.URIUniversalCommunication.URIID = s
                            ZUGFeRDData.Seller.URIUniversalCommunication.schemeID = ElectronicAddressSchemeToString(iXML.ElectronicAddressSchemes.MaltaVatNumber)
                            If ZUGFeRDData.Seller.Country.Trim() = "" Then
                                ZUGFeRDData.Seller.Country = "MT"
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' Ship-from and ship-to parties only get the email fallback. There is no VAT-number
        ' fallback for them, so without an "@" in the email their address stays empty.
        Try
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.email Is Nothing Then
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.email = ""
            End If
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.URIID Is Nothing Then
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.URIID = ""
            End If
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.schemeID Is Nothing Then
                ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.schemeID = ""
            End If
            If ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.URIID.Trim() = "" Then
                If ZUGFeRDData.SupplyChain.ShipFromTradeParty.email.Contains("@") = True Then
                    ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.URIID = ZUGFeRDData.SupplyChain.ShipFromTradeParty.email
                    ZUGFeRDData.SupplyChain.ShipFromTradeParty.URIUniversalCommunication.schemeID = "EM"
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.email Is Nothing Then
                ZUGFeRDData.SupplyChain.ShipToTradeParty.email = ""
            End If
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.URIID Is Nothing Then
                ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.URIID = ""
            End If
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.schemeID Is Nothing Then
                ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.schemeID = ""
            End If
            If ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.URIID.Trim() = "" Then
                If ZUGFeRDData.SupplyChain.ShipToTradeParty.email.Contains("@") = True Then
                    ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.URIID = ZUGFeRDData.SupplyChain.ShipToTradeParty.email
                    ZUGFeRDData.SupplyChain.ShipToTradeParty.URIUniversalCommunication.schemeID = "EM"
                End If
            End If
        Catch ex As Exception
        End Try


        ' These two calls are wrapped separately, so a failure in one does not stop the other or
        ' the buyer-reference step that follows.
        Try
            FixDuePayable()
        Catch ex As Exception
        End Try
        Try
            FixPaymentMeans()
        Catch ex As Exception
        End Try
        ' A blank buyer reference falls back to the trimmed project ID, or to the trimmed project
        ' name if the ID is blank. If both are blank, the reference is left unchanged.
        Try
            Dim BuyerReference As String = ""

            BuyerReference = Me.BuyerReference
            If BuyerReference Is Nothing Then BuyerReference = ""
            If BuyerReference.Trim() = "" Then
                Dim projectID As String = ""
                Dim projectName As String = ""
                ' The two locals start as "" and are read back after the call. A null in either is
                ' treated as empty.
                GetSpecifiedProcuringProject(projectID, projectName)
                If projectID Is Nothing Then
                    projectID = ""
                End If
                If projectName Is Nothing Then
                    projectName = ""
                End If
                If projectID.Trim() <> "" Then
                    Me.BuyerReference = projectID.Trim()
                Else
                    If projectName.Trim() <> "" Then
                        Me.BuyerReference = projectName.Trim()
                    End If
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The amounts are strings. An amount counts as zero when nothing is left after removing every
    ''' '0' and '.', so "0.00", "0", "." and "" all count as zero. The first three lines replace
    ''' nulls with "0.00" so these string tests cannot throw.
    ''' </summary>
    Private Sub FixDuePayable()
        Try
            If ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f Is Nothing Then ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f = "0.00"
            If ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f Is Nothing Then ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f = "0.00"
            If ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f Is Nothing Then ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f = "0.00"

            ' Due payable is copied from the grand total only when the grand total is non-zero and
            ' both prepaid and due are zero. For example, grand "119.00", prepaid "0.00" and due
            ' "0" end with due "119.00" and prepaid reset to "0.00". Any non-zero prepaid or due
            ' value leaves all three amounts untouched.
            If ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f.Replace("0", "").Replace(".", "").Trim() <> "" Then
                If ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f.Replace("0", "").Replace(".", "").Trim() = "" Then
                    If ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f.Replace("0", "").Replace(".", "").Trim() = "" Then
                        ZUGFeRDData.TradeSettlement.MonetarySummation.TotalPrepaidAmount.f = "0.00"
                        ZUGFeRDData.TradeSettlement.MonetarySummation.DuePayableAmount.f = ZUGFeRDData.TradeSettlement.MonetarySummation.GrandTotalAmount.f
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A Level above -1 is cast straight to TraceLevel, where 0 is Off and 4 is Verbose. The
    ''' default -1 selects Verbose. Exceptions from the switch are swallowed.
    ''' </summary>
    Public Sub EnableXmlSerializationCompileSwitch(Optional Level As Integer = -1)
        Try
            Dim xmlSwitch As New Diagnostics.TraceSwitch("XmlSerialization.Compile", "Control XML serialization behavior")
            If Level > -1 Then
                xmlSwitch.Level() = CType(Level, Diagnostics.TraceLevel)
            Else
                xmlSwitch.Level() = Diagnostics.TraceLevel.Verbose
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Each teardown step is in its own Try, so a failure in one step still lets the later ones
    ''' run. The steps are: reset GC latency to Interactive, restore the locale, detach MyHandler,
    ''' unload and release pdf, empty the attachments, then force garbage collection.
    ''' </summary>
    Public Sub UnloadEverything() Implements iXML.UnloadEverything
        Try
            System.Runtime.GCSettings.LatencyMode = System.Runtime.GCLatencyMode.Interactive
        Catch ex As Exception
        End Try

        Try
            RestorLocale()
        Catch ex As Exception
        End Try
        Try
            RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        Catch ex As Exception
        End Try
        Try
            ' UnloadAll runs before the reference is cleared, because after that line pdf is
            ' Nothing and the null check would skip the unload.
            If Not pdf Is Nothing Then
                pdf.UnloadAll()
            End If
        Catch ex As Exception
        End Try
        Try
            If Not pdf Is Nothing Then
                pdf = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            ' Resizing to zero leaves an empty, non-null array, so later code that reads Length
            ' does not hit a null.
            If Not PDFFileAttachments Is Nothing AndAlso PDFFileAttachments.Length > 0 Then
                Array.Resize(PDFFileAttachments, 0)
            End If
        Catch ex As Exception
        End Try
        ' The collect, wait for finalizers, collect sequence lets a second pass reclaim objects
        ' that only became unreachable once their finalizers had run.
        Try
            GC.Collect()
        Catch ex As Exception
        End Try
        Try
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
        End Try
        Try
            GC.Collect()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Saves in the xInvoice format through SaveXML and returns its result. When SaveXML throws,
    ''' the function returns False.
    ''' </summary>
    Public Function Save_XMLDoc(ByVal XMLPath As String, ByVal LicenseKey As String) As Boolean Implements iXML.Save_XMLDoc
        Dim Result As Boolean
        Try
            Result = SaveXML(XMLPath, LicenseKey, iXML.ZUGFeRDVersion.xInvoice)
        Catch ex As Exception
            Result = False
            ' Last_Error is only written when it is empty, so a message that SaveXML already set
            ' is kept instead of being replaced by this generic one.
            If Last_Error Is Nothing Then
                Last_Error = ""
            End If
            If Last_Error.Trim() = "" Then
                Last_Error = "Save_XMLDoc error: " & ex.Message
            End If
        End Try

        Return Result
    End Function

End Class
End Namespace
