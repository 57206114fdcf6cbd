Imports System.Xml

Namespace AlviNia
Partial Public Class XML
    Implements AlviNia.iXML, System.Runtime.Serialization.ISerializable, System.IDisposable

#Region "Declarations"

#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the SpecifiedExchangedDocumentContext tag as a XMLElement
    ''' </summary>
    ''' <remarks>Internal use only.</remarks>
    Private ReadOnly Property SpecifiedExchangedDocumentContext(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            ' Any exception, such as a member access on a null object, only skips that statement;
            ' the getter still returns whatever children were already attached.
            On Error Resume Next

            ' Filled in further down from the prefix, Version and profile, then trimmed and
            ' written as the text of the guideline ID element.
            Dim GuidelineSpecifiedDocumentContextParameterStr As String = ""

            Dim BusinessProcessSpecifiedDocumentContextParameter As XmlElement
            Dim BusinessProcessSpecifiedDocumentContextParameterID As XmlElement
            Dim GuidelineSpecifiedDocumentContextParameter As XmlElement
            Dim GuidelineSpecifiedDocumentContextParameterID As XmlElement
            Dim TestIndicatorID As XmlElement
            Dim TestIndicatorIndicator As XmlElement

            ' Assigning to the property name sets the getter's return value. The root is named
            ' "ExchangedDocumentContext" for xInvoice and "SpecifiedExchangedDocumentContext"
            ' otherwise, with the same Prefix and PrefixURI in both cases.
            If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                SpecifiedExchangedDocumentContext = xmlDoc.CreateElement(Prefix, "ExchangedDocumentContext", PrefixURI)
            Else
                SpecifiedExchangedDocumentContext = xmlDoc.CreateElement(Prefix, "SpecifiedExchangedDocumentContext", PrefixURI)
            End If
            '' Testindikator
            If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic _
                    Or Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort _
                    Or Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.extended Then
                ' The test indicator is built only for the basic, comfort and extended profiles;
                ' for any other profile no TestIndicator element is created.
                TestIndicatorID = xmlDoc.CreateElement(PrefixRAM, "TestIndicator", PrefixRAMURI)
                TestIndicatorIndicator = xmlDoc.CreateElement(PrefixUDT, "Indicator", PrefixUDTURI)

                ' The license lookup runs only when the library is not time-licensed and no
                ' positive count is cached. It tries the instance LicenseString first, then the
                ' registry CSV for two products in turn, and validates whatever string it finds
                ' with Licensed_User.
                If PlainHelper.TimeLicensed = False And PlainHelper.LicensedHighestCountCache < 1 Then
                    If PlainHelper.LicensedHighestCount < 1 Then
                        Dim LibTest As Integer
                        Dim P1 As LicKey.Products = LicKey.Products.unknown
                        LibTest = 0
                        If Me.LicenseString = "" Then
                            Me.LicenseString = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk, "", False)
                        End If
                        If Me.LicenseString = "" Then
                            Me.LicenseString = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD, "", False)
                        End If
                        If Me.LicenseString <> "" Then
                            LibTest = LicKey.Licensed_User(Me.LicenseString, LicKey.Products.unknown)
                        End If
                        ' A negative validation result falls back to
                        ' ZUGFeRDCache.HighestUserCount. A result of zero leaves the license state
                        ' untouched.
                        If LibTest < 0 Then
                            LibTest = ZUGFeRDCache.HighestUserCount
                        End If
                        ' A positive count marks this instance licensed and stores the count in
                        ' PlainHelper.LicensedHighestCountCache. Because the condition above
                        ' checks that cache, later builds skip the lookup once it holds a positive
                        ' value.
                        If LibTest > 0 Then
                            ' OK
                            Me._licensed = True
                            If PlainHelper.LicensedHighestCountCache < 1 Then
                                PlainHelper.LicensedHighestCountCache = LibTest
                            Else
                                Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator = True
                            End If
                        End If
                    End If
                End If
                ' With TestIndicator set, the element is filled with "true", but it is attached to
                ' the context only when ZUGfeRDStandard is the ZUGFeRD version. With the flag off,
                ' the "false" element is built and never attached, so no TestIndicator appears in
                ' the output.
                If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.TestIndicator = True Then
                    TestIndicatorIndicator.InnerText = "true"
                    TestIndicatorID.AppendChild(TestIndicatorIndicator)
                    If Me.ZUGfeRDStandard = iXML.ZUGFeRDVersion.ZUGFeRD Then
                        SpecifiedExchangedDocumentContext.AppendChild(TestIndicatorID)
                    End If
                Else
                    TestIndicatorIndicator.InnerText = "false"
                End If
            End If

            '''' BusinessProcessSpecifiedDocumentContextParameter
            If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter Is Nothing Then
                ' A null value is replaced by "" and written back, so the Trim comparisons below
                ' always work on a string.
                Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = ""
            End If

            ' For xInvoice with a blank business process and isKOSIT set, a fixed URN is stored in
            ' the data. It is then emitted below and stays in place for later builds.
            If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                If Trim(Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter) = "" Then
                    If Me.isKOSIT Then

                        Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"

                    End If
                End If
            End If


            ' The business-process block is emitted only when the value is non-blank. xInvoice
            ' uses the PrefixRAMURI2 namespace and other versions use PrefixRAMURI; the guideline
            ' block below follows the same split.
            If Trim(Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter) <> "" Then
                If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                    BusinessProcessSpecifiedDocumentContextParameter = xmlDoc.CreateElement(PrefixRAM, "BusinessProcessSpecifiedDocumentContextParameter", PrefixRAMURI2)
                    BusinessProcessSpecifiedDocumentContextParameterID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI2)
                Else
                    BusinessProcessSpecifiedDocumentContextParameter = xmlDoc.CreateElement(PrefixRAM, "BusinessProcessSpecifiedDocumentContextParameter", PrefixRAMURI)
                    BusinessProcessSpecifiedDocumentContextParameterID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                End If
                BusinessProcessSpecifiedDocumentContextParameterID.InnerText = Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter
                BusinessProcessSpecifiedDocumentContextParameter.AppendChild(BusinessProcessSpecifiedDocumentContextParameterID)
                SpecifiedExchangedDocumentContext.AppendChild(BusinessProcessSpecifiedDocumentContextParameter)
            End If

            '''' GuidelineSpecifiedDocumentContextParameter
            If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic _
                    Or Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort _
                    Or Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.extended Then
                If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                    GuidelineSpecifiedDocumentContextParameter = xmlDoc.CreateElement(PrefixRAM, "GuidelineSpecifiedDocumentContextParameter", PrefixRAMURI2)
                    GuidelineSpecifiedDocumentContextParameterID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI2)
                Else
                    GuidelineSpecifiedDocumentContextParameter = xmlDoc.CreateElement(PrefixRAM, "GuidelineSpecifiedDocumentContextParameter", PrefixRAMURI)
                    GuidelineSpecifiedDocumentContextParameterID = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                End If


                '' dokumentversion ggf setzen
                If Trim(Me.Version) = "" Then
                    If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                        Me.Version = "2p0"
                    Else
                        Me.Version = "1p0"
                    End If
                End If

                ' A blank prefix gets the default URN. The next step guarantees a trailing colon,
                ' for example "urn:x" becomes "urn:x:", so that Version can be appended directly.
                If Trim(Me.SpecifiedDocumentContextParameterSTR) = "" Then
                    Me.SpecifiedDocumentContextParameterSTR = "urn:ferd:CrossIndustryDocument:invoice:"
                End If

                If Me.SpecifiedDocumentContextParameterSTR <> "" Then
                    If Right(Me.SpecifiedDocumentContextParameterSTR, 1) <> ":" Then
                        Me.SpecifiedDocumentContextParameterSTR = Me.SpecifiedDocumentContextParameterSTR + ":"
                    End If
                End If

                ' set_SpecifiedDocumentContextParameterSTR_Version is called twice: here with the
                ' normalised prefix, and near the end with the finished guideline string.
                Me.set_SpecifiedDocumentContextParameterSTR_Version(Me.SpecifiedDocumentContextParameterSTR)

                ' In the kosit case the guideline ID ends up as one fixed string, whatever the
                ' profile, prefix or Version.
                If Me.is_KOSIT Or Me.ZUGFeRDData.VersionProperties.IsKosit Then
                    GuidelineSpecifiedDocumentContextParameterStr = Me.SpecifiedDocumentContextParameterSTR + "standard:xrechnung_2.3"
                    ' wegen 3.0a1
                    GuidelineSpecifiedDocumentContextParameterStr = "urn:cen.eu:en16931:2017#compliant#urn:xeinkauf.de:kosit:xrechnung_3.0"

                Else
                    ' For example, with the default prefix, Version "1p0" and comfort, the result
                    ' is "urn:ferd:CrossIndustryDocument:invoice:1p0:comfort". For basic or
                    ' extended outside xInvoice, only the prefix is used, cut at the first "#", so
                    ' "a:b:#c" becomes "a:b:"; its trailing colon is removed further down.
                    Select Case Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter
                        Case iXML.ZUGFeRDProfile.basic
                            If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                                GuidelineSpecifiedDocumentContextParameterStr = Me.SpecifiedDocumentContextParameterSTR + Version + ":basic"
                            Else
                                GuidelineSpecifiedDocumentContextParameterStr = Me.SpecifiedDocumentContextParameterSTR
                                If GuidelineSpecifiedDocumentContextParameterStr.Contains("#") Then
                                    GuidelineSpecifiedDocumentContextParameterStr = GuidelineSpecifiedDocumentContextParameterStr.Split("#"c)(0)
                                End If
                            End If
                        Case iXML.ZUGFeRDProfile.comfort
                            GuidelineSpecifiedDocumentContextParameterStr = Me.SpecifiedDocumentContextParameterSTR + Version + ":comfort"
                        Case iXML.ZUGFeRDProfile.extended
                            If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                                GuidelineSpecifiedDocumentContextParameterStr = Me.SpecifiedDocumentContextParameterSTR + Version + ":extended"
                            Else
                                GuidelineSpecifiedDocumentContextParameterStr = Me.SpecifiedDocumentContextParameterSTR
                                If GuidelineSpecifiedDocumentContextParameterStr.Contains("#") Then
                                    GuidelineSpecifiedDocumentContextParameterStr = GuidelineSpecifiedDocumentContextParameterStr.Split("#"c)(0)
                                End If

                            End If

                    End Select
                End If

                ' The cleanup trims, then drops one trailing "." and then one trailing ":". For
                ' example, "urn:x:." becomes "urn:x:" and then "urn:x". Checking the colon after
                ' the dot is what lets a "…:." ending lose both characters.
                GuidelineSpecifiedDocumentContextParameterStr = GuidelineSpecifiedDocumentContextParameterStr.Trim
                If GuidelineSpecifiedDocumentContextParameterStr.EndsWith(".") = True Then
                    GuidelineSpecifiedDocumentContextParameterStr = Left(GuidelineSpecifiedDocumentContextParameterStr, Len(GuidelineSpecifiedDocumentContextParameterStr) - 1).Trim
                End If
                If GuidelineSpecifiedDocumentContextParameterStr.EndsWith(":") = True Then
                    GuidelineSpecifiedDocumentContextParameterStr = Left(GuidelineSpecifiedDocumentContextParameterStr, Len(GuidelineSpecifiedDocumentContextParameterStr) - 1).Trim
                End If

                ' A forced value replaces the computed string only if it contains a colon. It is
                ' applied after the trailing-character cleanup, so it is written exactly as given,
                ' apart from the two Replace calls below.
                If Not Me.forecedGuidelineSpecifiedDocumentContextParameter Is Nothing Then
                    If Me.forecedGuidelineSpecifiedDocumentContextParameter.Contains(":") Then
                        GuidelineSpecifiedDocumentContextParameterStr = Me.forecedGuidelineSpecifiedDocumentContextParameter
                    End If
                End If


                ' Removes these two suffix fragments wherever they appear in the string, including
                ' inside a forced override value.
                GuidelineSpecifiedDocumentContextParameterStr = GuidelineSpecifiedDocumentContextParameterStr.Replace("#compliant#urn:factur-x.eu:1p0:comfort", "")
                GuidelineSpecifiedDocumentContextParameterStr = GuidelineSpecifiedDocumentContextParameterStr.Replace("#conformant#urn:factur-x.eu:1p0:comfort", "")


                Me.set_SpecifiedDocumentContextParameterSTR_Version(GuidelineSpecifiedDocumentContextParameterStr)


                ' The final string becomes the ID text, and the guideline block is appended after
                ' the business-process block, which fixes their order in the output.
                GuidelineSpecifiedDocumentContextParameterID.InnerText = GuidelineSpecifiedDocumentContextParameterStr
                GuidelineSpecifiedDocumentContextParameter.AppendChild(GuidelineSpecifiedDocumentContextParameterID)
                SpecifiedExchangedDocumentContext.AppendChild(GuidelineSpecifiedDocumentContextParameter)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns the HeaderExchangedDocument tag as a XMLElement
    ''' </summary>
    ''' <remarks>Internal use only.</remarks>
    Private ReadOnly Property HeaderExchangedDocument(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            ' As in the context getter, a failing statement is skipped and the header element
            ' built so far is still returned.
            On Error Resume Next

            ' date0 holds the current local date as eight digits in year-month-day order. It is
            ' used only when the document has no issue date.
            Dim now1 = Now()
            Dim date0 As String = now1.ToString("yyyyMMdd")

            Dim IDElement As XmlElement
            Dim NameElement As XmlElement
            Dim TypeCodeElement As XmlElement
            Dim IssueDateTimeElement As XmlElement
            Dim DateTimeStringElement As XmlElement
            Dim IsCopyElement As XmlElement
            Dim IsCopyIndicatorElement As XmlElement
            Dim LanguageIDElement As XmlElement
            Dim IncludedNote As XmlElement
            Dim IncludedNoteContent As XmlElement
            Dim IncludedNoteCode As XmlElement
            Dim IncludedNoteSubject As XmlElement
            Dim HasContent, HasContentCode, HasSubject As Boolean
            Dim CompleteDate As XmlElement
            Dim CompleteDateTime As XmlElement
            Dim CompleteDateTimeString As XmlElement


            Dim LP As XmlNode = Nothing
            Dim VIN As XmlNode = Nothing
            Dim xReference1 As XmlNode = Nothing
            Dim xReference2 As XmlNode = Nothing

            ' The header root is "ExchangedDocument" for xInvoice and "HeaderExchangedDocument"
            ' otherwise. Unlike the context parameters, all child elements here use PrefixRAMURI
            ' for every version.
            If Me.ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                HeaderExchangedDocument = xmlDoc.CreateElement(Prefix, "ExchangedDocument", PrefixURI)
            Else
                HeaderExchangedDocument = xmlDoc.CreateElement(Prefix, "HeaderExchangedDocument", PrefixURI)
            End If
            ' A null ID is stored as "". The ID is emitted trimmed and only when non-blank, while
            ' the stored value itself stays untrimmed; Name follows the same pattern.
            If ZUGFeRDData.HeaderExchangedDocument.Document_ID Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_ID = ""
            End If
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_ID) <> "" Then
                IDElement = xmlDoc.CreateElement(PrefixRAM, "ID", PrefixRAMURI)
                IDElement.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_ID)
                HeaderExchangedDocument.AppendChild(IDElement)
            End If

            If Me.ZUGFeRDData.HeaderExchangedDocument.Document_Name Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_Name = ""
            End If
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Name) <> "" Then
                NameElement = xmlDoc.CreateElement(PrefixRAM, "Name", PrefixRAMURI)
                NameElement.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Name)
                HeaderExchangedDocument.AppendChild(NameElement)
            End If

            '' Fix TypeCode
            If CInt(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Type) < 1 Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_Type = iXML.DocumentType.Invoice
            End If

            If CInt(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Type) > 0 Then
                TypeCodeElement = xmlDoc.CreateElement(PrefixRAM, "TypeCode", PrefixRAMURI)
                TypeCodeElement.InnerText = Trim(CInt(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Type))
                HeaderExchangedDocument.AppendChild(TypeCodeElement)
            End If

            If Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = ""
            End If
            ' A blank format defaults to "102" only when no date is given. With a date, a blank
            ' format is derived by the DateFormat call further down.
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat) = "" And Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date) = "" Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = "102"
            End If

            '' Fix Date
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date) = "" Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date = date0
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = "102"
            End If

            If Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date = ""
            End If
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date) <> "" Then
                IssueDateTimeElement = xmlDoc.CreateElement(PrefixRAM, "IssueDateTime", PrefixRAMURI)
                DateTimeStringElement = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)
                ' When a date is present but the format is blank, DateFormat derives the format
                ' from the date, with "102" passed as its second argument. The result is stored,
                ' and the format attribute is written only if the result is non-blank.
                If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat) = "" Then
                    Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat = Me.DateFormat(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date, "102")
                End If
                If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat) <> "" Then
                    DateTimeStringElement.SetAttribute("format", Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_DateFormat))
                End If

                DateTimeStringElement.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Date)
                IssueDateTimeElement.AppendChild(DateTimeStringElement)
                HeaderExchangedDocument.AppendChild(IssueDateTimeElement)
            End If

            ' A CopyIndicator is emitted only when IsCopy is true; no "false" indicator is ever
            ' written.
            If Me.ZUGFeRDData.HeaderExchangedDocument.Document_IsCopy Then
                IsCopyIndicatorElement = xmlDoc.CreateElement(PrefixUDT, "Indicator", PrefixUDTURI)
                IsCopyIndicatorElement.InnerText = "true"
                IsCopyElement = xmlDoc.CreateElement(PrefixRAM, "CopyIndicator", PrefixRAMURI)
                IsCopyElement.AppendChild(IsCopyIndicatorElement)
                HeaderExchangedDocument.AppendChild(IsCopyElement)
            End If

            If Me.ZUGFeRDData.HeaderExchangedDocument.Document_Language Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Document_Language = ""
            End If
            ' The language is trimmed and upper-cased before output, so " de " is written as "DE".
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Language) <> "" Then
                LanguageIDElement = xmlDoc.CreateElement(PrefixRAM, "LanguageID", PrefixRAMURI)
                LanguageIDElement.InnerText = UCase(Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Document_Language))
                HeaderExchangedDocument.AppendChild(LanguageIDElement)
            End If

            ' Notes are processed only if the array is non-null, non-empty and its first note has
            ' non-empty Content. If the first note's Content is blank, no notes are emitted at
            ' all, even when later notes have content. Err is cleared first so that the Err.Number
            ' checks reflect only the comparisons made here.
            Err.Clear()
            If Not Me.ZUGFeRDData.HeaderExchangedDocument.Document_Note Is Nothing Then
                If Me.ZUGFeRDData.HeaderExchangedDocument.Document_Note.Length > 0 Then
                    Err.Clear()
                    If Me.ZUGFeRDData.HeaderExchangedDocument.Document_Note(0).Content <> "" Then
                        If Err.Number = 0 Then
                            ' No error in previous statements.
                            For Each DocumentNote As iXML.DocumentNote In Me.ZUGFeRDData.HeaderExchangedDocument.Document_Note
                                ' The flags are reset for every note. Null Content, ContentCode
                                ' and SubjectCode values are replaced by "" so the string
                                ' comparisons below cannot fail.
                                HasContent = False
                                HasContentCode = False
                                HasSubject = False

                                If DocumentNote.Content Is Nothing Then
                                    DocumentNote.Content = ""
                                End If
                                If DocumentNote.ContentCode Is Nothing Then
                                    DocumentNote.ContentCode = ""
                                End If
                                If DocumentNote.SubjectCode Is Nothing Then
                                    DocumentNote.SubjectCode = ""
                                End If

                                ' All three child elements are created for every note, but each is
                                ' attached only when its condition holds. Attachment order gives
                                ' the output sequence ContentCode, Content, SubjectCode.
                                IncludedNote = xmlDoc.CreateElement(PrefixRAM, "IncludedNote", PrefixRAMURI)
                                IncludedNoteContent = xmlDoc.CreateElement(PrefixRAM, "Content", PrefixRAMURI)
                                IncludedNoteCode = xmlDoc.CreateElement(PrefixRAM, "ContentCode", PrefixRAMURI)
                                IncludedNoteSubject = xmlDoc.CreateElement(PrefixRAM, "SubjectCode", PrefixRAMURI)


                                Err.Clear()
                                ' A ContentCode is written only when the note also has Content. It
                                ' sets ZUGFeRD_Profile to extended whenever the guideline profile
                                ' in the data is not already extended.
                                If DocumentNote.ContentCode <> "" And DocumentNote.Content <> "" Then
                                    If Err.Number = 0 Then
                                        IncludedNoteCode.InnerText = DocumentNote.ContentCode
                                        IncludedNote.AppendChild(IncludedNoteCode)
                                        HasContent = True
                                        If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter <> iXML.ZUGFeRDProfile.extended Then
                                            Me.ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
                                        End If
                                    End If
                                End If

                                Err.Clear()
                                If DocumentNote.Content <> "" Then
                                    If Err.Number = 0 Then
                                        IncludedNoteContent.InnerText = DocumentNote.Content
                                        IncludedNote.AppendChild(IncludedNoteContent)
                                        HasContent = True
                                    End If
                                End If


                                Err.Clear()
                                ' A SubjectCode is written only for a note that already has
                                ' content. It raises the guideline profile in the data from basic
                                ' to comfort, which changes the context output only if that getter
                                ' is read after this one.
                                If DocumentNote.SubjectCode <> "" And HasContent Then
                                    If Err.Number = 0 Then
                                        IncludedNoteSubject.InnerText = DocumentNote.SubjectCode
                                        IncludedNote.AppendChild(IncludedNoteSubject)
                                        HasSubject = True
                                        If Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
                                            Me.ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
                                        End If
                                    End If
                                End If


                                Err.Clear()
                                ' A note is attached only when it has content, so a note with only
                                ' a code or a subject is dropped.
                                If HasContent Then
                                    HeaderExchangedDocument.AppendChild(IncludedNote)
                                End If
                            Next
                        End If
                    End If
                End If

            End If

            '' Fix Tag
            If Me.ZUGFeRDData.HeaderExchangedDocument.Complete_Date Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Complete_Date = ""
            End If
            ' The completion date is wrapped as
            ' EffectiveSpecifiedPeriod/CompleteDateTime/DateTimeString. A blank format is derived
            ' through DateFormat in the same way as for the issue date, and the null check after
            ' that call keeps the Trim below working on a string.
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Complete_Date) <> "" Then
                CompleteDate = xmlDoc.CreateElement(PrefixRAM, "EffectiveSpecifiedPeriod", PrefixRAMURI)
                CompleteDateTime = xmlDoc.CreateElement(PrefixRAM, "CompleteDateTime", PrefixRAMURI)
                CompleteDateTimeString = xmlDoc.CreateElement(PrefixUDT, "DateTimeString", PrefixUDTURI)

                If Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat Is Nothing Then
                    Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = ""
                End If

                If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat) = "" Then
                    Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = Me.DateFormat(Me.ZUGFeRDData.HeaderExchangedDocument.Complete_Date, "102")
                End If
                If Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat Is Nothing Then
                    Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat = ""
                End If
                If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat) <> "" Then
                    CompleteDateTimeString.SetAttribute("format", Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Complete_DateFormat))
                End If

                CompleteDateTimeString.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Complete_Date)
                CompleteDateTime.AppendChild(CompleteDateTimeString)
                CompleteDate.AppendChild(CompleteDateTime)
                HeaderExchangedDocument.AppendChild(CompleteDate)
            End If

            ' LP, VIN, Reference1 and Reference2 each follow the same rule: null is stored as "",
            ' and the value is emitted trimmed only when non-blank. They always appear in this
            ' order, after the completion period.
            If Me.ZUGFeRDData.HeaderExchangedDocument.LP Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.LP = ""
            End If
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.LP) <> "" Then
                LP = xmlDoc.CreateElement(PrefixRAM, "LP", PrefixRAMURI)
                LP.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.LP)
                HeaderExchangedDocument.AppendChild(LP)
            End If
            If Me.ZUGFeRDData.HeaderExchangedDocument.VIN Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.VIN = ""
            End If
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.VIN) <> "" Then
                VIN = xmlDoc.CreateElement(PrefixRAM, "VIN", PrefixRAMURI)
                VIN.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.VIN)
                HeaderExchangedDocument.AppendChild(VIN)
            End If

            If Me.ZUGFeRDData.HeaderExchangedDocument.Reference1 Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Reference1 = ""
            End If

            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Reference1) <> "" Then
                xReference1 = xmlDoc.CreateElement(PrefixRAM, "Reference1", PrefixRAMURI)
                xReference1.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Reference1)
                HeaderExchangedDocument.AppendChild(xReference1)
            End If
            If Me.ZUGFeRDData.HeaderExchangedDocument.Reference2 Is Nothing Then
                Me.ZUGFeRDData.HeaderExchangedDocument.Reference2 = ""
            End If
            If Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Reference2) <> "" Then
                xReference2 = xmlDoc.CreateElement(PrefixRAM, "Reference2", PrefixRAMURI)
                xReference2.InnerText = Trim(Me.ZUGFeRDData.HeaderExchangedDocument.Reference2)
                HeaderExchangedDocument.AppendChild(xReference2)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns the SpecifiedSupplyChainTradeTransaction tag as a XMLElement
    ''' </summary>
    ''' <remarks>Internal use only.</remarks>
    Private ReadOnly Property SpecifiedSupplyChainTradeTransaction(ByVal xmlDoc As XmlDocument) As XmlElement
        Get
            ' Errors are again skipped per statement, and the final Err.Clear leaves no error from
            ' this getter behind for later Err checks.
            On Error Resume Next

            ' TradeItemCount is used only in the debug text; line numbering is driven by LineID.
            Dim TradeItemCount As Integer = 0
            Dim ApplicableSupplyChainTradeAgreement As XmlElement
            Dim ApplicableSupplyChainTradeDelivery As XmlElement
            Dim ApplicableSupplyChainTradeSettlement As XmlElement
            Dim IncludedSupplyChainTradeLineItems As XmlElement = Nothing
            Dim FirstLineItem As XmlNode = Nothing

            If ZUGFeRD_Version = iXML.ZUGFeRDVersion.xInvoice Then
                SpecifiedSupplyChainTradeTransaction = xmlDoc.CreateElement(Prefix, "SupplyChainTradeTransaction", PrefixURI)
            Else
                SpecifiedSupplyChainTradeTransaction = xmlDoc.CreateElement(Prefix, "SpecifiedSupplyChainTradeTransaction", PrefixURI)
            End If

            If Me.ZUGFeRDData.TradeItems Is Nothing Then
                ' ReDim Preserve on a null array creates an empty array, so the Length check below
                ' sees 0 instead of failing.
                ReDim Preserve Me.ZUGFeRDData.TradeItems(-1)
            End If

            Err.Clear()
            If Not Me.ZUGFeRDData.TradeItems Is Nothing Then
                If Me.ZUGFeRDData.TradeItems.Length > 0 Then
                    If Err.Number = 0 Then
                        ' When DoSaveDebug is on, progress lines are appended to SaveDebugStr,
                        ' each preceded by a newline.
                        If Me.DoSaveDebug = True Then
                            Me.SaveDebugStr = Me.SaveDebugStr & ControlChars.NewLine & "Found TradeItems: " & Me.ZUGFeRDData.TradeItems.Length
                        End If

                        Dim simpletem As iXML.TradeItem
                        ' LineID starts at 0, is passed to IncludedSupplyChainTradeLineItems for
                        ' each item, and is increased after every call, whether or not that item's
                        ' element is kept.
                        Dim LineID As Long = 0
                        For Each simpletem In Me.ZUGFeRDData.TradeItems
                            If Me.DoSaveDebug = True Then
                                Me.SaveDebugStr = Me.SaveDebugStr & ControlChars.NewLine & "Processing TradeItem: " & TradeItemCount
                            End If

                            ' Resetting to Nothing and clearing Err before the call means that a
                            ' call which fails and is skipped leaves Nothing behind, not the
                            ' previous item's element, so no element is appended twice.
                            IncludedSupplyChainTradeLineItems = Nothing

                            Err.Clear()
                            IncludedSupplyChainTradeLineItems = Me.IncludedSupplyChainTradeLineItems(xmlDoc, simpletem, LineID)
                            LineID = LineID + 1

                            ' An item's element is kept only if it is not Nothing, has inner XML
                            ' and its call raised no error.
                            If Not IncludedSupplyChainTradeLineItems Is Nothing Then
                                If IncludedSupplyChainTradeLineItems.InnerXml <> "" Then
                                    If Err.Number = 0 Then
                                        SpecifiedSupplyChainTradeTransaction.AppendChild(IncludedSupplyChainTradeLineItems)
                                        ' FirstLineItem is recorded only outside xInvoice. For
                                        ' xInvoice it stays Nothing, and XmlNode.InsertBefore with
                                        ' a null reference node appends at the end, which is what
                                        ' puts the blocks below after the line items.
                                        If FirstLineItem Is Nothing And ZUGFeRD_Version <> iXML.ZUGFeRDVersion.xInvoice Then
                                            FirstLineItem = IncludedSupplyChainTradeLineItems
                                        End If
                                    End If
                                End If
                            End If

                            TradeItemCount = TradeItemCount + 1
                        Next
                    End If
                End If
            End If

            ' For xInvoice the children come in this order: line items, agreement, delivery,
            ' settlement. For other versions agreement, delivery and settlement are inserted
            ' before the line items. Moving these blocks changes the output element sequence.
            ApplicableSupplyChainTradeAgreement = Me.ApplicableSupplyChainTradeAgreement(xmlDoc)
            If Not ApplicableSupplyChainTradeAgreement Is Nothing Then
                ' Each of the three blocks is inserted directly before the same first line item,
                ' so agreement, delivery and settlement keep their call order ahead of it. With no
                ' kept line items they are simply appended in that order.
                SpecifiedSupplyChainTradeTransaction.InsertBefore(ApplicableSupplyChainTradeAgreement, FirstLineItem)
            End If

            ApplicableSupplyChainTradeDelivery = Me.ApplicableSupplyChainTradeDelivery(xmlDoc)
            If Not ApplicableSupplyChainTradeDelivery Is Nothing Then
                SpecifiedSupplyChainTradeTransaction.InsertBefore(ApplicableSupplyChainTradeDelivery, FirstLineItem)
            End If

            ' The settlement block is built last, after the line items and the agreement and
            ' delivery blocks have been created.
            ApplicableSupplyChainTradeSettlement = Me.ApplicableSupplyChainTradeSettlement(xmlDoc)
            If Not ApplicableSupplyChainTradeSettlement Is Nothing Then
                SpecifiedSupplyChainTradeTransaction.InsertBefore(ApplicableSupplyChainTradeSettlement, FirstLineItem)
            End If

            If Me.DoSaveDebug = True Then
                Me.SaveDebugStr = Me.SaveDebugStr + ControlChars.NewLine + "Finished: SpecifiedSupplyChainTradeTransaction"
            End If


            ' Clears any error left by a skipped statement, so code that checks Err after reading
            ' this property does not see it.
            Err.Clear()
        End Get
    End Property

#End Region

End Class
End Namespace
