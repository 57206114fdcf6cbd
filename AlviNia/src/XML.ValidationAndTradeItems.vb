' Validates an XML file against an XSD schema and collects the messages. It also wraps arrays of
' trade items in COM-visible classes for indexed access. ValidateXmlAgainstXsd runs
' ValidateXml_AgainstXsd, which refills the shared _errors list through ValidationCallback.
' GetXSDValidationErrors then returns that list, so it is meant to be read after a validation run.
' InvoiceTradeItems holds the item array and hands out a new InvoiceTradeItem per index, whose
' properties read and write fields of the one wrapped iXML.TradeItem.
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports System.Xml
Imports System.IO
Imports System.Runtime
Imports System.Runtime.InteropServices

Namespace AlviNia
Partial Public Class XML


    ''' <summary>
    ''' Never throws to the caller: any exception escaping the inner validator turns into a False
    ''' result, and the detailed messages stay in _errors.
    ''' </summary>
    Public Function ValidateXmlAgainstXsd(ByVal xmlPath As String, ByVal xsdPath As String, Optional ByVal schemaNamespace As String = Nothing) As Boolean Implements iXML.ValidateXmlAgainstXsd
        Dim valid As Boolean = False
        Try
            valid = ValidateXml_AgainstXsd(xmlPath, xsdPath, schemaNamespace)
        Catch ex As Exception
            valid = False
        End Try
        Return valid
    End Function

    Private Function ValidateXml_AgainstXsd(ByVal xmlPath As String, ByVal xsdPath As String, schemaNamespace As String) As Boolean
        ' A fresh list per run keeps messages from earlier runs from piling up. A list handed out
        ' before by GetXSDValidationErrors still refers to the old run's object.
        _errors = New List(Of String)()
        Try
            Dim settings As New XmlReaderSettings()
            settings.ValidationType = ValidationType.Schema

            ' XSD mit oder ohne Namespace hinzufügen
            If String.IsNullOrEmpty(schemaNamespace) Then
                ' With a Nothing namespace, the schema set takes the target namespace declared
                ' inside the XSD itself. A schema that fails to load raises here and ends up in
                ' the Catch below.
                settings.Schemas.Add(Nothing, xsdPath)
            Else
                settings.Schemas.Add(schemaNamespace, xsdPath)
            End If

            ' Because a handler is attached, schema violations are reported to ValidationCallback
            ' instead of being thrown, so reading continues and every violation in the document is
            ' gathered.
            AddHandler settings.ValidationEventHandler, AddressOf ValidationCallback

            ' The Using block closes the file even when reading fails partway.
            Using reader As XmlReader = XmlReader.Create(xmlPath, settings)
                While reader.Read()
                    ' Nur Lesen notwendig, um Schema-Validierung auszulösen
                End While
            End Using
        Catch ex As Exception
            ' File access, XML parse and schema load failures stop the run at that point and are
            ' stored as a single entry prefixed with "Exception: ".
            _errors.Add("Exception: " & ex.Message)
        End Try
        ' Warnings count as failures too: a document producing one warning and no errors yields
        ' Count 1 and therefore False.
        Return _errors.Count = 0
    End Function

    Private Sub ValidationCallback(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        ' Entries read like "Error: <message>" or "Warning: <message>", taken from the severity
        ' enum name.
        _errors.Add(e.Severity.ToString() & ": " & e.Message)
    End Sub

    ''' <summary>
    ''' Returns a new empty list if no validation has run yet; otherwise it returns the live list
    ''' from the most recent run.
    ''' </summary>
    Public Function GetXSDValidationErrors() As List(Of String) Implements iXML.GetXSDValidationErrors
        If _errors Is Nothing Then
            Return New List(Of String)
        End If
        Return _errors
    End Function

    ''' <summary>
    ''' Runs the managed cleanup path, then tells the garbage collector no finalizer call is needed
    ''' for this instance.
    ''' </summary>
    Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposed flag makes repeated calls no-ops. Each cleanup step sits in its own Try, so a
    ''' failure in one step does not skip the steps after it.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' Check to see if Dispose has already been called. 
        If disposed Then Return

        ' If disposing equals true, dispose all managed 
        ' and unmanaged resources. 
        If disposing Then


            ' Dispose managed resources.
            Try
                Me.RestorLocale()
            Catch ex As Exception
            End Try

            Try
                ' Puts the garbage collector back into interactive latency mode for the process.
                GCSettings.LatencyMode = GCLatencyMode.Interactive
            Catch ex As Exception
            End Try


            Try
                ' Detaches MyHandler so the AppDomain's UnhandledException event no longer calls
                ' into this instance.
                RemoveHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
            Catch ex As Exception
            End Try

            Try
                If Not IsNothing(Me.pdf) Then
                    ' Unloads everything held by pdf before the reference is dropped.
                    Me.pdf.UnloadAll()
                    Me.pdf = Nothing
                End If
            Catch ex As Exception
            End Try

        End If

        ' Set even when disposing is False, so any later call returns at once.
        disposed = True


    End Sub

    ''' <summary>
    ''' COM-visible wrapper around an array of iXML.TradeItem. The field keeps a reference to the
    ''' caller's array, so writes through Item land in that same array.
    ''' </summary>
    <Serializable()> _
<System.Runtime.InteropServices.ComVisible(True), ComClass(InvoiceTradeItems.ClassId, InvoiceTradeItems.InterfaceId, InvoiceTradeItems.EventsId)> _
    Public Class InvoiceTradeItems
        Implements System.Runtime.Serialization.ISerializable


#Region "COM GUIDs"
        ' These  GUIDs provide the COM identity for this class 
        ' and its COM interfaces. If you change them, existing 
        ' clients will no longer be able to access the class.
        Public Const ClassId As String = "47917691-C8E3-45F1-8959-74BD19400BD0"
        Public Const InterfaceId As String = "43DBB408-837F-4EBA-89DA-7F13EDE42599"
        Public Const EventsId As String = "4D250546-0022-406A-A676-8B1922B0D117"
#End Region

        Private _TradeItems() As iXML.TradeItem
        ''' <summary>
        ''' Holds the wrapper most recently created or assigned through Item.
        ''' </summary>
        Private _WorkItem As InvoiceTradeItem


        Public Sub New(ByRef TradeItems() As iXML.TradeItem)
            On Error Resume Next
            Me._TradeItems = TradeItems
        End Sub

        Public ReadOnly Property Items() As iXML.TradeItem()

            Get
                On Error Resume Next
                Return Me._TradeItems
            End Get

        End Property

        Public ReadOnly Property ItemCount() As Integer


            Get
                On Error Resume Next
                ' If _TradeItems is Nothing, Length fails and On Error Resume Next skips the
                ' Return, so the property yields 0, the Integer default.
                Return Me._TradeItems.Length
            End Get
            
        End Property

        Public Property Item(ByVal Index As Integer) As InvoiceTradeItem
            Get
                ' Builds a new wrapper on every read, so two reads of the same index give
                ' different wrapper objects. An index outside the array throws, because no error
                ' handler is active here.
                Me._WorkItem = New InvoiceTradeItem(Me._TradeItems(Index))
                Return Me._WorkItem
            End Get
            Set(value As InvoiceTradeItem)
                Me._WorkItem = value
                ' Stores the wrapper's Item into slot Index, replacing whatever that slot held.
                Me._TradeItems(Index) = value.Item
            End Set

        End Property

        Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            On Error Resume Next
            With info
                ' Only the type name is recorded and no member values are added, so serialized
                ' data carries no item contents.
                .FullTypeName = "AlviNia.InvoiceTradeItems"
            End With
            Err.Clear()
        End Sub


        ''' <summary>
        ''' COM-visible view of one iXML.TradeItem. Every property below reads or writes directly on
        ''' the wrapped _T_Item.
        ''' </summary>
        <Serializable(), ComVisible(True), ComClass(InvoiceTradeItem.ClassId, InvoiceTradeItem.InterfaceId, InvoiceTradeItem.EventsId)>
        Public Class InvoiceTradeItem
            Implements System.Runtime.Serialization.ISerializable

#Region "COM GUIDs"
            ' These  GUIDs provide the COM identity for this class 
            ' and its COM interfaces. If you change them, existing 
            ' clients will no longer be able to access the class.
            Public Const ClassId As String = "B842D0CE-9998-473C-90FB-615341966032"
            Public Const InterfaceId As String = "0E1625C3-C589-4833-8688-111BAE3D8574"
            Public Const EventsId As String = "D939DA30-AE5E-48B3-8E69-EB539CA438C7"
#End Region

            Public Sub New(ByRef T_Item As iXML.TradeItem)
                On Error Resume Next
                Me._T_Item = T_Item
            End Sub

            Private _T_Item As iXML.TradeItem

            Public ReadOnly Property Item() As iXML.TradeItem

                Get
                    On Error Resume Next
                    Return Me._T_Item
                End Get

            End Property

            ' Notizen zur Position (BT-127)
            Public Property TradeItemNotes As iXML.TradeItemNote()
                Get
                    Return Me._T_Item.Note
                End Get
                Set(value As iXML.TradeItemNote())
                    Me._T_Item.Note = value
                End Set
            End Property

            Public Property TradeItemNote(ByVal Index As Integer) As iXML.TradeItemNote
                Get
                    ' Indexes into the Note array; a Nothing array or an out-of-range Index
                    ' throws.
                    Return Me._T_Item.Note(Index)
                End Get
                Set(value As iXML.TradeItemNote)
                    Me._T_Item.Note(Index) = value
                End Set

            End Property

            ' Handelsvereinbarungen (Fakturierung)
            Public Property TradeAgreement() As iXML.TradeAgreement
                Get
                    Return Me._T_Item.TradeAgreement
                End Get

                Set(value As iXML.TradeAgreement)
                    Me._T_Item.TradeAgreement = value
                End Set
            End Property

            ' Handelslieferung
            Public Property TradeDelivery() As iXML.TradeDelivery
                Get
                    Return Me._T_Item.TradeDelivery
                End Get

                Set(value As iXML.TradeDelivery)
                    Me._T_Item.TradeDelivery = value
                End Set
            End Property


            ' Handelsabrechnung
            Public Property TradeSettlement() As iXML.TradeItemSettlement
                Get
                    Return Me._T_Item.TradeSettlement
                End Get

                Set(value As iXML.TradeItemSettlement)
                    Me._T_Item.TradeSettlement = value
                End Set
            End Property


            Public Property TradeProduct() As iXML.TradeProduct
                Get
                    Return Me._T_Item.TradeProduct
                End Get
                Set(value As iXML.TradeProduct)
                    Me._T_Item.TradeProduct = value
                End Set
            End Property

            Public Property TradeProductSellerAssignedID As String
                Get
                    ' Reaches through TradeProduct, so this throws when the item has no
                    ' TradeProduct set; the same holds for the other TradeProduct* properties.
                    Return Me._T_Item.TradeProduct.SellerAssignedID
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.SellerAssignedID = value
                End Set
            End Property

            Public Property TradeProductBuyerAssignedID As String
                Get
                    Return Me._T_Item.TradeProduct.BuyerAssignedID
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.BuyerAssignedID = value
                End Set
            End Property

            Public Property TradeProductGlobalID As String
                Get
                    ' Two levels deep: TradeProduct and its GlobalID both have to be set.
                    Return Me._T_Item.TradeProduct.GlobalID.GlobalID
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.GlobalID.GlobalID = value
                End Set
            End Property

            Public Property TradeProductGlobalIDschemeID As String
                Get
                    Return Me._T_Item.TradeProduct.GlobalID.GlobalID_schemeID
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.GlobalID.GlobalID_schemeID = value
                End Set
            End Property

            Public Property TradeProductName As String
                Get
                    Return Me._T_Item.TradeProduct.Name.Value
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.Name.Value = value
                End Set
            End Property

            Public Property TradeProductNameLanguageID As String
                Get
                    Return Me._T_Item.TradeProduct.Name.LanguageID
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.Name.LanguageID = value
                End Set
            End Property

            Public Property TradeProductDescriptionLanguageID As String
                Get
                    Return Me._T_Item.TradeProduct.Description.LanguageID
                End Get
                Set(value As String)
                    Me._T_Item.TradeProduct.Description.LanguageID = value
                End Set
            End Property


            ' Zeilenposition
            Public Property PositionNumber_LineID() As String
                Get
                    On Error Resume Next
                    ' Reading has a side effect: a Nothing line ID is replaced by an empty string
                    ' in the wrapped item itself, not only in the returned value.
                    If Me._T_Item.PositionNumber_LineID Is Nothing Then
                        Me._T_Item.PositionNumber_LineID = ""
                    End If

                    Return Me._T_Item.PositionNumber_LineID
                End Get
                Set(value As String)
                    On Error Resume Next
                    Me._T_Item.PositionNumber_LineID = value
                End Set
            End Property

            Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
                On Error Resume Next
                With info
                    ' Like the outer class, only the type name is written, without member values.
                    .FullTypeName = "AlviNia.InvoiceTradeItem"
                End With
                Err.Clear()
            End Sub

        End Class
    End Class

End Class
End Namespace
