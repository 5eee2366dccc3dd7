Imports System.IO
Imports OHCompare

' OHCompare's data layer (MyDb, MyOleDb, MyDataTable) as the program uses it, on files of the
' Access stand-in that each test makes in a temporary folder.
Public Class DataLayerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new DataLayerTests for each test, so every test gets its own randomly named
    ''' folder and its own database file, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly File As String

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File = Path.Combine(Folder, "Offerings.mdb")
        MyOleDb.CreateDatabase(File)
        Using db As New MyOleDb(File, MyDb.ParamTypeEnum.DbPath)
            ' AUTOINCREMENT makes new rows take IDs after the highest one used, so the row added
            ' in the write test is expected to get ID 3.
            db.ExecuteSQL("CREATE TABLE `Gifts in Kind` (`ID` INTEGER PRIMARY KEY AUTOINCREMENT, `Item` TEXT, `Given` DATETIME, `Amount` DOUBLE)", True)
            db.ExecuteSQL("INSERT INTO `Gifts in Kind` (`Item`, `Given`, `Amount`) VALUES ('Books', '2024-03-01 10:00:00', 12.5)", True)
            db.ExecuteSQL("INSERT INTO `Gifts in Kind` (`Item`, `Given`, `Amount`) VALUES ('Chairs', '2024-03-02 11:30:00', 40)", True)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Function ReadOnlyConnection() As String
        ' This connection string opens the file read-only; it shows that reads work without write
        ' access and that writes through it must raise.
        Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & File & ";Mode=Read"
    End Function

    <Fact>
    Public Sub ReadsTablesQueriesKeysAndValues()
        Using db As New MyOleDb(ReadOnlyConnection(), MyDb.ParamTypeEnum.ConnectionString)
            ' With a table name and True, every row is loaded together with the table's primary
            ' key. With a SELECT and False, only the columns come back (0 rows).
            Dim dt As MyDataTable = db.GetDataTable("Gifts in Kind", True)
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal("ID", dt.PrimaryKey(0).ColumnName)
            Assert.Equal(New Date(2024, 3, 2, 11, 30, 0), dt.Rows(1)("Given"))
            Dim schema As MyDataTable = db.GetDataTable("SELECT `ID`, `Item` FROM `Gifts in Kind`", False)
            Assert.Equal(0, schema.Rows.Count)
            Assert.Equal(2, schema.Columns.Count)
            Assert.Equal("ID", MyOleDb.GetPrimaryKey("Gifts in Kind", db.mCon))
            Assert.True(db.ColumnExists("Gifts in Kind", "Amount"))
            Assert.False(db.ColumnExists("Gifts in Kind", "Print"))
            ' Without the second argument, ExecuteSQL is expected to return the first column of
            ' the first row, here "Books" for ID 1.
            Assert.Equal("Books", db.ExecuteSQL("SELECT `Item` FROM `Gifts in Kind` ORDER BY `ID`"))
            Dim reader = db.GetDataReader("SELECT `Item` FROM `Gifts in Kind` ORDER BY `ID` DESC")
            Assert.True(reader.Read())
            Assert.Equal("Chairs", reader("Item"))
            reader.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WritesBackAddedChangedAndDeletedRowsWithNewIDs()
        Using db As New MyOleDb(File, MyDb.ParamTypeEnum.DbPath)
            ' The table loaded with the third argument True is the one that Update writes back.
            ' After Update the added row holds its new ID (3) and is Unchanged.
            Dim dt As MyDataTable = db.GetDataTable("Gifts in Kind", True, True)
            Dim row As DataRow = dt.NewRow
            row("Item") = "Tables"
            row("Given") = New Date(2024, 4, 1, 9, 15, 0)
            dt.Rows.Add(row)
            dt.Rows(0)("Amount") = 13.5
            dt.Rows(1).Delete()
            dt.Update()
            Assert.Equal(3, row("ID"))
            Assert.Equal(DataRowState.Unchanged, row.RowState)
        End Using
        Using db As New MyOleDb(File, MyDb.ParamTypeEnum.DbPath)
            Dim dt As MyDataTable = db.GetDataTable("SELECT * FROM `Gifts in Kind` ORDER BY `ID`", True)
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal(13.5, dt.Rows(0)("Amount"))
            Assert.Equal("Tables", dt.Rows(1)("Item"))
            Assert.Equal(New Date(2024, 4, 1, 9, 15, 0), dt.Rows(1)("Given"))
            ' With True, ExecuteSQL returns the number of rows changed: two, after one row was
            ' deleted and one added.
            Assert.Equal(2, db.ExecuteSQL("UPDATE `Gifts in Kind` SET `Amount` = 1", True))
        End Using
    End Sub

    <Fact>
    Public Sub CreatesAndCompactsDatabaseFiles()
        Dim other As String = Path.Combine(Folder, "Names.mdb")
        MyOleDb.CreateDatabase(other)
        Assert.True(IO.File.Exists(other))
        Using db As New MyOleDb(File, MyDb.ParamTypeEnum.DbPath)
            db.ExecuteSQL("CREATE TABLE `Big` (`ID` INTEGER PRIMARY KEY, `Text` TEXT)", True)
            ' 200 rows of 2000 characters each, then deleted, leave free space in the file;
            ' CompactDb must give that back and keep the other data, whose count comes back as a
            ' Long.
            For i As Integer = 1 To 200
                db.ExecuteSQL("INSERT INTO `Big` (`Text`) VALUES ('" & New String("x"c, 2000) & "')", True)
            Next
            db.ExecuteSQL("DELETE FROM `Big`", True)
        End Using
        Dim before As Long = New FileInfo(File).Length
        MyOleDb.CompactDb(File)
        Assert.True(New FileInfo(File).Length < before)
        Using db As New MyOleDb(File, MyDb.ParamTypeEnum.DbPath)
            Assert.Equal(2L, db.ExecuteSQL("SELECT COUNT(*) FROM `Gifts in Kind`"))
        End Using
    End Sub

    <Fact>
    Public Sub RaisesOnMissingFilesKeylessQueriesExistingFilesAndReadOnlyWrites()
        ' Opening a missing file, and creating over an existing one, must raise.
        Assert.ThrowsAny(Of Exception)(Function() New MyOleDb(Path.Combine(Folder, "None.mdb"), MyDb.ParamTypeEnum.DbPath))
        Assert.ThrowsAny(Of Exception)(Sub() MyOleDb.CreateDatabase(File))
        Using db As New MyOleDb(ReadOnlyConnection(), MyDb.ParamTypeEnum.ConnectionString)
            ' A keyed load from a query that has no primary key must raise with "primary key" in
            ' its message.
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() db.GetDataTable("SELECT `Item` FROM `Gifts in Kind`", True))
            Assert.Contains("primary key", ex.Message)
            Assert.ThrowsAny(Of Exception)(Function() db.ExecuteSQL("UPDATE `Gifts in Kind` SET `Amount` = 0", True))
        End Using
        Using db As New MyOleDb(File, MyDb.ParamTypeEnum.DbPath)
            ' Opened normally again, the file still shows the original 12.5, so the refused update
            ' changed nothing.
            Assert.Equal(12.5, db.ExecuteSQL("SELECT `Amount` FROM `Gifts in Kind` WHERE `ID` = 1"))
        End Using
    End Sub

End Class
