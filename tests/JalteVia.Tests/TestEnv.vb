Imports System.Data
Imports System.Diagnostics
Imports System.Threading
Imports MySqlConnector

' The module globals of JalteVia are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The MariaDB server of .ci/run (127.0.0.1, user valrorio_User), the Valrorio target database and a
''' customer's source database JalteViaSrc; an application folder laid out as beside the exe.
''' </summary>
Friend Module TestEnv

    Friend ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const Server As String = "Server=127.0.0.1;Port=3306;User ID=valrorio_User;Password=valrorio;"

    Friend Function Sql(ByVal sDatabase As String, ByVal sText As String) As DataTable
        Using conn As New MySqlConnection(Server & "Database=" & sDatabase & ";")
            conn.Open()
            Dim table As New DataTable()
            Using cmd As New MySqlCommand(sText, conn)
                table.Load(cmd.ExecuteReader())
            End Using
            Return table
        End Using
    End Function

    Friend Function Count(ByVal sTable As String, Optional ByVal sWhere As String = "1 = 1") As Integer
        Return CInt(Sql("Valrorio", "select count(*) from " & sTable & " where " & sWhere).Rows(0)(0))
    End Function

    ' Empty target tables and the customer's source tables with three rows each.
    Friend Sub Databases_Reset()
        Sql("mysql", "drop database if exists Valrorio; create database Valrorio; " & _
                     "drop database if exists JalteViaSrc; create database JalteViaSrc")
        Sql("Valrorio", File.ReadAllText(Path.Combine(BaseDir, "Valrorio.sql")))
        Sql("JalteViaSrc", File.ReadAllText(Path.Combine(BaseDir, "Data", "Source.sql")))
    End Sub

    ' A new folder with Config.ini (one pass a second) and UserConfig\Daehan.ini; with bProgram, the
    ' built program and its libraries too.
    Friend Function AppDir_New(Optional ByVal bProgram As Boolean = False) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "jaltevia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sDir, "UserConfig"))
        File.WriteAllText(Path.Combine(sDir, "Config.ini"), _
            File.ReadAllText(Path.Combine(BaseDir, "Config.ini")).Replace("ConvertInterval=30", "ConvertInterval=1"))
        File.Copy(Path.Combine(BaseDir, "Data", "Daehan.ini"), Path.Combine(sDir, "UserConfig", "Daehan.ini"))
        If bProgram Then
            For Each sFile As String In Directory.GetFiles(BaseDir)
                If sFile.EndsWith(".dll") OrElse sFile.EndsWith(".exe") OrElse sFile.EndsWith(".config") Then
                    File.Copy(sFile, Path.Combine(sDir, Path.GetFileName(sFile)))
                End If
            Next
        End If
        Return sDir
    End Function

    Friend Function Until(ByVal condition As Func(Of Boolean), ByVal iSeconds As Integer) As Boolean
        Dim dEnd As DateTime = Now.AddSeconds(iSeconds)
        While Now < dEnd
            If condition() Then Return True
            Thread.Sleep(250)
        End While
        Return condition()
    End Function

    ' The service of sDir under Mono's service host, as README starts it, until bDone; then the host
    ' stops it. Returns whether the process ended.
    Friend Function Service_Run(ByVal sDir As String, ByVal bDone As Func(Of Boolean)) As Boolean
        File.Copy("/usr/lib/mono/4.5/mono-service.exe", Path.Combine(sDir, "mono-service.exe"))
        Dim sLock As String = Path.Combine(sDir, "lock")
        ' The host runs until it is stopped; its console goes to a file, not to the test's output.
        Dim host As Process = Process.Start("sh", String.Format("-c ""mono {0}/mono-service.exe -d:{0} -l:{1} {0}/JalteVia.exe > {0}/console.txt 2>&1""", sDir, sLock))
        Until(bDone, 60)
        Until(Function() File.Exists(sLock), 10)
        Process.Start("kill", File.ReadAllText(sLock).Trim()).WaitForExit()
        Return host.WaitForExit(30000)
    End Function

    ' One pass of the program over the customers of sDir, in this process.
    Friend Sub Pass_Run(ByVal sDir As String)
        Application_Init()
        sAppPath = sDir
        sIniFilename = sDir & "\Config.ini"
        ValrorioConvert()
    End Sub

End Module
