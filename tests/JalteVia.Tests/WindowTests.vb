Imports System.Diagnostics

Public Class WindowTests

    ' The window program under Xvfb and openbox (.ci/run), as README starts it: it converts on
    ' activation, and a click on 변환종료 ends the process after the end line is logged.
    <Fact>
    Public Sub Window_Converts_AndExitButtonEndsProcess()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        Dim window As Process = Process.Start("sh", String.Format("-c ""mono {0}/JalteViaForm.exe > {0}/console.txt 2>&1""", sDir))
        Assert.True(Until(Function() Count("wBatcher") = 3, 60))
        Assert.Equal(3, Count("wCar"))

        ' 변환종료 lies at 213,9 (96 x 48) in the window's client area.
        Process.Start("sh", "-c 'for w in $(xdotool search --name Valrorio); do " & _
                            "[ ""$(xdotool getwindowname $w)"" = ""Valrorio 서비스용 데이터 변환"" ] && xdotool mousemove --window $w 261 33 click 1; " & _
                            "done'").WaitForExit()

        Assert.True(window.WaitForExit(30000))
        Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "Log", "JalteViaForm-" & Now.ToString("yyyy-MM-dd") & ".log"))
        Assert.Contains("※※ 프로그램 종료:JalteViaForm", sLog)
    End Sub

End Class
