Public Class ConvertTests

    Private Const Customer As String = "valrorioCustCode = 101 and valrorioFactCode = 1"

    ' Source table, its key column, and the field changed in the test.
    Private Shared ReadOnly Sources As String()() = {
        New String() {"Car", "CarCode", "CarNumber"},
        New String() {"Plan", "PlanNo", "OrderNo"},
        New String() {"Invoice", "InvoiceNo", "OrderNo"},
        New String() {"Batcher", "TimeX", "BNo"}}

    ' Target table and the key column that its rows keep from the source.
    Private Shared ReadOnly Targets As String()() = {
        New String() {"wCar", "CarCode"}, New String() {"wPlan", "PlanNo"}, New String() {"wShipment", "PlanNo"},
        New String() {"wInvoice", "InvoiceNo"}, New String() {"wBatcher", "TimeX"}}

    Private Shared Function EditDate(ByVal sTable As String, ByVal sKey As String, ByVal sValue As String) As DateTime
        Return CDate(Sql("Valrorio", "select EditDate from " & sTable & " where " & Customer & " and " & sKey & " = '" & sValue & "'").Rows(0)(0))
    End Function

    ' Second pass over every table: row 1 changed, row 2 gone, row 3 unchanged, row 4 new. Rows of
    ' wPlan, wShipment and wInvoice dated before today stay although the source no longer has them.
    <Fact>
    Public Sub SecondPass_UpdatesChanged_KeepsUnchanged_InsertsNew_SweepsGone()
        Databases_Reset()
        Dim sDir As String = AppDir_New()
        Pass_Run(sDir)

        Sql("Valrorio", "update wCar set EditDate = '2000-01-01'; update wPlan set EditDate = '2000-01-01'; " & _
            "update wShipment set EditDate = '2000-01-01'; update wInvoice set EditDate = '2000-01-01'; update wBatcher set EditDate = '2000-01-01'; " & _
            "insert into wPlan (valrorioCustCode, valrorioFactCode, PlanDate, PlanNo, DelCheck) values (101, 1, '20000101', 9, ''); " & _
            "insert into wShipment (valrorioCustCode, valrorioFactCode, PlanDate, PlanNo, DelCheck) values (101, 1, '20000101', 9, ''); " & _
            "insert into wInvoice (valrorioCustCode, valrorioFactCode, InvoiceDate, InvoiceNo, DelCheck) values (101, 1, '20000101', 9, '')")
        For Each src As String() In Sources
            Sql("JalteViaSrc", String.Format("update {0} set {2} = 'X' where {1} = '1'; delete from {0} where {1} = '2'; " & _
                "create temporary table t as select * from {0} where {1} = '3'; update t set {1} = '4'; insert into {0} select * from t", src))
        Next

        Pass_Run(sDir)

        For Each target As String() In Targets
            Assert.True(EditDate(target(0), target(1), "1") > #1/1/2000#, target(0) & " changed row")
            Assert.Equal(0, Count(target(0), Customer & " and " & target(1) & " = '2'"))
            Assert.Equal(#1/1/2000#, EditDate(target(0), target(1), "3"))
            Assert.Equal(1, Count(target(0), Customer & " and " & target(1) & " = '4'"))
        Next
        Assert.Equal("X", Sql("Valrorio", "select CarNumber from wCar where CarCode = '1'").Rows(0)(0))
        Assert.Equal(1, Count("wPlan", "PlanDate = '20000101'"))
        Assert.Equal(1, Count("wShipment", "PlanDate = '20000101'"))
        Assert.Equal(1, Count("wInvoice", "InvoiceDate = '20000101'"))
    End Sub

    ' A NULL target column reads as an empty one: row 3 of every table is updated from the source.
    <Fact>
    Public Sub SecondPass_UpdatesRowsWithNullTargetColumns()
        Databases_Reset()
        Dim sDir As String = AppDir_New()
        Pass_Run(sDir)
        Dim columns As String()() = {
            New String() {"wCar", "CarCode", "CarEmp", "협력"}, New String() {"wPlan", "PlanNo", "OrderNo", "O3"},
            New String() {"wShipment", "PlanNo", "OrderNo", "O3"}, New String() {"wInvoice", "InvoiceNo", "OrderNo", "O1"},
            New String() {"wBatcher", "TimeX", "bNo", "B1"}}
        For Each c As String() In columns
            Sql("Valrorio", String.Format("update {0} set {2} = null where {1} = '3'", c))
        Next

        Pass_Run(sDir)

        For Each c As String() In columns
            Assert.Equal(c(3), Sql("Valrorio", String.Format("select {2} from {0} where {1} = '3'", c)).Rows(0)(0))
        Next
    End Sub

    ' An update that fails on the last source row ends the step as failed: nothing is swept, and the
    ' row stays.
    <Theory>
    <InlineData("Car", "CarCode", "DriverName", "wCar")>
    <InlineData("Plan", "PlanNo", "OrderNo", "wPlan")>
    <InlineData("Plan", "PlanNo", "OrderNo", "wShipment")>
    <InlineData("Invoice", "InvoiceNo", "OrderNo", "wInvoice")>
    <InlineData("Batcher", "TimeX", "BNo", "wBatcher")>
    Public Sub FailedUpdate_OfLastRow_DeletesNothing(ByVal sSource As String, ByVal sKey As String, ByVal sField As String, ByVal sTarget As String)
        Databases_Reset()
        Dim sDir As String = AppDir_New()
        Pass_Run(sDir)
        Sql("Valrorio", "alter table " & sTarget & " modify " & sField & " varchar(5)")
        Sql("JalteViaSrc", "update " & sSource & " set " & sField & " = 'TOOLONG' where " & sKey & " = '3'")

        Pass_Run(sDir)

        Assert.Equal(3, Count(sTarget, Customer))
    End Sub

    ' Only a customer file with 고객명 and 공장명 and Convert=Y is converted.
    <Fact>
    Public Sub CustomerFile_WithoutNames_OrNotConvertY_IsSkipped()
        Databases_Reset()
        Dim sDir As String = AppDir_New()
        Dim sText As String = File.ReadAllText(Path.Combine(sDir, "UserConfig", "Daehan.ini"))
        File.WriteAllText(Path.Combine(sDir, "UserConfig", "NoCustomer.ini"), sText.Replace("고객명=대한레미콘", "").Replace("고객코드=101", "고객코드=102"))
        File.WriteAllText(Path.Combine(sDir, "UserConfig", "NoFactory.ini"), sText.Replace("공장명=제1공장", "").Replace("고객코드=101", "고객코드=103"))
        File.WriteAllText(Path.Combine(sDir, "UserConfig", "NotY.ini"), sText.Replace("Convert=Y", "Convert=N").Replace("고객코드=101", "고객코드=104"))

        Pass_Run(sDir)

        Assert.Equal(3, Count("wCar", "valrorioCustCode = 101"))
        Assert.Equal(0, Count("wCar", "valrorioCustCode <> 101"))
    End Sub

    ' LastUpdate is written to the customer's file on the first pass of a day only.
    <Fact>
    Public Sub LastUpdate_WrittenOnFirstPassOfDay()
        Databases_Reset()
        Dim sDir As String = AppDir_New()
        Dim sIni As String = Path.Combine(sDir, "UserConfig", "Daehan.ini")
        sPrevDay = ""
        Pass_Run(sDir)
        Assert.Contains("LastUpdate=" & Now.ToString("yyyy-MM-dd"), File.ReadAllText(sIni))

        File.WriteAllText(sIni, File.ReadAllText(sIni).Replace("LastUpdate=", "Old="))
        Pass_Run(sDir)
        Assert.DoesNotContain("LastUpdate", File.ReadAllText(sIni))
    End Sub

End Class
