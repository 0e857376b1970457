' Stand-in for Fox2Plus.exe, the maker's FoxPro converter, which cannot be had here. JalteVia's
' Convert_Fox2Plus empties a FoxPro30 customer's Host folder, runs this program hidden and waits;
' it copies the FoxPro tables (*.dbf) from the folder Source into the folder Target, both named in
' Fox2Plus.ini beside it, and exits:
'     [Fox2Plus]
'     Source=/srv/foxpro
'     Target=/srv/jaltevia/fox
Module Fox2Plus

    Sub Main()
        ' Started as "<folder>\Fox2Plus.exe", so the folder is found in the path of the exe itself.
        Dim sExe As String = Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each sLine As String In File.ReadAllLines(Path.Combine(Path.GetDirectoryName(sExe), "Fox2Plus.ini"))
            Dim iPos As Integer = sLine.IndexOf("="c)
            If iPos > 0 Then settings(sLine.Substring(0, iPos).Trim()) = sLine.Substring(iPos + 1).Trim()
        Next

        For Each sFile As String In Directory.GetFiles(settings("Source"))
            If Path.GetExtension(sFile).ToLower() = ".dbf" Then
                File.Copy(sFile, Path.Combine(settings("Target"), Path.GetFileName(sFile)), True)
            End If
        Next
    End Sub

End Module
