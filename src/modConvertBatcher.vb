' Copies batcher production rows from a source query into the wBatcher table of the target
' database, limited to the current valrorioCustCode and valrorioFactCode. Batcher_Convert reads
' its settings, opens both databases, and marks today's and later target rows for deletion. It
' then passes each source row to Batcher_Convert_Detail, which loads the row into the module-level
' fields and looks up the target row by DateX, Hogi and TimeX. Insert or Update then writes from
' those shared fields, and either path clears the row's mark. After a run without error, rows
' still marked are deleted.
Option Explicit On

Module modConvertBatcher

    ''' <summary>
    ''' Values of the one source row being converted: Batcher_Convert_Detail resets and fills them,
    ''' then Insert or Update reads them. In VB.NET every name in a list takes the type of its
    ''' single As clause, so all seven of these are String.
    ''' </summary>
    Dim sDateX, sHogi, sTimeX, sbNo, ssNo, sTypeX, scNo As String
    Dim iM3, ipG1, ipG2, ipS1, ipS2 As Double
    Dim iG1, iG2, iG3, iS1, iS2, iS3 As Integer
    Dim iC1, iC2, iC3, iW1, iW2, iW3 As Double
    Dim iA1, iA2, iA3, iA4, iA5, iA6, iA7 As Double

    ''' <summary>
    ''' Source connection string, set in Batcher_Convert_Init from the "Batcher" section of the user
    ''' ini file.
    ''' </summary>
    Dim BatcherConnString As String

    ''' <summary>
    ''' Drives one conversion run: read settings, open the source query and the target, mark rows,
    ''' convert row by row, delete unmatched rows, close both sides, then report.
    ''' </summary>
    Public Sub Batcher_Convert()
        sProcessStep = "생산정보 변환"

        ' An error from an earlier step skips straight to cleanup, and the run ends without
        ' showing results.
        If bOnError = True Then GoTo Convert_Exit

        Call Batcher_Convert_Init()
        If bOnError = True Or bWorking = False Then GoTo Convert_Exit

        ' An empty Sql setting means nothing to convert. The Sub exits before any connection is
        ' opened, so there is nothing to close and no result is shown.
        If sSqlBatcher = "" Then Exit Sub

        If Not srcDB_Open(BatcherConnString) Then Exit Sub
        If Not srcRst_Open(sSqlBatcher) Then GoTo Convert_Exit

        If Not destDB_Open(destConnString) Then GoTo Convert_Exit
        ' This one recordset is reused for the per-row lookup; Batcher_Convert_Detail opens and
        ' closes it for each source row.
        destRst = New ADODB.Recordset

        ' Marking must come before the loop, because Insert and Update clear the mark on each row
        ' a source row matches.
        Call Batcher_DelCheck_Init()
        Try
            Do Until srcRst.EOF = True
                ' Leaving mid-loop jumps past the deletion step, so rows marked in this run stay
                ' 'Y' and are deleted by a later finished run unless matched again.
                If bOnError = True Or bWorking = False Then GoTo Convert_Exit

                Call Batcher_Convert_Detail()
                ' Lets pending UI events run between rows; bOnError and bWorking are checked again
                ' at the top of the next pass.
                Application.DoEvents()

                srcRst.MoveNext()
            Loop
        Catch e As Exception
            Call ErrorLog_Write(e, "")
        End Try
        ' Rows flagged by Batcher_DelCheck_Init and not matched by any source row are deleted
        ' here. A failed run deletes nothing: rows that it did not clear may still be in the source.
        If bOnError = False Then Call Batcher_DelCheck_Finalize()

' Reached by both normal completion and every GoTo, so both sides are closed whichever way the run
' ended.
Convert_Exit:
        srcRst_Close()
        srcDB_Close()

        destRst = Nothing
        destDB_Close()

        ' Results are shown only for a run that was neither in error nor stopped.
        If bOnError = True Or bWorking = False Then Exit Sub

        Call ConvertResult_Display("Batcher", "생산")
    End Sub

    ''' <summary>
    ''' Counters are zeroed so each run reports only its own inserts, updates, deletes and rows. The
    ''' source SQL is read from the ini file and passed through DateFormat_Replace before use.
    ''' </summary>
    Private Sub Batcher_Convert_Init()
        iInsertCount = 0
        iUpdateCount = 0
        iDeleteCount = 0
        iDataCount = 0

        BatcherConnString = ConnectionString_Get("Source", sUserIniFile, "Batcher", srcConnString)
        sSqlBatcher = IniValue_Get("Batcher", "Sql", "", sUserIniFile)
        sSqlBatcher = DateFormat_Replace(sSqlBatcher)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal; for example ab'c
    ''' becomes ab''c.
    ''' </summary>
    Private Function Sql_Text(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' Flags this customer's and factory's rows dated today or later. The comparison is on text:
    ''' yyyyMMdd strings sort in date order, so &gt;= picks out today onward when DateX is stored in
    ''' that same form. Older rows are never flagged here.
    ''' </summary>
    Private Sub Batcher_DelCheck_Init()
        Try
            strSql = "update wBatcher " & _
                " set DelCheck = 'Y'" & _
                " where valrorioCustCode = " & valrorioCustCode & _
                " and valrorioFactCode = " & valrorioFactCode & _
                " and DateX >= '" & iToday.ToString("yyyyMMdd") & "'"
            destDBConn.Execute(strSql)
        Catch e As Exception
            Call ErrorLog_Write(e, strSql)
        End Try
    End Sub

    ''' <summary>
    ''' Removes rows still flagged 'Y'. Access needs the "Delete wBatcher.* From wBatcher" form,
    ''' while other targets use "Delete wBatcher". There is no date filter, so any flagged row of
    ''' this customer and factory goes. ADO writes the number of rows removed into iDeleteCount.
    ''' </summary>
    Private Sub Batcher_DelCheck_Finalize()
        Try
            Select Case sdbType_Target
                Case db_Access
                    strSql = "Delete wBatcher.*  From wBatcher "
                Case Else
                    strSql = "Delete wBatcher "
            End Select

            strSql = strSql & "where DelCheck = 'Y'" & _
                " and valrorioCustCode = " & valrorioCustCode & _
                " and valrorioFactCode = " & valrorioFactCode
            destDBConn.Execute(strSql, iDeleteCount)
        Catch e As Exception
            Call ErrorLog_Write(e, strSql)
        End Try
    End Sub

    Private Sub Batcher_Convert_Detail()
        Try
            ' Every field is reset first, so a NULL column in this row gives "" or 0 rather than
            ' the previous row's value.
            sDateX = ""
            sHogi = ""
            sTimeX = ""
            sbNo = ""
            ssNo = ""
            sTypeX = ""
            scNo = ""

            iM3 = 0
            ipG1 = 0
            ipG2 = 0
            ipS1 = 0
            ipS2 = 0

            iG1 = 0
            iG2 = 0
            iG3 = 0
            iS1 = 0
            iS2 = 0
            iS3 = 0

            iC1 = 0
            iC2 = 0
            iC3 = 0
            iW1 = 0
            iW2 = 0
            iW3 = 0

            iA1 = 0
            iA2 = 0
            iA3 = 0
            iA4 = 0
            iA5 = 0
            iA6 = 0
            iA7 = 0

            With srcRst
                ' Text columns are trimmed, so padded and unpadded values compare and store the
                ' same.
                If IsDBNull(.Fields("DateX").Value) = False Then sDateX = Trim$(CStr(.Fields("DateX").Value))
                If IsDBNull(.Fields("Hogi").Value) = False Then sHogi = Trim$(.Fields("Hogi").Value.ToString())
                If IsDBNull(.Fields("TimeX").Value) = False Then sTimeX = Trim$(CStr(.Fields("TimeX").Value))

                If IsDBNull(.Fields("BNo").Value) = False Then sbNo = Trim$(.Fields("BNo").Value.ToString())
                If IsDBNull(.Fields("SNo").Value) = False Then ssNo = Trim$(CStr(.Fields("SNo").Value))
                If IsDBNull(.Fields("TypeX").Value) = False Then sTypeX = Trim$(CStr(.Fields("TypeX").Value))
                If IsDBNull(.Fields("CNo").Value) = False Then scNo = Trim$(CStr(.Fields("CNo").Value))

                If IsDBNull(.Fields("M3").Value) = False Then iM3 = CDbl(.Fields("M3").Value)
                If IsDBNull(.Fields("pG1").Value) = False Then ipG1 = CDbl(.Fields("pG1").Value)
                If IsDBNull(.Fields("pG2").Value) = False Then ipG2 = CDbl(.Fields("pG2").Value)
                If IsDBNull(.Fields("pS1").Value) = False Then ipS1 = CDbl(.Fields("pS1").Value)
                If IsDBNull(.Fields("pS2").Value) = False Then ipS2 = CDbl(.Fields("pS2").Value)

                ' CInt rounds to even, so 2.5 becomes 2 and 3.5 becomes 4. A value outside the
                ' Integer range throws, and the outer Catch then skips the whole row.
                If IsDBNull(.Fields("G1").Value) = False Then iG1 = CInt(.Fields("G1").Value)
                If IsDBNull(.Fields("G2").Value) = False Then iG2 = CInt(.Fields("G2").Value)
                If IsDBNull(.Fields("G3").Value) = False Then iG3 = CInt(.Fields("G3").Value)
                If IsDBNull(.Fields("S1").Value) = False Then iS1 = CInt(.Fields("S1").Value)
                If IsDBNull(.Fields("S2").Value) = False Then iS2 = CInt(.Fields("S2").Value)
                If IsDBNull(.Fields("S3").Value) = False Then iS3 = CInt(.Fields("S3").Value)

                If IsDBNull(.Fields("C1").Value) = False Then iC1 = CDbl(.Fields("C1").Value)
                If IsDBNull(.Fields("C2").Value) = False Then iC2 = CDbl(.Fields("C2").Value)
                If IsDBNull(.Fields("C3").Value) = False Then iC3 = CDbl(.Fields("C3").Value)
                If IsDBNull(.Fields("W1").Value) = False Then iW1 = CDbl(.Fields("W1").Value)
                If IsDBNull(.Fields("W2").Value) = False Then iW2 = CDbl(.Fields("W2").Value)
                If IsDBNull(.Fields("W3").Value) = False Then iW3 = CDbl(.Fields("W3").Value)

                If IsDBNull(.Fields("A1").Value) = False Then iA1 = CDbl(.Fields("A1").Value)
                If IsDBNull(.Fields("A2").Value) = False Then iA2 = CDbl(.Fields("A2").Value)
                If IsDBNull(.Fields("A3").Value) = False Then iA3 = CDbl(.Fields("A3").Value)
                If IsDBNull(.Fields("A4").Value) = False Then iA4 = CDbl(.Fields("A4").Value)
                If IsDBNull(.Fields("A5").Value) = False Then iA5 = CDbl(.Fields("A5").Value)
                If IsDBNull(.Fields("A6").Value) = False Then iA6 = CDbl(.Fields("A6").Value)
                If IsDBNull(.Fields("A7").Value) = False Then iA7 = CDbl(.Fields("A7").Value)
            End With

            Application.DoEvents()

            Try
                ' Looks up the target row by the key DateX, Hogi and TimeX within this customer
                ' and factory. Batcher_Convert_Update compares against the columns selected here.
                strSql = "select DateX, Hogi, TimeX, bNo, sNo, TypeX, cNo, M3, pG1, pG2, pS1, pS2, G1, G2, G3, S1, S2, S3, C1, C2, C3, W1, W2, W3, A1, A2, A3, A4, A5, A6, A7" & _
                    " from wBatcher" & _
                    " where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & _
                    " and DateX = '" & Sql_Text(sDateX) & "' and Hogi = '" & Sql_Text(sHogi) & "' and TimeX = '" & Sql_Text(sTimeX) & "'"
                destRst.Open(strSql, destDBConn)

                ' No match means a new row. When there is a match, Update compares against the
                ' first matching row, but its SQL changes every row with that key.
                If destRst.EOF = True Then
                    Call Batcher_Convert_Insert()
                Else
                    Call Batcher_Convert_Update()
                End If

                ' Counts the row once the lookup succeeds, even if Insert or Update then logs an
                ' error of its own.
                iDataCount += 1
            Catch e As Exception
                Call ErrorLog_Write(e, strSql)
            End Try
            ' Closing here, outside the inner Try, frees destRst for the next row's Open, whether
            ' the write succeeded or failed.
            destRst.Close()
        Catch e As Exception
            Call ErrorLog_Write(e, "")
        End Try
    End Sub

    Private Sub Batcher_Convert_Insert()
        ' One timestamp fills both AppendDate and EditDate.
        iUpdateTime = Now()

        Try
            ' DelCheck is written as '', so a newly inserted row is never removed by the deletion
            ' step of the same run.
            strSql = "insert into wBatcher (valrorioCustCode, valrorioFactCode, DateX, Hogi, TimeX, bNo, sNo, TypeX, cNo, M3, pG1, pG2, pS1, pS2, G1, G2, G3, S1, S2, S3, C1, C2, C3, W1, W2, W3, A1, A2, A3, A4, A5, A6, A7, AppendDate, EditDate, DelCheck)" & _
                " values (" & valrorioCustCode & ", " & valrorioFactCode & ", '" & Sql_Text(sDateX) & "', '" & Sql_Text(sHogi) & "', '" & Sql_Text(sTimeX) & "'," & _
                " '" & Sql_Text(sbNo) & "', '" & Sql_Text(ssNo) & "', '" & Sql_Text(sTypeX) & "', '" & Sql_Text(scNo) & "'," & _
                " " & iM3 & ", " & ipG1 & ", " & ipG2 & ", " & ipS1 & ", " & ipS2 & "," & _
                " " & iG1 & ", " & iG2 & ", " & iG3 & ", " & iS1 & ", " & iS2 & ", " & iS3 & "," & _
                " " & iC1 & ", " & iC2 & ", " & iC3 & ", " & iW1 & ", " & iW2 & ", " & iW3 & "," & _
                " " & iA1 & ", " & iA2 & ", " & iA3 & ", " & iA4 & ", " & iA5 & ", " & iA6 & ", " & iA7 & "," & _
                " '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '')"
            destDBConn.Execute(strSql)

            iInsertCount += 1
        Catch e As Exception
            Call ErrorLog_Write(e, strSql)
        End Try
    End Sub

    Private Sub Batcher_Convert_Update()
        iUpdateTime = Now()

        Try
            ' Builds one string from all source values and a matching string from the stored row.
            ' Equal strings mean the stored row already holds these values.
            srcCompareString = sDateX & sHogi & sTimeX & _
                sbNo & ssNo & sTypeX & scNo & _
                iM3 & ipG1 & ipG2 & ipS1 & ipS2 & _
                iG1 & iG2 & iG3 & iS1 & iS2 & iS3 & _
                iC1 & iC2 & iC3 & iW1 & iW2 & iW3 & _
                iA1 & iA2 & iA3 & iA4 & iA5 & iA6 & iA7

            With destRst
                ' The target's text columns are trimmed the same way as the source's, so trailing
                ' spaces in storage do not count as a change.
                destCompareString = Trim$(.Fields("DateX").Value & "") & Trim$(.Fields("Hogi").Value & "") & Trim$(.Fields("TimeX").Value & "") & _
                    Trim$(.Fields("bNo").Value & "") & Trim$(.Fields("sNo").Value & "") & Trim$(.Fields("TypeX").Value & "") & Trim$(.Fields("cNo").Value & "") & _
                    .Fields("M3").Value & .Fields("pG1").Value & .Fields("pG2").Value & .Fields("pS1").Value & .Fields("pS2").Value & _
                    .Fields("G1").Value & .Fields("G2").Value & .Fields("G3").Value & .Fields("S1").Value & .Fields("S2").Value & .Fields("S3").Value & _
                    .Fields("C1").Value & .Fields("C2").Value & .Fields("C3").Value & .Fields("W1").Value & .Fields("W2").Value & .Fields("W3").Value & _
                    .Fields("A1").Value & .Fields("A2").Value & .Fields("A3").Value & .Fields("A4").Value & .Fields("A5").Value & .Fields("A6").Value & .Fields("A7").Value
            End With

            ' When nothing changed, only the mark is cleared, so the row survives deletion.
            ' EditDate stays as it was, and the row is not counted as an update.
            If srcCompareString = destCompareString Then
                strSql = "update wBatcher" & _
                    " set DelCheck = '' " & _
                    " where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & _
                    " and DateX = '" & Sql_Text(sDateX) & "' and Hogi = '" & Sql_Text(sHogi) & "' and TimeX = '" & Sql_Text(sTimeX) & "'"
            Else
                ' When a value changed, every column is rewritten, EditDate is stamped and the
                ' mark is cleared in one statement.
                strSql = "update wBatcher" & _
                    " set DateX = '" & Sql_Text(sDateX) & "'" & _
                    ", Hogi = '" & Sql_Text(sHogi) & "'" & _
                    ", TimeX = '" & Sql_Text(sTimeX) & "'" & _
                    ", bNo = '" & Sql_Text(sbNo) & "'" & _
                    ", sNo = '" & Sql_Text(ssNo) & "'" & _
                    ", TypeX = '" & Sql_Text(sTypeX) & "'" & _
                    ", cNo = '" & Sql_Text(scNo) & "'" & _
                    ", M3 = " & iM3 & _
                    ", pG1 = " & ipG1 & _
                    ", pG2 = " & ipG2 & _
                    ", pS1 = " & ipS1 & _
                    ", pS2 = " & ipS2 & _
                    ", G1 = " & iG1 & _
                    ", G2 = " & iG2 & _
                    ", G3 = " & iG3 & _
                    ", S1 = " & iS1 & _
                    ", S2 = " & iS2 & _
                    ", S3 = " & iS3 & _
                    ", C1 = " & iC1 & _
                    ", C2 = " & iC2 & _
                    ", C3 = " & iC3 & _
                    ", W1 = " & iW1 & _
                    ", W2 = " & iW2 & _
                    ", W3 = " & iW3 & _
                    ", A1 = " & iA1 & _
                    ", A2 = " & iA2 & _
                    ", A3 = " & iA3 & _
                    ", A4 = " & iA4 & _
                    ", A5 = " & iA5 & _
                    ", A6 = " & iA6 & _
                    ", A7 = " & iA7 & _
                    ", EditDate = '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                    ", DelCheck = ''" & _
                    " where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & _
                    " and DateX = '" & Sql_Text(sDateX) & "' and Hogi = '" & Sql_Text(sHogi) & "' and TimeX = '" & Sql_Text(sTimeX) & "'"
                ' iUpdateCount counts only rows whose values actually changed, not rows that were
                ' merely confirmed.
                iUpdateCount += 1
            End If

            destDBConn.Execute(strSql)
        Catch e As Exception
            Call ErrorLog_Write(e, strSql)
        End Try
    End Sub

End Module
