' Supplies the OLE DB versions of the connection, command, adapter and parameter objects that the
' base MyDb asks for, plus shared helpers that create, compact and inspect Access database files.
' MyDataTable holds the adapter that fills it and writes its edits back to the database. Once
' SetRowUpdatedHandler has wired the table's adapter to OnRowUpdatedOleDb, each inserted row gets
' its generated key copied back from the same connection. ShowCode walks through that flow, from
' running SQL to adding parent and child rows to reading with a data reader.
Imports Microsoft.Office
Imports System.IO

Public Class MyOleDb
    Inherits MyDb

    Public Sub New(ByVal strVal As String, ByVal ParamType As ParamTypeEnum)
        MyBase.New(strVal, ParamType)
    End Sub

    Public Sub New(ByVal con As Common.DbConnection)
        MyBase.New(con)
    End Sub

    ''' <summary>
    ''' An empty string builds a connection to DbPath through the ACE 12.0 provider; any other value
    ''' is used as a complete connection string.
    ''' </summary>
    Friend Overrides Function GetConnectionObject(Optional ByVal ConnectionString As String = "") As Common.DbConnection
        If ConnectionString = "" Then
            Return New OleDb.OleDbConnection( _
                "Provider=Microsoft.ACE.OLEDB.12.0; Data Source=" & DbPath & ";" & _
                "Persist Security Info=False;")
        Else
            Return New OleDb.OleDbConnection(ConnectionString)
        End If
    End Function

    ''' <summary>
    ''' The cast needs Adapter to be set already and to be an OleDbDataAdapter. After this, each row
    ''' the adapter writes raises OnRowUpdatedOleDb.
    ''' </summary>
    Protected Overrides Sub SetRowUpdatedHandler(ByVal tbl As MyDataTable)
        AddHandler CType(tbl.Adapter, OleDb.OleDbDataAdapter).RowUpdated, _
            AddressOf tbl.OnRowUpdatedOleDb
    End Sub

    Protected Overrides Function GetCommandObject(ByVal Sql As String, _
            ByVal Connection As Common.DbConnection) As Common.DbCommand
        Return New OleDb.OleDbCommand(Sql, Connection)
    End Function

    Protected Overrides Function GetDataAdapter(ByVal SelectCmd As String, _
             ByVal Connection As Common.DbConnection) As Common.DbDataAdapter
        Return New OleDb.OleDbDataAdapter(SelectCmd, Connection)
    End Function

    ''' <summary>
    ''' With no column, a bare parameter is returned. With a column, SourceColumn lets the adapter
    ''' fill the value from each row, and Date columns are then set to OleDbType.Date, replacing the
    ''' type that GetDbType gave.
    ''' </summary>
    Protected Overrides Function GetParameterObject(Optional ByVal col As System.Data.DataColumn = Nothing) As System.Data.Common.DbParameter
        Dim param As Common.DbParameter = New OleDb.OleDbParameter

        If Not col Is Nothing Then
            param.SourceColumn = col.ColumnName
            param.DbType = GetDbType(col.DataType)
            If col.DataType Is GetType(Date) Then
                CType(param, OleDb.OleDbParameter).OleDbType = OleDb.OleDbType.Date
            End If
        End If
        Return param
    End Function

    ''' <summary>
    ''' Raises an error rather than overwriting an existing file; otherwise ADOX, late-bound,
    ''' creates a new empty database at Filename.
    ''' </summary>
    Public Shared Sub CreateDatabase(ByVal Filename As String)
        'To create a database that uses the Jet database engine, you use the
        'Create method of the ADOX Catalog object.  This is the only way to
        'create a database with Ace 12.0.  
        If My.Computer.FileSystem.FileExists(Filename) Then
            Err.Raise(vbObjectError + 1, "DAOClass", _
                "Error in CreateDatabase.  File already exists.")
        Else
            Dim cat As Object = CreateObject("ADOX.Catalog")
            cat.Create("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _
                Filename & ";Jet OLEDB:Engine Type=5")
            cat = Nothing
        End If
    End Sub

    'Correctly results in 'id' or hm8036_id
    Public Shared Function GetPrimaryKey( _
            ByVal tableName As String, _
            ByVal con As OleDb.OleDbConnection) As String
        Dim tbl As New DataTable
        ' Backticks are removed from the name before it is quoted, so a`b becomes ab.
        Dim sql As String = "SELECT * FROM `" & Replace(tableName, "`", "") & "`"
        Dim da As New OleDb.OleDbDataAdapter(sql, con)

        ' Without AddWithKey, FillSchema reads no key information and PrimaryKey stays empty. Only
        ' the first key column is returned, so a composite key yields just its first column.
        da.MissingSchemaAction = MissingSchemaAction.AddWithKey
        da.FillSchema(tbl, SchemaType.Mapped)

        If tbl.PrimaryKey.Count = 0 Then
            Return ""
        Else
            Return tbl.PrimaryKey(0).ColumnName
        End If
    End Function

    Public Function ColumnExists( _
            ByVal TableName As String, _
            ByVal ColName As String) As Boolean
        Dim tbl As New DataTable
        Dim sql As String = "SELECT * FROM `" & Replace(TableName, "`", "") & "`"
        Dim da As New OleDb.OleDbDataAdapter(sql, CType(mCon, OleDb.OleDbConnection))

        ' Reads only the schema, so no rows are fetched.
        da.FillSchema(tbl, SchemaType.Mapped)
        Return tbl.Columns.Contains(ColName)
    End Function

    ''' <summary>
    ''' Keeps the last two characters of the CurVer value; a value ending in 14 gives "14", which
    ''' SystemMDWPath uses as the Office version folder.
    ''' </summary>
    Private Shared Function GetAccessVer() As String
        Dim obj As Object = ReadRegKey( _
            "HKEY_CLASSES_ROOT\Access.Application\CurVer", "")
        Return Right(CStr(obj), 2)
    End Function

    Public Shared Function SystemMDWPath() As String
        Dim path As String = _
            "HKEY_CURRENT_USER\Software\Microsoft\Office\" & _
            GetAccessVer & ".0\Access\Access Connectivity Engine\Engines"
        Dim FileName As String = ReadRegKey(path, "SystemDB")

        ' A name that does not exist as given is taken to be relative to the user profile folder.
        If Not FileExists(FileName) Then
            FileName = PathAppend( _
                Environment.GetEnvironmentVariable("UserProfile"), FileName)
        End If
        Return FileName
    End Function

    Public Shared Sub CompactDb(ByVal DbPath As String)
        Dim TempPath As String = IO.Path.GetTempPath
        Dim TempName As String

        'Repeat if a file already exists with the random name.  Do 
        '  not actually expect this to occur anytime in the 
        '  lifetime of this universe.
        Do
            ' The compact output must go to a path other than the source, so a fresh temporary
            ' name is used. The original is then deleted and the compacted copy is moved into its
            ' place.
            TempName = Path.Combine(TempPath, Path.GetRandomFileName)
        Loop Until Not Directory.Exists(TempName)

        Dim db As New Office.Interop.Access.Dao.DBEngine
        db.CompactDatabase(DbPath, TempName)
        File.Delete(DbPath)
        File.Move(TempName, DbPath)
    End Sub
End Class

Public Class MyDataTable
    Inherits DataTable

    Public Adapter As Common.DbDataAdapter
    Private mDb As MyDb

    Public Sub New(ByVal Db As MyDb)
        mDb = Db
    End Sub

    ''' <summary>
    ''' Shadows DataTable rather than overriding it. AcceptChanges runs after the adapter writes, so
    ''' every row ends up unchanged, including rows the handler skipped.
    ''' </summary>
    Public Shadows Sub Update()
        Adapter.Update(Me)
        Me.AcceptChanges()
    End Sub

    Public Sub OnRowUpdatedOleDb(ByVal sender As Object, _
            ByVal e As OleDb.OleDbRowUpdatedEventArgs)
        ' After an insert succeeds, reads @@IDENTITY on mDb.mCon, the connection that did the
        ' insert, and stores it in the first primary key column. If it returns 42, the new row's
        ' key becomes 42. The table must have a primary key. SkipCurrentRow ends the adapter's own
        ' work on the row, and Update accepts it afterwards.
        If e.Status = UpdateStatus.Continue AndAlso _
                e.StatementType = StatementType.Insert Then
            Dim cmd As New OleDb.OleDbCommand("SELECT @@IDENTITY", mDb.mCon)
            e.Row(Me.PrimaryKey(0).ColumnName) = CInt(cmd.ExecuteScalar)
            e.Status = UpdateStatus.SkipCurrentRow
        End If
    End Sub
End Class

Friend Class ShowCode
    Public Shared Sub ShowSampleCode()
        Dim db As MyOleDb
        Dim RowsUpdated As Integer
        Dim dt As MyDataTable
        Dim tblDaily As MyDataTable
        Dim row As DataRow
        Dim ID As Object
        Dim obj As Object

        db = New MyOleDb("C:\Projects\Trading\Test Suite\Backtest Log.mdb", _
            MyDb.ParamTypeEnum.DbPath)

        RowsUpdated = CInt(db.ExecuteSQL( _
            "SELECT Count(ID) FROM Backtests", False))

        obj = db.ExecuteSQL("UPDATE Backtests SET TickerSymbol='ES'", True)

        '**********Create 1 row in Backtests, then one row in Daily table.
        dt = db.GetDataTable("Backtests", True, True)
        tblDaily = db.GetDataTable("Days", False, False)
        row = dt.NewRow
        row("BackTestDate") = Now()
        row("NetPL") = 0
        dt.Rows.Add(row)
        dt.Update()
        ' ID holds the generated key only because OnRowUpdatedOleDb wrote it into the row during
        ' dt.Update.
        ID = row("ID")
        row = tblDaily.NewRow
        ' The child row points at the parent through the key that was just retrieved, so the
        ' parent must be saved first.
        row("BackTestID") = ID
        row("Trades") = 1
        tblDaily.Rows.Add(row)
        tblDaily.Update() 

        For Each row In dt.Rows
            If row("NetPL") > 10 Then
                row.BeginEdit()
                row("TraderName") = "Great"
                row.EndEdit()
            End If
        Next
        dt.Update()

        Dim dr As Common.DbDataReader = db.GetDataReader("SELECT * FROM Trades")
        If dr.HasRows Then
            Do While dr.Read
                Dim o As Object = dr("BuyPrice")
            Loop
        End If
        ' The reader is closed once all rows have been read.
        dr.Close()
    End Sub
End Class
