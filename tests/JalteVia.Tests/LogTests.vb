''' <summary>
''' Tests the program's daily log files. The first two tests reset the databases, build an
''' application folder and run the service under Mono's host until today's log holds the end line.
''' They then read the log and error-log folders through Today. The last test puts dated files into
''' each listener's folder and calls LogFile_Delete directly, with the shared settings file pointed
''' at a test-written config.
''' </summary>
Public Class LogTests

    ' The service's file of today in sDir\sFolder; the listener names it after the host's exe.
    Friend Shared Function Today(ByVal sDir As String, ByVal sFolder As String) As String
        Dim sFile As String = Path.Combine(sDir, sFolder, "mono-service-" & Now.ToString("yyyy-MM-dd") & ".log")
        ' A missing file reads as an empty string, so a later Contains assertion fails rather than
        ' throwing.
        Return If(File.Exists(sFile), File.ReadAllText(sFile), "")
    End Function

    <Fact>
    Public Sub Pass_WritesStartStepCountsAndEnd_InLogFolder()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        ' Polls for up to 60 seconds until the pass has logged its end line, then stops the host.
        Service_Run(sDir, Function() Today(sDir, "Log").Contains("cEnd"))
        Dim sText As String = Today(sDir, "Log")

        Assert.Contains(vbTab & "cStart" & vbTab & "대한레미콘-제1공장", sText)
        For Each sLabel As String In {"차량", "예정", "출하", "송장", "생산"}
            Assert.Contains(vbTab & sLabel & vbTab & "전체:3 입력:3 수정:0 삭제:0", sText)
        Next
        Assert.Contains(vbTab & "cEnd" & vbTab & "대한레미콘-제1공장", sText)
    End Sub

    <Fact>
    Public Sub StepError_WritesErrLogAndTrace_SkipsLaterSteps()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        Dim sIni As String = Path.Combine(sDir, "UserConfig", "Daehan.ini")
        ' Renaming the table in the car query makes the first step fail.
        File.WriteAllText(sIni, File.ReadAllText(sIni).Replace("from Car;", "from NoSuchCar;"))
        Service_Run(sDir, Function() Today(sDir, "Log").Contains("cEnd"))

        Assert.Contains("select CarCode, CarNumber, CarEmp, DriverName from NoSuchCar", Today(sDir, "ErrLog"))
        Assert.Contains("NoSuchCar", Today(sDir, "Log"))
        ' A failed step stops the pass, so the plan step never logs and wPlan stays empty.
        Assert.DoesNotContain("예정" & vbTab, Today(sDir, "Log"))
        Assert.Equal(0, Count("wPlan"))
    End Sub

    ' Files dated before today minus BackupTerm days (never fewer than 7) go, in both folders.
    <Fact>
    Public Sub LogFile_Delete_RemovesOnlyOldFiles_AndOnlyWhenDeleteIs1()
        Dim sDir As String = AppDir_New()
        sIniFilename = Path.Combine(sDir, "Config.ini")
        File.WriteAllText(sIniFilename, "[Log]" & vbLf & "Delete=1" & vbLf & "BackupTerm=3" & vbLf)
        Dim files As New List(Of String)
        For Each listener As Logging.FileLogTraceListener In {tlLogFile, tlErrLogFile}
            ' A hash-named folder for each listener keeps the two sets of files apart.
            listener.CustomLocation = Path.Combine(sDir, listener.GetHashCode().ToString())
            Directory.CreateDirectory(listener.CustomLocation)
            ' BackupTerm=3 is raised to 7, so the -8 file falls before the cutoff and the -6 file
            ' stays.
            For Each iDays As Integer In {-8, -6}
                files.Add(Path.Combine(listener.CustomLocation, listener.BaseFileName & "-" & Now.AddDays(iDays).ToString("yyyy-MM-dd") & ".log"))
                File.WriteAllText(files(files.Count - 1), "")
            Next
        Next

        LogFile_Delete()

        ' Files 0 and 2 are the -8 files of the two listeners.
        Assert.False(File.Exists(files(0)))
        Assert.True(File.Exists(files(1)))
        Assert.False(File.Exists(files(2)))
        Assert.True(File.Exists(files(3)))

        File.WriteAllText(files(0), "")
        ' With Delete=0, even the old file is kept.
        File.WriteAllText(sIniFilename, "[Log]" & vbLf & "Delete=0" & vbLf)
        LogFile_Delete()
        Assert.True(File.Exists(files(0)))
    End Sub

End Class
