' Base class of AlviNia.XML (XML.WordMetaAndBuyer.vb: "Inherits _XML"). It holds what the XML partial files call
' by a name that no XML file declares: the trace writer, the party-type enum of the UBL reader and
' the accessor names under which two XML properties are called (get_DateFormat,
' set_TradeProductBuyerAssignedID). VB cannot declare those names in XML itself, because the
' properties already define them there.
Namespace AlviNia

    <Serializable()>
    Partial Public Class _XML

        ''' <summary>
        ''' Role of a UBL party element. ParseUBLParty (XML.ParseUBLParty.vb) gets 0 for the supplier, 1 for
        ''' the customer (the buyer), 2 for the tax representative and 3 for the payee (XML.ParseUBL.vb);
        ''' it stores only Supplier and Buyer.
        ''' </summary>
        Public Enum ZUGFeRD_PartyType
            Supplier = 0
            Buyer = 1
            Tax_representative = 2
            Payee = 3
            Customer = 4
            Despatch = 5
            Ship_to = 6
            Ship_from = 7
        End Enum

        ''' <summary>
        ''' Writes one line to the trace listeners: time, level, source and message. Data, when
        ''' given, is appended as text. Never throws.
        ''' </summary>
        Protected Sub xtrace(ByVal Level As Integer, ByVal Source As String, ByVal Data As Object, ByVal Message As String)
            Try
                Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & CStr(Level) & "] " & Source & ": " & Message
                If Data IsNot Nothing Then line = line & " (" & Data.ToString() & ")"
                Trace.WriteLine(line, "AlviNia")
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The getter of XML.DateFormat (XML.DatesAndCodes.vb), called by its accessor name.
        ''' </summary>
        Protected Function get_DateFormat(ByVal DateSTR As String, Optional ByVal DateFormatSTR As String = "102") As String
            Return DirectCast(Me, XML).DateFormat(DateSTR, DateFormatSTR)
        End Function

        ''' <summary>
        ''' The setter of XML.TradeProductBuyerAssignedID (XML.AddProductComfort.vb), called by its accessor name.
        ''' </summary>
        Protected Sub set_TradeProductBuyerAssignedID(ByVal PositionID As Integer, ByVal value As String)
            DirectCast(Me, XML).TradeProductBuyerAssignedID(PositionID) = value
        End Sub

    End Class

End Namespace
