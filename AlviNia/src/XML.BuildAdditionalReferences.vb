' Builds ram:AdditionalReferencedDocument XML elements from the shared ZUGFeRDData: one property
' reads buyer-level entries by index, the other reads the trade agreement of one line item. Both
' follow the same path. A gate decides whether the entry has enough data; then child elements are
' appended in a fixed order: IssuerAssignedID, URIID, TypeCode, ReferenceTypeCode, LineID, Name,
' AttachmentBinaryObject and FormattedIssueDateTime. Both run under On Error Resume Next and hand
' back Nothing when no element is built, so callers must check the result before appending it.
' Blank fields are normalised to "" in place, so the source data is changed as a side effect.
Imports System.Web
Imports System.Xml
Imports System.Runtime.InteropServices
Namespace AlviNia
Partial Public Class XML
    Implements iXML

#Region "Definition Prefix"
#End Region

#Region "XML Data"

#End Region


#Region "NET"

#Region "AdditionalReferencedDocument"

    ''' <summary>
    ''' Returns the element for ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index), or Nothing
    ''' when the entry has no ID, no IssuerAssignedID and no attachment file name, or when the entry
    ''' cannot be read.
    ''' </summary>
    Private ReadOnly Property AdditionalReferencedDocument(ByVal xmlDoc As XmlDocument, Optional ByVal Index As Integer = 0) As XmlElement
        Get
' Any runtime error, such as an Index outside the array, is swallowed and execution continues at
' the next statement, so Err is cleared and checked before each decision that must not act on a
' failed read.
On Error Resume Next
            Dim xmlAdditionalReferencedDocument As XmlElement = Nothing
            Dim xmlURIID As XmlElement
            Dim xmlIssueDateTime As XmlElement = Nothing
            Dim xmlIssuerAssignedID As XmlElement
            Dim xmlName As XmlElement
            Dim xmlFormattedIssueDateTime As XmlElement
            Dim xmlDateTimeString As XmlElement
            Dim xmlAttachmentBinaryObject As XmlElement
            Dim xmlTypeCode As XmlElement = Nothing
            Dim xmlReferenceTypeCode As XmlElement
            Dim xmlLineID As XmlElement

            xmlReferenceTypeCode = Nothing
            xmlLineID = Nothing
            xmlURIID = Nothing
            xmlName = Nothing
            xmlAttachmentBinaryObject = Nothing
            xmlIssuerAssignedID = Nothing
            xmlFormattedIssueDateTime = Nothing
            xmlDateTimeString = Nothing
            ' Assigning the property name sets the default result, so every path that does not
            ' reach the Return yields Nothing.
            AdditionalReferencedDocument = Nothing

            ' These writes go back into the shared ZUGFeRDData entry, so later readers of ID and
            ' IssuerAssignedID see "" instead of Nothing.
            If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID = ""
            If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID = ""

            Err.Clear()
            ' EX becomes 1 when a file name is present, which lets an entry qualify through its
            ' attachment alone even if both ID and IssuerAssignedID are blank.
            Dim EX As Integer = 0
            If Not ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName Is Nothing Then EX = 1

            Err.Clear()
            ' Err is cleared just above so that an error raised while evaluating this condition,
            ' for example from a bad Index, can be detected inside the block; under Resume Next
            ' such an error falls through into the block instead of skipping it.
            If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID) = "" Or Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID) = "" Or EX > 0 Then
                If Err.Number = 0 Then
                    ' Children are appended in the order they are tested below, so moving a block
                    ' changes the element order in the output.
                    xmlAdditionalReferencedDocument = xmlDoc.CreateElement(PrefixRAM, "AdditionalReferencedDocument", PrefixRAMURI)


                    xmlIssueDateTime = xmlDoc.CreateElement(PrefixRAM, "IssueDateTime", PrefixRAMURI)
                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID = ""
                    ' Values are trimmed both for the blank test and for the written text, so an
                    ' IssuerAssignedID of "  A1 " is written as "A1", and one of "   " produces no
                    ' element.
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID) = "" Then
                        xmlIssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                        xmlIssuerAssignedID.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).IssuerAssignedID)
                        xmlAdditionalReferencedDocument.AppendChild(xmlIssuerAssignedID)
                    End If

                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID = ""
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID) = "" Then
                        ' The entry's ID field is written as URIID, not as an ID element.
                        xmlURIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                        xmlURIID.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ID)
                        xmlAdditionalReferencedDocument.AppendChild(xmlURIID)
                    End If
                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode = ""
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode) = "" Then
                        xmlTypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                        xmlTypeCode.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).TypeCode)
                        xmlAdditionalReferencedDocument.AppendChild(xmlTypeCode)
                    End If
                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode = ""
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode) = "" Then
                        xmlReferenceTypeCode = xmlDoc.CreateElement(PrefixRAM, "ReferenceTypeCode", PrefixRAMURI)
                        xmlReferenceTypeCode.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).ReferenceTypeCode)
                        xmlAdditionalReferencedDocument.AppendChild(xmlReferenceTypeCode)
                    End If
                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID = ""
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID) = "" Then
                        xmlLineID = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                        xmlLineID.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).LineID)
                        xmlAdditionalReferencedDocument.AppendChild(xmlLineID)
                    End If
                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name = ""
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name) = "" Then
                        xmlName = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                        xmlName.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Name)
                        xmlAdditionalReferencedDocument.AppendChild(xmlName)
                    End If

                    ' The attachment element appears only when the mimeCode field is non-blank; a
                    ' file name alone is enough to pass the gate above but does not create this
                    ' element.
                    If Not ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode Is Nothing Then
                        If Not ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode.Trim = "" Then
                            ' Field-to-XML mapping: FileName becomes the filename attribute, the
                            ' MimeType field becomes the mimeCode attribute, and the mimeCode
                            ' field becomes the element's text. Each part is skipped when its
                            ' trimmed value is blank.
                            xmlAttachmentBinaryObject = xmlDoc.CreateElement(PrefixRAM, "AttachmentBinaryObject", PrefixRAMURI)
                            If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName = ""
                            If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName) = "" Then
                                xmlAttachmentBinaryObject.SetAttribute("filename", Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.FileName))
                            End If
                            If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType = ""
                            If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType) = "" Then
                                xmlAttachmentBinaryObject.SetAttribute("mimeCode", Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.MimeType))
                            End If
                            If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode = ""
                            If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode) = "" Then
                                xmlAttachmentBinaryObject.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).AttachmentBinaryObject.mimeCode)
                            End If
                            xmlAdditionalReferencedDocument.AppendChild(xmlAttachmentBinaryObject)
                        End If
                    End If

                    If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date = ""
                    Err.Clear()
                    ' Err is cleared before this test and checked inside for the same fall-through
                    ' reason as the outer gate; a blank Document_Date leaves out
                    ' FormattedIssueDateTime entirely.
                    If Not Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date) = "" Then
                        If Err.Number = 0 Then
                            xmlFormattedIssueDateTime = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)

                            ' DateTimeString is created in the QualifiedDataType:100 namespace
                            ' under PrefixQDT, while its FormattedIssueDateTime parent stays in
                            ' the RAM namespace.
                            xmlDateTimeString = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                            If ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_DateFormat Is Nothing Then ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_DateFormat = ""
                            ' An empty format is filled from DateFormat with this entry's own
                            ' Document_Date and "102". If that is
                            ' also blank, DateTimeString is written without a format attribute.
                            Dim EntryDateFormat As String = ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_DateFormat
                            If Trim(EntryDateFormat) = "" Then
                                EntryDateFormat = DateFormat(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date, "102")
                            End If
                            If Not Trim(EntryDateFormat) = "" Then
                                xmlDateTimeString.SetAttribute("format", Trim(EntryDateFormat))
                            End If
                            ' The date text is written exactly as stored, only trimmed; it is not
                            ' reformatted to match the format attribute.
                            xmlDateTimeString.InnerText = Trim(ZUGFeRDData.Buyer.AdditionalReferencedDocument(Index).Document_Date)
                            xmlFormattedIssueDateTime.AppendChild(xmlDateTimeString)
                            xmlAdditionalReferencedDocument.AppendChild(xmlFormattedIssueDateTime)
                        End If
                    End If

                    Err.Clear()
                    ' This is the only Return that yields an element; it is reached only when the
                    ' gate passed without an error.
                    Return xmlAdditionalReferencedDocument
                End If
            End If
            ' Reached when the gate fails or errors, leaving the Nothing set earlier as the
            ' result.
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Returns the referenced-document element for the line item at PositionNo. It handles only the
    ''' LineItem_AdditionalReferencedDocument kind and returns Nothing for every other
    ''' WhichReferencedFile value.
    ''' </summary>
    Private ReadOnly Property ReferencedFile(ByVal xmlDoc As XmlDocument, ByVal ReferencedFileType As iXML.WhichReferencedFile, ByVal PositionNo As Long) As XmlElement
        Get
On Error Resume Next
            Dim xmlReferencedFile As XmlElement = Nothing
            Dim ReferencedFileName As String
            Dim xmlIssueDateTime As XmlElement = Nothing

            Dim xmlIssuerAssignedID As XmlElement
            Dim xmlName As XmlElement
            Dim xmlFormattedIssueDateTime As XmlElement
            Dim xmlDateTimeString As XmlElement
            Dim xmlAttachmentBinaryObject As XmlElement
            Dim xmlLineID As XmlElement


            Dim Attachment As iXML.Attachment

            Dim xmlTypeCode As XmlElement = Nothing
            Dim xmlReferenceTypeCode_NEW As XmlElement


            xmlReferenceTypeCode_NEW = Nothing
            xmlLineID = Nothing
            Dim xmlURIID As XmlElement = Nothing
            xmlName = Nothing
            xmlAttachmentBinaryObject = Nothing
            xmlIssuerAssignedID = Nothing
            xmlFormattedIssueDateTime = Nothing
            xmlDateTimeString = Nothing

            ReferencedFileName = ""
            ReferencedFile = Nothing

            ' Blank defaults matter because the assignment from TradeItems below can fail under
            ' Resume Next, for example when PositionNo is out of range. Attachment then keeps an
            ' empty IssuerAssignedID, the gate fails, and Nothing is returned.
            Attachment.LineID = ""
            Attachment.Names = Nothing
            Attachment.IssuerAssignedID = ""
            Attachment.TypeCode = ""
            Attachment.URIID = ""
            Attachment.ReferenceTypeCode = ""
            Attachment.AttachmentBinaryObject.mimeCode = ""
            Attachment.AttachmentBinaryObject.MimeType = ""
            Attachment.AttachmentBinaryObject.FileName = ""
            Attachment.FormattedIssueDateTime.Document_Date = ""
            Attachment.FormattedIssueDateTime.Document_DateFormat = ""

            ' ReferencedFileName is used as the element's local name, so each supported kind
            ' decides both the data source and the tag written.
            Select Case ReferencedFileType
                Case iXML.WhichReferencedFile.LineItem_AdditionalReferencedDocument
                    ReferencedFileName = "AdditionalReferencedDocument"
                    Attachment = ZUGFeRDData.TradeItems(PositionNo).TradeAgreement.AdditionalReferencedDocument
                Case Else
                    Return xmlReferencedFile
            End Select

            ' Clears any error left by the TradeItems lookup so it cannot affect the Err.Number
            ' check in the date block.
            Err.Clear()

            If Attachment.IssuerAssignedID Is Nothing Then Attachment.IssuerAssignedID = ""
            ' Unlike the buyer-level property, only IssuerAssignedID opens the element here;
            ' URIID, a file name or a date alone produce nothing.
            If Not Attachment.IssuerAssignedID = "" Then
                xmlReferencedFile = xmlDoc.CreateElement(PrefixRAM, ReferencedFileName, PrefixRAMURI)

                xmlIssueDateTime = xmlDoc.CreateElement(PrefixRAM, "IssueDateTime", PrefixRAMURI)
                If Attachment.IssuerAssignedID Is Nothing Then Attachment.IssuerAssignedID = ""
                If Not Trim(Attachment.IssuerAssignedID) = "" Then
                    xmlIssuerAssignedID = xmlDoc.CreateElement(PrefixRAM, "IssuerAssignedID", PrefixRAMURI)
                    xmlIssuerAssignedID.InnerText = Trim(Attachment.IssuerAssignedID)
                    xmlReferencedFile.AppendChild(xmlIssuerAssignedID)
                End If
                If Attachment.URIID Is Nothing Then Attachment.URIID = ""
                If Not Trim(Attachment.URIID) = "" Then
                    xmlURIID = xmlDoc.CreateElement(PrefixRAM, "URIID", PrefixRAMURI)
                    xmlURIID.InnerText = Trim(Attachment.URIID)
                    xmlReferencedFile.AppendChild(xmlURIID)
                End If
                If Attachment.TypeCode Is Nothing Then Attachment.TypeCode = ""
                If Not Trim(Attachment.TypeCode) = "" Then
                    xmlTypeCode = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                    xmlTypeCode.InnerText = Trim(Attachment.TypeCode)
                    xmlReferencedFile.AppendChild(xmlTypeCode)
                End If
                If Attachment.ReferenceTypeCode Is Nothing Then Attachment.ReferenceTypeCode = ""
                If Not Trim(Attachment.ReferenceTypeCode) = "" Then
                    xmlReferenceTypeCode_NEW = xmlDoc.CreateElement(PrefixRAM, "ReferenceTypeCode", PrefixRAMURI)
                    xmlReferenceTypeCode_NEW.InnerText = Trim(Attachment.ReferenceTypeCode)
                    xmlReferencedFile.AppendChild(xmlReferenceTypeCode_NEW)
                End If
                If Attachment.LineID Is Nothing Then Attachment.LineID = ""
                If Not Trim(Attachment.LineID) = "" Then
                    xmlLineID = xmlDoc.CreateElement(PrefixRAM, "LineID", PrefixRAMURI)
                    xmlLineID.InnerText = Trim(Attachment.LineID)
                    xmlReferencedFile.AppendChild(xmlLineID)
                End If


                ' Only the first entry of Names is written. If Names is Nothing or empty, the
                ' index raises an error that is swallowed, Name stays Nothing, and it is turned
                ' into "" so no Name element is added.
                Dim Name As String
                Name = Attachment.Names(0)
                If Name Is Nothing Then Name = ""
                If Not Trim(Name) = "" Then
                    xmlName = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                    xmlName.InnerText = Trim(Name)
                    xmlReferencedFile.AppendChild(xmlName)
                End If

                ' Same mapping as the buyer-level attachment: FileName goes to filename, MimeType
                ' to the mimeCode attribute, and mimeCode to the element text. Trim here handles
                ' Nothing as blank, so these fields need no separate normalisation.
                If Not Attachment.AttachmentBinaryObject.mimeCode Is Nothing Then
                    If Not Attachment.AttachmentBinaryObject.mimeCode.Trim = "" Then
                        xmlAttachmentBinaryObject = xmlDoc.CreateElement(PrefixRAM, "AttachmentBinaryObject", PrefixRAMURI)
                        If Not Trim(Attachment.AttachmentBinaryObject.FileName) = "" Then
                            xmlAttachmentBinaryObject.SetAttribute("filename", Trim(Attachment.AttachmentBinaryObject.FileName))
                        End If

                        If Not Trim(Attachment.AttachmentBinaryObject.MimeType) = "" Then
                            xmlAttachmentBinaryObject.SetAttribute("mimeCode", Trim(Attachment.AttachmentBinaryObject.MimeType))
                        End If

                        If Not Trim(Attachment.AttachmentBinaryObject.mimeCode) = "" Then
                            xmlAttachmentBinaryObject.InnerText = Trim(Attachment.AttachmentBinaryObject.mimeCode)
                        End If
                        xmlReferencedFile.AppendChild(xmlAttachmentBinaryObject)

                    End If
                End If


                ' The date block mirrors the buyer-level one, clearing Err before the test and
                ' checking it inside so a failed read does not emit a half-built date.
                If Attachment.FormattedIssueDateTime.Document_Date Is Nothing Then Attachment.FormattedIssueDateTime.Document_Date = ""
                Err.Clear()
                If Not Trim(Attachment.FormattedIssueDateTime.Document_Date) = "" Then
                    If Err.Number = 0 Then
                        xmlFormattedIssueDateTime = xmlDoc.CreateElement(PrefixRAM, "FormattedIssueDateTime", PrefixRAMURI)

                        xmlDateTimeString = xmlDoc.CreateElement(PrefixQDT, "DateTimeString", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")

                        If Attachment.FormattedIssueDateTime.Document_DateFormat Is Nothing Then Attachment.FormattedIssueDateTime.Document_DateFormat = ""
                        If Trim(Attachment.FormattedIssueDateTime.Document_DateFormat) = "" Then
                            ' The fallback format from DateFormat with "102" is stored back into
                            ' Attachment.FormattedIssueDateTime. When both that field and the
                            ' result are blank, the format attribute is omitted.
                            Attachment.FormattedIssueDateTime.Document_DateFormat = DateFormat(Attachment.FormattedIssueDateTime.Document_Date, "102")
                        End If
                        If Not Trim(Attachment.FormattedIssueDateTime.Document_DateFormat) = "" Then
                            xmlDateTimeString.SetAttribute("format", Trim(Attachment.FormattedIssueDateTime.Document_DateFormat))
                        End If
                        xmlDateTimeString.InnerText = Trim(Attachment.FormattedIssueDateTime.Document_Date)
                        xmlFormattedIssueDateTime.AppendChild(xmlDateTimeString)
                        xmlReferencedFile.AppendChild(xmlFormattedIssueDateTime)
                    End If
                End If

            End If
            Err.Clear()

            ' Nothing unless the IssuerAssignedID gate passed, in which case the element holds
            ' whichever children had non-blank values.
            ReferencedFile = xmlReferencedFile
        End Get
    End Property

#End Region
#End Region

End Class
End Namespace
