''' <summary>
''' Runs ValrorioConvert once each time the form is activated and then on every timer tick, logging
''' program start and exit with the assembly version. The shared bWorking flag marks a conversion in
''' progress so overlapping ticks are skipped.
''' </summary>
Public Class frmJalteVia

    Dim WithEvents tmrConvert As New Timer

    Private Sub frmJalteVia_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim sVal As String
        ' Default "1" keeps the form visible; any other value hides it, and the conversion still
        ' runs.
        sVal = IniValue_Get("Common", "FormDisplay", "1", sIniFilename)
        If Val(sVal) <> 1 Then
            Me.Visible = False
        End If

        ' Raised before the timer starts so a tick during this first conversion returns early.
        bWorking = True
        tmrConvert.Interval = iConvertInterval
        tmrConvert.Start()

        ValrorioConvert()
        bWorking = False
    End Sub

    Private Sub frmJalteVia_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Application_Init()
        Dim sVersion As String
        sVersion = My.Application.Info.AssemblyName & " (Ver:" & Application.ProductVersion & ")"
        TraceLog_Write("", "", 0, "")
        TraceLog_Write("※※ 프로그램 시작:" & sVersion, "", 0, "")
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Dim sVersion As String

        bWorking = False
        tmrConvert.Stop()

        sVersion = My.Application.Info.AssemblyName & " (Ver:" & Application.ProductVersion & ")"

        TraceLog_Write("", "", 0, "")
        TraceLog_Write("※※ 프로그램 종료:" & sVersion, "", 0, "")
        End
    End Sub

    Private Sub tmrConvert_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrConvert.Tick
        If bWorking = True Then
            Exit Sub
        End If

        bWorking = True
        ValrorioConvert()
        bWorking = False
    End Sub
End Class
