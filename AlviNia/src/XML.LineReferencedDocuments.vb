' Reads and appends per-line settlement references in the shared ZUGFeRDData model, and attaches
' files as Base64 referenced documents. The getters index ZUGFeRDData.TradeItems by a zero-based
' position, then by a sub-item index. They return values through ByRef strings that are normalized
' from Nothing to "". The adders grow the per-line arrays by one slot with ReDim Preserve and run
' under On Error Resume Next, so failures show up in the Boolean result and LastError rather than
' as exceptions. The file methods read the file, derive a name and MIME type, and raise the
' document profile.
Imports Microsoft.Win32
Imports AlviNia

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable


#Region "Item Methods"

    ''' <summary>
    ''' Copies the invoice referenced document of line PositionNO into the ByRef arguments. If there
    ''' are no trade items or the position is past the end, the caller's values are kept, with
    ''' Nothing turned into "".
    ''' </summary>
    Public Sub get_SpecifiedLineTradeSettlement_InvoiceReferencedDocument(ByVal PositionNO As Integer, ByRef IssuerAssignedID As String, ByRef TypeCode As String, Optional ByRef IssueDateTime As String = "", Optional ByRef Document_DateFormat As String = "") Implements iXML.get_SpecifiedLineTradeSettlement_InvoiceReferencedDocument
        Try
            ' Normalizing before the lookup means the caller still gets "" rather than Nothing
            ' when the position is out of range or the Catch swallows an exception.
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""

            If TypeCode Is Nothing Then TypeCode = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""

            If ZUGFeRDData.TradeItems IsNot Nothing Then
                ' Only the upper bound is checked. A negative PositionNO makes the indexing throw,
                ' and the empty Catch absorbs that.
                If ZUGFeRDData.TradeItems.Length > PositionNO Then
                    IssuerAssignedID = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.InvoiceReferencedDocument.IssuerAssignedID
                    TypeCode = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.InvoiceReferencedDocument.TypeCode
                    IssueDateTime = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.InvoiceReferencedDocument.Document_Date
                    Document_DateFormat = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.InvoiceReferencedDocument.Document_DateFormat
                End If
            End If

            ' The stored fields may themselves be Nothing, so the outputs are normalized a second
            ' time after copying.
            If IssueDateTime Is Nothing Then IssueDateTime = ""
            If Document_DateFormat Is Nothing Then Document_DateFormat = ""

            If TypeCode Is Nothing Then TypeCode = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the ID-th additional referenced document of line PositionNO. Both indexes are
    ''' zero-based and bounds-checked against their arrays, so an out-of-range ID leaves the outputs
    ''' as passed in, apart from Nothing becoming "".
    ''' </summary>
    Public Sub get_SpecifiedLineTradeSettlement_AdditionalReferencedDocument(ByVal PositionNO As Integer, ByVal ID As Integer, ByRef TypeCode As String, Optional ByRef IssuerAssignedID As String = "", Optional ByRef ReferenceTypeCode As String = "") Implements iXML.get_SpecifiedLineTradeSettlement_AdditionalReferencedDocument
        Try
            If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
            If TypeCode Is Nothing Then TypeCode = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""

            If ZUGFeRDData.TradeItems IsNot Nothing Then
                If ZUGFeRDData.TradeItems.Length > PositionNO Then
                    ' The per-line array stays Nothing until
                    ' Add_SpecifiedLineTradeSettlement_AdditionalReferencedDocument first grows
                    ' it, so this check comes before any Length access.
                    If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments IsNot Nothing Then
                        If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments.Length > ID Then
                            IssuerAssignedID = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments(ID).IssuerAssignedID
                            TypeCode = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments(ID).TypeCode
                            ReferenceTypeCode = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments(ID).ReferenceTypeCode
                        End If
                    End If
                End If
            End If

            ' Repeated after the copy because a stored record can hold Nothing in any of these
            ' fields.
            If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
            If TypeCode Is Nothing Then TypeCode = ""
            If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the ItemNo-th receivable accounting account of line PositionNO through ID and
    ''' TypeCode. Normalization sits outside the Try here, so it runs even when an exception was
    ''' swallowed.
    ''' </summary>
    Public Sub Get_SpecifiedLineTradeSettlement_ReceivableSpecifiedTradeAccountingAccount(ByVal PositionNO As Integer, ByVal ItemNo As Integer, ByRef ID As String, Optional ByRef TypeCode As String = "") Implements iXML.Get_SpecifiedLineTradeSettlement_ReceivableSpecifiedTradeAccountingAccount
        If ID Is Nothing Then ID = ""
        If TypeCode Is Nothing Then TypeCode = ""

        Try
            If ZUGFeRDData.TradeItems Is Nothing = False Then
                ' The Length > 0 check is already implied by Length > PositionNO for non-negative
                ' positions. A negative position still passes it and then fails on indexing.
                If ZUGFeRDData.TradeItems.Length > 0 Then
                    If ZUGFeRDData.TradeItems.Length > PositionNO Then
                        If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount Is Nothing = False Then
                            If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount.Length > 0 Then
                                If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount.Length > ItemNo Then
                                    ID = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount(ItemNo).ID
                                    TypeCode = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount(ItemNo).TypeCode
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' Runs after the Try/Catch, so ID and TypeCode come back as strings even if reading the
        ' record threw.
        If ID Is Nothing Then ID = ""
        If TypeCode Is Nothing Then TypeCode = ""
    End Sub


    ''' <summary>
    ''' Appends one accounting account to line PositionNO. The return value is True only when ID is
    ''' non-empty, but the record is appended either way. The result also says nothing about whether
    ''' the append itself succeeded, because On Error Resume Next skips failing statements.
    ''' </summary>
    Public Function Add_SpecifiedLineTradeSettlement_ReceivableSpecifiedTradeAccountingAccount(ByVal PositionNO As Integer, ByVal ID As String, Optional ByVal TypeCode As String = "") As Boolean Implements iXML.Add_SpecifiedLineTradeSettlement_ReceivableSpecifiedTradeAccountingAccount
        On Error Resume Next
        Dim tmpInt As Integer
        Dim result As Boolean = False
        Dim tmp As iXML.ReceivableSpecifiedTradeAccountingAccount
        ' The structure's string fields start as Nothing, so they are preset to "" and stored
        ' records never hold Nothing here.
        tmp.ID = ""
        tmp.TypeCode = ""

        If ID Is Nothing Then ID = ""
        If TypeCode Is Nothing Then TypeCode = ""
        If ID <> "" Then
            tmp.ID = ID
            result = True
        End If

        If TypeCode <> "" Then
            tmp.TypeCode = TypeCode
        End If
        tmpInt = 0
        ' A line that has never had an account has a Nothing array, which counts as length 0.
        If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount Is Nothing Then
            tmpInt = 0
        Else
            tmpInt = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount.Length
        End If

        ' ReDim Preserve with upper bound tmpInt adds exactly one slot at the end. For example,
        ' with 2 existing accounts, tmpInt is 2, the array grows to indexes 0..2, and the new
        ' record lands at index 2.
        ReDim Preserve ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount(tmpInt)
        ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.ReceivableSpecifiedTradeAccountingAccount(tmpInt) = tmp

        Return result
    End Function

    ''' <summary>
    ''' Appends one additional referenced document to line PositionNO, the counterpart read by
    ''' get_SpecifiedLineTradeSettlement_AdditionalReferencedDocument. It returns True only when
    ''' TypeCode is non-empty. The date fields are always stored as "" because this overload takes
    ''' no date.
    ''' </summary>
    Public Function Add_SpecifiedLineTradeSettlement_AdditionalReferencedDocument(ByVal PositionNO As Integer, ByVal TypeCode As String, Optional ByVal IssuerAssignedID As String = "", Optional ByVal ReferenceTypeCode As String = "") As Boolean Implements iXML.Add_SpecifiedLineTradeSettlement_AdditionalReferencedDocument
        On Error Resume Next
        Dim tmpInt As Integer
        Dim result As Boolean = False
        Dim tmp As iXML.ItemReferencedDocument
        ' Every field is preset to "" so that unsupplied optional values are stored as empty
        ' strings rather than Nothing.
        tmp.IssuerAssignedID = ""
        tmp.TypeCode = ""
        tmp.Document_DateFormat = ""
        tmp.Document_Date = ""
        tmp.ReferenceTypeCode = ""

        If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        If TypeCode Is Nothing Then TypeCode = ""
        If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
        If IssuerAssignedID <> "" Then
            tmp.IssuerAssignedID = IssuerAssignedID
        End If

        If TypeCode <> "" Then
            tmp.TypeCode = TypeCode
            result = True
        End If

        If ReferenceTypeCode <> "" Then
            tmp.ReferenceTypeCode = ReferenceTypeCode
        End If
        ' Uses the same one-slot growth as the accounting-account adder: the old length becomes
        ' the index of the new element.
        tmpInt = 0
        If ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments Is Nothing Then
            tmpInt = 0
        Else
            tmpInt = ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments.Length
        End If

        ReDim Preserve ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments(tmpInt)
        ZUGFeRDData.TradeItems(PositionNO).TradeSettlement.AdditionalReferencedDocuments(tmpInt) = tmp

        Return result
    End Function
#End Region

#Region "Attachments"

    ''' <summary>
    ''' Builds an attachment from the file at FilePath and stores it on line PositionNO. Only the
    ''' LineItem_AdditionalReferencedDocument type is handled; any other type is assembled but not
    ''' stored and returns False. Failures leave a message in LastError only if LastError is still
    ''' empty, so the first recorded error is kept.
    ''' </summary>
    Public Function Add_ReferencedFile(ByVal ReferencedFileType As iXML.WhichReferencedFile, ByVal PositionNO As Long, ByVal FilePath As String, ByVal IssuerAssignedID As String, ByVal URIID As String, ByVal LineID As String, ByVal TypeCode As String, Optional ByVal Name As String = "", Optional ByVal ReferenceTypeCode As String = "", Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal MimeType As String = "") As Boolean Implements iXML.Add_ReferencedFile
        On Error Resume Next

        Dim result As Boolean = False
        Dim tmpAttachment As iXML.Attachment
        Dim FileBinaryString As String
        tmpAttachment.IssuerAssignedID = ""
        tmpAttachment.LineID = ""
        tmpAttachment.URIID = ""
        tmpAttachment.TypeCode = ""

        If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
        If URIID Is Nothing Then URIID = ""
        If LineID Is Nothing Then LineID = ""
        If TypeCode Is Nothing Then TypeCode = ""
        If Name Is Nothing Then Name = ""
        If MimeType Is Nothing Then MimeType = ""
        If Document_DateFormat Is Nothing Then Document_DateFormat = ""
        If IssueDateTime Is Nothing Then IssueDateTime = ""
        If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""

        tmpAttachment.IssuerAssignedID = IssuerAssignedID
        tmpAttachment.LineID = LineID
        tmpAttachment.URIID = URIID
        tmpAttachment.TypeCode = TypeCode
        ' Names is cleared here and recreated as a single-element array only after the file has
        ' been read successfully.
        tmpAttachment.Names = Nothing

        tmpAttachment.ReferenceTypeCode = ReferenceTypeCode

        Dim fileBinary() As Byte
        Dim tmpDate As Date

        Dim FileNameWithExt As String
        ' With no issue date given, today's date is used as an eight-digit yyyyMMdd string paired
        ' with format "102". A caller-supplied Document_DateFormat is replaced in that case. A
        ' date given without a format keeps the format it was passed.
        If IssueDateTime = "" Then
            tmpDate = Now
            IssueDateTime = tmpDate.ToString("yyyyMMdd")

            Document_DateFormat = "102"
        End If

        tmpAttachment.FormattedIssueDateTime.Document_Date = IssueDateTime
        tmpAttachment.FormattedIssueDateTime.Document_DateFormat = Document_DateFormat

        If FilePath Is Nothing = False Then
            If FilePath.Trim <> "" Then
                ' A path with no backslash is treated like an empty path and ends with the same
                ' "FilePath is empty" message.
                If FilePath.Contains("\") = True Then
                    If System.IO.File.Exists(FilePath) = True Then
                        fileBinary = System.IO.File.ReadAllBytes(FilePath)
                        If fileBinary.Length > 0 Then
                            ' The file name is the text after the last backslash. For example,
                            ' C:\docs\report.v2.pdf gives report.v2.pdf.
                            FileNameWithExt = FilePath.Split("\"c)(FilePath.Split("\"c).Length - 1)
                            FileBinaryString = Convert.ToBase64String(fileBinary)
                            If FileBinaryString Is Nothing = False Then
                                If FileBinaryString <> "" Then
                                    ' The Base64 text of the file's bytes is placed in the
                                    ' attachment's binary-object field named mimeCode.
                                    tmpAttachment.AttachmentBinaryObject.mimeCode = FileBinaryString

                                    If TypeCode Is Nothing = False Then
                                        If TypeCode.Trim = "" Then
                                            TypeCode = "916"
                                        End If
                                    Else
                                        TypeCode = "916"
                                    End If
                                    tmpAttachment.TypeCode = TypeCode
                                    If Name Is Nothing = False Then
                                        If Name.Trim = "" Then
                                            ' The default Name is the text before the first dot,
                                            ' so report.v2.pdf becomes report.
                                            Name = FileNameWithExt.Split("."c)(0)
                                        End If
                                    Else
                                        Name = FileNameWithExt.Split("."c)(0)
                                    End If

                                    If MimeType Is Nothing = False Then
                                        If MimeType.Trim = "" Then
                                            ' The MIME type comes from PlainHelper.RegistryRW_STR
                                            ' with a key path built from the text after the last
                                            ' dot. For report.v2.pdf the path is
                                            ' HKLM\SOFTWARE\CLASSES\.pdf\Content Type.
                                            MimeType = PlainHelper.RegistryRW_STR("HKLM\SOFTWARE\CLASSES\." & FileNameWithExt.Split("."c)(FileNameWithExt.Split("."c).Length - 1) & "\Content Type", True, False)
                                        End If
                                    Else
                                        MimeType = PlainHelper.RegistryRW_STR("HKLM\SOFTWARE\CLASSES\." & FileNameWithExt.Split("."c)(FileNameWithExt.Split("."c).Length - 1) & "\Content Type", True, False)
                                    End If

                                    tmpAttachment.AttachmentBinaryObject.MimeType = MimeType
                                    ' ReDim Preserve on a Nothing array creates a one-element
                                    ' array to hold the single name.
                                    ReDim Preserve tmpAttachment.Names(0)

                                    tmpAttachment.Names(0) = Name
                                    tmpAttachment.AttachmentBinaryObject.FileName = FileNameWithExt

                                    Select Case ReferencedFileType
                                        Case iXML.WhichReferencedFile.LineItem_AdditionalReferencedDocument
                                            ' Clearing Err first means the check below reflects
                                            ' only the two assignments to the trade item, not
                                            ' earlier steps such as the registry lookup. A
                                            ' position outside TradeItems, or a PositionNO too
                                            ' large for CInt, sets Err and leaves result False.
                                            Err.Clear()
                                            ' The same attachment is written both to the line's
                                            ' trade agreement and to the line's
                                            ' ReferencedDocument.
                                            ZUGFeRDData.TradeItems(CInt(PositionNO)).TradeAgreement.AdditionalReferencedDocument = tmpAttachment
                                            ZUGFeRDData.TradeItems(CInt(PositionNO)).ReferencedDocument = tmpAttachment
                                            If Err.Number <> 0 Then
                                                Err.Clear()
                                            Else
                                                result = True
                                            End If
                                    End Select
                                End If
                            Else
                                If LastError = "" Then LastError = "Canont convert to b64"
                            End If
                        Else
                            If LastError = "" Then LastError = "File is empty"
                        End If
                    Else
                        If LastError = "" Then LastError = "FilePath does not exist"
                    End If
                Else
                    If LastError = "" Then LastError = "FilePath is empty"
                End If
            Else
                If LastError = "" Then LastError = "FilePath is empty"
            End If
        Else
            If LastError = "" Then LastError = "FilePath is empty"
        End If


        ' The profile is switched to extended whether or not the attachment was stored. Err is
        ' cleared so no pending error state outlives the call.
        ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
        Err.Clear()
        Return result
    End Function

#End Region

#Region "DocumentPositions"
    ''' <summary>
    ''' Reads a file into Base64 and hands it, with derived defaults, to
    ''' Add_AdditionalReferencedDocument. The result is True once the file has been read and
    ''' encoded; the return value of Add_AdditionalReferencedDocument is not consulted.
    ''' </summary>
    Public Function Add_AdditionalReferencedFile(ByVal FilePath As String, ByVal IssuerAssignedID As String, ByVal URIID As String, Optional ByVal TypeCode As String = "916", Optional ByVal Name As String = "", Optional ByVal ReferenceTypeCode As String = "", Optional ByVal IssueDateTime As String = "", Optional ByVal Document_DateFormat As String = "", Optional ByVal MimeType As String = "") As Boolean Implements iXML.Add_AdditionalReferencedFile
        On Error Resume Next
        Dim result As Boolean = False

        If FilePath Is Nothing = False Then
            If FilePath.Trim <> "" Then
                If FilePath.Contains("\") = True Then
                    If System.IO.File.Exists(FilePath) = True Then
                        Dim fileBinary() As Byte
                        fileBinary = System.IO.File.ReadAllBytes(FilePath)
                        If fileBinary.Length > 0 Then
                            Dim FileBinaryString As String
                            Dim FileNameWithExt As String = FilePath.Split("\"c)(FilePath.Split("\"c).Length - 1)
                            FileBinaryString = Convert.ToBase64String(fileBinary)
                            If FileBinaryString Is Nothing = False Then
                                If FileBinaryString <> "" Then
                                    If FileNameWithExt Is Nothing Then FileNameWithExt = ""

                                    ' TypeCode falls back to "916" whether it arrives as Nothing
                                    ' or blank.
                                    If TypeCode Is Nothing Then TypeCode = "916"
                                    If TypeCode.Trim = "" Then
                                        TypeCode = "916"
                                    End If

                                    If Name Is Nothing Then Name = ""
                                    If Name.Trim = "" Then
                                        Name = FileNameWithExt.Split("."c)(0)
                                    End If

                                    If MimeType Is Nothing Then MimeType = ""
                                    If MimeType.Trim = "" Then
                                        ' The registry lookup is tried first. The extension checks
                                        ' below fill in a type only if the lookup leaves MimeType
                                        ' empty.
                                        MimeType = PlainHelper.RegistryRW_STR("HKLM\SOFTWARE\CLASSES\." & FileNameWithExt.Split("."c)(FileNameWithExt.Split("."c).Length - 1) & "\Content Type", True, False)
                                    End If

                                    If MimeType Is Nothing Then MimeType = ""
                                    If MimeType.Trim = "" Then
                                        ' Each fallback runs only while MimeType is still empty.
                                        ' Because .docx does not end with .doc, the .doc and .docx
                                        ' checks never both match.
                                        If FileNameWithExt.ToLower.Trim.EndsWith(".pdf") = True Then
                                            MimeType = "application/pdf"
                                        End If
                                    End If

                                    If MimeType Is Nothing Then MimeType = ""
                                    If MimeType.Trim = "" Then
                                        If FileNameWithExt.ToLower.Trim.EndsWith(".txt") = True Then
                                            MimeType = "text/plain"
                                        End If
                                    End If

                                    If MimeType Is Nothing Then MimeType = ""
                                    If MimeType.Trim = "" Then
                                        If FileNameWithExt.ToLower.Trim.EndsWith(".doc") = True Then
                                            MimeType = "application/msword"
                                        End If
                                    End If

                                    If MimeType Is Nothing Then MimeType = ""
                                    If MimeType.Trim = "" Then
                                        If FileNameWithExt.ToLower.Trim.EndsWith(".docx") = True Then
                                            MimeType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
                                        End If
                                    End If

                                    ' result is set before the call below, so it reflects the file
                                    ' read, not whether the document was added.
                                    result = True
                                    Add_AdditionalReferencedDocument(IssuerAssignedID, URIID, TypeCode, Name, FileBinaryString, FileNameWithExt, IssueDateTime, Document_DateFormat, ReferenceTypeCode, MimeType)
                                End If
                            Else
                                If LastError = "" Then LastError = "Canont convert to b64"
                            End If
                        Else
                            If LastError = "" Then LastError = "File is empty"
                        End If
                    Else
                        If LastError = "" Then LastError = "FilePath does not exist"
                    End If
                Else
                    If LastError = "" Then LastError = "FilePath is empty"
                End If
            Else
                If LastError = "" Then LastError = "FilePath is empty"
            End If
        Else
            If LastError = "" Then LastError = "FilePath is empty"
        End If

        ' A document still at the basic profile is raised to comfort, even when the file could not
        ' be read. Other profiles are left unchanged.
        If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
            ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
        End If

        Err.Clear()
        Return result
    End Function

    ''' <summary>
    ''' Maps an integer document kind to iXML.WhichReferencedDocument and forwards all other
    ''' arguments to Add_ReferencedDocument, returning its result. The integer form suits callers
    ''' that cannot pass the enum.
    ''' </summary>
    Public Function Add_ReferencedDocumentVBA(ByVal Doctype As Integer, ByVal PositionNo As Integer, ByVal IssuerAssignedID As String, ByVal ReferencedLineID As String, ByVal IssueDateTime As String, ByVal Document_DateFormat As String) As Boolean Implements iXML.Add_ReferencedDocumentVBA
        On Error Resume Next

        Dim tmpDoctype As iXML.WhichReferencedDocument
        ' Only 0 to 4 and 14 are mapped. Any other value leaves tmpDoctype at its default zero
        ' value.
        Select Case Doctype
            Case 0
                tmpDoctype = iXML.WhichReferencedDocument.NotSpecified
            Case 1
                tmpDoctype = iXML.WhichReferencedDocument.BuyerOrderReferencedDocument
            Case 2
                tmpDoctype = iXML.WhichReferencedDocument.QuotationReferencedDocument
            Case 3
                tmpDoctype = iXML.WhichReferencedDocument.ContractReferencedDocument
            Case 4
                tmpDoctype = iXML.WhichReferencedDocument.UltimateCustomerOrderReferencedDocument
            Case 14
                tmpDoctype = iXML.WhichReferencedDocument.GLOBAL_UltimateCustomerOrderReferencedDocument
        End Select

        Return Add_ReferencedDocument(tmpDoctype, PositionNo, IssuerAssignedID, ReferencedLineID, IssueDateTime, Document_DateFormat)
    End Function
#End Region
End Class
End Namespace
