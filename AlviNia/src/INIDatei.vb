Imports System.Text

Namespace AlviNia
    ''' <summary>
    ''' An INI file ("[Section]" lines, "Key=Value" lines, ";" comments). Section and key names
    ''' match without regard to case. Writes go to disk at once unless Buffered, then on
    ''' FlushObject2Disk. Like the INI functions, an unbuffered object reads and writes the file as
    ''' it is on disk at each call, so two such objects on one file keep each other's writes.
    ''' </summary>
    Public Class INIDatei
        Private ReadOnly _FileName As String
        Private ReadOnly _ReadOnly As Boolean
        Private ReadOnly _Buffered As Boolean
        Private ReadOnly _Encoding As Encoding
        Private ReadOnly _Lines As New List(Of String)

        ''' <param name="FileName">the INI file; a missing one is made by the first write.</param>
        ''' <param name="[ReadOnly]">keep writes in memory, never on disk.</param>
        ''' <param name="Buffered">write to disk only on FlushObject2Disk.</param>
        ''' <param name="FileEncoding">Nothing: the system's default encoding.</param>
        Public Sub New(ByVal FileName As String, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Buffered As Boolean = False, Optional ByVal FileEncoding As Encoding = Nothing)
            _FileName = FileName
            _ReadOnly = [ReadOnly]
            _Buffered = Buffered
            _Encoding = If(FileEncoding, Encoding.Default)
            If File.Exists(FileName) Then _Lines.AddRange(File.ReadAllLines(FileName, _Encoding))
        End Sub

        ''' <summary>
        ''' The value of Key in Section, or DefaultValue when there is none; at most BufferSize - 1
        ''' characters. Found tells whether the key is there. A FileName reads that file instead.
        ''' </summary>
        Public Function WertLesen(ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "", Optional ByVal BufferSize As Integer = 10240, Optional ByRef Found As Boolean = False, Optional ByVal FileName As String = "") As String
            If Not String.IsNullOrEmpty(FileName) Then Return New INIDatei(FileName, True, False, _Encoding).WertLesen(Section, Key, DefaultValue, BufferSize, Found)
            Reload()
            Dim Index As Integer = FindKey(Section, Key)
            Found = Index >= 0
            Dim Value As String = If(Found, ValueOf(_Lines(Index)), DefaultValue)
            If Value Is Nothing Then Value = ""
            If BufferSize > 0 AndAlso Value.Length > BufferSize - 1 Then Value = Value.Substring(0, BufferSize - 1)
            Return Value
        End Function

        ''' <summary>Sets Key in Section to Value, adding the section or key where missing. A FileName writes that file instead.</summary>
        Public Sub WertSchreiben(ByVal Section As String, ByVal Key As String, ByVal Value As String, Optional ByVal FileName As String = "")
            If Not String.IsNullOrEmpty(FileName) Then
                Call New INIDatei(FileName, _ReadOnly, False, _Encoding).WertSchreiben(Section, Key, Value)
                Exit Sub
            End If
            If Value Is Nothing Then Value = ""
            Reload()
            Dim Line As String = Key & "=" & Value
            Dim Index As Integer = FindKey(Section, Key)
            If Index >= 0 Then
                _Lines(Index) = Line
            Else
                Dim Header As Integer = FindSection(Section)
                If Header < 0 Then
                    If _Lines.Count > 0 AndAlso _Lines(_Lines.Count - 1).Trim() <> "" Then _Lines.Add("")
                    _Lines.Add("[" & Section & "]")
                    _Lines.Add(Line)
                Else
                    ' after the section's last non-blank line
                    Dim Last As Integer = Header
                    For i As Integer = Header + 1 To _Lines.Count - 1
                        If IsSection(_Lines(i)) Then Exit For
                        If _Lines(i).Trim() <> "" Then Last = i
                    Next
                    _Lines.Insert(Last + 1, Line)
                End If
            End If
            If Not _Buffered And Not _ReadOnly Then File.WriteAllLines(_FileName, _Lines, _Encoding)
        End Sub

        ''' <summary>Writes the file as it stands in memory; an unbuffered object's writes are on disk already.</summary>
        Public Sub FlushObject2Disk()
            If _ReadOnly Or Not _Buffered Then Exit Sub
            File.WriteAllLines(_FileName, _Lines, _Encoding)
        End Sub

        ''' <summary>An unbuffered object that writes to disk takes the file as it is there now.</summary>
        Private Sub Reload()
            If _Buffered Or _ReadOnly Then Exit Sub
            _Lines.Clear()
            If File.Exists(_FileName) Then _Lines.AddRange(File.ReadAllLines(_FileName, _Encoding))
        End Sub

        Private Shared Function IsSection(ByVal Line As String) As Boolean
            Dim t As String = Line.Trim()
            Return t.StartsWith("[") AndAlso t.EndsWith("]")
        End Function

        Private Function FindSection(ByVal Section As String) As Integer
            For i As Integer = 0 To _Lines.Count - 1
                If IsSection(_Lines(i)) AndAlso String.Equals(_Lines(i).Trim().Trim("["c, "]"c).Trim(), Section.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Function FindKey(ByVal Section As String, ByVal Key As String) As Integer
            Dim Header As Integer = FindSection(Section)
            If Header < 0 Then Return -1
            For i As Integer = Header + 1 To _Lines.Count - 1
                Dim t As String = _Lines(i).Trim()
                If IsSection(t) Then Exit For
                If t.StartsWith(";") OrElse t.StartsWith("#") Then Continue For
                Dim Eq As Integer = t.IndexOf("="c)
                If Eq > 0 AndAlso String.Equals(t.Substring(0, Eq).Trim(), Key.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Shared Function ValueOf(ByVal Line As String) As String
            Return Line.Substring(Line.IndexOf("="c) + 1).Trim()
        End Function

    End Class
End Namespace
