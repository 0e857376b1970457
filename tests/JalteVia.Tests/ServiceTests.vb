Imports System.Diagnostics
Imports System.Threading

Public Class ServiceTests

    Friend Shared Function Until(ByVal condition As Func(Of Boolean), ByVal iSeconds As Integer) As Boolean
        Dim dEnd As DateTime = Now.AddSeconds(iSeconds)
        While Now < dEnd
            If condition() Then Return True
            Thread.Sleep(250)
        End While
        Return condition()
    End Function

    ' The service under Mono's service host, as README starts it: a pass converts the customer's rows
    ' into all five tables, and the host's stop ends the process.
    <Fact>
    Public Sub Service_ConvertsCustomerIntoAllFiveTables_AndStopsWithHost()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        File.Copy("/usr/lib/mono/4.5/mono-service.exe", Path.Combine(sDir, "mono-service.exe"))
        Dim sLock As String = Path.Combine(sDir, "lock")

        ' The host runs until it is stopped; its console goes to a file, not to the test's output.
        Dim host As Process = Process.Start("sh", String.Format("-c ""mono {0}/mono-service.exe -d:{0} -l:{1} {0}/JalteVia.exe > {0}/console.txt 2>&1""", sDir, sLock))
        Assert.True(Until(Function() Count("wBatcher") = 3, 60))

        For Each sTable As String In {"wCar", "wPlan", "wShipment", "wInvoice", "wBatcher"}
            Assert.Equal(3, Count(sTable, "valrorioCustCode = 101 and valrorioFactCode = 1"))
        Next
        Assert.Equal("대한건설", Sql("Valrorio", "select CustName from wShipment limit 1").Rows(0)(0))

        Process.Start("kill", File.ReadAllText(sLock).Trim()).WaitForExit()
        Assert.True(host.WaitForExit(30000))
    End Sub

End Class
