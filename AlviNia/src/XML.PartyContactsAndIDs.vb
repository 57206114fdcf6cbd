' Exposes the seller, buyer, ship-to and ship-from party fields, party IDs and several referenced
' documents of the invoice data held in ZUGFeRDData through properties and Add/Get methods of the
' partial XML class. Each getter here that guards a field replaces a Nothing value with an empty
' string and stores that string back before returning it, so reading a property can change the
' data. Setters map Nothing to "" and trim the value. Some setters also change the profile: a
' non-empty fax sets ZUGFeRD_Profile to extended, and non-empty party IDs move
' GuidelineSpecifiedDocumentContextParameter to comfort. Most members run under On Error Resume
' Next, so a failing statement is skipped instead of raising an error.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Runtime.Serialization

Namespace AlviNia

Partial Public Class XML
	Implements iXML, System.Runtime.Serialization.ISerializable, IDisposable


#Region "Global variables"

	''' <summary>
	''' The getter writes "" into Seller.Telephone when it is Nothing, so the first read fixes the
	''' field for later serialization. The setter stores the trimmed value, so "  123 " is kept as
	''' "123".
	''' </summary>
	Public Property SellerTelephone() As String Implements iXML.SellerTelephone
		Get
			' If ZUGFeRDData or Seller is Nothing, the failing statements are skipped and the
			' getter falls through, returning the String default of Nothing rather than raising an
			' error.
			On Error Resume Next

			If ZUGFeRDData.Seller.Telephone Is Nothing Then ZUGFeRDData.Seller.Telephone = ""
			Return ZUGFeRDData.Seller.Telephone
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""

			ZUGFeRDData.Seller.Telephone = Trim(value)
		End Set
	End Property

	''' <summary>
	''' Reading or writing a non-blank fax raises ZUGFeRD_Profile to extended. Clearing the fax
	''' later never lowers the profile again.
	''' </summary>
	Public Property SellerFAX() As String Implements iXML.SellerFax
		Get
			On Error Resume Next

			If ZUGFeRDData.Seller.FAX Is Nothing Then ZUGFeRDData.Seller.FAX = ""
			' Even a plain read has this side effect, so inspecting a stored fax of " 0123 "
			' switches the profile to extended.
			If ZUGFeRDData.Seller.FAX.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
			Return ZUGFeRDData.Seller.FAX
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""

			' The test uses the trimmed value, so whitespace-only input stores "" and leaves the
			' profile unchanged.
			If value.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended

			ZUGFeRDData.Seller.FAX = Trim(value)
		End Set
	End Property

	Public Property SellerEmail() As String Implements iXML.SellerEmail
		Get
			On Error Resume Next

			If ZUGFeRDData.Seller.email Is Nothing Then ZUGFeRDData.Seller.email = ""
			Return ZUGFeRDData.Seller.email
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Seller.email = Trim(value)
		End Set
	End Property

	Public Property BuyerPersonalName() As String Implements iXML.BuyerPersonalName
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.PersonName Is Nothing Then ZUGFeRDData.Buyer.PersonName = ""
			Return ZUGFeRDData.Buyer.PersonName
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Buyer.PersonName = Trim(value)
		End Set
	End Property

	Public Property BuyerDepartment() As String Implements iXML.BuyerDepartment
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.Department Is Nothing Then ZUGFeRDData.Buyer.Department = ""
			Return ZUGFeRDData.Buyer.Department
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Buyer.Department = Trim(value)
		End Set
	End Property

	Public Property BuyerTelephone() As String Implements iXML.BuyerTelephone
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.Telephone Is Nothing Then ZUGFeRDData.Buyer.Telephone = ""
			Return ZUGFeRDData.Buyer.Telephone
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Buyer.Telephone = Trim(value)
		End Set
	End Property

	''' <summary>
	''' Follows the same profile rule as SellerFAX, applied to the buyer's fax field on both read
	''' and write.
	''' </summary>
	Public Property BuyerFAX() As String Implements iXML.BuyerFax
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.FAX Is Nothing Then ZUGFeRDData.Buyer.FAX = ""
			If ZUGFeRDData.Buyer.FAX.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
			Return ZUGFeRDData.Buyer.FAX
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			If value.Trim <> "" Then ZUGFeRD_Profile = iXML.ZUGFeRDProfile.extended
			ZUGFeRDData.Buyer.FAX = Trim(value)
		End Set
	End Property

	Public Property BuyerEmail() As String Implements iXML.BuyerEmail
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.email Is Nothing Then ZUGFeRDData.Buyer.email = ""
			Return ZUGFeRDData.Buyer.email
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Buyer.email = Trim(value)
		End Set
	End Property

	Public Property BuyerName() As String Implements iXML.BuyerName
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.Name Is Nothing Then ZUGFeRDData.Buyer.Name = ""
			Return ZUGFeRDData.Buyer.Name
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Buyer.Name = Trim(value)
			' Resets Err after the assignment so no error number from this setter stays visible to
			' later code that checks Err.
			Err.Clear()
		End Set
	End Property

	''' <summary>
	''' Is not part of the iXML interface. It reads and writes the name of the ship-to party under
	''' SupplyChain, using the same Nothing-to-"" and trim rules as the party properties.
	''' </summary>
	Public Property ShipToName() As String
		Get
			On Error Resume Next

			If ZUGFeRDData.SupplyChain.ShipToTradeParty.Name Is Nothing Then ZUGFeRDData.SupplyChain.ShipToTradeParty.Name = ""
			Return ZUGFeRDData.SupplyChain.ShipToTradeParty.Name
		End Get
		Set(value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.SupplyChain.ShipToTradeParty.Name = Trim(value)
		End Set
	End Property

	''' <summary>
	''' Mirrors ShipToName for the ship-from party and is also outside the iXML interface.
	''' </summary>
	Public Property ShipFromName() As String
		Get
			On Error Resume Next

			If ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name Is Nothing Then ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name = ""
			Return ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name
		End Get
		Set(value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.SupplyChain.ShipFromTradeParty.Name = Trim(value)
		End Set
	End Property

	Public Property SellerName() As String Implements iXML.SellerName
		Get
			On Error Resume Next

			If ZUGFeRDData.Seller.Name Is Nothing Then ZUGFeRDData.Seller.Name = ""
			Return ZUGFeRDData.Seller.Name
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Seller.Name = Trim(value)
		End Set
	End Property


	Public Property SellerDescription() As String Implements iXML.SellerDescription
		Get
			On Error Resume Next

			If ZUGFeRDData.Seller.Description Is Nothing Then ZUGFeRDData.Seller.Description = ""
			Return ZUGFeRDData.Seller.Description
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Seller.Description = Trim(value)
		End Set
	End Property

	Public Property BuyerDescription() As String Implements iXML.BuyerDescription
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.Description Is Nothing Then ZUGFeRDData.Buyer.Description = ""
			Return ZUGFeRDData.Buyer.Description
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			If value Is Nothing Then value = ""
			ZUGFeRDData.Buyer.Description = Trim(value)
		End Set
	End Property

	''' <summary>
	''' Nothing is not mapped explicitly, but Trim(Nothing) yields "", so the field still receives
	''' an empty string. Any non-blank ID sets GuidelineSpecifiedDocumentContextParameter to comfort
	''' unconditionally, replacing whatever profile was stored there.
	''' </summary>
	Public Property BuyerID() As String Implements iXML.BuyerID
		Get
			On Error Resume Next

			If ZUGFeRDData.Buyer.ID Is Nothing Then ZUGFeRDData.Buyer.ID = ""
			Return ZUGFeRDData.Buyer.ID
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			ZUGFeRDData.Buyer.ID = Trim(value)
			If Trim(value) <> "" Then
				ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
			End If
		End Set
	End Property

	Public Property SellerID() As String Implements iXML.SellerID
		Get
			On Error Resume Next

			If ZUGFeRDData.Seller.ID Is Nothing Then ZUGFeRDData.Seller.ID = ""
			Return ZUGFeRDData.Seller.ID
		End Get
		Set(ByVal value As String)
			On Error Resume Next

			' Unlike BuyerID, this only raises the profile from basic to comfort. Any other stored
			' profile, such as extended, is left as it is.
			ZUGFeRDData.Seller.ID = Trim(value)
			If Trim(value) <> "" Then
				If ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.basic Then
					ZUGFeRDData.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter = iXML.ZUGFeRDProfile.comfort
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Sets the buyer's single GlobalID value and type; a second call overwrites the first rather
	''' than adding another entry. A blank type defaults to the code "0088". That makes the type
	''' non-blank, so only a blank or Nothing IDVal causes the call to do nothing.
	''' </summary>
	Public Sub AddBuyerGlobalID(ByVal IDVal As String, ByVal IDType As String) Implements iXML.AddBuyerGlobalID
		On Error Resume Next

		If IDType Is Nothing Then IDType = ""
		If IDType.Trim = "" Then
			IDType = "0088"
		End If

		' The empty Then branch acts as a negated test. Both parts are written only when both are
		' non-blank, so an existing GlobalID is never half-updated.
		If Trim(IDVal) = "" Or Trim(IDType) = "" Then
		Else
			ZUGFeRDData.Buyer.GlobalID.Value = Trim(IDVal)
			ZUGFeRDData.Buyer.GlobalID.Type = Trim(IDType)
		End If
	End Sub

	''' <summary>
	''' Applies the same defaulting and skip rules as AddBuyerGlobalID to the ship-to party's
	''' GlobalID.
	''' </summary>
	Public Sub AddShipToTradePartyGlobalID(ByVal IDVal As String, ByVal IDType As String) Implements iXML.AddShipToTradePartyGlobalID
		On Error Resume Next

		If IDType Is Nothing Then IDType = ""
		If IDType.Trim = "" Then
			IDType = "0088"
		End If

		If Trim(IDVal) = "" Or Trim(IDType) = "" Then
		Else
			ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Value = Trim(IDVal)
			ZUGFeRDData.SupplyChain.ShipToTradeParty.GlobalID.Type = Trim(IDType)
		End If
	End Sub

	''' <summary>
	''' Applies the same defaulting and skip rules as AddBuyerGlobalID to the seller's GlobalID.
	''' </summary>
	Public Sub AddSellerGlobalID(ByVal IDVal As String, ByVal IDType As String) Implements iXML.AddSellerGlobalID
		On Error Resume Next

		If IDType Is Nothing Then IDType = ""
		If IDType.Trim = "" Then
			IDType = "0088"
		End If

		If Trim(IDVal) = "" Or Trim(IDType) = "" Then
		Else
			ZUGFeRDData.Seller.GlobalID.Value = Trim(IDVal)
			ZUGFeRDData.Seller.GlobalID.Type = Trim(IDType)
		End If
	End Sub

	''' <summary>
	''' Each of the three fields is written only when its argument is non-blank, so passing "" keeps
	''' the value stored earlier. Unlike the party properties, the values are stored untrimmed, so
	''' surrounding spaces stay in the data.
	''' </summary>
	Public Sub AddContractReferencedDocument(ByVal IssuerAssignedID As String, Optional ByVal DocumentDate As String = "", Optional ByVal DocumentDateFormat As String = "") Implements iXML.AddContractReferencedDocument
		On Error Resume Next

		If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
		If DocumentDate Is Nothing Then DocumentDate = ""
		If DocumentDateFormat Is Nothing Then DocumentDateFormat = ""

		If Trim(IssuerAssignedID) = "" Then
		Else
			Err.Clear()
			ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID = IssuerAssignedID
		End If
		Err.Clear()

		If Trim(DocumentDate) = "" Then
		Else
			Err.Clear()
			ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date = DocumentDate
		End If
		Err.Clear()

		If Trim(DocumentDateFormat) = "" Then
		Else
			Err.Clear()
			ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat = DocumentDateFormat
		End If
		Err.Clear()
	End Sub

	''' <summary>
	''' The ByRef outputs are reset first, so an exception while reading, for example a missing
	''' ContractReferencedDocument, still returns three empty strings. Unlike the getters, nothing
	''' is written back into the data.
	''' </summary>
	Public Sub GetContractReferencedDocument(ByRef IssuerAssignedID As String, Optional ByRef DocumentDate As String = "", Optional ByRef DocumentDateFormat As String = "") Implements iXML.GetContractReferencedDocument
		IssuerAssignedID = ""
		DocumentDate = ""
		DocumentDateFormat = ""

		Try
			If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID IsNot Nothing Then IssuerAssignedID = ZUGFeRDData.TradeSettlement.ContractReferencedDocument.IssuerAssignedID
			If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date IsNot Nothing Then DocumentDate = ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_Date
			If ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat IsNot Nothing Then DocumentDateFormat = ZUGFeRDData.TradeSettlement.ContractReferencedDocument.Document_DateFormat
		Catch ex As Exception

		End Try

		If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
		If DocumentDate Is Nothing Then DocumentDate = ""
		If DocumentDateFormat Is Nothing Then DocumentDateFormat = ""
	End Sub

	''' <summary>
	''' Unlike GetContractReferencedDocument, this writes "" back into the project ID and Name when
	''' they are Nothing, so the read also changes the stored data.
	''' </summary>
	Public Sub GetSpecifiedProcuringProject(ByRef ProjectID As String, Optional ByRef ProjectName As String = "") Implements iXML.GetSpecifiedProcuringProject
		ProjectID = ""
		ProjectName = ""

		Try
			If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID Is Nothing Then ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID = ""
			If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID IsNot Nothing Then ProjectID = ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID

			If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name Is Nothing Then ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name = ""
			If ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name IsNot Nothing Then ProjectName = ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name
		Catch ex As Exception

		End Try

		If ProjectID Is Nothing Then ProjectID = ""
		If ProjectName Is Nothing Then ProjectName = ""
	End Sub

	''' <summary>
	''' The project ID and name are each written only when non-blank and are stored untrimmed. A
	''' call with a blank name updates only the ID.
	''' </summary>
	Public Sub AddSpecifiedProcuringProject(ByVal ProjectID As String, Optional ByVal ProjectName As String = "") Implements iXML.AddSpecifiedProcuringProject
		On Error Resume Next

		If ProjectID Is Nothing Then ProjectID = ""
		If ProjectName Is Nothing Then ProjectName = ""

		If Trim(ProjectID) = "" Then
		Else
			Err.Clear()
			ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.ID = ProjectID
		End If

		If Trim(ProjectName) = "" Then
		Else
			Err.Clear()
			ZUGFeRDData.TradeSettlement.SpecifiedProcuringProject.Name = ProjectName
		End If

		Err.Clear()
	End Sub

	''' <summary>
	''' Appends one slot to the receivable-account array on every call, even when ID is blank, and
	''' then fills only the new last slot. For example, an array with 2 entries gives length 2, is
	''' resized to 3, and index 2 is written. A Nothing array stays at length 0, and Array.Resize
	''' then creates a one-element array. This member is not part of the iXML interface.
	''' </summary>
	Public Sub AddReceivableSpecifiedTradeAccountingAccount(ByVal ID As String, Optional ByVal TypeCode As String = "")
		On Error Resume Next

		If ID Is Nothing Then ID = ""
		If TypeCode Is Nothing Then TypeCode = ""

		Dim length As Long = 0
		If ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount IsNot Nothing Then
			Err.Clear()
			length = ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount.Length
			' If reading Length fails, the count falls back to 0, so the resize below produces a
			' single-element array.
			If Err.Number <> 0 Then
				Err.Clear()
				length = 0
			End If
		End If
		Array.Resize(ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount, CInt(length + 1))

		If Trim(ID) = "" Then
		Else
			Err.Clear()
			ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount(CInt(length)).ID = ID
			' TypeCode is written only together with a non-blank ID. A type code passed with a
			' blank ID is discarded, leaving the new slot unfilled.
			If Trim(TypeCode) = "" Then
			Else
				Err.Clear()
				ZUGFeRDData.TradeSettlement.ReceivedSpecifiedTradeAccountingAccount(CInt(length)).TypeCode = TypeCode
			End If
		End If
		Err.Clear()
	End Sub

	''' <summary>
	''' Sets the seller's order reference. A blank ID keeps any earlier value. When a date is given
	''' without a format, the format defaults to "102". The format is written only together with a
	''' date, so ("", "D", "") stores "D" with format "102", while a format passed without a date is
	''' ignored.
	''' </summary>
	Public Sub AddSellerAssignedID(ByVal SellerAssignedID As String, Optional ByVal DocumentDate As String = "", Optional ByVal DocumentDateFormat As String = "") Implements iXML.AddSellerAssignedID
		On Error Resume Next

		If SellerAssignedID Is Nothing Then SellerAssignedID = ""
		If DocumentDate Is Nothing Then DocumentDate = ""
		If DocumentDateFormat Is Nothing Then DocumentDateFormat = ""

		If Trim(SellerAssignedID) = "" Then
		Else
			ZUGFeRDData.Seller.OrderReferencedDocument.IssuerAssignedID = SellerAssignedID
		End If

		If Trim(DocumentDate) = "" Then
		Else
			If Trim(DocumentDateFormat) = "" Then DocumentDateFormat = "102"
		End If

		If Trim(DocumentDate) = "" Then
		Else
			ZUGFeRDData.Seller.OrderReferencedDocument.Document_Date = DocumentDate
			ZUGFeRDData.Seller.OrderReferencedDocument.Document_DateFormat = DocumentDateFormat
		End If

		Err.Clear()
	End Sub

	''' <summary>
	''' Uses the same date and format rules as AddSellerAssignedID. The one difference is that a
	''' blank BuyerAssignedID clears IssuerAssignedID to "" instead of keeping the previous value.
	''' </summary>
	Public Sub AddBuyerAssignedID(ByVal BuyerAssignedID As String, Optional ByVal DocumentDate As String = "", Optional ByVal DocumentDateFormat As String = "") Implements iXML.AddBuyerAssignedID
		On Error Resume Next
		If BuyerAssignedID Is Nothing Then BuyerAssignedID = ""
		If DocumentDate Is Nothing Then DocumentDate = ""
		If DocumentDateFormat Is Nothing Then DocumentDateFormat = ""

		If Trim(BuyerAssignedID) = "" Then
			ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = ""
		Else
			Err.Clear()
			ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = BuyerAssignedID
		End If

		If Trim(DocumentDate) = "" Then
		Else
			If Trim(DocumentDateFormat) = "" Then DocumentDateFormat = "102"
		End If

		If Trim(DocumentDate) = "" Then
		Else
			ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date = DocumentDate
			ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat = DocumentDateFormat
		End If

		Err.Clear()
	End Sub

	Public Sub AddBuyerOrderReferencedDocument(ByVal IssuerAssignedID As String, ByVal DocumentDate As String, ByVal DocumentDateFormat As String, Optional ByVal DocumentID As String = "", Optional ByVal LineID As String = "") Implements iXML.AddBuyerOrderReferencedDocument
		On Error Resume Next
		If DocumentID Is Nothing Then DocumentID = ""
		If DocumentDate Is Nothing Then DocumentDate = ""
		If IssuerAssignedID Is Nothing Then IssuerAssignedID = ""
		If LineID Is Nothing Then LineID = ""

		If Trim(DocumentDate) = "" Then
		Else
			' DocumentDateFormat has no Nothing guard, but Trim turns Nothing into "". The inner
			' get_DateFormat call receives the date and the given format, and its trimmed result
			' is passed to get_DateFormat again with "102" as the second argument.
			DocumentDateFormat = get_DateFormat(Trim(get_DateFormat(Trim(DocumentDate), Trim(DocumentDateFormat))), "102")
		End If

		If Trim(DocumentID) = "" Then
		Else
			' A non-blank DocumentID is always stored, even when the rest of the reference is
			' incomplete.
			ZUGFeRDData.Buyer.OrderReferencedDocument.ID = DocumentID
		End If

		' IssuerAssignedID, the date, the format and LineID are written only when the document ID,
		' date and resolved format are all non-blank. Otherwise only the ID above is kept, and an
		' IssuerAssignedID passed without a DocumentID is dropped.
		If Not Trim(DocumentID) = "" Then
			If Not Trim(DocumentDate) = "" Then
				If Not Trim(DocumentDateFormat) = "" Then
					Err.Clear()
					ZUGFeRDData.Buyer.OrderReferencedDocument.ID = DocumentID
					If DocumentDateFormat Is Nothing Then DocumentDateFormat = ""
					ZUGFeRDData.Buyer.OrderReferencedDocument.ID = DocumentID
					ZUGFeRDData.Buyer.OrderReferencedDocument.IssuerAssignedID = IssuerAssignedID
					ZUGFeRDData.Buyer.OrderReferencedDocument.Document_Date = DocumentDate
					ZUGFeRDData.Buyer.OrderReferencedDocument.Document_DateFormat = DocumentDateFormat
					' LineID is compared untrimmed, so a value of " " is still written.
					If Not LineID = "" Then ZUGFeRDData.Buyer.OrderReferencedDocument.LineID = LineID
				End If
			End If
		End If

		Err.Clear()
	End Sub


#End Region

End Class
End Namespace
