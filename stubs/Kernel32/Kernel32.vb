' Stand-in for the Windows profile API (kernel32.dll GetPrivateProfileStringA and
' WritePrivateProfileStringA), which does not exist under Mono. modCommon's IniValue_Get and
' IniValue_Set call these two functions by the names they had in their Declare statements.
' Text is read and written in the machine's ANSI code page (Encoding.Default), as the A functions do.
Public Module Kernel32

    ' Index of the line "[sSection]" (matched case-insensitively), or -1.
    Private Function Section_Find(ByVal lines As List(Of String), ByVal sSection As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            Dim sLine As String = lines(i).Trim()
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") AndAlso _
               String.Equals(sLine.Substring(1, sLine.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ' Index of the line "sKey=..." inside the section that starts at iSection, or -1; iEnd gets the
    ' index after the section's last line that is not blank.
    Private Function Key_Find(ByVal lines As List(Of String), ByVal iSection As Integer, ByVal sKey As String, ByRef iEnd As Integer) As Integer
        iEnd = iSection + 1
        For i As Integer = iSection + 1 To lines.Count - 1
            Dim sLine As String = lines(i).Trim()
            If sLine.StartsWith("[") Then Exit For
            If sLine <> "" Then iEnd = i + 1
            Dim iPos As Integer = sLine.IndexOf("="c)
            If iPos > 0 AndAlso String.Equals(sLine.Substring(0, iPos).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Function Lines_Read(ByVal lpFileName As String) As List(Of String)
        If Not File.Exists(lpFileName) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(lpFileName, Encoding.Default))
    End Function

    ' Copies the key's trimmed value, or lpDefault when the file, section or key is missing, into
    ' lpReturnedString, cut to nSize - 1 characters, and returns the number of characters copied.
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, _
                                            ByVal lpDefault As String, ByRef lpReturnedString As String, _
                                            ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim sValue As String = If(lpDefault, "")
        Dim lines As List(Of String) = Lines_Read(lpFileName)
        Dim iSection As Integer = Section_Find(lines, lpApplicationName)
        If iSection >= 0 Then
            Dim iKey As Integer = Key_Find(lines, iSection, lpKeyName, 0)
            If iKey >= 0 Then sValue = lines(iKey).Substring(lines(iKey).IndexOf("="c) + 1).Trim()
        End If
        If sValue.Length > nSize - 1 Then sValue = sValue.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString = sValue
        Return sValue.Length
    End Function

    ' Replaces the key's value, or adds the key, the section or the file; every other line stays.
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, _
                                              ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = Lines_Read(lpFileName)
        Dim sLine As String = lpKeyName & "=" & lpString
        Dim iSection As Integer = Section_Find(lines, lpApplicationName)
        If iSection < 0 Then
            lines.Add("[" & lpApplicationName & "]")
            lines.Add(sLine)
        Else
            Dim iEnd As Integer
            Dim iKey As Integer = Key_Find(lines, iSection, lpKeyName, iEnd)
            If iKey >= 0 Then
                lines(iKey) = sLine
            Else
                lines.Insert(iEnd, sLine)
            End If
        End If
        ' GetBytes writes no byte-order mark, as the A function writes none.
        File.WriteAllBytes(lpFileName, Encoding.Default.GetBytes(String.Join(Environment.NewLine, lines) & Environment.NewLine))
        Return 1
    End Function

End Module
