Imports System.IO

''' <summary>
''' Reads and writes keys of an INI file: "[section]" lines followed by "key=value" lines.
''' </summary>
Public Class INI

    Private Shared ReadOnly m_lock As New Object

    ''' <summary>The key's value, or defaultValue when the file, the section or the key is missing.</summary>
    Public Shared Function GetINI(section As String, key As String, defaultValue As String, file As String) As String
        SyncLock m_lock
            If Not IO.File.Exists(file) Then Return defaultValue
            Dim inSection = False
            For Each line In IO.File.ReadAllLines(file)
                Dim name = SectionName(line)
                If name IsNot Nothing Then
                    inSection = String.Equals(name, section, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso IsKey(line, key) Then
                    Return line.Substring(line.IndexOf("="c) + 1).Trim()
                End If
            Next
            Return defaultValue
        End SyncLock
    End Function

    ''' <summary>Sets the key, adding the file, the section and the key as needed; the other lines stay.</summary>
    Public Shared Sub WriteINI(section As String, key As String, value As String, file As String)
        SyncLock m_lock
            Dim lines As New List(Of String)
            If IO.File.Exists(file) Then lines.AddRange(IO.File.ReadAllLines(file))
            Dim sectionLine = -1, keyLine = -1, endLine = lines.Count
            For index = 0 To lines.Count - 1
                Dim name = SectionName(lines(index))
                If name IsNot Nothing Then
                    If sectionLine >= 0 Then endLine = index : Exit For
                    If String.Equals(name, section, StringComparison.OrdinalIgnoreCase) Then sectionLine = index
                ElseIf sectionLine >= 0 AndAlso IsKey(lines(index), key) Then
                    keyLine = index
                End If
            Next
            Dim entry = key & "=" & value
            If keyLine >= 0 Then
                lines(keyLine) = entry
            ElseIf sectionLine >= 0 Then
                lines.Insert(endLine, entry)
            Else
                lines.Add("[" & section & "]")
                lines.Add(entry)
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)))
            IO.File.WriteAllLines(file, lines)
        End SyncLock
    End Sub

    Private Shared Function SectionName(line As String) As String
        Dim trimmed = line.Trim()
        If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then Return trimmed.Substring(1, trimmed.Length - 2).Trim()
        Return Nothing
    End Function

    Private Shared Function IsKey(line As String, key As String) As Boolean
        Dim index = line.IndexOf("="c)
        Return index > 0 AndAlso String.Equals(line.Substring(0, index).Trim(), key, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
