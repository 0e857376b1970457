' Stand-in for ActiveX Data Objects (ADODB): there is no ADO interop assembly and no COM here.
' Only the members that JalteVia calls, with ADO's own enum values. Provider=sqloledb (SQL Server)
' is handed on to MariaDB through MySqlConnector; a provider that cannot be had here fails at Open,
' as ADO does where a provider is not installed. Recordsets are client-side: every row is fetched
' at Open, so a command can run on the same connection while one is open.
' Jet's dBase IV reader (Provider=Microsoft.Jet.OLEDB.4.0;Extended Properties=dbase IV) reads each
' *.dbf file of the Data Source folder, read only, into an in-memory SQLite database
' (Mono.Data.Sqlite) as a table named after the file, and the SQL runs there.

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum CursorLocationEnum
    adUseClient = 3
End Enum

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
End Enum

Public Enum DataTypeEnum
    adVarWChar = 202
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Class Connection

    ' SQL Server takes "Delete wCar where ..." without FROM; MariaDB needs "Delete From wCar where ...".
    Private Shared ReadOnly DeleteWithoutFrom As New Regex("^\s*Delete\s+(\w+)\s+where\b", RegexOptions.IgnoreCase)

    Private DbConn As DbConnection

    Public Property CursorLocation As CursorLocationEnum

    Public ReadOnly Property State As ObjectStateEnum
        Get
            If DbConn IsNot Nothing AndAlso DbConn.State = Data.ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
            Return ObjectStateEnum.adStateClosed
        End Get
    End Property

    Public Sub Open(ByVal ConnectionString As String)
        Dim parts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each sPart As String In ConnectionString.Split(";"c)
            Dim iPos As Integer = sPart.IndexOf("="c)
            If iPos > 0 Then parts(sPart.Substring(0, iPos).Trim()) = sPart.Substring(iPos + 1).Trim()
        Next
        Dim sProvider As String = Part_Get(parts, "Provider")

        If String.Equals(sProvider, "sqloledb", StringComparison.OrdinalIgnoreCase) Then
            Dim csb As New MySqlConnector.MySqlConnectionStringBuilder()
            Dim sHost As String = Part_Get(parts, "Data Source")
            ' SQL Server's "host,port" form names the port.
            Dim iComma As Integer = sHost.IndexOf(","c)
            If iComma >= 0 Then
                csb.Port = CUInt(sHost.Substring(iComma + 1))
                sHost = sHost.Substring(0, iComma)
            End If
            csb.Server = sHost
            csb.Database = Part_Get(parts, "initial catalog")
            csb.UserID = Part_Get(parts, "User ID")
            csb.Password = Part_Get(parts, "Password")
            DbConn = New MySqlConnector.MySqlConnection(csb.ConnectionString)
            DbConn.Open()
        ElseIf String.Equals(sProvider, "Microsoft.Jet.OLEDB.4.0", StringComparison.OrdinalIgnoreCase) AndAlso _
               String.Equals(Part_Get(parts, "Extended Properties"), "dbase IV", StringComparison.OrdinalIgnoreCase) Then
            DbConn = New Mono.Data.Sqlite.SqliteConnection("Data Source=:memory:")
            DbConn.Open()
            For Each sFile As String In Directory.GetFiles(Part_Get(parts, "Data Source"))
                If Path.GetExtension(sFile).ToLower() = ".dbf" Then Dbf_Load(sFile)
            Next
        Else
            Throw New InvalidOperationException("Provider cannot be found. It may not be properly installed. (" & sProvider & ")")
        End If
    End Sub

    Private Shared Function Part_Get(ByVal parts As Dictionary(Of String, String), ByVal sKey As String) As String
        Dim sValue As String = ""
        parts.TryGetValue(sKey, sValue)
        Return sValue
    End Function

    ' One dBase file: the header gives the record count, the header length and the record length;
    ' field descriptors of 32 bytes follow up to 0x0D; records marked deleted ("*") are skipped.
    ' Character fields are trimmed, numeric fields (N, F) are numbers.
    Private Sub Dbf_Load(ByVal sFile As String)
        Dim data As Byte() = File.ReadAllBytes(sFile)
        Dim iCount As Integer = BitConverter.ToInt32(data, 4)
        Dim iHeader As Integer = BitConverter.ToUInt16(data, 8)
        Dim iRecord As Integer = BitConverter.ToUInt16(data, 10)
        Dim names As New List(Of String)
        Dim types As New List(Of Char)
        Dim lengths As New List(Of Integer)
        For iPos As Integer = 32 To iHeader - 2 Step 32
            If data(iPos) = &HD Then Exit For
            names.Add("""" & Encoding.ASCII.GetString(data, iPos, 11).Split(ChrW(0))(0).Trim() & """")
            types.Add(ChrW(data(iPos + 11)))
            lengths.Add(data(iPos + 16))
        Next
        Dim sTable As String = """" & Path.GetFileNameWithoutExtension(sFile) & """"
        Execute("create table " & sTable & " (" & String.Join(", ", names) & ")")
        Using cmd As DbCommand = Command_Create("insert into " & sTable & " values (" & String.Join(", ", names.Select(Function(n) "?")) & ")")
            For iRow As Integer = 0 To iCount - 1
                Dim iField As Integer = iHeader + iRow * iRecord
                If data(iField) = AscW("*"c) Then Continue For
                iField += 1
                cmd.Parameters.Clear()
                For i As Integer = 0 To names.Count - 1
                    Dim sValue As String = Encoding.Default.GetString(data, iField, lengths(i)).Trim()
                    iField += lengths(i)
                    Dim prm As DbParameter = cmd.CreateParameter()
                    If types(i) = "N"c OrElse types(i) = "F"c Then
                        prm.Value = If(sValue = "", DBNull.Value, CObj(Double.Parse(sValue, Globalization.CultureInfo.InvariantCulture)))
                    Else
                        prm.Value = sValue
                    End If
                    cmd.Parameters.Add(prm)
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    Public Sub Close()
        DbConn.Close()
    End Sub

    ' RecordsAffected receives the number of rows the statement changed.
    Public Sub Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1)
        Using cmd As DbCommand = Command_Create(CommandText)
            RecordsAffected = cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Command_Create(ByVal CommandText As String) As DbCommand
        Dim cmd As DbCommand = DbConn.CreateCommand()
        cmd.CommandText = DeleteWithoutFrom.Replace(CommandText, "Delete From $1 where", 1)
        Return cmd
    End Function

End Class

Public Class Recordset

    Private ReadOnly rows As New List(Of Object())
    Private ReadOnly names As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private iRow As Integer

    Public Property CursorLocation As CursorLocationEnum
    Public ReadOnly Property State As ObjectStateEnum

    ' Source is SQL text run on ActiveConnection, or a Command that carries its own connection.
    Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Connection = Nothing, _
                    Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, _
                    Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
        Dim cmd As DbCommand
        If TypeOf Source Is Command Then
            cmd = DirectCast(Source, Command).DbCommand_Get()
        Else
            cmd = ActiveConnection.Command_Create(CStr(Source))
        End If
        rows.Clear()
        names.Clear()
        Using cmd
            Using reader As DbDataReader = cmd.ExecuteReader()
                For i As Integer = reader.FieldCount - 1 To 0 Step -1
                    names(reader.GetName(i)) = i
                Next
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
            End Using
        End Using
        iRow = 0
        _State = ObjectStateEnum.adStateOpen
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return iRow >= rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        iRow += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    Friend Function Value_Get(ByVal sName As String) As Object
        If Not names.ContainsKey(sName) Then
            Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal. (" & sName & ")")
        End If
        Return rows(iRow)(names(sName))
    End Function

    Public Sub Close()
        rows.Clear()
        _State = ObjectStateEnum.adStateClosed
    End Sub

End Class

Public Class Fields

    Private ReadOnly rst As Recordset

    Friend Sub New(ByVal rst As Recordset)
        Me.rst = rst
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As String) As Field
        Get
            Return New Field(rst.Value_Get(Index))
        End Get
    End Property

End Class

Public Class Field

    ' NULL reads as DBNull.
    Public ReadOnly Property Value As Object

    Friend Sub New(ByVal Value As Object)
        _Value = Value
    End Sub

End Class

Public Class Command

    Public Property ActiveConnection As Connection
    Public Property CommandText As String
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, _
                                    ByVal Size As Integer, ByVal Value As Object) As Parameter
        Return New Parameter(Value)
    End Function

    Public Sub Execute()
        Using cmd As DbCommand = DbCommand_Get()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Parameters bind by position to the "?" marks of CommandText.
    Friend Function DbCommand_Get() As DbCommand
        Dim cmd As DbCommand = ActiveConnection.Command_Create(CommandText)
        For Each prm As Parameter In Parameters.Items
            Dim dbPrm As DbParameter = cmd.CreateParameter()
            dbPrm.Value = If(prm.Value, DBNull.Value)
            cmd.Parameters.Add(dbPrm)
        Next
        Return cmd
    End Function

End Class

Public Class Parameters

    Friend ReadOnly Items As New List(Of Parameter)

    Public Sub Append(ByVal prm As Parameter)
        Items.Add(prm)
    End Sub

End Class

Public Class Parameter

    Friend ReadOnly Value As Object

    Friend Sub New(ByVal Value As Object)
        Me.Value = Value
    End Sub

End Class
