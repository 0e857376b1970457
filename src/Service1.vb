' Windows service entry point: OnStart sets up paths and log listeners, logs the assembly version,
' then starts the shared worker thread; OnStop aborts it.
Imports System.Windows.Forms
Imports JalteVia.modCommon

Public Class Service1

    Protected Overrides Sub OnStart(ByVal args() As String)

        Application_Init()
        Dim sVersion As String

        sVersion = My.Application.Info.AssemblyName & " (Ver:" & Application.ProductVersion & ")"
        TraceLog_Write("", "")
        TraceLog_Write("※ 프로그램 시작", sVersion)

        th.Start()

    End Sub

    Protected Overrides Sub OnStop()
        th.Abort()
    End Sub

End Class
