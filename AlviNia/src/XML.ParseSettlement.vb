' Reads the trade settlement block of an invoice XML into ZUGFeRDData.TradeSettlement as part of
' the XML class. Parse_ApplicableSupplyChainTradeSettlement takes the settlement node and copies
' it into its own XmlDocument. It then finds each section by tag name, first with the "ram:"
' prefix and then without it, and passes the found list, or its first element, to a dedicated
' Parse_ method. Payment terms, allowance charges and logistics charges each become an array sized
' to the number of matching elements, and each element is parsed into the slot at its position.
' Every method runs under On Error Resume Next, so a failing statement is skipped and parsing
' continues. Scalar fields are written only when a non-empty value was found, which leaves earlier
' values in place.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Xades
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Security
Imports PdfSharp.Pdf.IO
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports PdfSharp.Pdf.AcroForms
Imports PdfSharp.Drawing
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.ServiceProcess
Imports System.Drawing.Imaging

Namespace AlviNia
    Partial Public Class XML
        Implements iXML, IDisposable, ISerializable

#Region "Parser vor ApplyableSupplyTradeSettlement"
        ''' <summary>
        ''' Entry point for one settlement node. Payment reference, creditor reference and currency
        ''' are looked up directly on the node. Each section is then located in the copied subtree
        ''' and handed to its parser, in the fixed order below.
        ''' </summary>
        Private Sub Parse_ApplicableSupplyChainTradeSettlement(ByVal Node As XmlNode)
            ' Any runtime error continues with the next statement. Err is cleared before each
            ' section so that an error left over from one section does not stop the next.
            On Error Resume Next

            Dim Payment_References As String
            Dim Creditor_Reference_ID As String
            Dim Currency_Code As String
            Dim XMLNodeList As XmlNodeList
            Dim Document As System.Xml.XmlDocument
            Dim Document_Type As String
            Dim Document_Date As String
            Dim Document_DateFormat As String
            Dim Index As Integer
            Dim InnerNode As XmlNode
            Dim InvoiceReferencedDocument_ID As String
            Dim Index2 As Integer
            Dim Account_ID As String
            Dim Account_Type As String
            Dim InnerNode2 As XmlNode


            Payment_References = GetXMLValue("ram:PaymentReference", Node, "ram:PaymentReference", "", "")
            Creditor_Reference_ID = GetXMLValue("ram:CreditorReferenceID", Node, "ram:CreditorReferenceID", "", "")
            ' The currency code is upper-cased, so "eur" and "EUR" end up stored the same way.
            Currency_Code = UCase(GetXMLValue("ram:InvoiceCurrencyCode", Node, "ram:InvoiceCurrencyCode", "", ""))

            Document = New System.Xml.XmlDocument
            ' When the prefixed lookup gives only blanks, the same field is looked up again under
            ' its unprefixed name.
            If Trim(Payment_References) = "" Then Payment_References = GetXMLValue("PaymentReference", Node, "PaymentReference", "", "")
            If Trim(Creditor_Reference_ID) = "" Then Creditor_Reference_ID = GetXMLValue("CreditorReferenceID", Node, "CreditorReferenceID", "", "")
            If Trim(Currency_Code) = "" Then Currency_Code = UCase(GetXMLValue("InvoiceCurrencyCode", Node, "InvoiceCurrencyCode", "", ""))

            ' Assigned only when non-empty, so a value already present in TradeSettlement is never
            ' overwritten with an empty string.
            If Payment_References <> "" Then ZUGFeRDData.TradeSettlement.PaymentReference = Payment_References
            If Creditor_Reference_ID <> "" Then ZUGFeRDData.TradeSettlement.CreditorReferenceID = Creditor_Reference_ID
            If Currency_Code <> "" Then ZUGFeRDData.TradeSettlement.InvoiceCurrencyCode = Currency_Code

            ' Loading the node's outer XML into a separate document limits GetElementsByTagName to
            ' this settlement subtree, at any depth. Tag names are matched literally with their
            ' prefix, which is why every section is queried both as "ram:Name" and as "Name".
            Document.LoadXml(Node.OuterXml)
            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedTradeSettlementPaymentMeans")
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedTradeSettlementPaymentMeans")
            ' An empty result, rather than Nothing, is what makes the unprefixed query run here.
            If XMLNodeList.Count < 1 Then
                XMLNodeList = Document.GetElementsByTagName("SpecifiedTradeSettlementPaymentMeans")
            End If
            ' Under On Error Resume Next, a failure while evaluating the outer If condition
            ' resumes inside its block. The Err.Number check therefore keeps the sub-parser from
            ' running after such a failure, and Err.Clear just before makes sure only that
            ' evaluation is tested.
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                If Err.Number = 0 Then Parse_SpecifiedTradeSettlementPaymentMeans(XMLNodeList)
            End If

            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:InvoiceeTradeParty")
            ' Turning an empty list into Nothing lets the next line fall back to the unprefixed
            ' tag name. The same three-step pattern repeats for each section below.
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("InvoiceeTradeParty")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                ' Only the first invoicee party is parsed; any further matches are ignored.
                If Err.Number = 0 Then Parse_InvoiceeTradeParty(XMLNodeList(0))
            End If


            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:PayeeTradeParty")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("PayeeTradeParty")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                ' As with the invoicee, only the first payee party element is passed on.
                If Err.Number = 0 Then Parse_PayeeTradeParty(XMLNodeList(0))
            End If


            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:ApplicableTradeTax")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("ApplicableTradeTax")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                ' The whole list is passed, so every tax entry in the subtree reaches
                ' Parse_ApplicableTradeTax.
                If Err.Number = 0 Then Parse_ApplicableTradeTax(XMLNodeList)
            End If


            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:BillingSpecifiedPeriod")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("BillingSpecifiedPeriod")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                ' All period elements are passed; Parse_BillingSpecifiedPeriod stops as soon as it
                ' has both a start and an end.
                If Err.Number = 0 Then Parse_BillingSpecifiedPeriod(XMLNodeList)
            End If

            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedTradeAllowanceCharge")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedTradeAllowanceCharge")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                If Err.Number = 0 Then Parse_SpecifiedTradeAllowanceCharge(XMLNodeList)
            End If

            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedLogisticsServiceCharge")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedLogisticsServiceCharge")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                If Err.Number = 0 Then Parse_SpecifiedLogisticsServiceCharge(XMLNodeList)
            End If

            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedTradePaymentTerms")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedTradePaymentTerms")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                If Err.Number = 0 Then Parse_SpecifiedTradePaymentTerms(XMLNodeList)
            End If


            XMLNodeList = Nothing
            ' Four tag names are tried in turn: the plain summation with and without prefix, then
            ' the header summation with and without prefix. Finding either header variant sets
            ' ZUGFeRD_Version to xInvoice, while the plain variant leaves the version unchanged.
            XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedTradeSettlementMonetarySummation")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedTradeSettlementMonetarySummation")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedTradeSettlementHeaderMonetarySummation")
            If XMLNodeList IsNot Nothing Then
                If XMLNodeList.Count = 0 Then
                    XMLNodeList = Nothing
                Else
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                End If
            End If
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedTradeSettlementHeaderMonetarySummation")
            If XMLNodeList IsNot Nothing Then
                If XMLNodeList.Count = 0 Then
                    XMLNodeList = Nothing
                Else
                    ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice
                End If
            End If

            Err.Clear()
            ' Only the first summation element found is parsed.
            If XMLNodeList.Count > 0 Then
                If Err.Number = 0 Then Parse_SpecifiedTradeSettlementMonetarySummation(XMLNodeList(0))
            End If

            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:SpecifiedAdvancePayment")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("SpecifiedAdvancePayment")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                If Err.Number = 0 Then Parse_SpecifiedAdvancePayment(XMLNodeList)
            End If


            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:InvoiceReferencedDocument")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("InvoiceReferencedDocument")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                ' Each referenced document is read by position. The ID and the type code are
                ' looked up with the prefix first, then without it, and a Nothing result is turned
                ' into an empty string so that Trim can be called.
                For Index = 0 To XMLNodeList.Count - 1
                    InnerNode = XMLNodeList(Index)
                    InvoiceReferencedDocument_ID = GetXMLValue("ram:IssuerAssignedID", InnerNode, "ram:InvoiceReferencedDocument", "", "")
                    If InvoiceReferencedDocument_ID Is Nothing Then InvoiceReferencedDocument_ID = ""
                    If InvoiceReferencedDocument_ID.Trim = "" Then InvoiceReferencedDocument_ID = GetXMLValue("IssuerAssignedID", InnerNode, "InvoiceReferencedDocument", "", "")

                    Document_Type = GetXMLValue("ram:TypeCode", InnerNode, "ram:InvoiceReferencedDocument", "", "")
                    If Document_Type Is Nothing Then Document_Type = ""
                    If Document_Type.Trim = "" Then Document_Type = GetXMLValue("TypeCode", InnerNode, "InvoiceReferencedDocument", "", "")

                    ' The format is reset before each entry and handed to GetXMLValue with the
                    ' attribute name "format", then stored next to the date, so one entry's format
                    ' is not reused for the next.
                    Document_DateFormat = ""
                    Document_Date = GetXMLValue("qdt:DateTimeString", InnerNode, "ram:FormattedIssueDateTime", "format", Document_DateFormat)
                    If Document_Date Is Nothing Then Document_Date = ""
                    If Document_Date.Trim = "" Then Document_Date = GetXMLValue("DateTimeString", InnerNode, "FormattedIssueDateTime", "format", Document_DateFormat)


                    ' An entry is kept when it has an ID or a date; a type code alone is not
                    ' enough.
                    If InvoiceReferencedDocument_ID.Trim <> "" Or Document_Date <> "" Then
                        ' The array is sized by loop position rather than by the number of kept
                        ' entries. With three nodes where the second has neither ID nor date, the
                        ' array grows to 1, then to 3, and slot 1 keeps its default values.
                        ' Array.Resize keeps existing elements up to the new length, so a longer
                        ' array from an earlier call is cut back.
                        Array.Resize(ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument, Index + 1)
                        ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).ID = InvoiceReferencedDocument_ID
                        ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).IssueDateTime = Document_Date
                        ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).IssueDateTimeFormat = Document_DateFormat
                        ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(Index).TypeCode = Document_Type

                    End If
                Next
            End If

            XMLNodeList = Nothing
            XMLNodeList = Document.GetElementsByTagName("ram:ReceivableSpecifiedTradeAccountingAccount")
            If XMLNodeList IsNot Nothing Then If XMLNodeList.Count = 0 Then XMLNodeList = Nothing
            If XMLNodeList Is Nothing Then XMLNodeList = Document.GetElementsByTagName("ReceivableSpecifiedTradeAccountingAccount")
            Err.Clear()
            If XMLNodeList.Count > 0 Then
                ' Accounts are read the same way, with a prefixed lookup and an unprefixed
                ' fallback for both ID and TypeCode.
                For Index2 = 0 To XMLNodeList.Count - 1
                    InnerNode2 = XMLNodeList(Index2)
                    Account_ID = GetXMLValue("ram:ID", InnerNode2, "ram:ReceivableSpecifiedTradeAccountingAccount", "", "")
                    Account_Type = GetXMLValue("ram:TypeCode", InnerNode2, "ram:ReceivableSpecifiedTradeAccountingAccount", "", "")

                    If Account_ID Is Nothing Then Account_ID = ""
                    If Account_Type Is Nothing Then Account_Type = ""

                    ' The unprefixed lookup runs only for a field that is still empty, so a
                    ' prefixed ID is not replaced.
                    If Account_ID = "" Then
                        Account_ID = GetXMLValue("ID", InnerNode2, "ReceivableSpecifiedTradeAccountingAccount", "", "")
                        If Account_ID Is Nothing Then Account_ID = ""
                    End If

                    If Account_Type = "" Then
                        Account_Type = GetXMLValue("TypeCode", InnerNode2, "ReceivableSpecifiedTradeAccountingAccount", "", "")
                        If Account_Type Is Nothing Then Account_Type = ""
                    End If

                    ' Only accounts with an ID are stored; a type code on its own is dropped.
                    If Account_ID <> "" Then
                        Dim Count As Integer
                        ' Resizing a Nothing array to length 0 creates an empty array, so Length
                        ' can be read on the next line.
                        If ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount Is Nothing Then
                            Array.Resize(ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount, 0)
                        End If
                        Count = ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount.Length
                        ' Unlike the referenced documents, accounts are appended after any
                        ' existing entries. With two entries already present, Count is 2, the
                        ' array grows to 3 and the new account goes into slot 2.
                        Array.Resize(ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount, Count + 1)

                        ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount(Count).ID = Account_ID
                        ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount(Count).TypeCode = Account_Type
                    End If

                Next
            End If
            Err.Clear()

        End Sub
#End Region
#Region "Parser für SpecifiedTradePaymentTerms"
        ''' <summary>
        ''' Rebuilds TradePaymentTerms from the given list and fills it element by element through
        ''' Parse_OneSpecifiedTradePaymentTerm, passing each element's zero-based position as the
        ''' target slot.
        ''' </summary>
        Private Sub Parse_SpecifiedTradePaymentTerms(ByVal Node As XmlNodeList)
            On Error Resume Next
            ' Nothing assigned to an Integer gives 0, so the first term goes into slot 0.
            Dim Index As Integer = Nothing
            Dim InnerNode As XmlNode
            Err.Clear()
            If Node IsNot Nothing Then


                If Node.Count > 0 Then
                    If Err.Number = 0 Then
                        ' Replaces any earlier array with Node.Count default entries; for example,
                        ' three terms give slots 0 to 2. With an empty list, the previous array is
                        ' left untouched and the loop does not run.
                        ZUGFeRDData.TradeSettlement.TradePaymentTerms = New AlviNia.iXML.TradePaymentTerms(Node.Count - 1) {}
                    End If
                End If
                For Each InnerNode In Node
                    Parse_OneSpecifiedTradePaymentTerm(InnerNode, Index, Node.Count)
                    Index += 1
                Next
            End If
            Err.Clear()
        End Sub

#End Region
#Region "Parser einer einzelnen Zahlungsbedingung"
        ''' <summary>
        ''' Fills slot ID of TradePaymentTerms from one payment terms element, so the caller must
        ''' have sized the array first. Writing to an out-of-range slot raises an error that On
        ''' Error Resume Next skips, so that field is not stored.
        ''' </summary>
        Private Sub Parse_OneSpecifiedTradePaymentTerm(ByVal Node As XmlNode, Optional ByVal ID As Integer = 0, Optional ByVal Count As Integer = Nothing)
            On Error Resume Next
            Dim Discount As String
            Dim DueDate As String
            Dim BasisDateTime As String
            Dim BasisPeriod As String
            Dim Description As String
            Dim BasisAmount As String
            Dim DirectDeptMandate As String
            Dim CalculationPercent As String
            Dim BasisPeriod_UnitCode As String
            Dim AttributeName As String
            Dim DateFormatCode As String

            DateFormatCode = ""
            ' AttributeName holds the attribute name passed to GetXMLValue. It is "format" for the
            ' dates here and is changed to "unitCode" before the basis period.
            AttributeName = "format"
            ' Every text field is read with its "ram:" name first. Fields that come back blank are
            ' then retried below without the prefix.
            DirectDeptMandate = GetXMLValue("ram:DirectDebitMandateID", Node, "ram:DirectDebitMandateID", "", "")
            Description = GetXMLValue("ram:Description", Node, "ram:Description", "", "")
            CalculationPercent = GetXMLValue("ram:CalculationPercent", Node, "ram:CalculationPercent", "", "")

            BasisPeriod = ""
            BasisPeriod_UnitCode = ""

            Discount = GetXMLValue("ram:ActualDiscountAmount", Node, "ram:ActualDiscountAmount", "", "")
            BasisAmount = GetXMLValue("ram:BasisAmount", Node, "ram:BasisAmount", "", "")

            ' Dates are read from a udt:DateTimeString child of the named date element, with the
            ' attribute name "format" passed along with DateFormatCode.
            DueDate = GetXMLValue("udt:DateTimeString", Node, "ram:DueDateDateTime", AttributeName, DateFormatCode)
            BasisDateTime = GetXMLValue("udt:DateTimeString", Node, "ram:BasisDateTime", AttributeName, DateFormatCode)

            If Discount Is Nothing Then Discount = ""
            If Trim(Discount) = "" Then Discount = GetXMLValue("ActualDiscountAmount", Node, "ActualDiscountAmount", "", "")

            If BasisAmount Is Nothing Then BasisAmount = ""
            If Trim(BasisAmount) = "" Then BasisAmount = GetXMLValue("BasisAmount", Node, "BasisAmount", "", "")

            If Description Is Nothing Then Description = ""
            If Trim(Description) = "" Then Description = GetXMLValue("Description", Node, "Description", "", "")

            If DirectDeptMandate Is Nothing Then DirectDeptMandate = ""
            If Trim(DirectDeptMandate) = "" Then DirectDeptMandate = GetXMLValue("DirectDebitMandateID", Node, "DirectDebitMandateID", "", "")

            If CalculationPercent Is Nothing Then CalculationPercent = ""
            If Trim(CalculationPercent) = "" Then CalculationPercent = GetXMLValue("CalculationPercent", Node, "CalculationPercent", "", "")


            ' Only non-empty values are written, so fields absent from the XML keep whatever the
            ' slot already holds.
            If CalculationPercent <> "" Then ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.CalculationPercent = CalculationPercent
            If Description <> "" Then ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).Description = Description
            If DirectDeptMandate <> "" Then ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).DirectDebitMandateID = DirectDeptMandate
            If Discount <> "" Then ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.ActualDiscountAmount = Discount


            If DueDate Is Nothing Then DueDate = ""
            ' The unprefixed fallback looks for DateTimeString inside DueDateDateTime.
            If Trim(DueDate) = "" Then DueDate = GetXMLValue("DateTimeString", Node, "DueDateDateTime", AttributeName, DateFormatCode)
            If DueDate <> "" Then
                ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).DueDate.Document_Date = DueDate
                ' When no format was read, the stored format is set to an empty string, so a
                ' format left on the slot from earlier does not stay next to the new date.
                If DateFormatCode <> "" Then
                    ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).DueDate.Document_DateFormat = DateFormatCode
                Else
                    ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).DueDate.Document_DateFormat = ""
                End If
            End If

            If BasisDateTime Is Nothing Then BasisDateTime = ""
            If Trim(BasisDateTime) = "" Then BasisDateTime = GetXMLValue("DateTimeString", Node, "BasisDateTime", AttributeName, DateFormatCode)
            ' The basis date goes into the discount terms of the same slot, with its format
            ' handled the same way as the due date.
            If BasisDateTime <> "" Then
                ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_Date = BasisDateTime
                If DateFormatCode <> "" Then
                    ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_DateFormat = DateFormatCode
                Else
                    ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.BasisDateTime.Document_DateFormat = ""
                End If
            End If


            AttributeName = "unitCode"
            ' BasisPeriod starts empty, so this lookup always runs, and only the unprefixed
            ' BasisPeriodMeasure name is tried. The unitCode attribute is read alongside it.
            If Trim(BasisPeriod) = "" Then BasisPeriod = GetXMLValue("BasisPeriodMeasure", Node, "BasisPeriodMeasure", AttributeName, BasisPeriod_UnitCode)
            If BasisPeriod <> "" Then
                ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.BasisPeriod = BasisPeriod
                ' As with the dates, a missing unit code is stored as an empty string once a
                ' period value exists.
                If BasisPeriod_UnitCode <> "" Then
                    ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.UnitCode = BasisPeriod_UnitCode
                Else
                    ZUGFeRDData.TradeSettlement.TradePaymentTerms(ID).ApplicableTradePaymentDiscountTerms.UnitCode = ""
                End If
            End If
            Err.Clear()
        End Sub
#End Region
#Region "Abrechnungszeitraum auslesen"
        ''' <summary>
        ''' Takes the billing start and end dates from the given period elements. It walks the
        ''' elements until both have been found, and each date is stored with its format code.
        ''' </summary>
        Private Sub Parse_BillingSpecifiedPeriod(ByVal Node As XmlNodeList)
            On Error Resume Next
            Dim DateFormatCode As String
            Dim Attribute_Name As String
            Dim f As Integer
            Dim InnerNode As XmlNode

            DateFormatCode = ""
            Attribute_Name = "format"
            f = 0
            ' The start and end values survive across loop passes. Once a date has been found,
            ' later elements are not searched for it again.
            Dim StartDT As String = ""
            Dim EndDT As String = ""
            Err.Clear()
            If Node IsNot Nothing Then

                For Each InnerNode In Node
                    ' Three tag names are tried in turn for the start date: "udt:", "ram:" and
                    ' then unprefixed.
                    If StartDT.Trim = "" Then StartDT = GetXMLValue("udt:StartDateTime", InnerNode, "udt:StartDateTime", Attribute_Name, DateFormatCode)
                    If StartDT.Trim = "" Then StartDT = GetXMLValue("ram:StartDateTime", InnerNode, "ram:StartDateTime", Attribute_Name, DateFormatCode)
                    If StartDT.Trim = "" Then StartDT = GetXMLValue("StartDateTime", InnerNode, "StartDateTime", Attribute_Name, DateFormatCode)
                    If StartDT.Trim <> "" Then
                        ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_Date = StartDT.Trim
                        ' When no format attribute was read, "102" is stored as the format code.
                        If DateFormatCode.Trim = "" Then DateFormatCode = "102"
                        ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.StartDateTime.Document_DateFormat = DateFormatCode
                    End If

                    ' The format is reset so that the start date's format is not reused for the
                    ' end date.
                    DateFormatCode = ""
                    If EndDT.Trim = "" Then EndDT = GetXMLValue("udt:EndDateTime", InnerNode, "udt:EndDateTime", Attribute_Name, DateFormatCode)
                    If EndDT.Trim = "" Then EndDT = GetXMLValue("ram:EndDateTime", InnerNode, "ram:EndDateTime", Attribute_Name, DateFormatCode)
                    If EndDT.Trim = "" Then EndDT = GetXMLValue("EndDateTime", InnerNode, "EndDateTime", Attribute_Name, DateFormatCode)
                    If EndDT.Trim <> "" Then
                        ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_Date = EndDT.Trim
                        If DateFormatCode.Trim = "" Then DateFormatCode = "102"
                        ZUGFeRDData.TradeSettlement.BillingSpecifiedPeriod.EndDateTime.Document_DateFormat = DateFormatCode

                    End If

                    f += 1
                    ' The loop stops once both dates are known. If the first element holds only a
                    ' start and the second only an end, the start comes from the first pass and
                    ' the end from the second, and the loop then exits.
                    If StartDT.Trim <> "" And EndDT <> "" Then Exit For
                Next
            End If
            Err.Clear()
        End Sub
#End Region
#Region "Parser für versch. Geschäftsvorfälle in alphabetischer Reihenfolge"
        ''' <summary>
        ''' Rebuilds LogisticsServiceCharge with one default entry per element. Each element is
        ''' parsed into the slot at its position by Parse_oneSpecifiedLogisticsServiceCharge; with
        ''' an empty list, the existing array is kept.
        ''' </summary>
        Private Sub Parse_SpecifiedLogisticsServiceCharge(ByVal Node As XmlNodeList)
            On Error Resume Next
            Dim Index As Integer = Nothing
            Dim InnerNode As XmlNode
            Err.Clear()
            If Node IsNot Nothing Then
                If Node.Count > 0 Then
                    If Err.Number = 0 Then
                        ZUGFeRDData.TradeSettlement.LogisticsServiceCharge = New AlviNia.iXML.LogisticsServiceCharge(Node.Count - 1) {}
                    End If
                End If
                For Each InnerNode In Node
                    Parse_oneSpecifiedLogisticsServiceCharge(InnerNode, Index, Node.Count)
                    Index += 1
                Next
            End If
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Same pattern for allowances and charges: TradeAllowanceCharge is replaced by an array of
        ''' Node.Count entries, and each element fills the slot matching its zero-based position.
        ''' </summary>
        Private Sub Parse_SpecifiedTradeAllowanceCharge(ByVal Node As XmlNodeList)
            On Error Resume Next
            Dim Index As Integer = Nothing
            Dim InnerNode As XmlNode
            Err.Clear()
            If Node IsNot Nothing Then
                If Node.Count > 0 Then
                    If Err.Number = 0 Then
                        ZUGFeRDData.TradeSettlement.TradeAllowanceCharge = New AlviNia.iXML.TradeAllowanceCharge(Node.Count - 1) {}
                    End If
                End If
                For Each InnerNode In Node
                    Parse_OneSpecifiedTradeAllowanceCharge(InnerNode, Index, Node.Count)
                    Index += 1
                Next
            End If
            Err.Clear()
        End Sub
#End Region
    End Class
End Namespace
