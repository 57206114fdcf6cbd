' Reads contract-reference, procuring-project and buyer additional-referenced-document details out
' of XML nodes into the ZUGFeRDData model. It also hands buyer and line-item attachments back out
' as decoded bytes plus metadata. Each Parse_ routine probes element names in a fixed order, often
' with and without a ram: or qdt: prefix, keeps the first nonblank result and writes only nonblank
' values, so fields already in the model are not blanked. Parse_BuyerAdditionalReferencedDocuments
' stores an attachment's element text in AttachmentBinaryObject.mimeCode, and
' GetAdditionalReferencedFile later decodes that text as Base64. The count accessors report the
' length of the same array, so callers can loop from 0 to count minus 1.
Imports System.Xml

Namespace AlviNia
Partial Public Class XML
    Implements iXML, System.Runtime.Serialization.ISerializable, System.IDisposable


#Region "Parse - Teile"
    ''' <summary>
    ''' Fills TradeSettlement.ContractReferencedDocument from Node. Under On Error Resume Next a
    ''' failing statement is skipped and execution continues, so a missing element or model part
    ''' leaves that field unchanged instead of raising.
    ''' </summary>
    Private Sub Parse_ContractReferencedDocument(ByVal Node As XmlNode)
        On Error Resume Next
        Dim format As String
        Dim DateFormatCode As String
        Dim Document_Date As String
        Dim IssuerAssignedID As String

        ' "format" names the attribute requested alongside each date lookup, and its value is
        ' returned through DateFormatCode.
        format = "format"
        DateFormatCode = ""

        Document_Date = ""
        ' Each date lookup runs only while Document_Date is still blank, so the first nonblank hit
        ' wins. The order is the prefixed DateTimeString under FormattedIssueDateTime, then the
        ' unprefixed form, then ram:IssueDateTime, and last the unprefixed FormattedIssueDateTime
        ' further down.
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("ram:DateTimeString", Node, "ram:FormattedIssueDateTime", format, DateFormatCode)
        End If
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("DateTimeString", Node, "FormattedIssueDateTime", format, DateFormatCode)
        End If
        If Document_Date.Trim = "" Then
            Document_Date = GetXMLValue("ram:IssueDateTime", Node, "ram:IssueDateTime", format, DateFormatCode)
        End If
        ' The IssuerAssignedID lookup sits between date steps but does not touch the date chain.
        ' The prefixed name is tried first, and the unprefixed name is tried below only when this
        ' result is blank after trimming.
        IssuerAssignedID = Me.GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", "", "")

        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("FormattedIssueDateTime", Node, "FormattedIssueDateTime", format, DateFormatCode)
        End If
        If Trim(IssuerAssignedID) = "" Then
            IssuerAssignedID = Me.GetXMLValue("IssuerAssignedID", Node, "IssuerAssignedID", "", "")
        End If

        ' Only a found value is written, so a node without an ID keeps any IssuerAssignedID
        ' already in the model.
        If IssuerAssignedID <> "" Then
            Me.ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID = IssuerAssignedID
        End If

        ' DateFormatCode comes back from the lookups through ByRef and is stored as the date format only
        ' together with a found date.
        If Document_Date <> "" Then
            Me.ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date = Document_Date
            If DateFormatCode Is Nothing Then DateFormatCode = ""
            If DateFormatCode <> "" Then
                Me.ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat = DateFormatCode
            End If
        End If
        ' Clears whatever error a skipped statement left in Err, so a caller checking Err
        ' afterwards sees none from this routine.
        Err.Clear()

    End Sub
    ''' <summary>
    ''' Fills SpecifiedProcuringProject ID and Name, with the prefixed names first and the
    ''' unprefixed ones as fallback. Blank tests use Trim, but the stored value is untrimmed: " P1 "
    ''' is kept as " P1 ", while "   " is not stored.
    ''' </summary>
    Private Sub Parse_SpecifiedProcuringProject(ByVal Node As XmlNode)
        On Error Resume Next
        Dim ID As String
        Dim Name As String


        ID = Me.GetXMLValue("ram:ID", Node, "ram:ID", "", "")
        Name = Me.GetXMLValue("ram:Name", Node, "ram:Name", "", "")

        If Trim(ID) = "" Then
            ID = Me.GetXMLValue("ID", Node, "ID", "", "")
        End If
        If Trim(Name) = "" Then
            Name = Me.GetXMLValue("Name", Node, "Name", "", "")
        End If

        If Trim(ID) <> "" Then
            Err.Clear()
            Me.ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID = ID
        End If
        If Trim(Name) <> "" Then
            Err.Clear()
            Me.ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name = Name
        End If
        Err.Clear()
    End Sub


#Region "AdditionalreferencedFiles"

    ''' <summary>
    ''' Number of buyer additional referenced documents. It is 0 when the array was never allocated
    ''' or the access throws, and it gives the same result as AdditionalReferencedFileCount.
    ''' </summary>
    Public ReadOnly Property AdditionalReferencedFile() As Integer
        Get
            Dim ret As Integer

            ret = 0

            Try
                If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument Is Nothing = False Then
                    ret = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length
                End If
            Catch ex As System.Exception
            End Try

            Return ret
        End Get
    End Property


    ''' <summary>
    ''' iXML count of buyer additional referenced documents. It is 0 on an unallocated array or any
    ''' exception, and it is the exclusive upper bound for the Index of GetAdditionalReferencedFile.
    ''' </summary>
    Public Function AdditionalReferencedFileCount() As Integer Implements iXML.AdditionalReferencedFileCount
        Dim ret As Integer
        ret = 0

        Try
            If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument Is Nothing = False Then
                ret = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length
            End If
        Catch ex As System.Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns the decoded attachment bytes of entry Index and fills the ByRef parameters from the
    ''' same entry. An Index at or above the count returns an empty array and leaves every ByRef
    ''' parameter as passed. A negative Index throws inside the Try and also yields an empty array.
    ''' </summary>
    Public Function GetAdditionalReferencedFile(ByVal Index As Integer, ByRef ID As String, ByRef FileName As String, ByRef MimeType As String, ByRef IssuerAssignedID As String, _
                                                Optional ByRef LineID As String = "", Optional ByRef TypeCode As String = "", Optional ByRef ReferenceTypeCode As String = "", Optional ByRef Document_Date As String = "", Optional ByRef Name As String = "") As Byte() Implements iXML.GetAdditionalReferencedFile


        Dim ret As Byte()
        Dim StrBase64 As String

        ret = New Byte() {}

        Try
            If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument Is Nothing = False Then
                If Index < Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length Then
                    ' Replacing Nothing with "" writes back into the model and lets the metadata
                    ' block below run for entries without content. An entry that is only a
                    ' reference still returns its IDs and names, with an empty byte array.
                    If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode Is Nothing Then
                        Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode = ""
                    End If
                    If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode Is Nothing = False Then
                        StrBase64 = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode
                        If StrBase64 Is Nothing = False Then
                            ' Text of 10 characters or fewer counts as no content, so an
                            ' 8-character value returns an empty array. A valid 16-character
                            ' Base64 value returns 12 bytes. Invalid Base64 throws before any
                            ' ByRef parameter is set, so the Catch returns an empty array and
                            ' leaves them all untouched.
                            If StrBase64.Length > 10 Then
                                ret = System.Convert.FromBase64String(StrBase64)
                            End If
                        End If
                        ' Each ByRef value copies its field, or "" when the field is Nothing, so
                        ' callers get "" rather than Nothing for an in-range entry.
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID Is Nothing = False Then
                            LineID = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID
                        Else
                            LineID = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode Is Nothing = False Then
                            TypeCode = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode
                        Else
                            TypeCode = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode Is Nothing = False Then
                            ReferenceTypeCode = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode
                        Else
                            ReferenceTypeCode = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID Is Nothing = False Then
                            ID = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID
                        Else
                            ID = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID Is Nothing = False Then
                            IssuerAssignedID = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID
                        Else
                            IssuerAssignedID = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name Is Nothing = False Then
                            Name = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name
                        Else
                            Name = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName Is Nothing = False Then
                            FileName = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName
                        Else
                            FileName = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType Is Nothing = False Then
                            MimeType = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType
                        Else
                            MimeType = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType Is Nothing = False Then
                            MimeType = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType
                        Else
                            MimeType = ""
                        End If
                        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date Is Nothing = False Then
                            Document_Date = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date
                        Else
                            Document_Date = ""
                        End If

                    End If
                End If
            End If
        Catch ex As System.Exception
            ' Any exception yields a fresh empty array. ByRef parameters assigned before the
            ' failure keep the values they were given.
            Return New Byte() {}
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Parses one additional-referenced-document node into slot Index of
    ''' Buyer.AdditionalReferencedDocument. The caller chooses Index, and since only nonblank values
    ''' overwrite, parsing into an occupied slot merges with what is there.
    ''' </summary>
    Private Sub Parse_BuyerAdditionalReferencedDocuments(ByVal Node As XmlNode, ByVal Index As Integer)
        On Error Resume Next
        Dim formatIN As String
        Dim AttributeValue As String

        formatIN = "format"
        AttributeValue = ""

        Dim ID As String
        Dim FileName As String
        Dim AttachmentText As String
        Dim RootNameFormat As String
        Dim LineID As String
        Dim Document_Date As String
        Dim IssuerAssignedID As String
        Dim TypeCode As String
        Dim ReferenceTypeCode As String
        Dim Name As String
        ID = ""
        AttachmentText = ""
        Dim SizeOfBuyerAdditionalReferencedDocument As Integer = 0
        LineID = ""
        Document_Date = ""
        IssuerAssignedID = ""
        TypeCode = ""
        ReferenceTypeCode = ""
        Name = ""

        ' Size holds the last valid index. With Length 2 it is 1, so Index 4 makes ReDim Preserve
        ' grow the array to 5 elements, keeping 0 and 1 and leaving 2 and 3 at their defaults. The
        ' array never shrinks, and an unallocated one is created with Index+1 elements.
        If Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument Is Nothing = False Then
            SizeOfBuyerAdditionalReferencedDocument = Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument.Length - 1
            If SizeOfBuyerAdditionalReferencedDocument < Index Then
                ReDim Preserve Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index)
            End If
        Else
            ReDim Preserve Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index)
        End If

        ' Date chain, first nonblank wins: qdt:DateTimeString under ram:FormattedIssueDateTime,
        ' ram:DateTimeString, unprefixed DateTimeString, ram:IssueDateTime, then IssueDateTime.
        ' Every step passes "format" with AttributeValue.
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("qdt:DateTimeString", Node, "ram:FormattedIssueDateTime", formatIN, AttributeValue)
        End If
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("qdt:DateTimeString", Node, "ram:FormattedIssueDateTime", formatIN, AttributeValue)
        End If

        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("ram:DateTimeString", Node, "ram:FormattedIssueDateTime", formatIN, AttributeValue)
        End If
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("DateTimeString", Node, "FormattedIssueDateTime", formatIN, AttributeValue)
        End If
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("ram:IssueDateTime", Node, "ram:IssueDateTime", formatIN, AttributeValue)
        End If
        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("IssueDateTime", Node, "IssueDateTime", formatIN, AttributeValue)
        End If

        ' LineID, TypeCode and ReferenceTypeCode are looked up with empty third to fifth
        ' arguments, unlike the other fields, and each is stored only when nonblank.
        If Trim(LineID) = "" Then
            LineID = Me.GetXMLValue("ram:LineID", Node, "", "", "")
        End If
        If Trim(LineID) = "" Then
            LineID = Me.GetXMLValue("ram:LineID", Node, "", "", "")
        End If

        If LineID Is Nothing Then LineID = ""
        If LineID <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID = LineID
        End If
        If Trim(TypeCode) = "" Then
            TypeCode = Me.GetXMLValue("ram:TypeCode", Node, "", "", "")
        End If

        If TypeCode Is Nothing Then TypeCode = ""
        If TypeCode <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode = TypeCode
        End If

        If Trim(ReferenceTypeCode) = "" Then
            ReferenceTypeCode = Me.GetXMLValue("ram:ReferenceTypeCode", Node, "", "", "")
        End If

        If ReferenceTypeCode Is Nothing Then ReferenceTypeCode = ""
        If ReferenceTypeCode <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode = ReferenceTypeCode
        End If

        If Trim(Document_Date) = "" Then
            Document_Date = GetXMLValue("IssueDateTime", Node, "IssueDateTime", formatIN, AttributeValue)
        End If

        ' ID prefers ram:URIID, and ram:ID is read only when the URIID result is blank. A node
        ' carrying both therefore keeps the URIID.
        ID = GetXMLValue("ram:URIID", Node, "ram:URIID", formatIN, AttributeValue)
        If ID <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID = ID
        End If

        If ID Is Nothing Then ID = ""
        If ID.Trim = "" Then
            ID = GetXMLValue("ram:ID", Node, "ram:ID", formatIN, AttributeValue)
            If ID <> "" Then
                Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID = ID
            End If
        End If

        Name = GetXMLValue("ram:Name", Node, "ram:Name", formatIN, AttributeValue)
        If Name <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name = Name
        End If

        ' The attachment element is read twice. This first call returns the element text and the
        ' "filename" attribute through FileName. The text goes into
        ' AttachmentBinaryObject.mimeCode, which GetAdditionalReferencedFile decodes as Base64.
        RootNameFormat = "filename"
        FileName = ""
        AttachmentText = GetXMLValue("ram:AttachmentBinaryObject", Node, "ram:AttachmentBinaryObject", RootNameFormat, FileName)
        If AttachmentText <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode = AttachmentText
            If FileName <> "" Then
                Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName = FileName
            End If
        End If

        ' The second call resets FileName and reuses it to receive the "mimeCode" attribute, which
        ' is stored as MimeType. The element text is written into the mimeCode field again.
        RootNameFormat = "mimeCode"
        FileName = ""
        AttachmentText = GetXMLValue("ram:AttachmentBinaryObject", Node, "ram:AttachmentBinaryObject", RootNameFormat, FileName)
        If AttachmentText <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode = AttachmentText
            If FileName <> "" Then
                Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType = FileName
            End If
        End If

        IssuerAssignedID = GetXMLValue("ram:IssuerAssignedID", Node, "ram:IssuerAssignedID", formatIN, AttributeValue)
        If IssuerAssignedID <> "" Then
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID = IssuerAssignedID
        End If

        ' The date is stored only when one was found, and only in that case is TypeCode retried
        ' with "ram:TypeCode" as the third argument. AttributeValue was passed to every "format"
        ' lookup above, including ID, Name and IssuerAssignedID, so Document_DateFormat gets
        ' whatever it held after the last of them.
        If Document_Date <> "" Then
            If TypeCode.Trim = "" Then
                TypeCode = GetXMLValue("ram:TypeCode", Node, "ram:TypeCode", formatIN, AttributeValue)
                If TypeCode <> "" Then
                    Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode = TypeCode
                End If
            End If
            Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date = Document_Date
            If AttributeValue Is Nothing Then AttributeValue = ""
            If AttributeValue <> "" Then
                Me.ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_DateFormat = AttributeValue
            End If
        End If
        ' Resets Err so no error skipped under On Error Resume Next is left visible to the caller.
        Err.Clear()


    End Sub
#End Region


    ''' <summary>
    ''' Line-item counterpart of GetAdditionalReferencedFile, reading
    ''' TradeItems(LineIndex).ReferencedDocument. There is no explicit bounds check: an out-of-range
    ''' LineIndex or a missing part throws inside the Try and returns an empty array.
    ''' </summary>
    Public Function GetLineItemReferencedDocument(ByVal LineIndex As Integer, ByRef URIID As String, ByRef FileName As String, ByRef MimeType As String, ByRef IssuerAssignedID As String, Optional ByRef LineID As String = "", _
                                                  Optional ByRef TypeCode As String = "", Optional ByRef ReferenceTypeCode As String = "", Optional ByRef Document_Date As String = "") As Byte() Implements iXML.GetLineItemReferencedDocument


        Dim ret As Byte()
        Dim StrBase64 As String

        ret = New Byte() {}

        Try
            ' Line-item content follows the same convention as buyer attachments, with Base64 text
            ' kept in the mimeCode field.
            If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.mimeCode Is Nothing = False Then
                StrBase64 = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.mimeCode
                If StrBase64 Is Nothing = False Then
                    ' Unlike the buyer variant, the ByRef parameters are filled only after content
                    ' longer than 10 characters decodes. Otherwise they keep the caller's values,
                    ' so check the returned length before relying on them.
                    If StrBase64.Length > 10 Then
                        ret = System.Convert.FromBase64String(StrBase64)
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.LineID Is Nothing = False Then
                            LineID = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.LineID
                        Else
                            LineID = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.TypeCode Is Nothing = False Then
                            TypeCode = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.TypeCode
                        Else
                            TypeCode = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.ReferenceTypeCode Is Nothing = False Then
                            ReferenceTypeCode = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.ReferenceTypeCode
                        Else
                            ReferenceTypeCode = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.URIID Is Nothing = False Then
                            URIID = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.URIID
                        Else
                            URIID = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.IssuerAssignedID Is Nothing = False Then
                            IssuerAssignedID = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.IssuerAssignedID
                        Else
                            IssuerAssignedID = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.FileName Is Nothing = False Then
                            FileName = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.FileName
                        Else
                            FileName = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.MimeType Is Nothing = False Then
                            MimeType = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.MimeType
                        Else
                            MimeType = ""
                        End If
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.MimeType Is Nothing = False Then
                            MimeType = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.AttachmentBinaryObject.MimeType
                        Else
                            MimeType = ""
                        End If
                        ' The line-item date is read from the nested
                        ' FormattedIssueDateTime.Document_Date, not from a field of
                        ' ReferencedDocument itself.
                        If Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.FormattedIssueDateTime.Document_Date Is Nothing = False Then
                            Document_Date = Me.ZUGFeRDData.TradeItems(LineIndex).ReferencedDocument.FormattedIssueDateTime.Document_Date
                        Else
                            Document_Date = ""
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            ' Any exception, including invalid Base64 or a bad index, yields a fresh empty array.
            ' ByRef values set before the failure keep their values.
            Return New Byte() {}
        End Try

        Return ret
    End Function

#End Region


End Class
End Namespace
