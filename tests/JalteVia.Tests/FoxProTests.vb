Imports System.Diagnostics
Imports System.Text

''' <summary>
''' Builds real dBase files and Fox2Plus settings on disk, then runs a full pass for FoxPro30 and
''' DB4 customers and counts the converted rows.
''' </summary>
Public Class FoxProTests

    ' A dBase file with fields "name:type:length" (C text, N number) and the given rows.
    Private Shared Sub Dbf_Write(ByVal sFile As String, ByVal fields As String(), ByVal rows As String()())
        Dim defs As String()() = fields.Select(Function(f) f.Split(":"c)).ToArray()
        Using w As New BinaryWriter(File.Create(sFile))
            ' 4 bytes, then the Int32 record count that Dbf_Load reads at offset 4.
            w.Write(New Byte() {3, 126, 12, 16})
            w.Write(rows.Length)
            ' Header length read at offset 8: a 32-byte header, 32 bytes per field and the 0x0D
            ' terminator. For CAR's 4 fields that is 32 + 128 + 1 = 161.
            w.Write(CShort(32 + 32 * defs.Length + 1))
            ' Record length read at offset 10: one deletion-flag byte plus the field widths. For
            ' CAR that is 1 + 10 + 20 + 10 + 10 = 51.
            w.Write(CShort(1 + defs.Sum(Function(d) CInt(d(2)))))
            ' 20 zero bytes fill the header out to 32, where the first field descriptor starts.
            w.Write(New Byte(19) {})
            For Each d As String() In defs
                ' Each descriptor is 32 bytes: an 11-byte zero-padded name, the type at +11, four
                ' zeros, the width at +16 (where Dbf_Load reads it), then 15 zeros.
                Dim name(10) As Byte
                Encoding.ASCII.GetBytes(d(0)).CopyTo(name, 0)
                w.Write(name)
                w.Write(CByte(AscW(d(1))))
                w.Write(New Byte(3) {})
                w.Write(CByte(d(2)))
                w.Write(New Byte(14) {})
            Next
            ' Dbf_Load stops reading descriptors at this byte.
            w.Write(CByte(&HD))
            For Each row As String() In rows
                ' A blank flag marks the record live. Dbf_Load skips only records flagged "*".
                w.Write(CByte(AscW(" "c)))
                For i As Integer = 0 To defs.Length - 1
                    Dim value As Byte() = Encoding.Default.GetBytes(row(i))
                    ' Padding is counted in bytes of the default encoding, so multi-byte text
                    ' takes more of the width than its character count.
                    Dim pad As Byte() = Encoding.ASCII.GetBytes(New String(" "c, CInt(defs(i)(2)) - value.Length))
                    ' Numbers are right-aligned and text left-aligned. Dbf_Load trims both, so "
                    ' 120" reads as 120.
                    w.Write(If(defs(i)(1) = "N", pad.Concat(value), value.Concat(pad)).ToArray())
                Next
            Next
            ' Dbf_Load reads only the counted records, so this trailing byte is never read as
            ' data.
            w.Write(CByte(&H1A))
        End Using
    End Sub

    ' A FoxPro folder with CAR.DBF and PLAN.DBF, two rows each.
    Private Shared Function Tables_Write(ByVal sFolder As String) As String
        Directory.CreateDirectory(sFolder)
        Dbf_Write(Path.Combine(sFolder, "CAR.DBF"), {"CarCode:C:10", "CarNumber:C:20", "CarEmp:C:10", "DriverName:C:10"},
                  {New String() {"1", "서울12가3456", "본사", "홍길동"}, New String() {"2", "경기34나5678", "", "김철수"}})
        ' Today's date in PlanDate and ShipDate dates the rows on the day of the pass.
        Dim sToday As String = Now.ToString("yyyy-MM-dd")
        Dbf_Write(Path.Combine(sFolder, "PLAN.DBF"),
                  {"PlanDate:C:10", "PlanNo:N:5", "OrderNo:C:10", "ShipDate:C:10", "CustCode:C:10", "CustName:C:30", "SiteCode:C:10",
                   "SiteName:C:30", "ItemCode:C:10", "ItemName:C:20", "PlanRuve:N:8", "ShipRuve:N:8", "StartTime:C:5", "LastTime:C:5",
                   "CarCount:N:3", "EndClass:C:1"},
                  {New String() {sToday, "1", "O1", sToday, "K1", "(주)대한건설", "S1", "현장A", "I1", "25-21-150", "120.5", "60.5", "08:30", "17:00", "12", "N"},
                   New String() {sToday, "2", "O2", sToday, "K1", "(주)대한건설", "S1", "현장A", "I1", "25-21-150", "30", "0", "09:00", "", "3", ""}})
        Return sFolder
    End Function

    ' A customer of dbType sDbType reading CAR and PLAN from sHost\sDbName; no other customer.
    Private Shared Sub Customer_Write(ByVal sDir As String, ByVal sName As String, ByVal iCode As Integer, ByVal sDbType As String,
                                      ByVal sHost As String, Optional ByVal sDbName As String = "CAR.DBF")
        ' Removing the default customer leaves only the customers written here, so counts cover
        ' them alone.
        File.Delete(Path.Combine(sDir, "UserConfig", "Daehan.ini"))
        File.WriteAllText(Path.Combine(sDir, "UserConfig", sName & ".ini"), String.Join(vbLf,
            "[고객정보]", "고객명=" & sName, "공장명=1공장", "고객코드=" & iCode, "공장코드=1", "[Common]", "Convert=Y",
            "[Database]", "dbType=" & sDbType, "Host=" & sHost, "dbName=" & sDbName,
            "[Car]", "Sql=select * from CAR;", "[Plan]", "Sql=select * from PLAN;", "[Shipment]", "Sql=select * from PLAN;", ""))
    End Sub

    ' The program folder with Fox2Plus.ini copying sSource's tables into the returned Host folder.
    Private Shared Function Fox2Plus_Setup(ByVal sDir As String) As String
        Dim sHost As String = Path.Combine(sDir, "fox")
        Directory.CreateDirectory(sHost)
        ' The Fox2Plus stub reads this ini beside it and copies the foxpro folder's tables into
        ' the Host folder.
        File.WriteAllText(Path.Combine(sDir, "Fox2Plus.ini"),
                          "[Fox2Plus]" & vbLf & "Source=" & Tables_Write(Path.Combine(sDir, "foxpro")) & vbLf & "Target=" & sHost & vbLf)
        Return sHost
    End Function

    Private Shared Sub Converted(ByVal iCode As Integer)
        Assert.Equal(2, Count("wCar", "valrorioCustCode = " & iCode))
        Assert.Equal(2, Count("wPlan", "valrorioCustCode = " & iCode))
        ' The PLAN rows hold the name with a parenthesised prefix. The assertion expects the
        ' converted wShipment rows to carry it without the prefix.
        Assert.Equal(2, Count("wShipment", "valrorioCustCode = " & iCode & " and CustName = '대한건설'"))
    End Sub

    <Fact>
    Public Sub FoxPro30_Pass_RunsFox2Plus_AndConvertsItsTables()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        Dim sHost As String = Fox2Plus_Setup(sDir)
        ' Left in the Host folder to check which files are cleared before the copy.
        File.WriteAllText(Path.Combine(sHost, "stale.dbf"), "")
        File.WriteAllText(Path.Combine(sHost, "notes.txt"), "")
        Customer_Write(sDir, "Fox", 201, "FoxPro30", sHost)

        Pass_Run(sDir)

        Assert.True(File.Exists(Path.Combine(sHost, "PLAN.DBF")))
        ' The stale .dbf is gone but the .txt file stays, so only .dbf files are cleared.
        Assert.False(File.Exists(Path.Combine(sHost, "stale.dbf")))
        Assert.True(File.Exists(Path.Combine(sHost, "notes.txt")))
        Converted(201)
    End Sub

    <Fact>
    Public Sub DB4_Pass_ConvertsItsFolder_WithoutFox2Plus()
        Databases_Reset()
        Dim sDir As String = AppDir_New()
        ' Host is the table folder itself and no Fox2Plus.ini is written, so the pass must read
        ' the folder directly.
        Customer_Write(sDir, "Db4", 301, "DB4", Tables_Write(Path.Combine(sDir, "db4")))

        Pass_Run(sDir)

        Converted(301)
    End Sub

    ' Fox2Plus waits 3 s after each run: two customers in one pass take less than two runs.
    <Fact>
    Public Sub SecondFoxProCustomer_InSamePass_DoesNotRunFox2PlusAgain()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        Dim sHost As String = Fox2Plus_Setup(sDir)
        Customer_Write(sDir, "Fox", 201, "FoxPro30", sHost)
        Customer_Write(sDir, "Fox2", 202, "FoxPro30", sHost)

        Dim watch As Stopwatch = Stopwatch.StartNew()
        Pass_Run(sDir)

        ' Two runs would spend at least 6 s waiting. Finishing sooner shows one run served both
        ' customers sharing sHost.
        Assert.True(watch.Elapsed.TotalSeconds < 6, watch.Elapsed.ToString())
        Converted(201)
        Converted(202)
    End Sub

    <Fact>
    Public Sub FoxPro30_HostFileMissingAfterFox2Plus_SkipsSteps()
        Databases_Reset()
        Dim sDir As String = AppDir_New(True)
        ' The tables are still copied, but dbName names a file the copy never creates.
        Customer_Write(sDir, "Fox", 201, "FoxPro30", Fox2Plus_Setup(sDir), "NONE.DBF")

        Pass_Run(sDir)

        ' Counting without a condition confirms that no customer's rows were written.
        Assert.Equal(0, Count("wCar"))
        Assert.Equal(0, Count("wPlan"))
    End Sub

End Class
