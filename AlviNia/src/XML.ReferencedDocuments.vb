' Reads and writes references to other documents in the invoice data held in ZUGFeRDData. It
' covers single references on each line item, a buyer-level list of ultimate-customer order
' references, a buyer-level list of additional referenced documents and a settlement list of
' referenced invoices. Writers grow an array by one slot with ReDim Preserve and fill the last
' slot, and readers copy fields into ByRef strings, which are never left as Nothing. Errors are
' swallowed by Try/Catch or On Error Resume Next, so a failure shows only as unchanged outputs or
' a False result. Storing line references sets the profile to extended, and the
' additional-reference writers lift a basic profile to comfort.
Imports System.Drawing.Imaging
Imports System.Security.AccessControl
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Web
Imports System.Runtime.Serialization

Namespace AlviNia
    Partial Public Class XML
        Implements iXML
        Implements ISerializable
        Implements IDisposable

        ''' <summary>
        ''' Fetches one reference of the chosen kind for line item PositionNo, a zero-based index
        ''' into TradeItems, and returns its fields through the ByRef arguments. For
        ''' GLOBAL_UltimateCustomerOrderReferencedDocument it returns the last entry of the
        ''' buyer-level list instead, though TradeItems must still be non-empty and longer than
        ''' PositionNo to reach that branch. If the reference has neither a non-blank ID nor
        ''' IssuerAssignedID, the arguments keep the values the caller passed in.
        ''' </summary>
        Sub Read_ReferencedDocument(ByVal Doctype As iXML.WhichReferencedDocument, ByVal PositionNo As Long, ByRef IssuerAssignedID As String, ByRef ReferencedLineID As String, Optional ByRef IssueDateTime As String = "", Optional ByRef Document_DateFormat As String = "") Implements iXML.Read_ReferencedDocument
            ' Inputs are normalized up front so that the outputs are strings even when the lookup
            ' below is skipped or throws.
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
            If ReferencedLineID Is Nothing Then ReferencedLineID = ""
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""
            Dim i As Long = -1

            Try
                If ZUGFeRDData.TradeItems IsNot Nothing Then
                    If ZUGFeRDData.TradeItems.Length > 0 Then
                        i = PositionNo
                        ' Only the upper bound is checked: with 3 items, PositionNo 2 reads item 2
                        ' and PositionNo 3 skips the lookup. A negative PositionNo passes this
                        ' check, and the item-level kinds then throw on the index, which the Catch
                        ' swallows.
                        If ZUGFeRDData.TradeItems.Length > i Then
                            Dim ReDocRef As New iXML.OrderReferencedDocument
                            ReDocRef = Nothing
                            Select Case Doctype
                                Case iXML.WhichReferencedDocument.BuyerOrderReferencedDocument
                                    ReDocRef = ZUGFeRDData.TradeItems(i).TradeAgreement.BuyerOrderReferencedDocument
                                Case iXML.WhichReferencedDocument.ContractReferencedDocument
                                    ReDocRef = ZUGFeRDData.TradeItems(i).TradeAgreement.ContractReferencedDocument
                                Case iXML.WhichReferencedDocument.QuotationReferencedDocument
                                    ReDocRef = ZUGFeRDData.TradeItems(i).TradeAgreement.QuotationReferencedDocument
                                Case iXML.WhichReferencedDocument.UltimateCustomerOrderReferencedDocument
                                    ReDocRef = ZUGFeRDData.TradeItems(i).TradeAgreement.UltimateCustomerOrderReferencedDocument
                                Case iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument
                                    ' Reads the newest entry of the buyer-level list, the slot
                                    ' Add_ReferencedDocument fills when it appends. An empty or
                                    ' null list throws here, and the Catch leaves the outputs
                                    ' untouched.
                                    ReDocRef = ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument(ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument.Length - 1)
                            End Select
                            ' Null IDs become "" so the Trim calls below cannot throw.
                            If ReDocRef.ID Is Nothing Then ReDocRef.ID = ""
                            If ReDocRef.IssuerAssignedID Is Nothing Then ReDocRef.IssuerAssignedID = ""
                            If ReDocRef.ID.Trim <> "" Or ReDocRef.IssuerAssignedID.Trim <> "" Then
                                IssuerAssignedID = ReDocRef.IssuerAssignedID
                                ' Falls back to ID when IssuerAssignedID is empty, e.g. ID "A1"
                                ' with IssuerAssignedID "" returns "A1". Only an exactly empty
                                ' string triggers the fallback, not a string of spaces.
                                If IssuerAssignedID = "" Then IssuerAssignedID = ReDocRef.ID
                                ReferencedLineID = ReDocRef.LineID
                                IssueDateTime = ReDocRef.Document_Date
                                Document_DateFormat = ReDocRef.Document_DateFormat
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
            ' The copied LineID, date and format can be Nothing, so the outputs are normalized
            ' again after the lookup.
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
            If ReferencedLineID Is Nothing Then ReferencedLineID = ""
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""
        End Sub

        ''' <summary>
        ''' Stores a reference of the chosen kind and returns True when it was written. Item-level
        ''' kinds need a non-blank ReferencedLineID, which also becomes the stored LineID, and they
        ''' then overwrite the single reference of that kind on TradeItems(PositionNo).
        ''' GLOBAL_UltimateCustomerOrderReferencedDocument ignores the position and appends to the
        ''' buyer-level list. Failures are suppressed by On Error Resume Next, so a False result is
        ''' the only sign that nothing was stored.
        ''' </summary>
        Function Add_ReferencedDocument(ByVal Doctype As iXML.WhichReferencedDocument, ByVal PositionNo As Long, ByVal IssuerAssignedID As String, ByVal ReferencedLineID As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "") As Boolean Implements iXML.Add_ReferencedDocument
            On Error Resume Next
            Dim Not_XRechnung As Boolean = False
            Dim ReDocRef As New iXML.OrderReferencedDocument
            ReDocRef = Nothing
            Dim Added As Boolean
            Dim PosNo As Long = -1
            Added = False
            ' Every field starts as "" so that parts the caller does not supply are stored as
            ' empty strings.
            ReDocRef.Document_Date = ""
            ReDocRef.Document_DateFormat = ""
            ReDocRef.ID = ""
            ReDocRef.IssuerAssignedID = ""
            ReDocRef.LineID = ""
            ReDocRef.Name = ""
            ReDocRef.ReferenceTypeCode = ""
            ReDocRef.TypeCode = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
            If ReferencedLineID Is Nothing Then ReferencedLineID = ""
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""
            ' GLOBAL references do not depend on line items, so they pass even when TradeItems is
            ' empty.
            If ZUGFeRDData.TradeItems.Length > 0 Or Doctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument Then
                If ReferencedLineID IsNot Nothing Then
                    ' PosNo stays -1 unless a line ID is given, and that blocks every item-level
                    ' kind at the next check.
                    If ReferencedLineID.Trim <> "" Then
                        ReDocRef.LineID = ReferencedLineID
                        Err.Clear()
                        PosNo = PositionNo
                        If Err.Number <> 0 Then
                            Err.Clear()
                            PosNo = -1
                        End If
                    End If
                End If
                If PosNo > -1 Or Doctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument Then
                    ' Clears any earlier error so that the later Err.Number test reflects only the
                    ' TradeItems lookups in the two conditions that follow.
                    Err.Clear()
                    If ZUGFeRDData.TradeItems.Length > 0 Or Doctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument Then
                        ' The target item must carry a PositionNumber_LineID that is not empty.
                        ' For GLOBAL with PosNo -1 this lookup fails, and that kind still proceeds
                        ' through the Or terms and the error bypass below.
                        If ZUGFeRDData.TradeItems(PosNo).PositionNumber_LineID IsNot Nothing Or Doctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument Then
                            If ZUGFeRDData.TradeItems(PosNo).PositionNumber_LineID <> "" Or Doctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument Then
                                ' Under On Error Resume Next, a failing index in the two
                                ' conditions above falls into their bodies. This check is what
                                ' stops a line-item write when PosNo is outside TradeItems.
                                If Err.Number = 0 Or Doctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument Then
                                    If IssueDateTime = "" Then
                                    End If
                                    ' Date and format are copied as a pair, and only when the date
                                    ' is non-blank; a format given without a date is dropped.
                                    If IssueDateTime IsNot Nothing Then
                                        If IssueDateTime.Trim <> "" Then
                                            ReDocRef.Document_Date = IssueDateTime
                                            ReDocRef.Document_DateFormat = Document_DateFormat
                                        End If
                                    End If
                                    ' A blank IssuerAssignedID leaves the stored value as "".
                                    If IssuerAssignedID IsNot Nothing Then
                                        If IssuerAssignedID.Trim <> "" Then
                                            ReDocRef.IssuerAssignedID = IssuerAssignedID
                                        End If
                                    End If
                                    Select Case Doctype
                                        Case iXML.WhichReferencedDocument.BuyerOrderReferencedDocument
                                            ' The assignment replaces any reference of this kind
                                            ' already on the item, since each item has a single
                                            ' field per kind.
                                            ZUGFeRDData.TradeItems(PosNo).TradeAgreement.BuyerOrderReferencedDocument = ReDocRef
                                            Added = True
                                        Case iXML.WhichReferencedDocument.ContractReferencedDocument
                                            ZUGFeRDData.TradeItems(PosNo).TradeAgreement.ContractReferencedDocument = ReDocRef
                                            Added = True
                                        Case iXML.WhichReferencedDocument.QuotationReferencedDocument
                                            ZUGFeRDData.TradeItems(PosNo).TradeAgreement.QuotationReferencedDocument = ReDocRef
                                            Added = True
                                        Case iXML.WhichReferencedDocument.UltimateCustomerOrderReferencedDocument
                                            ZUGFeRDData.TradeItems(PosNo).TradeAgreement.UltimateCustomerOrderReferencedDocument = ReDocRef
                                            Added = True
                                        Case iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument
                                            If ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument Is Nothing Then
                                                ' Grows the list by one slot. A null list becomes
                                                ' one slot, and a list of 2 is redimensioned to
                                                ' upper bound 2, giving 3 slots, with the new entry
                                                ' written to the last one.
                                                ReDim Preserve ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument(0)
                                            Else
                                                ReDim Preserve ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument(ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument.Length)
                                            End If
                                            ' LineID, ID and Name are emptied before a buyer-level
                                            ' entry is stored, so it keeps only IssuerAssignedID
                                            ' and the date pair, even when a line ID was passed.
                                            ReDocRef.LineID = ""
                                            ReDocRef.ID = ""
                                            ReDocRef.Name = ""
                                            ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument(ZUGFeRDData.Buyer.UltimateCustomerOrderReferencedDocument.Length - 1) = ReDocRef
                                            Added = True
                                        Case Else
                                            Not_XRechnung = True

                                    End Select
                                    ' Runs for every kind once the checks pass, including an
                                    ' unmatched Doctype, and sets this object's profile to
                                    ' extended.
                                    Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Leaves no pending error, so a caller that inspects Err afterwards sees nothing from
            ' the suppressed failures.
            Err.Clear()
            Return Added
        End Function
        ''' <summary>
        ''' Returns the number of buyer-level additional referenced documents, or 0 when the list is
        ''' null or reading it throws. Callers pass 0 to count-1 as the Index of
        ''' ReadAdditionalReferencedDocument.
        ''' </summary>
        Function AdditionalReferencedDocumentCount() As Integer Implements iXML.AdditionalReferencedDocumentCount
            Dim co As Integer = 0
            Try
                If ZUGFeRDData.Buyer.AdditionalReferencedDocument IsNot Nothing Then
                    co = ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length

                End If
            Catch ex As Exception
                co = 0
            End Try
            Return co
        End Function
        ''' <summary>
        ''' Copies entry Index of the buyer-level additional referenced documents into the ByRef
        ''' arguments, with the stored ID returned as URIID. An out-of-range or negative Index, a
        ''' null list, or an entry whose ID is Nothing leaves the arguments as passed in, with null
        ''' turned into "".
        ''' </summary>
        Sub ReadAdditionalReferencedDocument(ByVal Index As Integer, ByRef IssuerAssignedID As String, ByRef URIID As String, Optional ByRef TypeCode As String = "", Optional ByRef Name As String = "", _
                                            Optional ByRef MimeCode As String = "", Optional ByRef FileName As String = "", Optional ByRef IssueDateTime As String = "", _
                                             Optional ByRef Document_DateFormat As String = "", Optional ByRef ReferenceTypeCode As String = "", Optional ByRef MimeType As String = "") Implements iXML.ReadAdditionalReferencedDocument

            If URIID Is Nothing Then URIID = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
            If TypeCode Is Nothing Then TypeCode = ""
            If Name Is Nothing Then Name = ""
            If MimeCode Is Nothing Then MimeCode = ""
            If FileName Is Nothing Then FileName = ""
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""
            If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
            If MimeType Is Nothing Then MimeType = ""
            Try
                ' Negative indexes are rejected here; a null list throws on Length, and the Catch
                ' ends the read.
                If Index > -1 Then
                    Dim anz As Integer = 0
                    Dim ReDocRef As New iXML.OrderReferencedDocument
                    ReDocRef = Nothing
                    anz = ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length
                    If anz > Index Then
                        ReDocRef = ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index)
                        ' Entries whose ID is Nothing are treated as empty.
                        ' Add_AdditionalReferencedDocument assigns ID only when its
                        ' IssuerAssignedID is non-blank.
                        If ReDocRef.ID IsNot Nothing Then
                            IssuerAssignedID = ReDocRef.IssuerAssignedID
                            URIID = ReDocRef.ID
                            TypeCode = ReDocRef.TypeCode
                            Name = ReDocRef.Name
                            ' Attachment fields overwrite the outputs only when set, so the
                            ' caller's values survive for entries without an attachment.
                            If ReDocRef.AttachmentBinaryObject.mimeCode IsNot Nothing Then MimeCode = ReDocRef.AttachmentBinaryObject.mimeCode
                            If ReDocRef.AttachmentBinaryObject.FileName IsNot Nothing Then FileName = ReDocRef.AttachmentBinaryObject.FileName
                            If ReDocRef.AttachmentBinaryObject.MimeType IsNot Nothing Then MimeType = ReDocRef.AttachmentBinaryObject.MimeType
                            IssueDateTime = ReDocRef.Document_Date
                            Document_DateFormat = ReDocRef.Document_DateFormat
                            ReferenceTypeCode = ReDocRef.ReferenceTypeCode
                        End If

                    End If
                End If
            Catch ex As Exception

            End Try
            ' The direct copies above can yield Nothing, so all outputs are normalized once more.
            If MimeType Is Nothing Then MimeType = ""
            If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If URIID Is Nothing Then URIID = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
            If TypeCode Is Nothing Then TypeCode = ""
            If Name Is Nothing Then Name = ""
            If MimeCode Is Nothing Then MimeCode = ""
            If FileName Is Nothing Then FileName = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""
        End Sub
        ''' <summary>
        ''' Appends one entry to the buyer-level additional referenced documents, optionally
        ''' describing an attachment by mime code and file name. A slot is added on every call, even
        ''' when nothing else is filled in, and a blank TypeCode is replaced by "916".
        ''' </summary>
        Sub Add_AdditionalReferencedDocument(ByVal IssuerAssignedID As String, ByVal URIID As String, Optional ByVal TypeCode As String = "916", Optional ByVal Name As String = "", Optional ByVal MimeCode As String = "", _
                                            Optional ByVal FileName As String = "", Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", _
                                             Optional ByVal ReferenceTypeCode As String = "", Optional ByVal MimeType As String = "") Implements iXML.Add_AdditionalReferencedDocument
            On Error Resume Next
            Dim anz As Integer = 0
            Dim ReDocRef As New iXML.OrderReferencedDocument
            ReDocRef = Nothing
            ' With a null list this Length access fails and execution resumes, and the next line
            ' then sets the count to 0.
            anz = ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length
            If ZUGFeRDData.Buyer.AdditionalReferencedDocument Is Nothing Then anz = 0

            If URIID Is Nothing Then URIID = ""
            If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
            If TypeCode Is Nothing Then TypeCode = ""
            If TypeCode.Trim = "" Then TypeCode = "916"
            If MimeCode Is Nothing Then MimeCode = ""
            If FileName Is Nothing Then FileName = ""
            If Name Is Nothing Then Name = ""

            ' Upper bound anz gives anz+1 slots: a null list becomes one slot and three entries
            ' become four, with the new entry written to the last slot at the end.
            ReDim Preserve ZUGFeRDData.Buyer.AdditionalReferencedDocument(anz)

            ' URIID is stored as the entry's ID only when an IssuerAssignedID is supplied;
            ' otherwise neither is set.
            If IssuerAssignedID.Trim <> "" Then
                ReDocRef.ID = URIID
            End If
            If IssuerAssignedID.Trim <> "" Then ReDocRef.IssuerAssignedID = IssuerAssignedID

            If ReferenceTypeCode.Trim <> "" Then ReDocRef.ReferenceTypeCode = ReferenceTypeCode
            If TypeCode.Trim <> "" Then ReDocRef.TypeCode = TypeCode
            If Name.Trim <> "" Then ReDocRef.Name = Name

            If MimeCode Is Nothing Then MimeCode = ""
            ' Attachment data is recorded only when there is a mime code. The file name then
            ' doubles as the Name when none was given, e.g. FileName "a.pdf" with Name "" stores
            ' Name "a.pdf".
            If MimeCode <> "" Then
                If FileName Is Nothing Then FileName = ""
                ReDocRef.AttachmentBinaryObject.FileName = FileName
                ReDocRef.AttachmentBinaryObject.mimeCode = MimeCode
                If MimeType.Trim <> "" Then ReDocRef.AttachmentBinaryObject.MimeType = MimeType
                If ReDocRef.Name Is Nothing Then ReDocRef.Name = ""
                If ReDocRef.Name.Trim = "" Then ReDocRef.Name = FileName
            End If


            ' Date and format are stored together, and only when a non-blank date is given.
            If IssueDateTime IsNot Nothing Then
                If IssueDateTime.Trim <> "" Then
                    ReDocRef.Document_Date = IssueDateTime
                    ReDocRef.Document_DateFormat = Document_DateFormat
                End If
            End If
            ' Adding an additional reference moves a basic profile up to comfort and leaves other
            ' profiles as they are.
            If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
            ' Length - 1 is the slot the ReDim above created.
            ZUGFeRDData.Buyer.AdditionalReferencedDocument(ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length - 1) = ReDocRef
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Appends a referenced invoice to the settlement section, but only when IssuerAssignedID
        ''' is non-blank; a blank one changes nothing. ID, date and format are stored trimmed,
        ''' ReferenceTypeCode is stored as TypeCode in upper case, and exceptions are swallowed.
        ''' This method leaves the profile unchanged.
        ''' </summary>
        Sub AddInvoiceReferencedDocument(ByVal IssuerAssignedID As String, ByVal ReferenceTypeCode As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "102") Implements iXML.AddInvoiceReferencedDocument
            Try
                If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
                If IssuerAssignedID.Trim <> "" Then
                    Dim anz As Integer = 0
                    ' A null list becomes one slot at index 0; otherwise a list of 2 gets upper
                    ' bound 2, and the new entry goes to index 2.
                    If ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument Is Nothing Then
                        ReDim Preserve ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(0)
                        anz = 0
                    Else
                        anz = ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument.Length
                        ReDim Preserve ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(anz)
                    End If


                    ' Null optional values become "" so the Trim and ToUpper calls below cannot
                    ' throw.
                    If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
                    If IssueDateTime Is Nothing Then IssueDateTime = ""
                    If Document_DateFormat Is Nothing Then Document_DateFormat = ""
                    ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(anz).ID = IssuerAssignedID.Trim
                    ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(anz).TypeCode = ReferenceTypeCode.ToUpper.Trim
                    ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(anz).IssueDateTime = IssueDateTime.Trim
                    ZUGFeRDData.TradeSettlement.InvoiceReferencedDocument(anz).IssueDateTimeFormat = Document_DateFormat.Trim
                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Appends an entry with an ID, a type code and an optional date and line ID to the same
        ''' buyer-level list as Add_AdditionalReferencedDocument. Entries are read back through
        ''' AdditionalReferencedDocumentCount and ReadAdditionalReferencedDocument.
        ''' ReferenceTypeCode is stored in the entry's TypeCode, not its ReferenceTypeCode.
        ''' </summary>
        Sub AddAdditionalReferencedDocument(ByVal ID As String, ByVal ReferenceTypeCode As String, Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal LineID As String = "") Implements iXML.AddAdditionalReferencedDocument
            On Error Resume Next
            Dim anz As Integer
            Dim ReDocRef As New iXML.OrderReferencedDocument
            ReDocRef = Nothing
            anz = 0
            ' A null list makes this access fail silently, and the next line resets the count to 0
            ' so the ReDim below creates the first slot.
            anz = ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length
            If ZUGFeRDData.Buyer.AdditionalReferencedDocument Is Nothing Then anz = 0
            ' The list grows, and an entry is written, only when both ID and ReferenceTypeCode are
            ' non-blank.
            If ID IsNot Nothing AndAlso ReferenceTypeCode IsNot Nothing AndAlso ID.Trim <> "" AndAlso ReferenceTypeCode.Trim <> "" Then
                ' Upper bound anz adds exactly one slot, which the assignment at the end of this
                ' block fills.
                ReDim Preserve ZUGFeRDData.Buyer.AdditionalReferencedDocument(anz)
                ReDocRef.ID = ID
                ReDocRef.TypeCode = ReferenceTypeCode
                If IssueDateTime IsNot Nothing Then
                    If IssueDateTime.Trim <> "" Then
                        ReDocRef.Document_Date = IssueDateTime
                        ReDocRef.Document_DateFormat = Document_DateFormat
                    End If
                End If
                ' A LineID that is empty or Nothing leaves the entry's LineID unset.
                If LineID IsNot Nothing Then
                    If LineID <> "" Then ReDocRef.LineID = LineID
                End If

                ' Writes the date pair again with a null format turned into "", so the stored
                ' format is never Nothing when a date is present.
                If IssueDateTime IsNot Nothing Then
                    If IssueDateTime.Trim <> "" Then
                        If Document_DateFormat Is Nothing Then Document_DateFormat = ""
                        ReDocRef.Document_Date = IssueDateTime
                        ReDocRef.Document_DateFormat = Document_DateFormat
                    End If
                End If
                ' Length - 1 is the slot the ReDim above created.
                ZUGFeRDData.Buyer.AdditionalReferencedDocument(ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length - 1) = ReDocRef
            End If

            ' Runs whether or not an entry was added, so even a call with a blank ID or type code
            ' lifts a basic profile to comfort.
            If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
            Err.Clear()
        End Sub

    End Class
End Namespace
