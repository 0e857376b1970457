''' <summary>
''' Mirrors the current plant's invoices from today onward into wInvoice, keyed by valrorioCustCode,
''' valrorioFactCode, InvoiceDate and InvoiceNo, with a mark-and-sweep pass for deletions.
''' </summary>
Module modConvertInvoice

    ''' <summary>
    ''' These module fields hold the current source row. Invoice_Convert_Detail resets and fills
    ''' them for each row, and Invoice_Convert_Insert and Invoice_Convert_Update read them to build
    ''' their SQL and to compare.
    ''' </summary>
    Dim sInvoiceDate As String
    ''' <summary>
    ''' Although declared as String, this field is filled from Val, so it holds the number's text.
    ''' For example, a source value "00123" becomes "123", which the SQL then uses unquoted as a
    ''' number.
    ''' </summary>
    Dim iInvoiceNo As String
    Dim iPlanNo As String
    Dim sOrderNo As String
    Dim sSendTime As String
    Dim sArriveTime As String
    Dim sCustCode As String
    Dim sCustName As String
    Dim sSiteCode As String
    Dim sSiteName As String
    Dim sItemCode As String
    Dim sItemName As String
    Dim sCarCode As String
    Dim sPrevCarCode As String
    Dim iCarCount As Integer
    Dim iShipRuve As Single
    Dim iRealRuve As Single
    Dim iPlantRuve As Single
    Dim iTotalRuve As Single
    Dim sPlantNo As String
    Dim sAppendDate As String
    Dim sEditDate As String

    ''' <summary>
    ''' Set by Invoice_Convert_Init from the "Invoice" section of the user ini file, with
    ''' srcConnString passed as the last argument.
    ''' </summary>
    Dim InvoiceConnString As String

    ''' <summary>
    ''' Runs the whole transfer in order: initialise, open the source connection and query, open the
    ''' target, mark existing rows, copy each source row, sweep unmatched rows, then close
    ''' everything. It shows the counts only when the run was neither stopped nor failed.
    ''' </summary>
    Public Sub Invoice_Convert()
        sProcessStep = "송장데이터 변환"

        ' An error from an earlier step skips all work but still passes through the closing steps
        ' at Convert_End.
        If bOnError Then
            GoTo Convert_End
        End If

        Invoice_Convert_Init()

        If bOnError Or bWorking = False Then
            GoTo Convert_End
        End If

        ' An empty query setting ends the sub before any connection is opened, so no result is
        ' displayed.
        If sSqlInvoice = "" Then
            Exit Sub
        End If

        ' This early exit bypasses Convert_End, so neither the closing steps nor the result
        ' display run.
        If srcDB_Open(InvoiceConnString) = False Then
            Exit Sub
        End If

        If srcRst_Open(sSqlInvoice) = False Then
            GoTo Convert_End
        End If

        If destDB_Open(destConnString) = False Then
            GoTo Convert_End
        End If

        ' This single Recordset is reused for every row's lookup. Invoice_Convert_Detail closes it
        ' after each row so the next row can open it again.
        destRst = New ADODB.Recordset

        ' Marking must come before the loop. Each source row that matches clears its own mark, and
        ' rows inserted during the loop get DelCheck '', so only stored rows with no source
        ' counterpart stay 'Y'.
        Invoice_DelCheck_Init()

        Try

            ' Both flags are checked before each row, so an error or a cleared bWorking stops the
            ' copy between rows. Jumping to Convert_End also skips the sweep.
            Do While srcRst.EOF = False
                If bOnError Or bWorking = False Then
                    GoTo Convert_End
                End If
                Invoice_Convert_Detail()
                ' Lets the window process pending messages between rows during a long copy.
                System.Windows.Forms.Application.DoEvents()
                srcRst.MoveNext()
            Loop
        Catch ex As Exception
            ' An exception here ends the loop for the remaining rows. Whether the sweep still runs
            ' depends only on bOnError after logging.
            ErrorLog_Write(ex)
        End Try

        ' Runs only after the loop; rows still marked 'Y' had no matching source row. A failed run
        ' deletes nothing: rows that it did not clear may still be in the source.
        If Not bOnError Then
            Invoice_DelCheck_Finalize()
        End If

Convert_End:
        ' Each recordset is released before its own connection is closed.
        srcRst_Close()
        srcDB_Close()

        destRst = Nothing
        destDB_Close()

        ' The counts are shown only when the run finished without an error flag and was not
        ' stopped.
        If bOnError Or bWorking = False Then
            Exit Sub
        Else
            ConvertResult_Display("Invoice", "송장")
        End If

    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal; for example, O'Neil
    ''' becomes O''Neil. Nothing becomes an empty string, so the literal is ''.
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        If sValue Is Nothing Then
            Return ""
        End If
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Zeroes the counters so ConvertResult_Display reports only this run. It then loads the source
    ''' query text from the ini key Invoice/Sql and passes it through DateFormat_Replace.
    ''' </summary>
    Private Sub Invoice_Convert_Init()
        iInsertCount = 0
        iUpdateCount = 0
        iDeleteCount = 0
        iDataCount = 0

        InvoiceConnString = ConnectionString_Get("Source", sUserIniFile, "Invoice", srcConnString)

        sSqlInvoice = IniValue_Get("Invoice", "Sql", "", sUserIniFile)
        sSqlInvoice = DateFormat_Replace(sSqlInvoice)
    End Sub

    ''' <summary>
    ''' Marks every stored invoice of this customer and factory dated today or later. The dates are
    ''' eight-digit text compared as strings, which keeps date order because the width is fixed.
    ''' Older rows are never marked, so the sweep never touches them.
    ''' </summary>
    Private Sub Invoice_DelCheck_Init()
        Try
            strSql = "update wInvoice " & _
                     " set DelCheck = 'Y' " & _
                     "where valrorioCustCode = " & valrorioCustCode & _
                     " and valrorioFactCode = " & valrorioFactCode & _
                     " and InvoiceDate >= '" & iToday.ToString("yyyyMMdd") & "'"
            destDBConn.Execute(strSql, , -1)

        Catch ex As Exception
            ' A failure is only logged. Rows that keep their old DelCheck value can then be
            ' deleted or kept by the sweep regardless of this run's source data.
            ErrorLog_Write(ex, strSql)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the rows still marked 'Y' within the same customer, factory and date window as the
    ''' marking. An Access target needs the "Delete table.* From table" form, while other targets
    ''' accept "Delete table".
    ''' </summary>
    Private Sub Invoice_DelCheck_Finalize()
        Try
            If sdbType_Target = db_Access Then
                strSql = "Delete wInvoice.*  From wInvoice "
            Else
                strSql = "Delete wInvoice "
            End If
            strSql = strSql & _
                     "where DelCheck = 'Y'" & _
                     " and valrorioCustCode = " & valrorioCustCode & _
                     " and valrorioFactCode = " & valrorioFactCode & _
                     " and InvoiceDate >= '" & iToday.ToString("yyyyMMdd") & "'"
            ' The second argument receives the number of rows the delete affected, which becomes
            ' iDeleteCount for the result display.
            destDBConn.Execute(strSql, iDeleteCount, -1)

        Catch ex As Exception
            ErrorLog_Write(ex, strSql)
        End Try
    End Sub

    ''' <summary>
    ''' Copies one source row into the module fields, looks it up in wInvoice by customer, factory,
    ''' InvoiceDate and InvoiceNo, then inserts or updates it. Both levels of error are logged, so
    ''' one bad row does not stop the loop.
    ''' </summary>
    Private Sub Invoice_Convert_Detail()
        Try
            ' Everything is reset first so a NULL column yields "" or 0 rather than the previous
            ' row's value. Assigning 0 to the String fields stores the text "0".
            sInvoiceDate = ""
            iInvoiceNo = 0
            iPlanNo = 0
            sOrderNo = ""
            sSendTime = ""
            sArriveTime = ""
            sCustCode = ""
            sCustName = ""
            sSiteCode = ""
            sSiteName = ""
            sItemCode = ""
            sItemName = ""
            sCarCode = ""
            sPrevCarCode = ""
            iCarCount = 0
            iShipRuve = 0
            iRealRuve = 0
            iPlantRuve = 0
            iTotalRuve = 0
            sPlantNo = ""

            With srcRst
                If IsDBNull(.Fields("InvoiceDate").Value) = False Then
                    sInvoiceDate = Trim(CStr(.Fields("InvoiceDate").Value))
                    ' Dashes and slashes are removed so the stored date is plain digits and
                    ' compares as text against the yyyyMMdd bounds used by the marking and sweep.
                    sInvoiceDate = sInvoiceDate.Replace("-", "").Replace("/", "")
                End If
                If IsDBNull(.Fields("InvoiceNo").Value) = False Then
                    ' Val reads the leading numeric part of the value; for example, "12A" gives
                    ' 12.
                    iInvoiceNo = Val(.Fields("InvoiceNo").Value)
                End If
                If IsDBNull(.Fields("PlanNo").Value) = False Then
                    iPlanNo = Val(.Fields("PlanNo").Value)
                End If
                If IsDBNull(.Fields("OrderNo").Value) = False Then
                    sOrderNo = Trim(CStr(.Fields("OrderNo").Value))
                End If
                If IsDBNull(.Fields("SendTime").Value) = False Then
                    sSendTime = Trim(CStr(.Fields("SendTime").Value))
                    ' Colons are removed, so "08:30" is stored as "0830".
                    sSendTime = sSendTime.Replace(":", "")
                End If
                If IsDBNull(.Fields("ArriveTime").Value) = False Then
                    sArriveTime = Trim(CStr(.Fields("ArriveTime").Value))
                    sArriveTime = sArriveTime.Replace(":", "")
                End If
                If IsDBNull(.Fields("CustCode").Value) = False Then
                    sCustCode = Trim(CStr(.Fields("CustCode").Value))
                End If
                If IsDBNull(.Fields("CustName").Value) = False Then
                    ' Every occurrence of the text "(주)" is removed before trimming, so the stored
                    ' name and the comparison in Invoice_Convert_Update both use the stripped
                    ' form.
                    sCustName = Trim(.Fields("CustName").Value.ToString().Replace("(주)", ""))
                End If
                If IsDBNull(.Fields("SiteCode").Value) = False Then
                    sSiteCode = Trim(CStr(.Fields("SiteCode").Value))
                End If
                If IsDBNull(.Fields("SiteName").Value) = False Then
                    sSiteName = Trim(.Fields("SiteName").Value.ToString().Replace("(주)", ""))
                End If
                If IsDBNull(.Fields("ItemCode").Value) = False Then
                    sItemCode = Trim(CStr(.Fields("ItemCode").Value))
                End If
                If IsDBNull(.Fields("ItemName").Value) = False Then
                    sItemName = Trim(CStr(.Fields("ItemName").Value))
                End If
                If IsDBNull(.Fields("CarCode").Value) = False Then
                    sCarCode = Trim(CStr(.Fields("CarCode").Value))
                End If
                If IsDBNull(.Fields("PrevCarCode").Value) = False Then
                    sPrevCarCode = Trim(CStr(.Fields("PrevCarCode").Value))
                End If
                If IsDBNull(.Fields("CarCount").Value) = False Then
                    iCarCount = Val(.Fields("CarCount").Value)
                End If
                If IsDBNull(.Fields("ShipRuve").Value) = False Then
                    iShipRuve = Val(.Fields("ShipRuve").Value)
                End If
                If IsDBNull(.Fields("RealRuve").Value) = False Then
                    iRealRuve = Val(.Fields("RealRuve").Value)
                End If
                If IsDBNull(.Fields("PlantRuve").Value) = False Then
                    iPlantRuve = Val(.Fields("PlantRuve").Value)
                End If
                If IsDBNull(.Fields("TotalRuve").Value) = False Then
                    iTotalRuve = Val(.Fields("TotalRuve").Value)
                End If
                If IsDBNull(.Fields("PlantNo").Value) = False Then
                    sPlantNo = Trim(CStr(.Fields("PlantNo").Value))
                End If
            End With
            System.Windows.Forms.Application.DoEvents()

            Try
                ' InvoiceDate is quoted as text and InvoiceNo is left unquoted as a number, the
                ' same way the insert writes them, so a row written earlier is found again here.
                strSql = "select InvoiceDate, " & _
                         "InvoiceNo, " & _
                         "PlanNo, " & _
                         "OrderNo, " & _
                         "SendTime, " & _
                         "ArriveTime, " & _
                         "CustCode, " & _
                         "CustName, " & _
                         "SiteCode, " & _
                         "SiteName, " & _
                         "ItemCode, " & _
                         "ItemName, " & _
                         "CarCode, " & _
                         "PrevCarCode, " & _
                         "CarCount, " & _
                         "ShipRuve, " & _
                         "RealRuve, " & _
                         "PlantRuve, " & _
                         "TotalRuve, " & _
                         "PlantNo " & _
                         "from wInvoice " & _
                         "where valrorioCustCode = " & valrorioCustCode & _
                         " and valrorioFactCode = " & valrorioFactCode & _
                         " and InvoiceDate = '" & SqlText(sInvoiceDate) & "'" & _
                         " and InvoiceNo = " & iInvoiceNo
                With destRst
                    .Open(strSql, destDBConn, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified)
                    ' No stored row means this key is new. Otherwise the open record supplies the
                    ' stored values that Invoice_Convert_Update compares against.
                    If .EOF Then
                        Invoice_Convert_Insert()
                    Else
                        Invoice_Convert_Update()
                    End If
                End With
                ' This counts each row whose lookup ran. Insert and update errors are caught
                ' inside those subs, so such rows are still counted here.
                iDataCount = iDataCount + 1
            Catch ex As Exception
                ErrorLog_Write(ex, strSql)
            End Try
            ' The recordset is closed after every row so the same object can be reopened for the
            ' next lookup.
            destRst.Close()
        Catch ex As Exception
            ErrorLog_Write(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the current row with both AppendDate and EditDate set to one timestamp. DelCheck is
    ''' written as '', so the later sweep does not delete the new row.
    ''' </summary>
    Private Sub Invoice_Convert_Insert()
        iUpdateTime = Now
        Try
            strSql = "insert into wInvoice (" & _
                     "valrorioCustCode, " & _
                     "valrorioFactCode, " & _
                     "InvoiceDate, " & _
                     "InvoiceNo, " & _
                     "PlanNo, " & _
                     "OrderNo, " & _
                     "SendTime, " & _
                     "ArriveTime, " & _
                     "CustCode, " & _
                     "CustName, " & _
                     "SiteCode, " & _
                     "SiteName, " & _
                     "ItemCode, " & _
                     "ItemName, " & _
                     "CarCode, " & _
                     "PrevCarCode, " & _
                     "CarCount, " & _
                     "ShipRuve, " & _
                     "RealRuve, " & _
                     "PlantRuve, " & _
                     "TotalRuve, " & _
                     "PlantNo, " & _
                     "AppendDate, " & _
                     "EditDate, " & _
                     "DelCheck) " & _
                     "values (" & _
                     valrorioCustCode & ", " & _
                     valrorioFactCode & ", " & _
                     "'" & SqlText(sInvoiceDate) & "', " & _
                     iInvoiceNo & ", " & _
                     iPlanNo & ", " & _
                     "'" & SqlText(sOrderNo) & "', " & _
                     "'" & SqlText(sSendTime) & "', " & _
                     "'" & SqlText(sArriveTime) & "', " & _
                     "'" & SqlText(sCustCode) & "', " & _
                     "'" & SqlText(sCustName) & "', " & _
                     "'" & SqlText(sSiteCode) & "', " & _
                     "'" & SqlText(sSiteName) & "', " & _
                     "'" & SqlText(sItemCode) & "', " & _
                     "'" & SqlText(sItemName) & "', " & _
                     "'" & SqlText(sCarCode) & "', " & _
                     "'" & SqlText(sPrevCarCode) & "', " & _
                     iCarCount & ", " & _
                     iShipRuve & ", " & _
                     iRealRuve & ", " & _
                     iPlantRuve & ", " & _
                     iTotalRuve & ", " & _
                     "'" & SqlText(sPlantNo) & "', " & _
                     "'" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', " & _
                     "'" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', " & _
                     "'')"
            destDBConn.Execute(strSql)
            iInsertCount = iInsertCount + 1

        Catch ex As Exception
            ErrorLog_Write(ex, strSql)
        End Try
    End Sub

    ''' <summary>
    ''' Decides between only clearing the mark and rewriting the row. It does this by concatenating
    ''' the source values and the stored values in the same column order and comparing the two
    ''' strings.
    ''' </summary>
    Private Sub Invoice_Convert_Update()
        iUpdateTime = Now
        Try
            srcCompareString = sInvoiceDate & _
                 iInvoiceNo & _
                 iPlanNo & _
                 sOrderNo & _
                 sSendTime & _
                 sArriveTime & _
                 sCustCode & _
                 sCustName & _
                 sSiteCode & _
                 sSiteName & _
                 sItemCode & _
                 sItemName & _
                 sCarCode & _
                 sPrevCarCode & _
                 iCarCount & _
                 iShipRuve & _
                 iRealRuve & _
                 iPlantRuve & _
                 iTotalRuve & _
                 sPlantNo

            With destRst
                ' Numeric columns compare by their text form, so a stored value that renders
                ' differently from CStr of the Single counts as a change. A NULL reads as "".
                destCompareString = Trim(.Fields("InvoiceDate").Value & "") & _
                    .Fields("InvoiceNo").Value & _
                    .Fields("PlanNo").Value & _
                    Trim(.Fields("OrderNo").Value & "") & _
                    Trim(.Fields("SendTime").Value & "") & _
                    Trim(.Fields("ArriveTime").Value & "") & _
                    Trim(.Fields("CustCode").Value & "") & _
                    Trim(.Fields("CustName").Value & "") & _
                    Trim(.Fields("SiteCode").Value & "") & _
                    Trim(.Fields("SiteName").Value & "") & _
                    Trim(.Fields("ItemCode").Value & "") & _
                    Trim(.Fields("ItemName").Value & "") & _
                    Trim(.Fields("CarCode").Value & "") & _
                    Trim(.Fields("PrevCarCode").Value & "") & _
                    .Fields("CarCount").Value & _
                    .Fields("ShipRuve").Value & _
                    .Fields("RealRuve").Value & _
                    .Fields("PlantRuve").Value & _
                    .Fields("TotalRuve").Value & _
                    Trim(.Fields("PlantNo").Value & "")
            End With

            ' When they are equal, only DelCheck is cleared. EditDate keeps its old value and
            ' iUpdateCount does not grow.
            If srcCompareString = destCompareString Then
                strSql = "update wInvoice" & _
                " set DelCheck = '' " & _
                " where valrorioCustCode = " & valrorioCustCode & _
                " and valrorioFactCode = " & valrorioFactCode & _
                " and InvoiceDate = '" & SqlText(sInvoiceDate) & "'" & _
                " and InvoiceNo = " & iInvoiceNo
            Else
                ' Every non-key column is rewritten and EditDate is moved to now. The key columns
                ' InvoiceDate and InvoiceNo appear only in the where clause.
                strSql = "update wInvoice" & _
                     " set PlanNo = " & iPlanNo & _
                     ", OrderNo = '" & SqlText(sOrderNo) & "'" & _
                     ", SendTime = '" & SqlText(sSendTime) & "'" & _
                     ", ArriveTime = '" & SqlText(sArriveTime) & "'" & _
                     ", CustCode = '" & SqlText(sCustCode) & "'" & _
                     ", CustName = '" & SqlText(sCustName) & "'" & _
                     ", SiteCode = '" & SqlText(sSiteCode) & "'" & _
                     ", SiteName = '" & SqlText(sSiteName) & "'" & _
                     ", ItemCode = '" & SqlText(sItemCode) & "'" & _
                     ", ItemName = '" & SqlText(sItemName) & "'" & _
                     ", CarCode = '" & SqlText(sCarCode) & "'" & _
                     ", PrevCarCode = '" & SqlText(sPrevCarCode) & "'" & _
                     ", CarCount = " & iCarCount & _
                     ", ShipRuve = " & iShipRuve & _
                     ", RealRuve = " & iRealRuve & _
                     ", PlantRuve = " & iPlantRuve & _
                     ", TotalRuve = " & iTotalRuve & _
                     ", PlantNo = '" & SqlText(sPlantNo) & "'" & _
                     ", EditDate = '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                     ", DelCheck = '' " & _
                     "where valrorioCustCode = " & valrorioCustCode & _
                     " and valrorioFactCode = " & valrorioFactCode & _
                     " and InvoiceDate = '" & SqlText(sInvoiceDate) & "'" & _
                     " and InvoiceNo = " & iInvoiceNo
                iUpdateCount = iUpdateCount + 1
            End If
            ' Both statements clear DelCheck on the matched row, which is what keeps it out of the
            ' later sweep.
            destDBConn.Execute(strSql, , -1)
        Catch ex As Exception
            ErrorLog_Write(ex, strSql)
        End Try
    End Sub


End Module
