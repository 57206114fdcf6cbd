' Reads one payment-means element and one trade line item element from an invoice XML tree into
' the class's ZUGFeRDData and ZUGFeRD_Structure fields. Each method copies the node it is given
' into its own XmlDocument, so tag searches cover only that subtree. Each element is looked up
' first with the ram: prefix and then without it. Child elements are matched by lower-cased local
' name, and empty text is never stored. The line-item method keeps line IDs unique through the
' class-level LineIDCounter and LineIDs, then passes its agreement, delivery, settlement, product
' and referenced-document parts, in that order, to further Parse_ methods.
Imports System.Xml
Imports System.Xml.Serialization
Imports System
Imports System.Drawing.Bitmap
Imports System.Web.HttpUtility
Imports JalroMex2

Namespace AlviNia

Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

#Region "definitions and variables - declarations"


#End Region
#Region "definitions and variables - XML special tags"
#End Region

#Region "properties"

#End Region

#Region "methods"


    ''' <summary>
    ''' Fills PaymentMeans(ID) from one payment-means node: type code, direct debit ID, information
    ''' texts, card, and the debtor and creditor accounts and institutions. Each part is
    ''' independent, so a missing or failing part leaves only its own fields untouched. IDCount is
    ''' not read here.
    ''' </summary>
    Private Sub Parse_OneSpecifiedTradeSettlementPaymentMean(ByVal Node As XmlNode, ByVal ID As Integer, Optional ByVal IDCount As Integer = 0)
        ' Every failing statement is skipped rather than aborting the method, so the Err checks
        ' below are the only error handling.
        On Error Resume Next
        Dim doc  As New XmlDocument
        Dim Nodes As XmlNodeList = Nothing
        Dim xNode As XmlNode = Nothing
        Dim xCount As Integer = 0
        Dim xType As iXML.Payment_Means = iXML.Payment_Means.NotDefined
        Dim ClassName As String = ""

        Err.Clear()
        ' Err is cleared just before this line, so a non-zero Err afterwards means the prefixed
        ' lookup failed, and only then is the unprefixed name tried.
        xType = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode")
        If Err.Number <> 0 Then
            Err.Clear()
            xType = GetXMLValue("TypeCode", Node, "TypeCode")
        End If
        ' Still set only if the unprefixed lookup also failed; the type then falls back to
        ' NotDefined instead of keeping a partial value.
        If Err.Number <> 0 Then
            Err.Clear()
            xType = iXML.Payment_Means.NotDefined
        End If

        Err.Clear()
        ' If PaymentMeans(ID) does not exist, this assignment fails silently and none of the other
        ' fields are written either.
        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).TypeCode = xType

        Err.Clear()
        ' Names the attribute passed to GetXMLValue along with the ID element; AgencyScheme is
        ' copied into DirectDebitAgencyID only when it is not blank after the call.
        Dim AgencyID As String = "schemeAgencyID"
        Dim AgencyScheme As String = ""
        ClassName = GetXMLValue("ram:ID", Node, "ram:ID", AgencyID, AgencyScheme)
        If ClassName Is Nothing Then ClassName = ""
        ' A blank or missing prefixed ID triggers the unprefixed lookup; the result is normalised
        ' to "" so Trim cannot fail on Nothing.
        If ClassName.Trim = "" Then
            Err.Clear()
            ClassName = GetXMLValue("ID", Node, "ID", AgencyID, AgencyScheme)
            If ClassName Is Nothing Then ClassName = ""
        End If
        If AgencyScheme Is Nothing Then AgencyScheme = ""
        ' Only a non-blank ID is stored, and the agency is stored only together with an ID, so an
        ' agency with no ID is dropped.
        If ClassName.Trim <> "" Then
            ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DirectDebitID = ClassName
            If AgencyScheme.Trim <> "" Then
                ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DirectDebitAgencyID = AgencyScheme
            End If
        End If


        ' Loading the node's OuterXml into a separate document restricts GetElementsByTagName to
        ' descendants of this payment-means element at any depth.
        doc.LoadXml(Node.OuterXml)

        Nodes = Nothing
        ' GetElementsByTagName matches the qualified name, so "ram:Information" finds only
        ' elements written with that prefix; the Count test below switches to the bare name when
        ' none are found.
        Nodes = doc.GetElementsByTagName("ram:Information")
        If Nodes Is Nothing Then
            Nodes = doc.GetElementsByTagName("Information")
        End If
        If Nodes.Count < 1 Then
            Nodes = doc.GetElementsByTagName("Information")
        End If
        Err.Clear()
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    ' The array is sized to the number of matches, but only non-empty texts are
                    ' packed from index 0. Example: three Information elements with the middle one
                    ' empty give an array of 3 with slots 0 and 1 filled and slot 2 left Nothing.
                    ReDim ZUGFeRDData.TradeSettlement.PaymentMeans(ID).Information(Nodes.Count - 1)
                    xCount = 0
                    For Each xNode In Nodes
                        If xNode.InnerText <> "" Then
                            ZUGFeRDData.TradeSettlement.PaymentMeans(ID).Information(xCount) = xNode.InnerText
                            xCount += 1
                        End If
                    Next
                End If
            End If
        End If





        Nodes = Nothing
        ' Card details are read from the first matching element only; any further matches are
        ' ignored.
        Nodes = doc.GetElementsByTagName("ram:ApplicableTradeSettlementFinancialCard")
        If Nodes Is Nothing Then
            Nodes = doc.GetElementsByTagName("ApplicableTradeSettlementFinancialCard")
        End If
        If Nodes.Count < 1 Then
            Nodes = doc.GetElementsByTagName("ApplicableTradeSettlementFinancialCard")
        End If
        Err.Clear()

        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    ' Child names are lower-cased and anything up to the first colon is removed.
                    ' Example: "ram:CardholderName" becomes "ram:cardholdername", InStr gives 4,
                    ' and Right(…, 18 - 4) leaves "cardholdername". Children with other names are
                    ' ignored.
                    For Each xNode In Nodes(0).ChildNodes
                        If xNode.InnerText <> "" Then
                            ClassName = LCase(xNode.Name)
                            If InStr(ClassName, ":") > 0 Then
                                ClassName = Microsoft.VisualBasic.Right(ClassName, Len(ClassName) - InStr(ClassName, ":"))
                            End If

                            Select Case LCase(ClassName)

                                Case LCase("ID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).SettlementFinancialCard.ID = xNode.InnerText
                                    End If

                                Case LCase("CardholderName")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).SettlementFinancialCard.CardholderName = xNode.InnerText
                                    End If

                            End Select
                        End If
                    Next
                End If
            End If
        End If

        Nodes = Nothing
        ' The debtor account is read the same way: first match only, with AccountName, IBANID and
        ' ProprietaryID taken by local name.
        Nodes = doc.GetElementsByTagName("ram:PayerPartyDebtorFinancialAccount")
        If Nodes Is Nothing Then
            Nodes = doc.GetElementsByTagName("PayerPartyDebtorFinancialAccount")
        End If
        If Nodes.Count < 1 Then
            Nodes = doc.GetElementsByTagName("PayerPartyDebtorFinancialAccount")
        End If
        Err.Clear()
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    For Each xNode In Nodes(0).ChildNodes
                        If xNode.InnerText <> "" Then
                            ClassName = LCase(xNode.Name)
                            If InStr(ClassName, ":") > 0 Then
                                ClassName = Microsoft.VisualBasic.Right(ClassName, Len(ClassName) - InStr(ClassName, ":"))
                            End If

                            Select Case LCase(ClassName)

                                Case LCase("AccountName")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DebtorFinancialAccount.AccountName = xNode.InnerText
                                    End If

                                Case LCase("IBANID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DebtorFinancialAccount.IBANID = xNode.InnerText
                                    End If

                                Case LCase("ProprietaryID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DebtorFinancialAccount.ProprietaryID = xNode.InnerText
                                    End If

                            End Select
                        End If
                    Next
                End If
            End If
        End If


        Nodes = Nothing
        ' The debtor institution is stored under DebtorFinancialAccount.FinancialInstitution, so
        ' it shares the PaymentMeans(ID) entry with the account block above.
        Nodes = doc.GetElementsByTagName("ram:PayerSpecifiedDebtorFinancialInstitution")
        If Nodes Is Nothing Then
            Nodes = doc.GetElementsByTagName("PayerSpecifiedDebtorFinancialInstitution")
        End If
        If Nodes.Count < 1 Then
            Nodes = doc.GetElementsByTagName("PayerSpecifiedDebtorFinancialInstitution")
        End If
        Err.Clear()
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    For Each xNode In Nodes(0).ChildNodes
                        If xNode.InnerText <> "" Then
                            ClassName = LCase(xNode.Name)
                            If InStr(ClassName, ":") > 0 Then
                                ClassName = Microsoft.VisualBasic.Right(ClassName, Len(ClassName) - InStr(ClassName, ":"))
                            End If

                            Select Case LCase(ClassName)

                                Case LCase("BICID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DebtorFinancialAccount.FinancialInstitution.BICID = xNode.InnerText
                                    End If

                                Case LCase("GermanBankleitzahlID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DebtorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = xNode.InnerText
                                    End If

                                Case LCase("Name")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).DebtorFinancialAccount.FinancialInstitution.Name = xNode.InnerText
                                    End If

                            End Select
                        End If
                    Next
                End If
            End If
        End If


        Nodes = Nothing
        ' The creditor account is parsed the same way as the debtor account, but written to
        ' CreditorFinancialAccount.
        Nodes = doc.GetElementsByTagName("ram:PayeePartyCreditorFinancialAccount")
        If Nodes Is Nothing Then
            Nodes = doc.GetElementsByTagName("PayeePartyCreditorFinancialAccount")
        End If
        If Nodes.Count < 1 Then
            Nodes = doc.GetElementsByTagName("PayeePartyCreditorFinancialAccount")
        End If
        Err.Clear()
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    For Each xNode In Nodes(0).ChildNodes
                        If xNode.InnerText <> "" Then
                            ClassName = LCase(xNode.Name)
                            If InStr(ClassName, ":") > 0 Then
                                ClassName = Microsoft.VisualBasic.Right(ClassName, Len(ClassName) - InStr(ClassName, ":"))
                            End If

                            Select Case LCase(ClassName)

                                Case LCase("AccountName")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).CreditorFinancialAccount.AccountName = xNode.InnerText
                                    End If

                                Case LCase("IBANID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).CreditorFinancialAccount.IBANID = xNode.InnerText
                                    End If

                                Case LCase("ProprietaryID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).CreditorFinancialAccount.ProprietaryID = xNode.InnerText
                                    End If

                            End Select
                        End If
                    Next
                End If
            End If
        End If


        Nodes = Nothing
        ' The creditor institution fields go under CreditorFinancialAccount.FinancialInstitution.
        Nodes = doc.GetElementsByTagName("ram:PayeeSpecifiedCreditorFinancialInstitution")
        If Nodes Is Nothing Then
            Nodes = doc.GetElementsByTagName("PayeeSpecifiedCreditorFinancialInstitution")
        End If
        If Nodes.Count < 1 Then
            Nodes = doc.GetElementsByTagName("PayeeSpecifiedCreditorFinancialInstitution")
        End If
        Err.Clear()
        If Not Nodes Is Nothing Then
            If Nodes.Count > 0 Then
                If Err.Number = 0 Then
                    For Each xNode In Nodes(0).ChildNodes
                        If xNode.InnerText <> "" Then
                            ClassName = LCase(xNode.Name)
                            If InStr(ClassName, ":") > 0 Then
                                ClassName = Microsoft.VisualBasic.Right(ClassName, Len(ClassName) - InStr(ClassName, ":"))
                            End If

                            Select Case LCase(ClassName)

                                Case LCase("BICID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).CreditorFinancialAccount.FinancialInstitution.BICID = xNode.InnerText
                                    End If

                                Case LCase("GermanBankleitzahlID")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).CreditorFinancialAccount.FinancialInstitution.GermanBankleitzahlID = xNode.InnerText
                                    End If

                                Case LCase("Name")
                                    If xNode.InnerText <> "" Then
                                        ZUGFeRDData.TradeSettlement.PaymentMeans(ID).CreditorFinancialAccount.FinancialInstitution.Name = xNode.InnerText
                                    End If

                            End Select
                        End If
                    Next
                End If
            End If
        End If


        ' Any error left by the last block is cleared, so the caller does not see a stale
        ' Err.Number from this method.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Parses one line item into TradeItems(ID): it sets the line ID, then the notes, then passes
    ''' the agreement, delivery, settlement, product and referenced-document sub-elements to their
    ''' own parsers. Count is passed on to those parsers unchanged.
    ''' </summary>
    Private Sub Parse_IncludedSupplyChainTradeLineItem(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = 0)
        On Error Resume Next
        Dim doc As New XmlDocument
        Dim Nodes, Nodes2 As XmlNodeList
        Dim xNode As XmlNode
        Dim xNode2 As XmlNode
        Dim xCount As Integer
        Dim xCount2 As Integer
        Dim ClassName As String

        xNode = Nothing
        xNode2 = Nothing

        xCount = 0
        xCount2 = 0
        ClassName = ""
        ' A blank prefixed LineID causes a second lookup without the prefix; a blank result from
        ' both starts the generation loop below.
        ClassName = GetXMLValue("ram:LineID", Node, "ram:LineID")
        If ClassName Is Nothing Then ClassName = ""
        If Trim(ClassName) = "" Then
            ClassName = GetXMLValue("LineID", Node, "LineID")
        End If
        If ClassName Is Nothing Then ClassName = ""
        If ClassName.Trim = "" Then
            'NO ID Given, we try to increase LineIDCounter
            Dim xLineCounter As Integer
            ' Advances the shared LineIDCounter until it finds a value not in LineIDs, at most
            ' 100000 tries. Example: with the counter at 2 and "3" already taken, 3 is skipped and
            ' 4 is used. The counter keeps its advanced value for later items. If every try is
            ' taken, ClassName stays blank.
            For xLineCounter = 1 To 100000
                LineIDCounter += 1
                If LineIDs Is Nothing = False Then
                    If LineIDs.Contains(LineIDCounter) = False Then
                        ' The integer counter is converted to a string here; the Trim test below
                        ' relies on that.
                        ClassName = LineIDCounter
                        Exit For
                    Else
                        'Ok DuPlicated ID, Try another one...
                    End If
                Else
                    'Collection is not yet initalized... never mind. :-)
                    ClassName = LineIDCounter
                    Exit For
                End If
            Next
        End If

        ' A given or generated ID is registered in LineIDs with the same string as key and item,
        ' so later generated IDs avoid it. An ID taken from the document is used even when it is
        ' already registered.
        If ClassName.Trim <> "" Then
            If LineIDs Is Nothing = False Then
                If LineIDs.Contains(ClassName) = False Then
                    LineIDs.Add(ClassName, ClassName)
                End If
                ' This assignment happens only when LineIDs exists; without it the item's
                ' PositionNumber_LineID is not written here.
                ZUGFeRDData.TradeItems(ID).PositionNumber_LineID = ClassName
            End If
        Else
            ZUGFeRDData.TradeItems(ID).PositionNumber_LineID = ""
        End If


        If Node Is Nothing = False Then
            ' The copy confines the tag searches below to this line item. Because of On Error
            ' Resume Next, a failed load leaves doc empty, and the searches then find nothing.
            doc.LoadXml(Node.OuterXml)
            If doc Is Nothing = False Then

                Nodes = Nothing
                Nodes = doc.GetElementsByTagName("ram:IncludedNote")
                If Nodes Is Nothing = False Then
                    If Nodes.Count = 0 Then
                        Nodes = Nothing
                    End If
                End If
                ' Because Or evaluates both sides, the Count test raises an error when Nodes is
                ' Nothing. On Error Resume Next then carries on into the body, so the unprefixed
                ' lookup runs whenever the prefixed one found nothing.
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("IncludedNote")
                End If
                If Nodes Is Nothing = False Then
                    Err.Clear()
                    If Nodes.Count > 0 Then
                        If Err.Number = 0 Then
                            ' Notes are written to ZUGFeRD_Structure, not ZUGFeRDData, with one
                            ' slot per IncludedNote found.
                            ReDim ZUGFeRD_Structure.TradeItems(ID).Note(Nodes.Count - 1)
                            xCount = 0
                            xCount2 = 0
                            For Each xNode In Nodes
                                Err.Clear()
                                ' A node whose Name cannot be read, or is empty, ends the loop, so
                                ' later notes are not parsed.
                                If xNode.Name <> "" Then
                                    If Err.Number = 0 Then
                                        ' Only notes that have children use up a slot, because
                                        ' xCount advances inside this branch. Notes with no
                                        ' children therefore leave unused slots at the end of the
                                        ' array.
                                        If xNode.HasChildNodes Then
                                            For Each xNode2 In xNode
                                                If xNode2.Name <> "" Then
                                                    ClassName = LCase(xNode2.Name)
                                                    If InStr(ClassName, ":") > 0 Then
                                                        ClassName = Microsoft.VisualBasic.Right(ClassName, Len(ClassName) - InStr(ClassName, ":"))
                                                    End If

                                                    Select Case LCase(ClassName)

                                                        Case LCase("Content")
                                                            ' Each Content child grows this note's Content array
                                                            ' by one, even when its text is empty. Example: two
                                                            ' Content children give Content(0) and Content(1).
                                                            ' xCount2 is reset to 0 for the next note.
                                                            ReDim Preserve ZUGFeRD_Structure.TradeItems(ID).Note(xCount).Content(xCount2)
                                                            If xNode2.InnerText <> "" Then
                                                                ZUGFeRD_Structure.TradeItems(ID).Note(xCount).Content(xCount2) = xNode2.InnerText
                                                            End If
                                                            xCount2 += 1

                                                        ' SubjectCode and ContentCode hold one value each,
                                                        ' so a repeated element overwrites the earlier one.
                                                        Case LCase("SubjectCode")
                                                            If xNode2.InnerText <> "" Then
                                                                ZUGFeRD_Structure.TradeItems(ID).Note(xCount).SubjectCode = xNode2.InnerText
                                                            End If
                                                        Case LCase("ContentCode")
                                                            If xNode2.InnerText <> "" Then
                                                                ZUGFeRD_Structure.TradeItems(ID).Note(xCount).ContentCode = xNode2.InnerText
                                                            End If
                                                    End Select

                                                End If
                                            Next
                                            xCount += 1
                                            xCount2 = 0
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Else
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

                Nodes = Nothing
                ' Tries two element names, each with and without the prefix, stopping at the first
                ' that matches. Only the first element found is passed on with this item's ID and
                ' Count.
                Nodes = doc.GetElementsByTagName("ram:SpecifiedSupplyChainTradeAgreement")
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedSupplyChainTradeAgreement")
                End If
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("ram:SpecifiedLineTradeAgreement")
                End If
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedLineTradeAgreement")
                End If

                Err.Clear()
                If Nodes Is Nothing = False Then
                    If Nodes.Count > 0 Then
                        If Err.Number = 0 Then
                            Parse_SpecifiedSupplyChainTradeAgreement(Nodes(0), ID, Count)
                        End If
                    End If
                End If

                Nodes = Nothing
                ' Delivery uses the same four-name search and first-match rule as the agreement
                ' block.
                Nodes = doc.GetElementsByTagName("ram:SpecifiedSupplyChainTradeDelivery")
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedSupplyChainTradeDelivery")
                End If
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("ram:SpecifiedLineTradeDelivery")
                End If
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedLineTradeDelivery")
                End If

                Err.Clear()
                If Nodes Is Nothing = False Then
                    If Nodes.Count > 0 Then
                        If Err.Number = 0 Then
                            Parse_SpecifiedSupplyChainTradeDelivery(Nodes(0), ID, Count)
                        End If
                    End If
                End If

                Nodes = Nothing
                ' Settlement follows the same lookup pattern;
                ' Parse_SpecifiedSupplyChainTradeSettlement receives the first match.
                Nodes = doc.GetElementsByTagName("ram:SpecifiedSupplyChainTradeSettlement")
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedSupplyChainTradeSettlement")
                End If
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("ram:SpecifiedLineTradeSettlement")
                End If
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedLineTradeSettlement")
                End If

                Err.Clear()
                If Nodes Is Nothing = False Then
                    If Nodes.Count > 0 Then
                        If Err.Number = 0 Then
                            Parse_SpecifiedSupplyChainTradeSettlement(Nodes(0), ID, Count)
                        End If
                    End If
                End If

                Nodes = Nothing
                ' The product has only one element name, so just the prefixed and the bare form
                ' are tried.
                Nodes = doc.GetElementsByTagName("ram:SpecifiedTradeProduct")
                If Nodes Is Nothing Or Nodes.Count = 0 Then
                    Nodes = doc.GetElementsByTagName("SpecifiedTradeProduct")
                End If

                If Nodes Is Nothing = False Then
                    Err.Clear()
                    If Nodes.Count > 0 Then
                        If Err.Number = 0 Then
                            Parse_SpecifiedTradeProduct(Nodes(0), ID, Count)
                        End If
                    End If
                End If


            End If
        End If

        Err.Clear()

        ' Runs outside the Node check, but if Node was Nothing, doc is still empty and nothing is
        ' found. Only the prefixed name is searched, at any depth in the line item, and only the
        ' first match is passed on with ID alone.
        Nodes2 = Nothing
        Nodes2 = doc.GetElementsByTagName("ram:AdditionalReferencedDocument")
        If Nodes2 Is Nothing = False Then
            If Nodes2.Count > 0 Then
                Dim xNode3 As XmlNode
                xNode3 = Nodes2(0)
                If xNode3 Is Nothing = False Then
                    Parse_LineItemReferencedDocuments(xNode3, ID)
                End If
            End If
        End If

        ' Clears any error left by the referenced-document step, so none carries over to the
        ' caller.
        Err.Clear()
    End Sub

#End Region

End Class

End Namespace
