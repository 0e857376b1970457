' Copies plan rows from a configured source query into the destination wPlan table for the current
' valrorioCustCode and valrorioFactCode. New keys are inserted, changed rows are updated and rows
' that no longer appear are deleted. Plan_Convert drives the run: Plan_Convert_Init loads
' counters, the connection string and the SQL, then Plan_DelCheck_Init flags every destination row
' dated today or later with DelCheck 'Y'. Plan_Convert_Detail then runs once per source row,
' reading it into the module-level fields, looking up its key (PlanDate, PlanNo) in wPlan and
' handing it to Plan_Convert_Insert or Plan_Convert_Update, both of which clear the flag.
' Plan_DelCheck_Finalize removes whatever is still flagged, so the order flag, convert, finalize
' must be kept.
Option Strict Off
Option Explicit On
Imports ADODB
Module modConvertPlan

    '*******************************************************************************************
    '1. 한 건의 레코드셋을 읽어온다.
    '2. 테이블 칼럼에 해당하는 원시 데이타를 변수로 읽어온다.
    '3. 신데이타 모듈 테이블에서 현재 처리할 키에 해당하는 데이타가 존재하는지 검사한다.
    '4. 이상이 없으면 DB에 Insert or Update 한다.
    '*******************************************************************************************
    'Primary Key
    Private sPlanDate As String
    Private iPlanNo As Integer
    'Field
    Private sOrderNo As String
    Private sShipDate As String
    Private sCustCode As String
    Private sCustName As String
    Private sSiteCode As String
    Private sSiteName As String
    Private sItemCode As String
    Private sItemName As String
    ''' <summary>
    ''' Held as Single, so a fractional source quantity such as 2.5 is kept rather than rounded.
    ''' </summary>
    Private iPlanRuve As Single

    Private sAppendDate As String
    Private sEditDate As String
    Private sDelCheck As String

    ''' <summary>
    ''' Source connection string for this conversion, set by Plan_Convert_Init and opened by
    ''' Plan_Convert.
    ''' </summary>
    Private PlanConnString As String

    '******************************************************************************************
    'Function	:  Plan_Convert
    'Parameter	:  None
    'return		:  None
    'Description	:  Convert RecordSet
    '******************************************************************************************
    Public Sub Plan_Convert()

        sProcessStep = "예정데이터 변환"

        ' An error left by an earlier step stops this conversion before anything is initialised or
        ' opened.
        If bOnError = True Then GoTo GotoCleanup

        Call Plan_Convert_Init()

        If bOnError = True Or bWorking = False Then GoTo GotoCleanup

        ' With no configured query nothing has been opened yet, so the sub exits directly without
        ' cleanup or result display.
        If sSqlPlan = "" Then Exit Sub

        ' A failure to open the source connection also exits directly; later failures go through
        ' GotoCleanup so the objects already opened are closed.
        If srcDB_Open(PlanConnString) = False Then Exit Sub
        If srcRst_Open(sSqlPlan) = False Then GoTo GotoCleanup
        If destDB_Open(destConnString) = False Then GoTo GotoCleanup

        ' One Recordset object is reused for every row; Plan_Convert_Detail opens and closes it
        ' for each key lookup.
        destRst = New Recordset

        ' Flagging must happen before the loop, because each converted row clears its own flag and
        ' Finalize deletes the rest.
        Call Plan_DelCheck_Init()

        Try
            Do Until srcRst.EOF

                ' Checked for each row, so an error or a stop request ends the loop early; jumping
                ' to GotoCleanup also skips Plan_DelCheck_Finalize.
                If bOnError = True Or bWorking = False Then GoTo GotoCleanup

                Call Plan_Convert_Detail()

                ' Lets pending window messages run between rows so the UI stays responsive during
                ' a long conversion.
                Application.DoEvents()

                srcRst.MoveNext()
            Loop
        Catch ex As Exception
            'Error
            Call ErrorLog_Write(ex, "")
        End Try
        ' A failed run deletes nothing: rows that it did not clear may still be in the source.
        If bOnError = False Then Call Plan_DelCheck_Finalize()

GotoCleanup:

        Call srcRst_Close()
        Call srcDB_Close()
        destRst = Nothing
        Call destDB_Close()


        ' Results are shown only for a run that finished without error and was not stopped.
        If bOnError = True Or bWorking = False Then Exit Sub
        '변환 결과를 출력한다.
        Call ConvertResult_Display("Plan", "예정")
    End Sub
    '******************************************************************************************
    'Function	:  Plan_Convert_Init
    'Parameter	:  None
    'return		:  None
    'Description	:  각종변수 초기화
    '******************************************************************************************
    Private Sub Plan_Convert_Init()

        'Variable Initialize
        iInsertCount = 0
        ' Counters are reset for each run so ConvertResult_Display reports only this conversion;
        ' iDeleteCount is later set by Plan_DelCheck_Finalize.
        iUpdateCount = 0
        iDeleteCount = 0
        iDataCount = 0

        'Source DB Connection String
        PlanConnString = ConnectionString_Get("Source", sUserIniFile, "Plan", srcConnString)

        'Configuration
        sSqlPlan = IniValue_Get("Plan", "Sql", "", sUserIniFile)

        '문자열변환
        sSqlPlan = DateFormat_Replace(sSqlPlan)

    End Sub

    Private Sub Plan_DelCheck_Init()
        Try
            ' Marks every wPlan row of this customer and factory dated today or later as a
            ' deletion candidate. PlanDate is compared as yyyyMMdd text, which sorts in date order
            ' because it is fixed-width digits. Rows dated before today are never flagged and so
            ' are never deleted by this run.
            strSql = "update wPlan " & _
                    " set DelCheck = 'Y' where valrorioCustCode = " & valrorioCustCode & _
                    " and valrorioFactCode = " & valrorioFactCode & _
                    " and PlanDate >= '" & iToday.ToString("yyyyMMdd") & "'"

            destDBConn.Execute(strSql)
        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try
    End Sub
    Private Sub Plan_DelCheck_Finalize()
        Try
            Select Case sdbType_Target
                Case db_Access
                    ' Access needs the "Delete wPlan.* From wPlan" form; other targets take
                    ' "Delete wPlan" followed directly by the where clause.
                    strSql = "Delete wPlan.*  From wPlan "
                Case Else
                    strSql = "Delete wPlan "
            End Select
            ' Uses the same customer, factory and date range as Plan_DelCheck_Init, so only rows
            ' flagged in this run and not cleared by an insert or update are removed.
            strSql = strSql & "where DelCheck = 'Y'" & _
                        " and valrorioCustCode = " & valrorioCustCode & _
                        " and valrorioFactCode = " & valrorioFactCode & _
                        " and PlanDate >= '" & iToday.ToString("yyyyMMdd") & "'"

            ' The second argument receives the number of rows the delete affected, which becomes
            ' the run's delete count.
            destDBConn.Execute(strSql, iDeleteCount)

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try
    End Sub
    '****************************************************************************
    'Function       :  Plan_Convert_Detail
    'Parameter      :  None
    'Return         :  None
    'Description    :  RecordSet Read & Get Source Data 
    '               :  Call Insert or Update SubRoutine
    '****************************************************************************

    Private Sub Plan_Convert_Detail()
        ' Every field is reset first, so a NULL column in this row yields "" or 0 rather than the
        ' previous row's value.
        Try

            'Primary Key
            sPlanDate = ""
            iPlanNo = 0
            'Field
            sOrderNo = ""
            sShipDate = ""
            sCustCode = ""
            sCustName = ""
            sSiteCode = ""
            sSiteName = ""
            sItemCode = ""
            sItemName = ""
            iPlanRuve = 0

            With srcRst

                If IsDBNull(.Fields("PlanDate").Value) = False Then
                    sPlanDate = Trim(.Fields("PlanDate").Value)
                    ' Dashes and slashes are stripped, so a value in yyyy-MM-dd or yyyy/MM/dd form
                    ' becomes yyyyMMdd, the shape the DelCheck range comparison expects.
                    sPlanDate = sPlanDate.Replace("-", "").Replace("/", "")
                End If

                If IsDBNull(.Fields("PlanNo").Value) = False Then
                    ' Val reads the leading number and ignores the rest, so "12A" gives 12 and
                    ' non-numeric text gives 0; the Double result is then converted to Integer.
                    iPlanNo = Val(Trim(.Fields("PlanNo").Value))
                End If

                If IsDBNull(.Fields("OrderNo").Value) = False Then
                    sOrderNo = Trim(.Fields("OrderNo").Value)
                End If

                If IsDBNull(.Fields("ShipDate").Value) = False Then
                    sShipDate = Trim(.Fields("ShipDate").Value)
                    sShipDate = sShipDate.Replace("-", "").Replace("/", "")
                End If

                If IsDBNull(.Fields("CustCode").Value) = False Then
                    sCustCode = Trim(.Fields("CustCode").Value)
                End If

                If IsDBNull(.Fields("CustName").Value) = False Then
                    ' The "(주)" marker is removed before trimming, so a name stored with it
                    ' compares equal to one stored without it.
                    sCustName = Trim(.Fields("CustName").Value.ToString().Replace("(주)", ""))
                End If

                If IsDBNull(.Fields("SiteCode").Value) = False Then
                    sSiteCode = Trim(.Fields("SiteCode").Value)
                End If

                If IsDBNull(.Fields("SiteName").Value) = False Then
                    sSiteName = Trim(.Fields("SiteName").Value.ToString().Replace("(주)", ""))
                End If

                If IsDBNull(.Fields("ItemCode").Value) = False Then
                    sItemCode = Trim(.Fields("ItemCode").Value)
                End If

                If IsDBNull(.Fields("ItemName").Value) = False Then
                    sItemName = Trim(.Fields("ItemName").Value)
                End If

                If IsDBNull(.Fields("PlanRuve").Value) = False Then
                    iPlanRuve = Val(Trim(.Fields("PlanRuve").Value))
                End If

            End With
            Application.DoEvents()


            Try
                '대상데이블에 Key에 해당하는 레코드가 존재하는지 검사한다.
                strSql = "select PlanDate, PlanNo, OrderNo, ShipDate, CustCode, CustName, " & _
                        "SiteCode, SiteName, ItemCode, ItemName, PlanRuve" & _
                        " from wPlan " & _
                            " where valrorioCustCode = " & valrorioCustCode & _
                            " and valrorioFactCode = " & valrorioFactCode & _
                            " and PlanDate = '" & SqlValue_Escape(sPlanDate) & "'" & _
                            " and PlanNo = " & iPlanNo

                ' Looks up the destination row by customer, factory, PlanDate and PlanNo; the
                ' selected columns are the ones Plan_Convert_Update compares.
                destRst.Open(strSql, destDBConn, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified)

                ' No matching row means a new key, so the row is inserted; otherwise Update
                ' decides whether anything changed.
                If destRst.EOF = True Then
                    Call Plan_Convert_Insert()
                Else
                    Call Plan_Convert_Update()
                End If

                ' Counted only when the lookup did not throw; failures inside Insert or Update are
                ' logged there and the row is still counted.
                iDataCount = iDataCount + 1

            Catch ex As Exception
                Call ErrorLog_Write(ex, strSql)
            End Try

            ' Closed after every row so the shared recordset can be reopened for the next key.
            destRst.Close()

        '신 데이타에 해당하는 자료가 존재하는지 확인한다.
        '해당 레코드가 있으면 Update, 없으면 Insert하고 다음레코드셋에서 자료를 가져온다.

        Catch ex2 As Exception
            'Error
            Call ErrorLog_Write(ex2, "")
        End Try
    End Sub
    '****************************************************************************
    'Function       :  Plan_Convert_Insert
    'Parameter      :  None
    'Return         :  None
    'Description    :  DB Insert
    '****************************************************************************
    Private Sub Plan_Convert_Insert()

        ' One timestamp serves as both AppendDate and EditDate.
        iUpdateTime = Now

        Try
            ' DelCheck is written as '' so the new row is not removed by Plan_DelCheck_Finalize.
            strSql = "insert into wPlan " & _
                    "(valrorioCustCode, valrorioFactCode, PlanDate, PlanNo, OrderNo, ShipDate, " & _
                    "CustCode, CustName, SiteCode, SiteName, ItemCode, ItemName, PlanRuve, " & _
                    "AppendDate, EditDate, DelCheck)" & _
                    " values (" & valrorioCustCode & ", " & valrorioFactCode & ", '" & SqlValue_Escape(sPlanDate) & "', " & _
                    iPlanNo & ", '" & SqlValue_Escape(sOrderNo) & "', '" & SqlValue_Escape(sShipDate) & "', '" & _
                    SqlValue_Escape(sCustCode) & "', '" & SqlValue_Escape(sCustName) & "', '" & SqlValue_Escape(sSiteCode) & "', '" & SqlValue_Escape(sSiteName) & "', '" & _
                    SqlValue_Escape(sItemCode) & "', '" & SqlValue_Escape(sItemName) & "', " & iPlanRuve & ", '" & _
                    iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '')"

            destDBConn.Execute(strSql)
            ' Incremented only after Execute returns, so a failed insert is logged but not
            ' counted.
            iInsertCount = iInsertCount + 1

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try

    End Sub
    Private Sub Plan_Convert_Update()

        iUpdateTime = Now

        Try

            ' Both sides are concatenated in the same column order, with numbers turned into text
            ' by &; with PlanNo 7 and PlanRuve 2.5 the source string holds ...7... and ends in
            ' 2.5.
            srcCompareString = sPlanDate & iPlanNo & sOrderNo & sShipDate & sCustCode & sCustName & sSiteCode & sSiteName & sItemCode & sItemName & iPlanRuve
            With destRst
                ' Destination text is trimmed the same way as the source values, so padded stored
                ' text still compares equal; a NULL reads as "", as it does in the source.
                destCompareString = Trim(.Fields("PlanDate").Value & "") & .Fields("PlanNo").Value & Trim(.Fields("OrderNo").Value & "") & _
                                    Trim(.Fields("ShipDate").Value & "") & Trim(.Fields("CustCode").Value & "") & Trim(.Fields("CustName").Value & "") & _
                                    Trim(.Fields("SiteCode").Value & "") & Trim(.Fields("SiteName").Value & "") & Trim(.Fields("ItemCode").Value & "") & _
                                    Trim(.Fields("ItemName").Value & "") & .Fields("PlanRuve").Value
            End With

            ' An unchanged row only has its DelCheck flag cleared, leaving EditDate and
            ' iUpdateCount untouched.
            If srcCompareString = destCompareString Then
                strSql = "update wPlan set DelCheck = '' " & _
                    " where valrorioCustCode = " & valrorioCustCode & _
                    " and valrorioFactCode = " & valrorioFactCode & _
                    " and PlanDate = '" & SqlValue_Escape(sPlanDate) & "'" & _
                    " and PlanNo = " & iPlanNo
            Else
                ' A changed row rewrites every non-key column, stamps EditDate and clears
                ' DelCheck; AppendDate and the key columns keep their values.
                strSql = "update wPlan set OrderNo = '" & SqlValue_Escape(sOrderNo) & "'" & _
                        ", ShipDate = '" & SqlValue_Escape(sShipDate) & "'" & _
                        ", CustCode = '" & SqlValue_Escape(sCustCode) & "'" & _
                        ", CustName = '" & SqlValue_Escape(sCustName) & "'" & _
                        ", SiteCode = '" & SqlValue_Escape(sSiteCode) & "'" & _
                        ", SiteName = '" & SqlValue_Escape(sSiteName) & "'" & _
                        ", ItemCode = '" & SqlValue_Escape(sItemCode) & "'" & _
                        ", ItemName = '" & SqlValue_Escape(sItemName) & "'" & _
                        ", PlanRuve = " & iPlanRuve & _
                        ", EditDate = '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                        ", DelCheck = ''" & _
                        " where valrorioCustCode = " & valrorioCustCode & _
                        " and valrorioFactCode = " & valrorioFactCode & _
                        " and PlanDate = '" & SqlValue_Escape(sPlanDate) & "'" & _
                        " and PlanNo = " & iPlanNo

                iUpdateCount = iUpdateCount + 1
            End If
            destDBConn.Execute(strSql)

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try

    End Sub

    '****************************************************************************
    'Function       :  SqlValue_Escape
    'Parameter      :  sValue
    'Return         :  String
    'Description    :  작은따옴표를 SQL 문자열용으로 변환
    '****************************************************************************
    Private Function SqlValue_Escape(ByVal sValue As String) As String
        ' Nothing is passed through unchanged; otherwise each single quote is doubled, so ab'c
        ' becomes ab''c inside a quoted SQL literal.
        If sValue Is Nothing Then Return sValue
        Return sValue.Replace("'", "''")
    End Function

End Module
