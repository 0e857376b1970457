''' <summary>
''' Copies shipment plan rows from a source database into the target table wShipment, scoped to the
''' current valrorioCustCode and valrorioFactCode. The source query text comes from the user ini
''' file. Shipment_Convert first flags target rows with DelCheck = 'Y' when their PlanDate is today
''' or later. It then walks the source rows: Shipment_Convert_Detail loads each row into the module
''' fields and looks up the matching target row, and Shipment_Convert_Insert or
''' Shipment_Convert_Update writes it with DelCheck cleared. The module fields carry one row between
''' these steps, so they must run in that order for each row, and the counters feed
''' ConvertResult_Display.
''' </summary>
Module modConvertShipment

	''' <summary>
	''' These fields hold the current source row. Shipment_Convert_Detail fills them and the insert
	''' and update statements read them.
	''' </summary>
	Dim sPlanDate As String
	Dim iPlanNo As String
	Dim sOrderNo As String
	Dim sShipDate As String
	Dim sCustCode As String
	Dim sCustName As String
	Dim sSiteCode As String
	Dim sSiteName As String
	Dim sItemCode As String
	Dim sItemName As String
	Dim iPlanRuve As Single
	Dim iShipRuve As Single
	Dim sStartTime As String
	Dim sLastTime As String
	Dim iCarCount As Integer
	Dim sEndClass As String
	Dim sAppendDate As String
	Dim sEditDate As String
	Dim sDelCheck As String

	''' <summary>
	''' Source connection string, resolved in Shipment_Convert_Init, used only for this conversion.
	''' </summary>
	Dim ShipmentConnString As String

	Public Sub Shipment_Convert()
		sProcessStep = "츨하데이터 변환"

		' An error from an earlier step skips straight to cleanup, which then exits without
		' displaying a result.
		If bOnError Then
			GoTo Shipment_Convert_Exit
		End If

		Call Shipment_Convert_Init()
		If bOnError Or Not bWorking Then GoTo Shipment_Convert_Exit
		' An empty Sql key means no shipment query is configured, so nothing is opened or shown.
		If sSqlShipment = "" Then
			Exit Sub
		End If

		' A failed source open exits directly. Later failures go through the label so that the
		' connections already opened are closed.
		If Not srcDB_Open(ShipmentConnString) Then Exit Sub
		If Not srcRst_Open(sSqlShipment) Then GoTo Shipment_Convert_Exit
		If Not destDB_Open(destConnString) Then GoTo Shipment_Convert_Exit

		' This one recordset is reused for every per-row lookup. Shipment_Convert_Detail opens and
		' closes it on each row.
		destRst = New ADODB.Recordset
		' Flagging must come before the loop: each source row clears its own target flag, so any
		' row still flagged at the end was not in the source.
		Call Shipment_DelCheck_Init()
		Try
			Do While Not srcRst.EOF
				' A stop or an error during the loop jumps to cleanup, which skips the delete
				' step.
				If bOnError Or Not bWorking Then GoTo Shipment_Convert_Exit
				Call Shipment_Convert_Detail()
				' Processes pending window messages between rows so the interface keeps responding
				' during long runs.
				System.Windows.Forms.Application.DoEvents()
				srcRst.MoveNext()
			Loop
		Catch ex As System.Exception
			' An exception ends the loop early. Whether the delete step still runs then depends on
			' bOnError.
			ErrorLog_Write(ex)
		End Try
		' Deletes only flagged rows with PlanDate >= today, so past plans are kept even when they
		' leave the source. A failed run deletes nothing: rows that it did not clear may still be in
		' the source.
		If Not bOnError Then Call Shipment_DelCheck_Finalize()
Shipment_Convert_Exit:
		' Cleanup runs for every path that reaches the label, including early jumps made before
		' some objects were opened.
		srcRst_Close()
		srcDB_Close()
		destRst = Nothing
		destDB_Close()
		' Counts are displayed only for a run that was neither stopped nor failed.
		If bOnError Or Not bWorking Then Exit Sub

		ConvertResult_Display("Shipment", "출하")
	End Sub

	Private Sub Shipment_Convert_Init()
		' Counters are reset on each run and are read later by ConvertResult_Display.
		iInsertCount = 0
		iUpdateCount = 0
		iDeleteCount = 0
		iDataCount = 0

		ShipmentConnString = ConnectionString_Get("Source", sUserIniFile, "Shipment", srcConnString)

		sSqlShipment = IniValue_Get("Shipment", "Sql", "", sUserIniFile)
		sSqlShipment = DateFormat_Replace(sSqlShipment)

	End Sub
	Private Sub Shipment_DelCheck_Init()
		Try
			' PlanDate is compared as text. The yyyyMMdd format sorts in the same order as dates,
			' so >= selects today and later.
			strSql = "update wShipment  set DelCheck = 'Y' where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & " and PlanDate >= '" & iToday.ToString("yyyyMMdd") & "'"
			destDBConn.Execute(strSql)
		Catch ex As System.Exception
			ErrorLog_Write(ex, strSql)
		End Try
	End Sub
	Private Sub Shipment_DelCheck_Finalize()
		Try
			' Access needs the "Delete table.* From table" form. Other targets take "Delete
			' table".
			Select Case sdbType_Target
				Case db_Access
					strSql = "Delete wShipment.*  From wShipment "
				Case Else
					strSql = "Delete wShipment "
			End Select
			strSql = strSql & "where DelCheck = 'Y' and valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & " and PlanDate >= '" & iToday.ToString("yyyyMMdd") & "'"
			' The second argument of Execute receives the number of affected records, so
			' iDeleteCount ends up as the count of deleted rows.
			destDBConn.Execute(strSql, iDeleteCount)
		Catch ex As System.Exception
			ErrorLog_Write(ex, strSql)
		End Try
	End Sub
	Private Sub Shipment_Convert_Detail()
		Try
			' Each field is reset before reading, so a NULL column becomes "" or 0 and does not
			' keep the previous row's value.
			sPlanDate = ""
			iPlanNo = 0
			sOrderNo = ""
			sShipDate = ""
			sCustCode = ""
			sCustName = ""
			sSiteCode = ""
			sSiteName = ""
			sItemCode = ""
			sItemName = ""
			iPlanRuve = 0
			iShipRuve = 0
			sStartTime = ""
			sLastTime = ""
			iCarCount = 0
			sEndClass = ""

			With srcRst
				If Not IsDBNull(.Fields("PlanDate").Value) Then
					sPlanDate = Trim(.Fields("PlanDate").Value)
					' Date separators are stripped, so "yyyy-MM-dd" or "yyyy/MM/dd" becomes
					' yyyyMMdd, the format that the DelCheck filters compare against.
					sPlanDate = sPlanDate.Replace("-", "").Replace("/", "")
				End If
				' Val reads only a leading number, so text that is not numeric gives 0.
				If Not IsDBNull(.Fields("PlanNo").Value) Then iPlanNo = Val(.Fields("PlanNo").Value)
				If Not IsDBNull(.Fields("OrderNo").Value) Then sOrderNo = Trim(.Fields("OrderNo").Value)
				If Not IsDBNull(.Fields("ShipDate").Value) Then
					sShipDate = Trim(.Fields("ShipDate").Value)
					sShipDate = sShipDate.Replace("-", "").Replace("/", "")
				End If
				If Not IsDBNull(.Fields("CustCode").Value) Then sCustCode = Trim(.Fields("CustCode").Value)
				' The literal marker is removed before trimming, both here and for SiteName, so
				' the target stores and compares the stripped form.
				If Not IsDBNull(.Fields("CustName").Value) Then sCustName = Trim(.Fields("CustName").Value.ToString.Replace("(주)", ""))
				If Not IsDBNull(.Fields("SiteCode").Value) Then sSiteCode = Trim(.Fields("SiteCode").Value)
				If Not IsDBNull(.Fields("SiteName").Value) Then sSiteName = Trim(.Fields("SiteName").Value.ToString.Replace("(주)", ""))
				If Not IsDBNull(.Fields("ItemCode").Value) Then sItemCode = Trim(.Fields("ItemCode").Value)
				If Not IsDBNull(.Fields("ItemName").Value) Then sItemName = Trim(.Fields("ItemName").Value)
				If Not IsDBNull(.Fields("PlanRuve").Value) Then iPlanRuve = Val(.Fields("PlanRuve").Value)
				If Not IsDBNull(.Fields("ShipRuve").Value) Then iShipRuve = Val(.Fields("ShipRuve").Value)
				If Not IsDBNull(.Fields("StartTime").Value) Then
					sStartTime = Trim(.Fields("StartTime").Value)
					' The colons are dropped, so for example "09:30" is stored as "0930".
					sStartTime = sStartTime.Replace(":", "")
				End If
				If Not IsDBNull(.Fields("LastTime").Value) Then
					sLastTime = Trim(.Fields("LastTime").Value)
					sLastTime = sLastTime.Replace(":", "")
				End If
				If Not IsDBNull(.Fields("CarCount").Value) Then iCarCount = Val(.Fields("CarCount").Value)
				If Not IsDBNull(.Fields("EndClass").Value) Then sEndClass = Trim(.Fields("EndClass").Value)
			End With

			System.Windows.Forms.Application.DoEvents()

			Try
				' PlanDate and PlanNo, within this valrorioCustCode and valrorioFactCode, identify a plan in
				' the target.
				strSql = "select OrderNo, ShipDate, CustCode, CustName, SiteCode, SiteName, ItemCode, ItemName, PlanRuve, ShipRuve, StartTime, LastTime, CarCount, EndClass from wShipment where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & " and PlanDate = '" & Sql_Quote(sPlanDate) & "' and PlanNo = " & iPlanNo
				destRst.Open(strSql, destDBConn)
				' EOF means no target row has this key yet.
				If destRst.EOF Then
					Call Shipment_Convert_Insert()
				Else
					Call Shipment_Convert_Update()
				End If
				' The row is counted once the lookup succeeds. Insert and update catch their own
				' errors, so a failed write is still counted here.
				iDataCount = iDataCount + 1
			Catch ex As System.Exception
				'오류 로그 추가
				ErrorLog_Write(ex, strSql)
			End Try
			destRst.Close()

		Catch ex As System.Exception
			ErrorLog_Write(ex)
		End Try
	End Sub

	Private Sub Shipment_Convert_Insert()
		' One timestamp serves as both AppendDate and EditDate on a new row.
		iUpdateTime = Now
		Try
			' DelCheck is written as '', so Shipment_DelCheck_Finalize keeps the new row.
			strSql = "insert into wShipment (valrorioCustCode, valrorioFactCode, PlanDate, PlanNo, OrderNo, ShipDate, CustCode, CustName, SiteCode, SiteName, ItemCode, ItemName, PlanRuve, ShipRuve, StartTime, LastTime, CarCount, EndClass, AppendDate, EditDate, DelCheck) values (" & valrorioCustCode & ", " & valrorioFactCode & ", '" & Sql_Quote(sPlanDate) & "', " & iPlanNo & ", '" & Sql_Quote(sOrderNo) & "', '" & Sql_Quote(sShipDate) & "', '" & Sql_Quote(sCustCode) & "', '" & Sql_Quote(sCustName) & "', '" & Sql_Quote(sSiteCode) & "', '" & Sql_Quote(sSiteName) & "', '" & Sql_Quote(sItemCode) & "', '" & Sql_Quote(sItemName) & "', " & iPlanRuve & ", " & iShipRuve & ", '" & Sql_Quote(sStartTime) & "', '" & Sql_Quote(sLastTime) & "', " & iCarCount & ", '" & Sql_Quote(sEndClass) & "', '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '')"
			destDBConn.Execute(strSql)
			iInsertCount = iInsertCount + 1
		Catch ex As System.Exception
			ErrorLog_Write(ex, strSql)
		End Try
	End Sub

	Private Sub Shipment_Convert_Update()
		iUpdateTime = Now
		Try
			' Both sides are concatenated in the same field order. Any difference triggers a full
			' update. A NULL target column reads as "", as it does in the source.
			srcCompareString = sOrderNo & sShipDate & sCustCode & sCustName & sSiteCode & sSiteName & sItemCode & sItemName & iPlanRuve & iShipRuve & sStartTime & sLastTime & iCarCount & sEndClass
			With destRst
				' The numeric columns are joined without Trim, so a row matches only if their text
				' forms equal the source values' text forms.
				destCompareString = Trim(.Fields("OrderNo").Value & "") & Trim(.Fields("ShipDate").Value & "") & Trim(.Fields("CustCode").Value & "") & Trim(.Fields("CustName").Value & "") & Trim(.Fields("SiteCode").Value & "") & Trim(.Fields("SiteName").Value & "") & Trim(.Fields("ItemCode").Value & "") & Trim(.Fields("ItemName").Value & "") & .Fields("PlanRuve").Value & .Fields("ShipRuve").Value & Trim(.Fields("StartTime").Value & "") & Trim(.Fields("LastTime").Value & "") & .Fields("CarCount").Value & Trim(.Fields("EndClass").Value & "")
			End With
			If srcCompareString = destCompareString Then
				' An unchanged row only has its flag cleared. EditDate stays as it was and
				' iUpdateCount is not incremented.
				strSql = "update wShipment set DelCheck = ''  where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & " and PlanDate = '" & Sql_Quote(sPlanDate) & "' and PlanNo = " & iPlanNo
			Else
				strSql = "update wShipment set OrderNo = '" & Sql_Quote(sOrderNo) & "', ShipDate = '" & Sql_Quote(sShipDate) & "', CustCode = '" & Sql_Quote(sCustCode) & "', CustName = '" & Sql_Quote(sCustName) & "', SiteCode = '" & Sql_Quote(sSiteCode) & "', SiteName = '" & Sql_Quote(sSiteName) & "', ItemCode = '" & Sql_Quote(sItemCode) & "', ItemName = '" & Sql_Quote(sItemName) & "', PlanRuve = " & iPlanRuve & ", ShipRuve = " & iShipRuve & ", StartTime = '" & Sql_Quote(sStartTime) & "', LastTime = '" & Sql_Quote(sLastTime) & "', CarCount = " & iCarCount & ", EndClass = '" & Sql_Quote(sEndClass) & "', EditDate = '" & iUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") & "', DelCheck = '' where valrorioCustCode = " & valrorioCustCode & " and valrorioFactCode = " & valrorioFactCode & " and PlanDate = '" & Sql_Quote(sPlanDate) & "' and PlanNo = " & iPlanNo
				iUpdateCount = iUpdateCount + 1
			End If
			destDBConn.Execute(strSql)
		Catch ex As System.Exception
			ErrorLog_Write(ex, strSql)
		End Try
	End Sub

	Private Function Sql_Quote(ByVal sValue As String) As String
		' Doubles each single quote so the value can sit inside a quoted SQL literal, for example
		' it's becomes it''s.
		Return Replace(sValue, "'", "''")
	End Function
End Module
