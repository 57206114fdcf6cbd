' Reads the invoice XML that a PDF carries as embedded bytes (XML.LoadXML.vb: LoadXMLAny).
Imports System.Text
Imports System.Xml

Namespace AlviNia

    Public NotInheritable Class XMP

        ''' <summary>
        ''' Parses Data as an XML document. A byte order mark and anything before the first "&lt;"
        ''' are skipped, as are trailing NUL bytes. Returns an empty document when Data is Nothing,
        ''' holds no markup or does not parse.
        ''' </summary>
        Public Shared Function XMLFromBArray(ByVal Data() As Byte) As XmlDocument
            Dim doc As New XmlDocument()
            If Data Is Nothing OrElse Data.Length = 0 Then Return doc
            Try
                Using ms As New System.IO.MemoryStream(Data)
                    doc.Load(ms)
                End Using
                Return doc
            Catch ex As Exception
            End Try
            Try
                Dim text As String = Encoding.UTF8.GetString(Data).TrimEnd(ChrW(0))
                Dim start As Integer = text.IndexOf("<"c)
                If start < 0 Then Return New XmlDocument()
                doc = New XmlDocument()
                doc.LoadXml(text.Substring(start))
            Catch ex As Exception
                doc = New XmlDocument()
            End Try
            Return doc
        End Function

    End Class

End Namespace
