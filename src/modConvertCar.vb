' Copies car records from a source query into the target wCar table, scoped by valrorioCustCode
' and valrorioFactCode. Car_Convert first marks every scoped target row with DelCheck 'Y'. It then
' passes each source row to Car_Convert_Detail, which inserts the car or updates it by CarCode,
' and either path clears DelCheck. Rows still marked at the end are deleted. The current row's
' values travel between these procedures in module fields, and the insert, update, delete and data
' counters are shared with ConvertResult_Display.
Option Strict Off
Option Explicit On

Module modConvertCar

    ''' <summary>
    ''' These four fields hold the current source row's trimmed values and are read by
    ''' Car_Convert_Insert and Car_Convert_Update.
    ''' </summary>
    Private sCarCode As String
    Private sCarNumber As String
    Private sCarEmp As String
    Private sDriverName As String

    Private sAppendDate As String
    Private sEditDate As String

    ''' <summary>
    ''' Set by Car_Convert_Init and used to open the source database.
    ''' </summary>
    Private CarConnString As String

    '*************************************************************************************
    '* Procedure : Car_Convert
    '* Purpose   : ●--> 1. 차량 <Car>
    '*                  전체를 삭제후 재추가 방식이다.
    '*************************************************************************************
    Public Sub Car_Convert()

        sProcessStep = "차량정보 변환"

        ' A failure in an earlier step stops this conversion before anything is opened.
        If bOnError = True Then GoTo ExitRoutine

        Call Car_Convert_Init()

        If bOnError = True Or bWorking = False Then GoTo ExitRoutine

        ' An empty query, for example when the ini key is missing and the default "" is returned,
        ' means there is nothing to convert.
        If sSqlCar = "" Then Exit Sub

        If srcDB_Open(CarConnString) = False Then Exit Sub
        If srcRst_Open(sSqlCar) = False Then GoTo ExitRoutine

        If destDB_Open(destConnString) = False Then GoTo ExitRoutine

        ' One recordset object is reused for every row; Car_Convert_Detail opens and closes it per
        ' lookup.
        destRst = New ADODB.Recordset

        ' Marking must happen before the loop, because each matched or inserted row clears its own
        ' mark.
        Call Car_DelCheck_Init()

        Try

            Do Until srcRst.EOF

                ' Checked per row so a cancel or error stops the loop between rows.
                If bOnError = True Or bWorking = False Then GoTo ExitRoutine

                Call Car_Convert_Detail()

                ' Lets pending window messages run between rows so the form stays responsive.
                System.Windows.Forms.Application.DoEvents()

                srcRst.MoveNext()

            Loop

        Catch ex As Exception
            Call ErrorLog_Write(ex, "")
        End Try

        ' A failed run deletes nothing: rows that it did not clear may still be in the source.
        If bOnError = False Then Call Car_DelCheck_Finalize()

ExitRoutine:

        Call srcRst_Close()
        Call srcDB_Close()

        destRst = Nothing
        Call destDB_Close()


        ' Results are shown only after a complete, uncancelled run.
        If bOnError = True Or bWorking = False Then Exit Sub

        Call ConvertResult_Display("Car", "차량")
    End Sub

    Private Sub Car_Convert_Init()

        ' Counters are reset per run so the displayed totals cover only this conversion.
        iInsertCount = 0
        iUpdateCount = 0
        iDeleteCount = 0
        iDataCount = 0

        CarConnString = ConnectionString_Get("Source", sUserIniFile, "Car", srcConnString)

        ' The query comes from the Car section of the user ini file, and DateFormat_Replace
        ' rewrites it before use.
        sSqlCar = IniValue_Get("Car", "Sql", "", sUserIniFile)
        sSqlCar = DateFormat_Replace(sSqlCar)

    End Sub


    Private Sub Car_DelCheck_Init()

        Try
            ' Only rows of the current customer and factory are marked, so other scopes in wCar
            ' are untouched.
            strSql = "update wCar " & _
                     " set DelCheck = 'Y'" & _
                     " where valrorioCustCode = " & valrorioCustCode & _
                     " and valrorioFactCode = " & valrorioFactCode

            destDBConn.Execute(strSql)

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try

    End Sub

    Private Sub Car_DelCheck_Finalize()

        Try
            ' Access needs the "Delete wCar.* From wCar" form, while other engines accept "Delete
            ' wCar".
            Select Case sdbType_Target
                Case db_Access

                    strSql = "Delete wCar.* " & _
                             " From wCar "

                Case Else

                    strSql = "Delete wCar "

            End Select

            ' Both prefixes end in a space, so "where" can be appended directly.
            strSql = strSql & _
                     "where DelCheck = 'Y'" & _
                     " and valrorioCustCode = " & valrorioCustCode & _
                     " and valrorioFactCode = " & valrorioFactCode

            ' The affected row count is written into iDeleteCount for the result display.
            destDBConn.Execute(strSql, iDeleteCount)

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a command with one input parameter per value, in the order given, so callers must
    ''' pass values in the order of the ? placeholders.
    ''' </summary>
    Private Function destCommand_Get(ByVal sSql As String, ByVal ParamArray sValues() As String) As ADODB.Command

        Dim cmd As New ADODB.Command

        cmd.ActiveConnection = destDBConn
        cmd.CommandText = sSql

        For Each sValue As String In sValues
            ' The size is at least 1, so an empty value still gets a positive length. For example,
            ' "" gives size 1 and "ABC" gives size 3.
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(sValue), 1), sValue))
        Next

        Return cmd

    End Function

    '*************************************************************************************
    '* Procedure : Car_Convert_Detail
    '* Purpose   : 자료 추가/변경/삭제을 변환한다.
    '*************************************************************************************
    Private Sub Car_Convert_Detail()

        Try

            ' Clearing first means a NULL source field becomes "" rather than keeping the previous
            ' row's value.
            sCarCode = ""
            sCarNumber = ""
            sCarEmp = ""
            sDriverName = ""

            With srcRst

                If IsDBNull(.Fields("CarCode").Value) = False Then : sCarCode = Trim(.Fields("CarCode").Value) : End If
                If IsDBNull(.Fields("CarNumber").Value) = False Then : sCarNumber = Trim(.Fields("CarNumber").Value) : End If
                If IsDBNull(.Fields("CarEmp").Value) = False Then : sCarEmp = Trim(.Fields("CarEmp").Value) : End If
                If IsDBNull(.Fields("DriverName").Value) = False Then : sDriverName = Trim(.Fields("DriverName").Value) : End If

            End With

            System.Windows.Forms.Application.DoEvents()

            Try
                ' Looks up the target row by CarCode within the current scope. No row (EOF) means
                ' the car is new.
                strSql = "select CarCode, " & _
                                   "CarNumber, " & _
                                   "CarEmp, " & _
                                   "DriverName " & _
                            "from wCar where valrorioCustCode = " & valrorioCustCode & _
                            " and valrorioFactCode = " & valrorioFactCode & _
                            " and CarCode = ?"

                With destRst
                    .Open(destCommand_Get(strSql, sCarCode), , ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified)

                    If .EOF = True Then
                        Call Car_Convert_Insert()
                    Else
                        Call Car_Convert_Update()
                    End If
                    .Close()
                End With

                ' Counted only when the lookup and insert or update ran without raising here.
                iDataCount = iDataCount + 1

            Catch ex As Exception
                Call ErrorLog_Write(ex, strSql)
            End Try

        Catch ex As Exception
            ' The outer handler catches failures while reading the source fields.
            Call ErrorLog_Write(ex, "")
        End Try

    End Sub

    Private Sub Car_Convert_Insert()

        iUpdateTime = Now

        Try
            ' A new row gets DelCheck '' so the final delete keeps it. AppendDate and EditDate
            ' both get the same timestamp.
            strSql = "insert into wCar" & _
                     " (valrorioCustCode" & _
                     ", valrorioFactCode" & _
                     ", CarCode" & _
                     ", CarNumber" & _
                     ", CarEmp" & _
                     ", DriverName" & _
                     ", AppendDate" & _
                     ", EditDate" & _
                     ", DelCheck" & _
                     ") values (" & _
                      valrorioCustCode & _
                      ", " & valrorioFactCode & _
                      ", ?" & _
                      ", ?" & _
                      ", ?" & _
                      ", ?" & _
                      ", '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                      ", '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                      ", '')"

            ' Parameter order matches the four placeholders: code, number, employee, driver.
            destCommand_Get(strSql, sCarCode, sCarNumber, sCarEmp, sDriverName).Execute()

            iInsertCount = iInsertCount + 1

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try

    End Sub

    Private Sub Car_Convert_Update()

        iUpdateTime = Now

        Try

            Dim cmd As ADODB.Command

            ' The four source values are joined into one string so a single comparison decides
            ' whether anything changed.
            srcCompareString = sCarCode & _
                               sCarNumber & _
                               sCarEmp & _
                               sDriverName

            With destRst
                ' Target values are trimmed like the source values, so padding alone does not
                ' count as a change; a NULL reads as "", as it does in the source.
                destCompareString = Trim(.Fields("CarCode").Value & "") & _
                                    Trim(.Fields("CarNumber").Value & "") & _
                                    Trim(.Fields("CarEmp").Value & "") & _
                                    Trim(.Fields("DriverName").Value & "")
            End With

            ' When the values are equal, only the deletion mark is cleared; EditDate stays as it
            ' was and iUpdateCount is not incremented.
            If srcCompareString = destCompareString Then
                strSql = "update wCar" & _
                            " set DelCheck = '' " & _
                            " where valrorioCustCode = " & valrorioCustCode & _
                            " and valrorioFactCode = " & valrorioFactCode & _
                            " and CarCode = ?"

                cmd = destCommand_Get(strSql, sCarCode)
            Else
                strSql = "update wCar" & _
                            " set CarNumber = ?" & _
                            ", CarEmp = ?" & _
                            ", DriverName = ?" & _
                            ", EditDate = " & "'" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                            ", DelCheck = ''" & _
                            " where valrorioCustCode = " & valrorioCustCode & _
                            " and valrorioFactCode = " & valrorioFactCode & _
                            " and CarCode = ?"

                ' CarCode goes last because its placeholder comes last, in the where clause.
                cmd = destCommand_Get(strSql, sCarNumber, sCarEmp, sDriverName, sCarCode)

                iUpdateCount = iUpdateCount + 1
            End If

            ' Both branches run through the one command built above.
            cmd.Execute()

        Catch ex As Exception
            Call ErrorLog_Write(ex, strSql)
        End Try

    End Sub

End Module
