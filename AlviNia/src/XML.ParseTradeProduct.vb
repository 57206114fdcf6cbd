' Reads one product element of an invoice line into ZUGFeRDData.TradeItems(ID).TradeProduct. It
' fills the seller and buyer IDs, the global ID with its schemeID, the name and description with
' their LanguageID, and the list of product characteristics. Each field is looked up through
' GetXMLValue, first under its ram-prefixed name and then, if that gives Nothing or only
' whitespace, under the bare name. The caller picks the target item through ID, so TradeItems must
' already hold an entry at that index; otherwise each assignment fails and is passed over.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Imports System.Runtime.InteropServices

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable

#Region "private members"

#End Region

#Region "sub-functions"

    'Parse_SpecifiedTradeProduct
    Private Sub Parse_SpecifiedTradeProduct(ByVal Node As XmlNode,
                                            Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        ' Any runtime error, such as an ID outside TradeItems, is ignored and execution goes on
        ' with the next statement, so a bad node leaves fields partly filled rather than raising.
        On Error Resume Next

        Dim attName As String
        Dim attValue As String
        Dim tmp_SellerAssignedID As String
        Dim tmp_BuyerAssignedID As String
        Dim tmp_GlobalID As String
        Dim tmp_Name As String
        Dim tmp_Description As String

        ' doc holds a standalone copy of the product node for the characteristic search further
        ' down.
        Dim doc As New XmlDocument()
        Dim nodeList As XmlNodeList
        Dim n As Integer
        Dim currentnode As XmlNode

        ' attName and attValue are shared by every lookup that carries an attribute below;
        ' attValue is reset before each one so an attribute from an earlier field cannot carry
        ' over.
        attName = ""
        attValue = ""
        tmp_SellerAssignedID = GetXMLValue("ram:SellerAssignedID", Node, "ram:SellerAssignedID")
        ' Nothing is turned into an empty string so that Trim and the comparisons below can run.
        If tmp_SellerAssignedID Is Nothing Then tmp_SellerAssignedID = ""
        ' Whitespace-only results also trigger the bare-name fallback: "  " trims to "" and the
        ' lookup is repeated as SellerAssignedID. The fallback result is not trimmed, so
        ' whitespace from it is stored unchanged.
        If Trim(tmp_SellerAssignedID) = "" Then
            tmp_SellerAssignedID = GetXMLValue("SellerAssignedID", Node, "SellerAssignedID")
        End If
        If tmp_SellerAssignedID Is Nothing Then tmp_SellerAssignedID = ""
        If tmp_SellerAssignedID <> "" Then
            ZUGFeRDData.TradeItems(ID).TradeProduct.SellerAssignedID = tmp_SellerAssignedID
        Else
            ZUGFeRDData.TradeItems(ID).TradeProduct.SellerAssignedID = ""
        End If

        tmp_BuyerAssignedID = GetXMLValue("ram:BuyerAssignedID", Node, "ram:BuyerAssignedID")
        If tmp_BuyerAssignedID Is Nothing Then tmp_BuyerAssignedID = ""
        If Trim(tmp_BuyerAssignedID) = "" Then
            tmp_BuyerAssignedID = GetXMLValue("BuyerAssignedID", Node, "BuyerAssignedID")
        End If
        If tmp_BuyerAssignedID Is Nothing Then tmp_BuyerAssignedID = ""
        If tmp_BuyerAssignedID <> "" Then
            ZUGFeRDData.TradeItems(ID).TradeProduct.BuyerAssignedID = tmp_BuyerAssignedID
        Else
            ZUGFeRDData.TradeItems(ID).TradeProduct.BuyerAssignedID = ""
        End If

        attName = "schemeID"
        attValue = ""
        ' The schemeID is read back through attValue after the call. For <GlobalID
        ' schemeID="ABC">X1</GlobalID>, the prefixed lookup finds nothing, the bare lookup
        ' succeeds, and the item gets GlobalID X1 and GlobalID_schemeID ABC.
        tmp_GlobalID = GetXMLValue("ram:GlobalID", Node, "ram:GlobalID", attName, attValue)
        If tmp_GlobalID Is Nothing Then tmp_GlobalID = ""
        If Trim(tmp_GlobalID) = "" Then
            tmp_GlobalID = GetXMLValue("GlobalID", Node, "GlobalID", attName, attValue)
        End If
        If tmp_GlobalID Is Nothing Then tmp_GlobalID = ""
        If tmp_GlobalID <> "" Then
            ZUGFeRDData.TradeItems(ID).TradeProduct.GlobalID.GlobalID = tmp_GlobalID
            If attValue <> "" Then
                ZUGFeRDData.TradeItems(ID).TradeProduct.GlobalID.GlobalID_schemeID = attValue
            Else
                ZUGFeRDData.TradeItems(ID).TradeProduct.GlobalID.GlobalID_schemeID = ""
            End If
        Else
            ' Without a GlobalID the scheme is cleared too, so a schemeID is never kept on its
            ' own.
            ZUGFeRDData.TradeItems(ID).TradeProduct.GlobalID.GlobalID = ""
            ZUGFeRDData.TradeItems(ID).TradeProduct.GlobalID.GlobalID_schemeID = ""
        End If

        ' Name and Description follow the same pattern as GlobalID, each pairing its text with the
        ' LanguageID attribute of the same element.
        attName = "LanguageID"
        attValue = ""
        tmp_Name = GetXMLValue("ram:Name", Node, "ram:Name", attName, attValue)
        If tmp_Name Is Nothing Then tmp_Name = ""
        If Trim(tmp_Name) = "" Then
            tmp_Name = GetXMLValue("Name", Node, "Name", attName, attValue)
        End If
        If tmp_Name Is Nothing Then tmp_Name = ""
        If tmp_Name <> "" Then
            ZUGFeRDData.TradeItems(ID).TradeProduct.Name.Value = tmp_Name
            If attValue <> "" Then
                ZUGFeRDData.TradeItems(ID).TradeProduct.Name.LanguageID = attValue
            Else
                ZUGFeRDData.TradeItems(ID).TradeProduct.Name.LanguageID = ""
            End If
        Else
            ZUGFeRDData.TradeItems(ID).TradeProduct.Name.Value = ""
            ZUGFeRDData.TradeItems(ID).TradeProduct.Name.LanguageID = ""
        End If

        attName = "LanguageID"
        attValue = ""
        tmp_Description = GetXMLValue("ram:Description", Node, "ram:Description", attName, attValue)
        If tmp_Description Is Nothing Then tmp_Description = ""
        If Trim(tmp_Description) = "" Then
            tmp_Description = GetXMLValue("Description", Node, "Description", attName, attValue)
        End If
        If tmp_Description Is Nothing Then tmp_Description = ""
        If tmp_Description <> "" Then
            ZUGFeRDData.TradeItems(ID).TradeProduct.Description.Value = tmp_Description
            If attValue <> "" Then
                ZUGFeRDData.TradeItems(ID).TradeProduct.Description.LanguageID = attValue
            Else
                ZUGFeRDData.TradeItems(ID).TradeProduct.Description.LanguageID = ""
            End If
        Else
            ZUGFeRDData.TradeItems(ID).TradeProduct.Description.Value = ""
            ZUGFeRDData.TradeItems(ID).TradeProduct.Description.LanguageID = ""
        End If

        'ApplicableProductCharacteristic
        doc.LoadXml(Node.OuterXml)
        ' GetElementsByTagName matches the qualified name, so only characteristics written with
        ' the ram prefix are collected, from any depth below the product node copied into doc.
        nodeList = doc.GetElementsByTagName("ram:ApplicableProductCharacteristic")
        If Not nodeList Is Nothing Then
            If nodeList.Count > 0 Then
                ' The array is sized to the element count, so characteristic n in document order
                ' fills slot n; slots below that count keep their earlier contents.
                Array.Resize(ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics, nodeList.Count)
                For n = 0 To nodeList.Count - 1
                    currentnode = nodeList(n)

                    If Not currentnode Is Nothing Then

                        attName = "LanguageID"
                        attValue = ""
                        ' Within a characteristic, Description, TypeCode and Value are each read
                        ' prefixed first and bare second, in the same way as the product fields.
                        Dim tmp_Description_ As String = GetXMLValue("ram:Description", currentnode, "ram:Description", attName, attValue)
                        If tmp_Description_ Is Nothing Then tmp_Description_ = ""
                        Dim tmp_TypeCode_ As String = GetXMLValue("ram:TypeCode", currentnode, "ram:TypeCode", attName, attValue)
                        If tmp_TypeCode_ Is Nothing Then tmp_TypeCode_ = ""
                        Dim tmp_Value_ As String = GetXMLValue("ram:Value", currentnode, "ram:Value", attName, attValue)
                        If tmp_Value_ Is Nothing Then tmp_Value_ = ""
                        ' ValueMeasure gets its own attribute pair so that its unitCode is kept
                        ' apart from the LanguageID lookups.
                        Dim unitAttName As String = "unitCode"
                        Dim unitAttValue As String = ""
                        Dim tmp_ValueMeasure_ As String = GetXMLValue("ram:ValueMeasure", currentnode, "ram:ValueMeasure", unitAttName, unitAttValue)
                        If tmp_ValueMeasure_ Is Nothing Then tmp_ValueMeasure_ = ""

                        If Trim(tmp_Description_) = "" Then
                            tmp_Description_ = GetXMLValue("Description", currentnode, "Description", attName, attValue)
                        End If
                        If tmp_Description_ Is Nothing Then tmp_Description_ = ""
                        If tmp_TypeCode_ Is Nothing Then tmp_TypeCode_ = ""
                        If Trim(tmp_TypeCode_) = "" Then
                            tmp_TypeCode_ = GetXMLValue("TypeCode", currentnode, "TypeCode", attName, attValue)
                        End If
                        If tmp_Value_ Is Nothing Then tmp_Value_ = ""
                        If Trim(tmp_Value_) = "" Then
                            tmp_Value_ = GetXMLValue("Value", currentnode, "Value", attName, attValue)
                        End If
                        If tmp_ValueMeasure_ Is Nothing Then tmp_ValueMeasure_ = ""
                        If Trim(tmp_ValueMeasure_) = "" Then
                            tmp_ValueMeasure_ = GetXMLValue("ValueMeasure", currentnode, "ValueMeasure", unitAttName, unitAttValue)
                        End If

                        If tmp_Description_ Is Nothing Then tmp_Description_ = ""
                        If tmp_Description_ <> "" Then
                            ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics(n).Description = tmp_Description_
                        Else
                            ' Description is always overwritten. TypeCode and Value below are
                            ' written only when non-empty, so an empty one leaves whatever the
                            ' slot already held.
                            ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics(n).Description = ""
                        End If
                        If tmp_TypeCode_ Is Nothing Then tmp_TypeCode_ = ""
                        If tmp_TypeCode_ <> "" Then
                            ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics(n).TypeCode = tmp_TypeCode_
                        End If
                        If tmp_Value_ Is Nothing Then tmp_Value_ = ""
                        If tmp_Value_ <> "" Then
                            ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics(n).CharacteristicsValue = tmp_Value_
                        End If
                        If tmp_ValueMeasure_ Is Nothing Then tmp_ValueMeasure_ = ""
                        If tmp_ValueMeasure_ <> "" Then
                            ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics(n).ValueMeasure = tmp_ValueMeasure_
                            ' The unit code is stored only alongside a non-empty measure, and a
                            ' missing unitCode is stored as empty. For example, <ValueMeasure
                            ' unitCode="KGM">2.5</ValueMeasure> gives ValueMeasure 2.5 and
                            ' ValueMeasureUnitCode KGM.
                            If unitAttValue Is Nothing Then unitAttValue = ""
                            ZUGFeRDData.TradeItems(ID).TradeProduct.ApplicableProductCharacteristics(n).ValueMeasureUnitCode = unitAttValue
                        End If

                    End If
                Next
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
