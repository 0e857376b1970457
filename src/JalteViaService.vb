<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class JalteViaService
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer 에서 생성한 코드 "

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        ' 이 호출은 Component Designer에 필요합니다.
        InitializeComponent()

        ' Component Designer에서 InitializeComponent() 호출 뒤에 생성자 코드를 추가하십시오.
    End Sub

    ' UserService는 Dispose 메서드를 재정의하여 구성 요소 목록을 정리합니다.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' 프로세스의 주 진입점입니다.
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' ServiceBase.Run blocks until every service in the array has stopped, and this process
        ' hosts only this one.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' 적어도 1개의 서비스 클래스가 존재하므로 하나 이상의 ServiceBase 개체를 함께 동일
        ' 한 프로세스에서 실행할 수 있습니다. 이렇게 하려면 아래 코드를 수정하여 다른 ServiceBase 개체를 설정
        ' 합니다. ServicesToRun() 배열을 만듭니다. 프로젝트에 두 번째 서비스 클래스를 추가합니다.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New JalteViaService}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' 참고: 다음 프로시저는 Component Designer에 필요합니다.
    ' Component Designer를 사용하여 수정할 수 있습니다. 
    ' 코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'JalteViaService
        '
        Me.ServiceName = "JalteVia"

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' 서비스를 시작할 수 있도록 코드를 추가합니다.
        modCommon.Application_Init()

        Dim sVersion As String

        ' Start and stop entries use the same "name (Ver:version)" label, so each start in the log
        ' can be paired with its stop.
        sVersion = My.Application.Info.AssemblyName & " (Ver:" & System.Windows.Forms.Application.ProductVersion & ")"

        modCommon.TraceLog_Write("", "", 0, "")
        modCommon.TraceLog_Write("※※ 프로그램 시작:" & sVersion, "", 0, "")

        ' The flag is set before the thread starts, so it is already True when the thread begins.
        bWorking = True
        th.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' The step under way sees bWorking False at its next row and ends; the pass holds th until
        ' then, so the worker is aborted only between passes.
        bWorking = False
        SyncLock th
            th.Abort()
        End SyncLock

        Dim sVersion As String

        sVersion = My.Application.Info.AssemblyName & " (Ver:" & System.Windows.Forms.Application.ProductVersion & ")"

        modCommon.TraceLog_Write("", "", 0, "")
        modCommon.TraceLog_Write("※※ 프로그램 종료:" & sVersion, "", 0, "")

        ' 서비스를 중지시키기 위한 종료 코드를 추가합니다.
    End Sub

End Class
