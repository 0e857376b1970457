' Runs a timed conversion loop that copies each configured customer's data from a source database
' into a target database. The worker thread calls ValrorioConvert on each pass. That method loads
' Config.ini and every UserConfig\*.ini into lvwFactory. AllData_Convert then walks that list,
' loads each customer's connection settings with dbInfo_Read, and runs the Car, Plan, Shipment,
' Invoice and Batcher steps in that order. The steps share state through this module's public
' fields: connection strings, ADODB connections and recordsets, row counters, and the bWorking and
' bOnError flags that let one failure skip a customer's remaining steps. Each catch block here
' goes through ErrorLog_Write, which writes the daily trace and error logs and sets bOnError.
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports ADODB
Imports JalteVia.modConvertCar
Imports JalteVia.modConvertPlan
Imports JalteVia.modConvertShipment
Imports JalteVia.modConvertInvoice
Imports JalteVia.modConvertBatcher
Imports System.Runtime.InteropServices
Imports System.Threading

Module modCommon

    ''' <summary>
    ''' Used as an in-memory table and never shown on screen: one row per customer INI file, read
    ''' through the col_ constants below.
    ''' </summary>
    Public lvwFactory As ListView
    Public sErrMsg As String
    Public sErrMsgPrev As String
    Public valrorioCustCode As Integer
    Public valrorioFactCode As Integer
    Public valrorioCustName As String
    Public valrorioFactName As String
    Public sValrorioUserName As String
    Public sAppPath As String
    Public sIniFilename As String
    Public sUserIniFile As String
    Public sLogFilename As String
    Public sAdminEMail As String
    Public sAdminTelNum As String
    Public bLogUse As Boolean
    Public sProcessStep As String
    Public sdbType_Target As String
    Public sdbHost_Target As String
    Public sdbName_Target As String
    Public sdbType_Source As String
    Public sdbHost_Source As String
    Public sdbName_Source As String
    Public srcDBConn As ADODB.Connection
    Public srcRst As ADODB.Recordset
    Public srcConnString As String
    Public destDBConn As ADODB.Connection
    Public destRst As ADODB.Recordset
    Public destConnString As String
    Public strSql As String
    Public sSqlCar As String
    Public sSqlPlan As String
    Public sSqlShipment As String
    Public sSqlInvoice As String
    Public sSqlBatcher As String
    Public srcCompareString As String
    Public destCompareString As String
    ''' <summary>
    ''' Timestamp used to fill date tokens in INI values; set when a customer's pass starts and
    ''' refreshed by every ConvertResult_Display call.
    ''' </summary>
    Public iToday As DateTime
    Public iUpdateTime As DateTime
    Public iInsertCount As Long
    Public iUpdateCount As Long
    Public iDeleteCount As Long
    Public iDataCount As Long
    ''' <summary>
    ''' Holds the customer's LastUpdate with separators removed, so yyyy-MM-dd becomes yyyyMMdd.
    ''' </summary>
    Public dLastUpdate As String
    ''' <summary>
    ''' bWorking is set True for each customer, and AllData_Convert ends the whole pass if it is
    ''' False after the steps. bOnError is set by ErrorLog_Write, and later steps of the same
    ''' customer run only while it is False.
    ''' </summary>
    Public bWorking As Boolean
    Public bOnError As Boolean

    ''' <summary>
    ''' Values of the INI dbType key that ConnectionString_Get recognises; any other value,
    ''' including an empty one, gets the MsSql form.
    ''' </summary>
    Public Const db_Access As String = "Access"
    Public Const db_MsSql As String = "MsSql"
    Public Const db_Oracle As String = "Oracle"
    Public Const db_FoxPro30 As String = "FoxPro30"
    Public Const db_DB4 As String = "DB4"

    ''' <summary>
    ''' Column indexes into each lvwFactory row: the INI file name without extension, the
    ''' "customer-factory" label, and the Convert flag.
    ''' </summary>
    Public Const col_FileName As Integer = 0
    Public Const col_UserName As Integer = 1
    Public Const col_Convert As Integer = 2

    ''' <summary>
    ''' Built once when the module loads and started from OnStart; it runs thValrorioConvert until the
    ''' service aborts it.
    ''' </summary>
    Public th As New System.Threading.Thread(AddressOf thValrorioConvert)
    ''' <summary>
    ''' Pause between passes in milliseconds. It starts at 30 seconds and is replaced from
    ''' Config.ini by dbInfo_Read whenever a customer is converted.
    ''' </summary>
    Public iConvertInterval As Integer = 30000
    ''' <summary>
    ''' sToday is compared with sPrevDay to detect the first pass of a new day; because sPrevDay
    ''' starts empty, the first pass after start also counts as a new day.
    ''' </summary>
    Public sToday As String = ""
    Public sPrevDay As String = ""

    ''' <summary>
    ''' Daily trace and error log listeners; Application_Init sets their folders and must run before
    ''' any log write.
    ''' </summary>
    Public tlLogFile As New Logging.FileLogTraceListener
    Public tlErrLogFile As New Logging.FileLogTraceListener
    ''' <summary>
    ''' Credentials for the connection string being built. AllData_Convert clears them for each
    ''' customer, and ConnectionString_Get overwrites them only with non-empty INI values.
    ''' </summary>
    Public sdbID As String = ""
    Public sdbPWD As String = ""


#Region "JalteVia Execute"
    ''' <summary>
    ''' Endless loop: one full pass over all customers, then a pause. The thread only ends when
    ''' OnStop aborts it, which it does only while no pass holds th.
    ''' </summary>
    Private Sub thValrorioConvert()
        While (True)
            SyncLock th
                ValrorioConvert()
            End SyncLock
            Thread.Sleep(iConvertInterval)
        End While
    End Sub

    Public Sub ValrorioConvert()

        bSourceConverted = False '소스(Foxpro) 변환 여부
        ' sPrevDay is updated only after the conversion, so on a day's first pass AllData_Convert
        ' also stamps LastUpdate and the header and log cleanup below run.
        sToday = Now.ToString("yyyyMMdd")


        '고객정보(valrorioCustomer) Select
        ValrorioCustomer_Get()

        '전체데이터 Convert
        AllData_Convert()
        Dim sVersion As String

        '####################################################
        '변환Log File : Log폴더에 저장
        '변환오류Log File : ErrLog폴더에 저장
        '####################################################

        If sToday <> sPrevDay Then   '일자 변경시점
            ' Runs once per day: a version header in the new day's trace log, then removal of logs
            ' older than the backup term.
            sVersion = My.Application.Info.AssemblyName & " (Ver:" & Application.ProductVersion & ")"
            TraceLog_Write("", "") '한줄 빈줄 기록.
            TraceLog_Write("※ 프로그램 정보:" & sVersion, "")
            LogFile_Delete()
        End If
        ' Set last, so both AllData_Convert and the check above saw this pass as a new day.
        sPrevDay = sToday

        bSourceConverted = False '소스(Foxpro) 변환 여부
    End Sub

    ''' <summary>
    ''' Must run before the worker thread starts: it sets sAppPath and sIniFilename, which every INI
    ''' read depends on, and gives both log listeners their folders.
    ''' </summary>
    Public Sub Application_Init()

        Dim sLogUseYN As String

        sAppPath = Application.StartupPath
        sIniFilename = sAppPath & "\Config.ini"

        'Log File 사용여부 확인
        sLogUseYN = Val(IniValue_Get("Log", "Use", "1", sIniFilename))
        ' Log/Use defaults to 1, so logging is on unless Config.ini sets another number; this code
        ' only ever turns bLogUse on.
        If Val(sLogUseYN) = 1 Then
            bLogUse = True
        End If

        'ValrorioUserName & return vlaue init.
        lvwFactory = New ListView
        bWorking = False
        bOnError = False


        Try
            'Log file 설정
            With tlLogFile
                ' A new file per day inside AppPath\Log, appended to and flushed on each write;
                ' CreateDirectory makes the folder when it does not exist yet.
                .LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
                .AutoFlush = True                    'Auto flush after write all text
                .Append = True                       'Always append to existing file 
                .CustomLocation = sAppPath & "\Log" 'Path of log
                .Location = Logging.LogFileLocation.Custom
                My.Computer.FileSystem.CreateDirectory(.CustomLocation)
            End With

            With tlErrLogFile
                .LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
                .AutoFlush = True                    'Auto flush after write all text
                .Append = True                       'Always append to existing file 
                .CustomLocation = sAppPath & "\ErrLog" 'Path of log
                .Location = Logging.LogFileLocation.Custom
                My.Computer.FileSystem.CreateDirectory(.CustomLocation)
            End With
        Catch ex As Exception
            ErrorLog_Write(ex, sAppPath)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds lvwFactory from scratch on every pass, so added, removed or edited customer files
    ''' take effect on the next pass without a restart.
    ''' </summary>
    Public Sub ValrorioCustomer_Get()

        Dim sFileName As String = ""
        Dim iIndex As Integer
        Dim sConvertYN As String

        Try
            lvwFactory.Items.Clear()
            ' Dir with a pattern starts the listing, and Dir() without an argument returns the
            ' next match, until it returns an empty string.
            sFileName = Dir(sAppPath & "\UserConfig\" & "*.ini")
            While sFileName <> ""

                '대상파일명을 array에 추가...and file item을 listview에 추가...
                sUserIniFile = sAppPath & "\UserConfig\" & sFileName
                valrorioCustName = IniValue_Get("고객정보", "고객명", "", sUserIniFile)
                valrorioFactName = IniValue_Get("고객정보", "공장명", "", sUserIniFile)
                sConvertYN = IniValue_Get("Common", "Convert", "", sUserIniFile)

                ' A file missing either the customer name or the factory name gets no row at all,
                ' whatever its Convert flag says.
                If valrorioCustName <> "" And valrorioFactName <> "" Then
                    ' Removes every ".ini" in the name, in any case.
                    sFileName = Replace(sFileName, ".ini", "", , , CompareMethod.Text)
                    ' The row text is the file name without ".ini", which dbInfo_Read later turns
                    ' back into the path.
                    iIndex = lvwFactory.Items.Add(sFileName).Index
                    With lvwFactory.Items.Item(iIndex).SubItems
                        .Add(valrorioCustName & "-" & valrorioFactName)
                        ' Stored as read; AllData_Convert converts only rows whose flag is exactly
                        ' "Y", so "y" or "Yes" are skipped.
                        .Add(sConvertYN)
                    End With
                End If


                sFileName = Dir()  '다음파일명 확인
            End While
        Catch ex As Exception
            ' An error ends the listing, but rows already added stay in the list and are converted
            ' on this pass.
            ErrorLog_Write(ex, sFileName)
        End Try

    End Sub

    '전체데이터 Convert
    Public Sub AllData_Convert()
        Dim iCnt As Integer
        With lvwFactory.Items
            ' Rows are handled one at a time in list order; each row's steps finish before the
            ' next row starts.
            For iCnt = 0 To .Count - 1

                'busy flag SET.
                bWorking = True
                bOnError = False
                Err.Clear()

                '1. 변환대상 유저이면 변환수행 설정 조건 체크
                If .Item(iCnt).SubItems(col_Convert).Text = "Y" Then

                    ' Counters and connection fields are reset so that values left by the previous
                    ' customer cannot reach this one.
                    iInsertCount = 0
                    iUpdateCount = 0
                    iDeleteCount = 0
                    iDataCount = 0
                    iToday = Now

                    sdbID = ""
                    sdbPWD = ""
                    sdbType_Source = ""
                    sdbHost_Source = ""
                    sdbName_Source = ""
                    srcConnString = ""
                    destConnString = ""
                    strSql = ""
                    sSqlCar = ""
                    sSqlPlan = ""
                    sSqlShipment = ""
                    sSqlInvoice = ""
                    sSqlBatcher = ""

                    ' Used as the customer label in every trace and error log line written during
                    ' this row.
                    sValrorioUserName = .Item(iCnt).SubItems(col_UserName).Text

                    TraceLog_Write("", "")
                    ConvertResult_Display("cStart", sValrorioUserName)
                    '**** 전체 제품 화물 실행건수 *********
                    'Car(제품)
                    'Car(제품) : 고객정보  Cursor...
                    'sUserIni : UserConfig\고객-공장 명으로 저장된 파일명.

                    Dim sUserIni As String = .Item(iCnt).Text
                    ' Fills the interval, the target and source connection strings, LastUpdate and
                    ' the customer codes from this row's INI file.
                    dbInfo_Read(sUserIni)

                    '제품정보 Convert
                    If bWorking = True Then
                        ' Car runs whenever bWorking is set. Each later step also requires that no
                        ' earlier step called ErrorLog_Write, so one failure skips the rest of
                        ' this customer.
                        Car_Convert()
                    End If

                    '화물 convert
                    If bOnError = False And bWorking = True Then
                        Plan_Convert()
                    End If


                    '화물정보 convert
                    If bOnError = False And bWorking = True Then
                        Shipment_Convert()
                    End If


                    '송장정보 Convert
                    If bOnError = False And bWorking = True Then
                        Invoice_Convert()
                    End If


                    '배처정보 Convert
                    If bOnError = False And bWorking = True Then
                        Batcher_Convert()
                    End If
                    ' Clears the error text so the next customer does not start with this one's
                    ' message.
                    sErrMsgPrev = ""

                    ConvertResult_Display("cEnd", sValrorioUserName)

                    '***** 마지막 변환일시 변경로직 ******
                    If sToday <> sPrevDay Then
                        ' Runs only on a day's first pass, because sPrevDay is updated after
                        ' AllData_Convert returns.
                        IniValue_Set("Common", "LastUpdate", Now.ToString("yyyy-MM-dd"), sUserIniFile)
                    End If
                End If

                ' A step that cleared bWorking stops the remaining customers for this pass, not
                ' just the current one.
                If bWorking = False Then Exit Sub

                bWorking = False
                bOnError = False

            Next iCnt
        End With

    End Sub

#End Region


#Region "Convert : Foxpro --> SqlServer"
    ''' <summary>
    ''' Prepares a FoxPro source by deleting the .dbf files in the source folder and then running
    ''' Fox2Plus.exe from the application folder. This happens at most once per ValrorioConvert
    ''' pass.
    ''' </summary>
    Private Sub Convert_Fox2Plus()
        'Foxpro -> SqlServer 변환. >> foxpro(D/B) : 기존폴더에 SqlServer화일(DBF) 갱신
        Dim sDestFileName As String
        Dim iShellRtn As Long
        Dim strFile As String
        Dim strExecute As String

        ' Set after a successful run and cleared at the start and end of ValrorioConvert.
        If bSourceConverted = True Then Exit Sub

        Try
            'Access(대상폴더/*.dbf) 삭제 : Mass Copy(파일전송) Object-SqlServer 화일(DBF) Source : foxpro(DB) 기존화일구조 : conv_ + (대상폴더-1 Level) Copy From
            ' Only the dBase tables go; an empty Host names no folder, and nothing is deleted.
            strFile = sdbHost_Source & "\*.dbf"
            strFile = If(sdbHost_Source = "", "", Dir(strFile))
            While strFile <> ""
                sDestFileName = sdbHost_Source & "\" & strFile
                My.Computer.FileSystem.DeleteFile(sDestFileName)
                strFile = Dir()
            End While

            'Foxpro 변환. : Fox2Plus.exe Exec.(Fox->SqlServer 변환프로그램)
            strExecute = sAppPath & "\Fox2Plus.exe"
            ' With Wait set, Shell blocks and returns 0 once the program has ended. Any other
            ' value is logged, and bSourceConverted stays False, so the next source open in the
            ' pass tries again.
            iShellRtn = Shell(strExecute, AppWinStyle.Hide, True)

            If iShellRtn = 0 Then
                bSourceConverted = True

                'Foxpro->Plus 변환 대기시간.....
                Thread.Sleep(3000)
            Else
                TraceLog_Write("D/B변환", sdbType_Source, iShellRtn, "D/B변환 프로그램 실행 오류")
            End If
        Catch ex As Exception
            ErrorLog_Write(ex, sdbType_Source)
        End Try
    End Sub
#End Region


#Region "DB Business Rule"

    ''' <summary>
    ''' Returns True only when a new client-side connection is open. Errors are logged with the
    ''' password masked, set bOnError and make the function return False.
    ''' </summary>
    Public Function srcDB_Open(ByVal sConnString As String) As Boolean
        Dim strFile As String = ""
        '외부DB접속

        Dim bDbOpen As Boolean = False
        srcDBConn = New ADODB.Connection

        Try
            ' For FoxPro30 the conversion runs first. The open then fails without any log entry,
            ' returning False, when the file named by dbName is missing from the Host folder.
            If sdbType_Source = db_FoxPro30 Then
                Convert_Fox2Plus()
                strFile = Dir(sdbHost_Source & "\" & sdbName_Source)
                If strFile = "" Then Exit Function
            End If

            If srcDBConn.State = ADODB.ObjectStateEnum.adStateClosed Then
                Console.WriteLine(ConnString_Mask(sConnString))

                ' Recordsets opened on this connection use client-side cursors.
                srcDBConn.CursorLocation = CursorLocationEnum.adUseClient
                srcDBConn.Open(sConnString)

                If srcDBConn.State = ADODB.ObjectStateEnum.adStateOpen Then
                    bDbOpen = True
                End If
            Else
                bDbOpen = True
            End If
        Catch ex As Exception
            ErrorLog_Write(ex, ConnString_Mask(sConnString))
        End Try

        Return bDbOpen
    End Function

    ''' <summary>
    ''' Does nothing when there is no connection or it is already closed. Otherwise it closes the
    ''' connection and drops the reference, so the next srcDB_Open starts with a new object.
    ''' </summary>
    Public Sub srcDB_Close()
        If srcDBConn Is Nothing Then Exit Sub

        Try
            If Not srcDBConn.State = ADODB.ObjectStateEnum.adStateClosed Then
                srcDBConn.Close()
                srcDBConn = Nothing
            End If
        Catch ex As Exception
            ErrorLog_Write(ex, "원본 Database Close")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without logging when the source connection is missing or not open. Any earlier
    ''' recordset is closed first, so srcRst holds at most one open recordset.
    ''' </summary>
    Public Function srcRst_Open(ByVal sSql As String) As Boolean
        Dim bRst As Boolean = False
        If srcDBConn Is Nothing Then Exit Function
        If Not srcDBConn.State = ADODB.ObjectStateEnum.adStateOpen Then Exit Function

        Try
            If Not srcRst Is Nothing Then
                If (Not srcRst.State = ADODB.ObjectStateEnum.adStateClosed) Then
                    srcRst.Close()
                    srcRst = Nothing
                End If
            End If

            srcRst = New ADODB.Recordset
            srcRst.CursorLocation = CursorLocationEnum.adUseClient
            srcRst.Open(sSql, srcDBConn)

            bRst = True
        Catch ex As Exception
            ErrorLog_Write(ex, sSql)
        End Try

        Return bRst
    End Function

    ''' <summary>
    ''' Does nothing unless the source connection is open.
    ''' </summary>
    Public Sub srcRst_Close()
        If srcDBConn Is Nothing Then Exit Sub
        If Not srcDBConn.State = ADODB.ObjectStateEnum.adStateOpen Then
            Exit Sub
        End If

        Try
            srcRst.Close()
            srcRst = Nothing
        Catch ex As Exception
            ErrorLog_Write(ex, "Source Database Close")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as srcDB_Open for the target database, without the FoxPro
    ''' preparation; the result is left in destDBConn.
    ''' </summary>
    Public Function destDB_Open(ByVal sConnString As String) As Boolean
        '대상 Database 접속...

        Dim bDbOpen As Boolean = False
        destDBConn = New ADODB.Connection

        Try
            If destDBConn.State = ADODB.ObjectStateEnum.adStateClosed Then
                Console.WriteLine(ConnString_Mask(sConnString))

                destDBConn.CursorLocation = CursorLocationEnum.adUseClient
                destDBConn.Open(sConnString)

                If destDBConn.State = ADODB.ObjectStateEnum.adStateOpen Then
                    bDbOpen = True
                End If
            Else
                bDbOpen = True
            End If
        Catch ex As Exception
            ErrorLog_Write(ex, ConnString_Mask(sConnString))
        End Try

        Return bDbOpen
    End Function

    Public Sub destDB_Close()
        If destDBConn Is Nothing Then Exit Sub

        Try
            If Not destDBConn.State = ADODB.ObjectStateEnum.adStateClosed Then
                destDBConn.Close()
                destDBConn = Nothing
            End If
        Catch ex As Exception
            ErrorLog_Write(ex, "Valrorio Database Close")
        End Try
    End Sub

    '접속문자열의 비밀번호를 가려서 기록용 문자열로 만듦.
    Private Function ConnString_Mask(ByVal sConnString As String) As String
        If sConnString Is Nothing Then Return sConnString
        ' Used for console and error log lines, for example "User ID=a;Password=x;" becomes "User
        ' ID=a;Password=****;"; a Nothing input is returned unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(sConnString, "(Password|PWD)=[^;]*", "$1=****", _
                                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

#End Region


    ''' <summary>
    ''' Loads settings for one customer. Config.ini supplies the pass interval, admin contacts and
    ''' the target string from its Database section. UserConfig\&lt;sUserIni&gt;.ini supplies
    ''' LastUpdate, the codes and the source string. Errors are logged under the file's short name.
    ''' </summary>
    Public Sub dbInfo_Read(ByVal sUserIni As String)
        Dim retStr As String = ""

        Try
            'Config.ini 파일 JalteVia Section 읽기
            'DataConvert 주기
            iConvertInterval = CInt(Val(IniValue_Get("Common", "ConvertInterval", "", sIniFilename)))
            If iConvertInterval > 60 Then
                iConvertInterval = 60
            End If
            If iConvertInterval <= 0 Then
                iConvertInterval = 30
            End If
            iConvertInterval = iConvertInterval * 1000

            sAdminEMail = IniValue_Get("관리자", "EMail", "", sIniFilename)
            'Config.ini 파일 Administrator Section 읽기
            'EMail Address
            sAdminTelNum = IniValue_Get("관리자", "휴대폰", "", sIniFilename)
            'Admin Telephon Num.

            'targetDB(sqlserver)
            '1.	target DB(SqlServer) 접속 = > Source DB : File(DBF).
            '2.	작업DB Alter (Set Database=Valrorio)

            'Source, Destination DB info 읽기.
            'Plus DB
            destConnString = ConnectionString_Get("Target", sIniFilename, "Database")
            ' Fills empty catalog, user and password fields of the target string with fixed
            ' values. Only the exact empty forms such as "initial catalog=;" match, so fields the
            ' INI already filled are left alone.
            destConnString = destConnString. _
                                Replace("initial catalog=;", "initial catalog=Valrorio;"). _
                                Replace("User ID=;", "User ID=valrorio_User;"). _
                                Replace("Password=;", "Password=YOUR_PASSWORD;")

            'Target ConnectionString

            ' Import User : Plus 
            sUserIniFile = sAppPath & "\UserConfig\" & sUserIni & ".ini"
            ' The customer's own LastUpdate, which AllData_Convert writes. Separators are dropped, so
            ' yyyy-MM-dd or yyyy/MM/dd becomes yyyyMMdd.
            dLastUpdate = IniValue_Get("Common", "LastUpdate", "", sUserIniFile).Replace("-", "").Replace("/", "")
            ' Val yields 0 for a missing or non-numeric code, so such customers get code 0 rather
            ' than an error.
            valrorioCustCode = CInt(Val(IniValue_Get("고객정보", "고객코드", "", sUserIniFile)))
            valrorioFactCode = CInt(Val(IniValue_Get("고객정보", "공장코드", "", sUserIniFile)))
            'Source ConnectionString
            srcConnString = ConnectionString_Get("Source", sUserIniFile, "Database")
        Catch ex As Exception
            ErrorLog_Write(ex, sUserIni)
        End Try
    End Sub

    '## 대상DB별 Connection String 가져오기
    '1. 대상DB(Target)
    Public Function ConnectionString_Get(ByVal sType As String, _
                                ByVal sIniFile As String, _
                                ByVal sSection As String, _
                                Optional ByVal sDefaultConnString As String = "") As String
        ' On an exception, the logged error leaves the caller with sDefaultConnString, or an empty
        ' string when no default is given.
        Dim sRtnConnString As String = sDefaultConnString
        Dim sdbType As String = ""
        Dim sdbHost As String = ""
        Dim sdbName As String = ""
        Dim sDbSection As String = ""
        Dim sValue As String = ""

        Try
            'sDbSection = "Database" : AppConfig = "Database", UserConfig = "고객정보" Section.
            '1) dbType(Access, MsSql, Oracle, FoxPro30)
            sValue = IniValue_Get(sSection, "dbType", "", sIniFile)
            If sValue <> "" Then sdbType = sValue
            '2) Host(Database 서버 or File Dir) : 변환이 필요한 원본 Database(*.mdb, *.dbf) 폴더명 
            sValue = IniValue_Get(sSection, "Host", "", sIniFile)
            If sValue <> "" Then sdbHost = sValue
            ' Date tokens in Host and dbName let a source point at a folder or file named for the
            ' day, such as a folder ending in #yyyyMMdd#.
            sdbHost = DateFormat_Replace(sdbHost)
            '3) dbName.(Database이름, 없으면 Null)
            sValue = IniValue_Get(sSection, "dbName", "", sIniFile)
            If sValue <> "" Then sdbName = sValue
            sdbName = DateFormat_Replace(sdbName)

            Select Case sType
                Case "Target"
                    sdbType_Target = sdbType
                    sdbHost_Target = sdbHost
                    sdbName_Target = sdbName
                ' For a source, each empty INI value falls back to the current global, and each
                ' non-empty one replaces it, so both always match the string built below.
                Case "Source"
                    If sdbType <> "" Then
                        sdbType_Source = sdbType
                    Else
                        sdbType = sdbType_Source
                    End If
                    If sdbHost <> "" Then
                        sdbHost_Source = sdbHost
                    Else
                        sdbHost = sdbHost_Source
                    End If
                    If sdbName <> "" Then
                        sdbName_Source = sdbName
                    Else
                        sdbName = sdbName_Source
                    End If
            End Select

            '4) ID
            sValue = IniValue_Get(sSection, "ID", "", sIniFile)
            If sValue <> "" Then sdbID = sValue
            '5) Pwd
            sValue = IniValue_Get(sSection, "Pwd", "", sIniFile)
            If sValue <> "" Then sdbPWD = sValue

            '2. 대상DB(Source)
            Select Case sdbType
                Case db_MsSql
                    sRtnConnString = "Provider=sqloledb;Data Source=" & _
                                     sdbHost & ";initial catalog=" & sdbName & ";User ID=" & _
                                     sdbID & ";Password=" & sdbPWD & ";"
                Case db_Oracle
                    sRtnConnString = "Provider=OraOLEDB.Oracle;Data Source=" & _
                                     sdbHost & ";User ID=" & _
                                     sdbID & ";Password=" & sdbPWD & ";"
                Case db_Access
                    'Microsoft.Jet.OLEDB.4.0
                    sRtnConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sdbHost & "\" & sdbName & ";"
                Case db_FoxPro30
                    ' FoxPro30 and DB4 both open the Host folder through Jet as dBase IV tables,
                    ' so the table itself has to be named in the SQL.
                    sRtnConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sdbHost & ";Extended Properties=dbase IV;"
                Case db_DB4
                    'Microsoft.Jet.OLEDB.4.0
                    sRtnConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sdbHost & ";Extended Properties=dbase IV;"
                Case Else
                    sRtnConnString = "Provider=sqloledb;Data Source=" & _
                                     sdbHost & ";initial catalog=" & sdbName & ";User ID=" & _
                                     sdbID & ";Password=" & sdbPWD & ";"
            End Select
        Catch ex As Exception
            ErrorLog_Write(ex, sIniFile)
        End Try
        Return sRtnConnString
    End Function

    ' AppPath\설정INI화일 Open및 설정값 Read
    Public Function IniValue_Get(ByVal sSection As String, _
                                    ByVal sKey As String, _
                                    ByVal sDefault As String, _
                                    ByVal sFilename As String) As String

        ' Returns sDefault when the key or file is missing, and an empty string when an error is
        ' logged.
        Dim Ret As Integer
        Dim iniValue As String = ""
        Dim sValue As String = ""
        Dim iPos As Integer

        Try
            iniValue = Space(2048)
            ' The value is written into a 2048-character buffer of spaces, ended by a null, so
            ' longer values are cut short.
            Ret = GetPrivateProfileString(sSection, sKey, sDefault, iniValue, Len(iniValue), sFilename)

            ' Dropping the nulls and trimming removes the padding, leaving only the value text.
            sValue = Trim(iniValue.ToString.Replace(vbNullChar, ""))
            If Not sValue Is Nothing Then
                ' Cuts at the last semicolon to remove a trailing remark: "abc ;note" gives "abc
                ' ". A string such as "a=1;b=2;" loses only what follows its final semicolon, and
                ' a semicolon in the first position is kept.
                iPos = sValue.LastIndexOf(";")
                If iPos > 0 Then
                    sValue = Left(sValue, iPos)
                End If
            Else
                Console.WriteLine("설정값이 없음")
            End If
        Catch ex As Exception
            ErrorLog_Write(ex, iniValue)
        End Try

        Return sValue
    End Function

    '년월일관련 문자열을 해당일의 날짜로 변환해주는 기능.
    Public Function DateFormat_Replace(ByVal sSql As String) As String
        ' Tokens must be written exactly, including both # marks. For example, a Host of
        ' D:\Data\#yyMMdd# becomes the folder named with iToday's six-digit year, month and day.
        sSql = sSql.Replace("#yyyyMMdd#", iToday.ToString("yyyyMMdd"))
        sSql = sSql.Replace("#yyyy-MM-dd#", iToday.ToString("yyyy-MM-dd"))
        sSql = sSql.Replace("#yyyy/MM/dd#", iToday.ToString("yyyy/MM/dd"))
        sSql = sSql.Replace("#yyMMdd#", iToday.ToString("yyMMdd"))
        sSql = sSql.Replace("#yy-MM-dd#", iToday.ToString("yy-MM-dd"))
        sSql = sSql.Replace("#yy/MM/dd#", iToday.ToString("yy/MM/dd"))

        Return sSql
    End Function

    ' AppPath\설정INI화일 Open및 설정값 Write
    Public Function IniValue_Set(ByVal sSection As String, _
                                    ByVal sKey As String, _
                                    ByVal sIniValue As String, _
                                    ByVal sFilename As String) As Boolean
        Dim bRet As Boolean = False
        Dim lRet As Integer
        Dim sKeyValue As String = ""

        ' Built only so a failed write can be logged with its section, key, value and file.
        sKeyValue = "[" & sSection & "] " & sKey & "=" & sIniValue & " : iniFileName=" & sFilename
        Try
            '변경사항 Save
            lRet = WritePrivateProfileString(sSection, sKey, sIniValue, sFilename)
            '정상 Return : 1, Error : 0
            If lRet = 1 Then bRet = True

        Catch ex As Exception
            ErrorLog_Write(ex, sKeyValue)
        End Try

        Return bRet
    End Function

    '## 변환Result 화면에 상황표시
    '꼭 필요한 입력 항목 : sCode(변환 대상코드)
    Public Sub ConvertResult_Display(ByVal sCode As String, _
                                     Optional ByVal sDesc As String = "")

        Dim sLogValue As String = "" '입력'수정'삭제 건수

        Try
            ' cStart and cEnd reset the counters and log the marker. Step names log the counts
            ' gathered since the last reset. Any other code writes nothing.
            Select Case sCode
                Case "cStart", "cEnd" '대상별 변환시작. tracelog에 기록

                    iDataCount = 0
                    iInsertCount = 0
                    iUpdateCount = 0
                    iDeleteCount = 0

                    TraceLog_Write(sCode, sDesc)
                Case "Car", "Plan", "Shipment", "Invoice", "Batcher" '단계별 변환 건수. tracelog에 기록
                    sLogValue = "전체:" & iDataCount & " 입력:" & iInsertCount & " 수정:" & iUpdateCount & " 삭제:" & iDeleteCount
                    TraceLog_Write(sDesc, sLogValue)
                ' ErrorLog_Write's calls normally land here, so they only refresh iToday and pump
                ' messages.
                Case Else
            End Select

            ' Runs for every code, so the date tokens of later INI reads follow the current time.
            iToday = Now
            Application.DoEvents()
        Catch ex As Exception
            ErrorLog_Write(ex, sLogValue)
        End Try
    End Sub

    Public Sub LogFile_Delete()
        Dim iLoop As Integer
        Dim iDelFlag As Integer
        Dim iBackupTerm As Integer
        Dim sRefFileName As String = ""
        Dim sRefDay As String = ""
        Dim sChkFileName As String = ""
        Dim dRefDay As DateTime
        Dim sLogPath As String = ""
        Dim sFullFilename As String = ""

        ' Deletion happens only when Log/Delete is 1, which is also the default.
        iDelFlag = CInt(Val(IniValue_Get("Log", "Delete", "1", sIniFilename)))
        If iDelFlag <> 1 Then Exit Sub '1 : Auto Delete, 0 : 미삭제.

        iBackupTerm = CInt(Val(IniValue_Get("Log", "BackupTerm", "30", sIniFilename)))
        ' The term has a floor of seven days: a BackupTerm of 3 keeps seven days, and the default
        ' keeps thirty.
        If iBackupTerm < 7 Then iBackupTerm = 7

        dRefDay = DateAdd(DateInterval.Day, iBackupTerm * -1, Now)
        sRefDay = dRefDay.ToString("yyyy-MM-dd")

        '***** Trace Log File *****
        '1. log화일명 날짜에 해당하는 File 지우기
        sLogPath = tlLogFile.CustomLocation
        sRefFileName = tlLogFile.CustomLocation & "\" & tlLogFile.BaseFileName & "-" & sRefDay & ".log"
        sChkFileName = Dir(tlLogFile.CustomLocation & "\*.log")
        '화일명 : sData-log일자 와 sRefFileName(log화일명)과 부재교환.
        For iLoop = 1 To 2
            While sChkFileName <> ""
                sFullFilename = sLogPath & "\" & sChkFileName
                ' Full paths are compared as strings. Names share the folder and base-name prefix,
                ' so the yyyy-MM-dd part decides, and a file dated before the reference day sorts
                ' lower and is deleted.
                If sFullFilename < sRefFileName Then
                    My.Computer.FileSystem.DeleteFile(sFullFilename)
                End If
                sChkFileName = Dir()
            End While

            '***** Error Log File *****
            sLogPath = tlErrLogFile.CustomLocation
            sRefFileName = tlErrLogFile.CustomLocation & "\" & tlErrLogFile.BaseFileName & "-" & sRefDay
            sChkFileName = Dir(tlErrLogFile.CustomLocation & "\*.log")
        Next iLoop

    End Sub

    '## Log 기록 ##
    'sErrDesc:MS에러, sErrMsg:valrorioMsg, sLogValue:레코드관련, sLogStep : 작업단계(고객명/공장명/변환단계)
    Public Sub TraceLog_Write(ByVal sLogStep As String, Optional ByVal sLogValue As String = "", Optional ByVal iErrCode As Integer = 0, Optional ByVal sErrDesc As String = "")
        Dim sTimeFormat As String
        Dim sRtnValue As String
        Dim dToday As Date

        ' With logging off, nothing is written at all, including the error copy below.
        If bLogUse = False Then Exit Sub

        '---------------------------------
        '로그화일은 매일 Archive 하여 주어야 한다.
        '---------------------------------
        dToday = Now
        sTimeFormat = dToday.ToString("yyyy-MM-dd HH:mm:ss")
        ' Each line is the time, a tab and the step, then a tab and the value when one is given.
        sRtnValue = sTimeFormat & vbTab & sLogStep
        If sLogValue <> "" Then
            sRtnValue = sRtnValue & vbTab & sLogValue
        End If

        If sLogStep = "" Then '빈줄 표시.
            Debug.Print("")
            tlLogFile.WriteLine("")
        Else
            Debug.Print("")
            tlLogFile.WriteLine(sRtnValue, "Trace")
        End If

        '---------------------------------
        '에러 발생시 로그화일 : Error Logfile Backup
        '---------------------------------
        If iErrCode <> 0 Then
            tlLogFile.WriteLine("")
            tlErrLogFile.WriteLine("")
            sRtnValue = sTimeFormat & vbTab & sValrorioUserName & " : (" & iErrCode & ") " & sErrDesc
            Debug.Print(sRtnValue)

            tlLogFile.WriteLine(sRtnValue, "ErrMsg")
            tlErrLogFile.WriteLine(sRtnValue, "ErrMsg")
        End If

        Application.DoEvents()
    End Sub

    Public bTraceLogDisplay As Boolean = False
    Public bSourceConverted As Boolean = False

    Public Sub ErrorLog_Write(ByVal ex As Exception, Optional ByVal sLogValue As String = "")
        ' Set before anything else, so AllData_Convert skips the customer's remaining steps even
        ' if the logging below throws.
        bOnError = True

        Dim lStart As Long
        Dim lTermin As Long
        Dim sFoundText As String
        Dim sTimeFormat As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        Dim sErrMsgOne As String
        ' Drops the text after the ") " of the first ") 파일" marker up to the first ".vb:줄" marker,
        ' or drops everything after that ") " when the second marker is absent.
        lStart = InStr(ex.ToString, "")
        If lStart <= 0 Then lStart = 1
        sFoundText = ex.ToString.Substring(lStart - 1)
        lStart = InStr(sFoundText, ") 파일")
        lTermin = InStr(sFoundText, ".vb:줄")
        If lStart > 0 Then
            If lTermin > 0 Then
                sFoundText = sFoundText.Remove(lStart + 1, lTermin - lStart - 1)
            Else
                sFoundText = sFoundText.Remove(lStart + 1)
            End If
        End If

        tlErrLogFile.WriteLine("")
        tlLogFile.WriteLine("")
        sErrMsgOne = sTimeFormat & vbTab & sValrorioUserName & " : " & sFoundText

        Debug.Print("ErrPos" & vbTab & sErrMsgOne)
        tlErrLogFile.WriteLine(sErrMsgOne, "ErrPos")
        tlLogFile.WriteLine(sErrMsgOne, "ErrPos")
        sErrMsg = sErrMsgOne

        ' ### 발생일자 함께 표시.
        sErrMsgOne = sTimeFormat & vbTab & sValrorioUserName & " : (" & Err.Number & ") " & Err.Description
        Debug.Print("ErrMsg" & vbTab & sErrMsgOne)
        tlErrLogFile.WriteLine(sErrMsgOne, "ErrMsg")
        ' Without an extra value, the blank line that ends the entry goes into the trace log here
        ' instead of after the value line.
        If sLogValue = "" Then
            sErrMsgOne += vbCrLf
        End If
        tlLogFile.WriteLine(sErrMsgOne, "ErrMsg")
        sErrMsg = sErrMsg & vbNewLine & sErrMsgOne

        ' Keeps the full message after this call; AllData_Convert clears it when a customer ends.
        sErrMsgPrev = sErrMsg

        'Log File Write
        If sLogValue <> "" Then
            sErrMsgOne = sTimeFormat & vbTab & sValrorioUserName & " : " & sLogValue
            Debug.Print("ErrVal" & vbTab & sErrMsgOne)
            tlErrLogFile.WriteLine(sErrMsgOne, "ErrVal")
            tlLogFile.WriteLine(sErrMsgOne & vbCrLf, "ErrVal")
            sErrMsg = sErrMsg & vbNewLine & sErrMsgOne
        End If

        ' The same number and description are echoed to the console, for example when the service
        ' is run interactively.
        Console.WriteLine("(" & Err.Number & ") " & Err.Description)

        '### Program control 없음
        ConvertResult_Display("")

        '### 에러 알림 표시를 켬
        ConvertResult_Display(Err.Description, "*(" & Err.Number & ")*")
        ' This call, like the two before it, falls to ConvertResult_Display's Case Else unless the
        ' description equals one of its codes.
        ConvertResult_Display("")
    End Sub

End Module
