' Stand-in for Kernel32's GetPrivateProfileString and WritePrivateProfileString, which a Windows
' DLL provides and cannot be had here. Same INI format and rules: [sections], key=value lines, the
' default when the key is missing, a written key replaced in place, a new section or key appended,
' and the file created when missing.
Imports System.IO
Imports System.Text

Public Module PrivateProfile

    ''' <summary>
    ''' A null section or key name gives the default here, where Windows instead returns the file's
    ''' section or key names.
    ''' </summary>
    Public Function GetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer
        Dim value As String = lpDefault
        If File.Exists(lpFileName) Then
            Dim lines As String() = File.ReadAllLines(lpFileName)
            Dim keyLine As Integer = FindKey(lines, FindSection(lines, lpAppName), lpKeyName)
            If keyLine >= 0 Then value = lines(keyLine).Substring(lines(keyLine).IndexOf("="c) + 1).Trim()
        End If
        If value Is Nothing Then value = String.Empty
        If value.Length > nSize - 1 Then value = value.Substring(0, nSize - 1)
        lpReturnedString.Clear().Append(value)
        Return value.Length
    End Function

    Public Function WritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Integer
        Dim lines As New List(Of String)
        If File.Exists(lpFileName) Then lines.AddRange(File.ReadAllLines(lpFileName))
        Dim section As Integer = FindSection(lines.ToArray(), lpAppName)
        ' A null value writes "key=" and a null key writes "=value", where Windows deletes the key
        ' or the whole section.
        Dim entry As String = lpKeyName & "=" & lpString
        If section < 0 Then
            lines.Add("[" & lpAppName & "]")
            lines.Add(entry)
        Else
            Dim keyLine As Integer = FindKey(lines.ToArray(), section, lpKeyName)
            If keyLine >= 0 Then
                lines(keyLine) = entry
            Else
                Dim last As Integer = section
                For i As Integer = section + 1 To lines.Count - 1
                    If IsSection(lines(i)) Then Exit For
                    If lines(i).Trim() <> "" Then last = i
                Next
                lines.Insert(last + 1, entry)
            End If
        End If
        File.WriteAllLines(lpFileName, lines)
        Return 1
    End Function

    Private Function IsSection(line As String) As Boolean
        Dim t As String = line.Trim()
        Return t.StartsWith("[") AndAlso t.EndsWith("]")
    End Function

    Private Function FindSection(lines As String(), name As String) As Integer
        For i As Integer = 0 To lines.Length - 1
            If IsSection(lines(i)) AndAlso String.Equals(lines(i).Trim().Trim("["c, "]"c).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Function FindKey(lines As String(), section As Integer, key As String) As Integer
        If section < 0 Then Return -1
        For i As Integer = section + 1 To lines.Length - 1
            If IsSection(lines(i)) Then Exit For
            Dim eq As Integer = lines(i).IndexOf("="c)
            If eq > 0 AndAlso String.Equals(lines(i).Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

End Module
