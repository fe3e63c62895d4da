''' <summary>
''' An ini file kept as its lines, so that Save writes back unchanged every line it was not asked
''' to change. Section and key names match whatever their case, as in Windows ini files.
''' </summary>
Public Class IniFile
    Private Lines As New List(Of String)

    Public Sub Load(fileName As String)
        Lines = New List(Of String)(IO.File.ReadAllLines(fileName))
    End Sub

    Public Sub Save(fileName As String)
        IO.File.WriteAllLines(fileName, Lines)
    End Sub

    Public Function GetKeyValue(section As String, key As String) As String
        Dim index As Integer = FindKey(section, key, Nothing)
        If index < 0 Then Return Nothing
        Return Lines(index).Substring(Lines(index).IndexOf("="c) + 1).Trim
    End Function

    ''' <summary>
    ''' Changes the key's value in its line, or adds the key at the end of its section, or adds the
    ''' section with the key at the end of the file.
    ''' </summary>
    Public Sub SetKeyValue(section As String, key As String, value As String)
        Dim sectionEnd As Integer
        Dim index As Integer = FindKey(section, key, sectionEnd)
        If index >= 0 Then
            Lines(index) = Lines(index).Substring(0, Lines(index).IndexOf("="c) + 1) + value
        ElseIf sectionEnd >= 0 Then
            Lines.Insert(sectionEnd, key + "=" + value)
        Else
            Lines.Add("[" + section + "]")
            Lines.Add(key + "=" + value)
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the key's line in the section, or -1. sectionEnd is the index after
    ''' the section's last line that is not blank, or -1 when the section is absent.
    ''' </summary>
    Private Function FindKey(section As String, key As String, ByRef sectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        sectionEnd = -1
        For i As Integer = 0 To Lines.Count - 1
            Dim line As String = Lines(i).Trim
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim, section, StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
            ElseIf inSection AndAlso line.Length > 0 Then
                sectionEnd = i + 1
                Dim equals As Integer = line.IndexOf("="c)
                If equals > 0 AndAlso String.Equals(line.Substring(0, equals).Trim, key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function
End Class
