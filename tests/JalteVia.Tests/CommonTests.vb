''' <summary>
''' Tests connection strings built from an ini's [Database] section for each dbType, ini reads
''' through the profile functions, and date-token replacement. Each test writes its own throwaway
''' ini with Ini_New, so no test shares a file. Several tests set shared globals (sdbID, sAppPath,
''' sIniFilename, iToday) first, because the results they expect depend on those values.
''' </summary>
Public Class CommonTests

    ''' <summary>
    ''' A new GUID gives each call its own file name. The file is left in the temp folder
    ''' afterwards.
    ''' </summary>
    Private Shared Function Ini_New(ByVal sText As String) As String
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "jaltevia-" & Guid.NewGuid().ToString("N") & ".ini")
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    <Theory>
    <InlineData("MsSql", "Provider=sqloledb;Data Source=h;initial catalog=d;User ID=u;Password=p;")>
    <InlineData("Sybase", "Provider=sqloledb;Data Source=h;initial catalog=d;User ID=u;Password=p;")>
    <InlineData("Oracle", "Provider=OraOLEDB.Oracle;Data Source=h;User ID=u;Password=p;")>
    <InlineData("Access", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=h\d;")>
    <InlineData("FoxPro30", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=h;Extended Properties=dbase IV;")>
    <InlineData("DB4", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=h;Extended Properties=dbase IV;")>
    Public Sub ConnectionString_PerDbType(ByVal sDbType As String, ByVal sExpected As String)
        ' Host, dbName, ID and Pwd become Data Source, initial catalog, User ID and Password.
        ' MsSql and Sybase both give sqloledb, Oracle has no catalog, Access joins host and name
        ' into one path, and FoxPro30 and DB4 give the host folder with dBase IV.
        Dim sIni As String = Ini_New("[Database]" & vbLf & "dbType=" & sDbType & vbLf & "Host=h" & vbLf & "dbName=d" & vbLf & "ID=u" & vbLf & "Pwd=p" & vbLf)
        Assert.Equal(sExpected, ConnectionString_Get("Target", sIni, "Database"))
    End Sub

    ' A step's section without keys falls back to the customer's source and its credentials; the
    ' target's empty catalog, user and password are filled by dbInfo_Read.
    <Fact>
    Public Sub ConnectionString_Fallbacks()
        ' Clears globals an earlier test may have left set, so the fallbacks start from empty
        ' values.
        sdbID = "" : sdbPWD = "" : sdbType_Source = "" : sdbHost_Source = "" : sdbName_Source = ""
        Dim sIni As String = Ini_New("[Database]" & vbLf & "dbType=Oracle" & vbLf & "Host=h" & vbLf & "ID=u" & vbLf & "Pwd=p" & vbLf & _
                                     "[Car]" & vbLf & "Host=h2" & vbLf)
        ' The result is discarded. The call only has to run before the step sections, which
        ' inherit type and credentials from it.
        ConnectionString_Get("Source", sIni, "Database")
        Assert.Equal("Provider=OraOLEDB.Oracle;Data Source=h2;User ID=u;Password=p;", ConnectionString_Get("Source", sIni, "Car"))
        ' Plan has no section at all but still expects h2, the host of the Car call just before.
        ' The order of these calls matters.
        Assert.Equal("Provider=OraOLEDB.Oracle;Data Source=h2;User ID=u;Password=p;", ConnectionString_Get("Source", sIni, "Plan"))

        Dim sDir As String = AppDir_New()
        sAppPath = sDir
        sIniFilename = Ini_New("[Database]" & vbLf & "Host=t" & vbLf)
        sdbID = "" : sdbPWD = ""
        dbInfo_Read("Daehan")
        ' The ini gives only Host, yet the expected string carries a catalog and user, filled in
        ' by dbInfo_Read.
        Assert.Equal("Provider=sqloledb;Data Source=t;initial catalog=Valrorio;User ID=valrorio_User;Password=YOUR_PASSWORD;", destConnString)
    End Sub

    <Fact>
    Public Sub IniValue_DefaultAndCutAtLastSemicolon()
        Dim sIni As String = Ini_New("[Common]" & vbLf & "Sql=select 1; select 2;  " & vbLf & "Note=;only" & vbLf)
        ' Section and key match regardless of case. The value is cut at its last semicolon and
        ' trimmed, so "select 1; select 2;  " loses only the tail.
        Assert.Equal("select 1; select 2", IniValue_Get("common", "SQL", "d", sIni))
        ' A semicolon at the very start is kept, so the cut needs text before it.
        Assert.Equal(";only", IniValue_Get("Common", "Note", "d", sIni))
        Assert.Equal("d", IniValue_Get("Common", "Missing", "d", sIni))
        Assert.Equal("d", IniValue_Get("Other", "Sql", "d", sIni))
        Assert.Equal("d", IniValue_Get("Common", "Sql", "d", sIni & ".none"))
    End Sub

    <Fact>
    Public Sub DateFormat_ReplacesEachToken()
        ' A fixed day makes the expected text constant. "#yyyy#" is not one of the tokens, so it
        ' stays unchanged.
        iToday = #3/7/2026#
        Assert.Equal("20260307 2026-03-07 2026/03/07 260307 26-03-07 26/03/07 #yyyy#",
                     DateFormat_Replace("#yyyyMMdd# #yyyy-MM-dd# #yyyy/MM/dd# #yyMMdd# #yy-MM-dd# #yy/MM/dd# #yyyy#"))
    End Sub

End Class
