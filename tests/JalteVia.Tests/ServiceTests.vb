Public Class ServiceTests

    ' A pass of the service converts the customer's rows into all five tables, and the host's stop
    ' ends the process.
    <Fact>
    Public Sub Service_ConvertsCustomerIntoAllFiveTables_AndStopsWithHost()
        Databases_Reset()
        Assert.True(Service_Run(AppDir_New(True), Function() Count("wBatcher") = 3))

        For Each sTable As String In {"wCar", "wPlan", "wShipment", "wInvoice", "wBatcher"}
            Assert.Equal(3, Count(sTable, "valrorioCustCode = 101 and valrorioFactCode = 1"))
        Next
        Assert.Equal("대한건설", Sql("Valrorio", "select CustName from wShipment limit 1").Rows(0)(0))
    End Sub

    ' A stop during a pass waits for the step under way to end: the pass is logged to its end, and
    ' nothing is aborted.
    <Fact>
    Public Sub Stop_DuringPass_EndsThePass()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        Dim sIni As String = Path.Combine(sDir, "UserConfig", "Daehan.ini")
        File.WriteAllText(sIni, File.ReadAllText(sIni).Replace("DriverName from Car;", "DriverName, sleep(1) from Car;"))

        Assert.True(Service_Run(sDir, Function() LogTests.Today(sDir, "Log").Contains("cStart")))

        Assert.Contains(vbTab & "cEnd" & vbTab, LogTests.Today(sDir, "Log"))
        Assert.Equal("", LogTests.Today(sDir, "ErrLog"))
    End Sub

End Class
