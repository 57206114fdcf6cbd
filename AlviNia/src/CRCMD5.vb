' MD5 helper called by XML.EncodeLogin (XML.ImportItemsCSV.vb).
Imports System.Security.Cryptography
Imports System.Text

Namespace AlviNia

    Public NotInheritable Class CRCMD5

        ''' <summary>
        ''' MD5 of the UTF-8 bytes of Text as 32 lower-case hex digits. Nothing counts as "".
        ''' </summary>
        Public Shared Function MD5(ByVal Text As String) As String
            If Text Is Nothing Then Text = ""
            Using h As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Dim sb As New StringBuilder()
                For Each b As Byte In h.ComputeHash(Encoding.UTF8.GetBytes(Text))
                    sb.Append(b.ToString("x2"))
                Next
                Return sb.ToString()
            End Using
        End Function

    End Class

End Namespace
