Imports System.IO

''' <summary>
''' Settings as plain INI text ("[SECTION]" lines, then "key=value"). An empty file name means the
''' program's own INI file beside the program.
''' </summary>
Public Module Ini
    Private Function IniFile(file As String) As String
        Return If(file = "", Path.ChangeExtension(Application.ExecutablePath, ".ini"), file)
    End Function

    Private Function ReadLines(file As String) As List(Of String)
        If Not IO.File.Exists(IniFile(file)) Then Return New List(Of String)
        Return IO.File.ReadAllLines(IniFile(file)).ToList
    End Function

    ''' <summary>
    ''' Index of the line that holds key in section, or the index of the section's header as a
    ''' negative number minus one where only the key is missing, or Nothing without the section.
    ''' </summary>
    Private Function Find(lines As List(Of String), section As String, key As String) As Integer?
        Dim header As Integer? = Nothing
        For i = 0 To lines.Count - 1
            Dim s = lines(i).Trim
            If s.StartsWith("[") Then
                If header.HasValue Then Exit For
                If String.Equals(s, "[" & section & "]", StringComparison.OrdinalIgnoreCase) Then header = i
            ElseIf header.HasValue AndAlso s.Contains("=") AndAlso
                   String.Equals(s.Split("="c)(0).Trim, key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        If header.HasValue Then Return -header - 1
        Return Nothing
    End Function

    Public Function GetVal(section As String, key As String, defaultValue As Object, file As String) As String
        Dim lines = ReadLines(file)
        Dim i = Find(lines, section, key)
        If i.HasValue AndAlso i >= 0 Then Return lines(i).Substring(lines(i).IndexOf("=") + 1).Trim
        Return CStr(defaultValue)
    End Function

    Public Sub SetVal(section As String, key As String, value As Object, file As String)
        Dim lines = ReadLines(file)
        Dim i = Find(lines, section, key)
        Dim entry = key & "=" & CStr(value)
        If Not i.HasValue Then
            lines.Add("[" & section & "]")
            lines.Add(entry)
        ElseIf i >= 0 Then
            lines(i) = entry
        Else
            lines.Insert(-i.Value, entry)
        End If
        IO.File.WriteAllLines(IniFile(file), lines)
    End Sub
End Module
