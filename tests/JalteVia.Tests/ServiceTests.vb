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

End Class
