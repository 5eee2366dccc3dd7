Option Explicit On

Imports System.Data.OleDb

Public Class CComparer
    Implements IDisposable

    ''' <summary>
    ''' Compare sets Same when no table produced difference text and Different otherwise; Unknown is
    ''' the value set by the constructor.
    ''' </summary>
    Enum DbStateEnum
        Same
        Different
        Unknown
    End Enum
    Public DbState As DbStateEnum
    ''' <summary>
    ''' Set True only on Compare's Halt path, when Offering Helper is detected running partway
    ''' through a comparison.
    ''' </summary>
    Public Interrupted As Boolean
#Region "Dispose Pattern"
    Private disposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only records that disposal happened; every database connection in this class is opened and
    ''' closed inside a Using block in the method that needs it.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposed = False Then
            If disposing Then
                disposed = True
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Reassigned by each method that walks a table list, so its contents reflect whichever list
    ''' was loaded last.
    ''' </summary>
    Private Tables As Object
    ''' <summary>
    ''' CompareTable reads this field for its merge, so it must hold the key of the current table
    ''' before CompareTable is called.
    ''' </summary>
    Private pKey As String
    Private sql As String
    Private strDataPath As String
    Private strNamesFile As String
    Private mServerURL As String
    ''' <summary>
    ''' One builder is shared by every method, and each overwrites "Data Source" before opening a
    ''' connection. UploadLogfile sets Mode to ReadWrite and nothing sets it back, so later
    ''' connections from this instance open that way.
    ''' </summary>
    Private builder As OleDbConnectionStringBuilder
    ''' <summary>
    ''' dtSvr holds the current table's rows parsed from the server and dtLoc holds the same table
    ''' read locally; CompareTable reads both.
    ''' </summary>
    Private dtSvr As MyDataTable
    Private dtLoc As MyDataTable
    Private WithEvents mInetCtl As InetCtrl
    ''' <summary>
    ''' Difference text for all tables, cleared at the start of Compare and appended to by
    ''' CompareTable.
    ''' </summary>
    Public LogOutput As String

    Public Sub New()
        mInetCtl = New InetCtrl
        strDataPath = GetRegPath("DataPath")
        ' An empty registry DataPath means no configured location, so the program's own folder and
        ' the default names file are used together.
        If strDataPath <> "" Then
            strNamesFile = GetRegPath("NamesFilename")
        Else
            strDataPath = GetOurPath()
            strNamesFile = "Names.mdb"
        End If

        builder = New OleDbConnectionStringBuilder
        builder.Add("Provider", "Microsoft.ACE.OLEDB.12.0")
        builder.Add("Jet OLEDB:System Database", MyOleDb.SystemMDWPath())
        builder.Add("User ID", "Admin")
        builder.Add("Mode", "Read")

        ' The stored password is hex text, turned into characters first and then decrypted before
        ' being handed to the server link.
        mInetCtl.SetDbParameters(LoadCloudSetting("WebStore User"),
                                 Decrypt(HexToChar(LoadCloudSetting("WebStore Password"))),
                                 LoadCloudSetting("WebStore Database"))
        mInetCtl.SetWebParameters("ohclient", "YOUR_WEB_PASSWORD")
        mServerURL = "http://" & LoadCloudSetting("WebStore Server") & "/serverlink4.php"
        mInetCtl.ErrorLogPath = GetOurPath() & "\errorlog.txt"

        DbState = DbStateEnum.Unknown
        Interrupted = False
    End Sub

    ''' <summary>
    ''' For every table, the remote rows are fetched as text with the same SQL used locally, parsed
    ''' into dtSvr, the local rows are read into dtLoc, and CompareTable merges the two. IsOHRunning
    ''' is checked after each step, so the run stops as soon as Offering Helper starts.
    ''' </summary>
    Function Compare() As String
        '=== Return value is the results of the compare. Use an empty string for same.
        Dim TableIndex As Integer
        Dim rs As String

        LogOutput = ""

        builder.Item("Data Source") = PathAppend(strDataPath, "Offerings.mdb")

        '=== Compare the Offering Tables
        Using dbOff As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            Tables = GetOfferingsTables()
            ' Tables is held as Object, so the bounds and the indexing here are resolved at run
            ' time.
            For TableIndex = LBound(Tables) To UBound(Tables)
                MainForm.PutMsg(Tables(TableIndex))
                ' The key orders both the remote and local queries, which is what lets
                ' CompareTable walk the two row sets in step.
                pKey = MyOleDb.GetPrimaryKey(Tables(TableIndex), dbOff.mCon)
                sql = "SELECT * FROM `" & Tables(TableIndex) & "` ORDER BY `" & pKey & "`"
                rs = mInetCtl.ServerCmd(mServerURL, SVRCMD_FetchRS, mInetCtl.MakePacketElement(sql))
                If IsOHRunning() Then GoTo Halt
                ' ParseToRS looks up columns in dtSvr by name and reads their data types, so dtSvr
                ' has to carry this table's columns before the server text is parsed into it.
                dtSvr = dbOff.GetDataTable(Tables(TableIndex), False, False)
                ' rs is passed by reference and ends up holding any text that was not consumed.
                ParseToRS(rs, dtSvr)
                If IsOHRunning() Then GoTo Halt
                dtLoc = dbOff.GetDataTable(sql, True, False)
                CompareTable(Tables(TableIndex))
                If IsOHRunning() Then GoTo Halt
            Next
        End Using

        ' Both connections come from the shared builder, so Data Source must be switched before
        ' the names file is opened.
        builder.Item("Data Source") = PathAppend(strDataPath, strNamesFile)

        '=== Compare the Names Tables
        Using dbNames As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            Tables = GetNamesTables()
            For TableIndex = LBound(Tables) To UBound(Tables)
                MainForm.PutMsg(Tables(TableIndex))
                pKey = MyOleDb.GetPrimaryKey(Tables(TableIndex), dbNames.mCon)
                ' Names is read with an explicit column list built by GetNamesFields, so the
                ' server and local queries ask for the same columns.
                If Tables(TableIndex) = "Names" Then
                    sql = "SELECT " & GetNamesFields() & " FROM `Names` ORDER BY `" & pKey & "`"
                Else
                    sql = "SELECT * FROM `" & Tables(TableIndex) & "` ORDER BY `" & pKey & "`"
                End If
                rs = mInetCtl.ServerCmd(mServerURL, SVRCMD_FetchRS, mInetCtl.MakePacketElement(sql))
                If IsOHRunning() Then GoTo Halt
                dtSvr = dbNames.GetDataTable(Tables(TableIndex), False, False)
                ParseToRS(rs, dtSvr)
                If IsOHRunning() Then GoTo Halt
                dtLoc = dbNames.GetDataTable(sql, True, False)
                CompareTable(Tables(TableIndex))
                If IsOHRunning() Then GoTo Halt
            Next
        End Using

        ' LogOutput is only appended to when a table has differences, so empty text means every
        ' table matched.
        If LogOutput = "" Then
            DbState = DbStateEnum.Same
        Else
            DbState = DbStateEnum.Different
        End If

        Return LogOutput
' Reached by GoTo from any IsOHRunning check; DbState is not assigned on this path and keeps its
' previous value.
Halt:
        Interrupted = True
        LogOutput = LogOutput + "OHCompare Halted : Offering Helper is running."
        Return LogOutput
    End Function

    ''' <summary>
    ''' Repeats ReadAllTableData until Environment.TickCount passes the starting count by 10000
    ''' milliseconds.
    ''' </summary>
    Sub Test()
        Dim st As Integer
        st = Environment.TickCount
        Do
            ReadAllTableData()
        Loop Until Environment.TickCount > st + 10000
    End Sub

    ''' <summary>
    ''' Reads every local table, then the offerings and names tables, and discards each result
    ''' straight away; nothing is compared or logged.
    ''' </summary>
    Sub ReadAllTableData()
        Dim Row As Integer
        Dim TableIndex As Integer
        Dim tblName As String
        Dim dt As MyDataTable

        builder.Item("Data Source") = PathAppend(strDataPath, "Offering Helper.mdb")

        '=== Read data from all local tables.
        Using db As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            ' Lists table names from the Access system catalogue MSysObjects, filtered on its Type
            ' and Flags columns.
            sql = "SELECT `Id`, `Name` FROM MSysObjects WHERE Type=1 AND Flags=0"
            dt = db.GetDataTable(sql, True, False)
            For Row = 0 To dt.Rows.Count - 1
                tblName = dt.Rows(Row)("Name")
                MainForm.PutMsg(tblName)
                pKey = MyOleDb.GetPrimaryKey(tblName, db.mCon)
                sql = "SELECT * FROM `" & tblName & "` ORDER BY `" & pKey & "`"
                dtLoc = db.GetDataTable(sql, True, False)
                ' Each table is cleared and disposed as soon as it has been read, so only one
                ' table's rows are held at a time.
                dtLoc.Clear()
                dtLoc.Dispose()
            Next
        End Using

        builder.Item("Data Source") = PathAppend(strDataPath, "Offerings.mdb")

        '=== Read the Offering Tables
        Using dbOff As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            Tables = GetOfferingsTables()
            For TableIndex = LBound(Tables) To UBound(Tables)
                MainForm.PutMsg(Tables(TableIndex))
                pKey = MyOleDb.GetPrimaryKey(Tables(TableIndex), dbOff.mCon)
                sql = "SELECT * FROM `" & Tables(TableIndex) & "` ORDER BY `" & pKey & "`"
                dtLoc = dbOff.GetDataTable(sql, True, False)
                dtLoc.Clear()
                dtLoc.Dispose()
            Next
        End Using

        builder.Item("Data Source") = PathAppend(strDataPath, strNamesFile)

        '=== Read the Names Tables
        Using dbNames As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            Tables = GetNamesTables()
            For TableIndex = LBound(Tables) To UBound(Tables)
                MainForm.PutMsg(Tables(TableIndex))
                pKey = MyOleDb.GetPrimaryKey(Tables(TableIndex), dbNames.mCon)
                If Tables(TableIndex) = "Names" Then
                    sql = "SELECT " & GetNamesFields() & " FROM `Names` ORDER BY `" & pKey & "`"
                Else
                    sql = "SELECT * FROM `" & Tables(TableIndex) & "` ORDER BY `" & pKey & "`"
                End If
                dtLoc = dbNames.GetDataTable(sql, True, False)
                dtLoc.Clear()
                dtLoc.Dispose()
            Next
        End Using

    End Sub

    ''' <summary>
    ''' The named mutex is treated as owned by Offering Helper while it runs. A missing mutex means
    ''' it is not running. Any other failure is logged and counted as running, so callers stop
    ''' rather than carry on.
    ''' </summary>
    Public Function IsOHRunning() As Boolean
        Dim Mutex As Threading.Mutex = Nothing

        '=== Check if Offering Helper has the running mutex, if so then it must be running.
        Try
            Mutex = Threading.Mutex.OpenExisting("OffHlp.Running")
        Catch ex As Threading.WaitHandleCannotBeOpenedException
            Return False   '=== The mutex has not yet been created, therefore OH is not running. 
        Catch ex As Exception
            WriteLog("Error in OHCompare.IsOHRunning : " & ex.Message)
            Return True
        End Try

        '=== The mutex exists. Check if it is acquired now. 
        If Mutex.WaitOne(0) Then
            '=== This thread acquired the mutex. This means OH is not running.
            Mutex.ReleaseMutex()
            Mutex.Close()
            Return False
        Else
            '=== This thread could not acquire the mutex, therefor OH has it.
            Mutex.Close()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Merge walk over two row sets sorted by pKey. For example, with local keys 1,2,4 and server
    ''' keys 1,3,4, key 1 is compared field by field, 2&lt;3 logs local 2 as extra, 4&gt;3 logs
    ''' remote 3 as extra, and 4 is compared. Pairing only works if the database ORDER BY agrees
    ''' with VB's comparison of the key values. Returns 0 on completion, and differences go only to
    ''' LogOutput.
    ''' </summary>
    Private Function CompareTable(Tbl As String) As Integer
        '=== Returns 0 for same, any other value for not same

        Dim Col As String
        Dim Differences As String = ""
        Dim Loc As Object
        Dim RowDifferences As String
        Dim Svr As Object
        Dim IsDifferent As Boolean
        Dim IsRowDifferent As Boolean
        Dim ignore As String

        Dim lRowLoc As Long
        Dim lRowSvr As Long

        CompareTable = -1

        ' The ignore list is padded with spaces so the InStr test matches whole names only; "
        ' Print " matches column Print but not a column named Printed.
        ignore = IgnoreFields(Tbl)

        lRowLoc = 0
        lRowSvr = 0
        While lRowLoc < dtLoc.Rows.Count
            '=== Check for extra rows in table
            If lRowSvr >= dtSvr.Rows.Count Then
                ' Once the server rows are exhausted, every remaining local row has no partner.
                Differences &= "Extra row in Local table: " & vbCrLf & "     " & RowValues(dtLoc.Rows(lRowLoc)) & vbCrLf
                lRowLoc += 1
            ElseIf dtLoc.Rows(lRowLoc)(pKey) <> dtSvr.Rows(lRowSvr)(pKey) Then
                If dtLoc.Rows(lRowLoc)(pKey) > dtSvr.Rows(lRowSvr)(pKey) Then
                    Differences &= "Extra row in Remote table: " & vbCrLf & "     " & RowValues(dtSvr.Rows(lRowSvr)) & vbCrLf
                    lRowSvr += 1
                Else
                    Differences &= "Extra row in Local table: " & vbCrLf & "     " & RowValues(dtLoc.Rows(lRowLoc)) & vbCrLf
                    lRowLoc += 1
                End If
            Else
                RowDifferences = ""
                IsRowDifferent = False
                For fld As Integer = 0 To dtLoc.Columns.Count - 1
                    '=== Compare all fields. 
                    Col = dtLoc.Columns(fld).ColumnName
                    If InStr(ignore, " " & Col & " ") = 0 Then
                        Loc = dtLoc.Rows(lRowLoc)(Col) '=== Get the values to compare.
                        Svr = dtSvr.Rows(lRowSvr)(Col)

                        ' Every compared field of the local row is listed, and a differing field
                        ' gets " <<>> " plus the server value appended, e.g. "Id=5, Amount=10 <<>>
                        ' 12". The text is logged only if at least one field differs.
                        RowDifferences &= IIf(RowDifferences <> "", ", ", "") & Col & "=" & IIf(IsDBNull(Loc), "NULL", Loc)

                        ' If the field is a date then just compare the general date format (date + time)
                        If dtLoc.Columns(Col).DataType.Equals(Type.GetType("System.DateTime")) Then
                            ' Dates are compared as formatted General Date text, so two values
                            ' that format to the same text count as equal.
                            If Not IsDBNull(Loc) Then Loc = Format(Loc, "General Date")
                            If Not IsDBNull(Svr) Then Svr = Format(Svr, "General Date")
                        End If

                        IsDifferent = False
                        ' Two nulls count as equal, one null counts as different, and otherwise
                        ' the values are compared with the late-bound = operator.
                        If IsDBNull(Loc) Xor IsDBNull(Svr) Then
                            '=== Here, one value is DBNull and the other is not.
                            IsDifferent = True
                        ElseIf Not (IsDBNull(Loc) And IsDBNull(Svr)) AndAlso Not (Loc = Svr) Then
                            '=== Here, the values must not be DBNull and be unequal 
                            IsDifferent = True
                        End If

                        If IsDifferent Then
                            RowDifferences &= " <<>> " & IIf(IsDBNull(Svr), "NULL", Svr)
                            IsRowDifferent = True
                        End If
                    End If
                Next
                If IsRowDifferent Then Differences &= "Row Different:" & vbCrLf & "     " & RowDifferences & vbCrLf
                lRowLoc += 1
                lRowSvr += 1
            End If
        End While

        '=== Check for extra rows in Svr
        While lRowSvr < dtSvr.Rows.Count
            Differences &= "Extra row in Remote table: " & vbCrLf & "     " & RowValues(dtSvr.Rows(lRowSvr)) & vbCrLf
            lRowSvr += 1
        End While

        ' The table header is written only when that table had differences.
        If Differences <> "" Then
            LogOutput &= vbCrLf & "TABLE=" & UCase(Tbl) & vbCrLf & Differences
        End If

        CompareTable = 0
    End Function

    ''' <summary>
    ''' Returns the space-padded list of columns that CompareTable skips for the given table, or an
    ''' empty string when none are skipped.
    ''' </summary>
    Function IgnoreFields(Tbl As String) As Object
        '=== Here return field names, separated by spaces with a space at beginning and end, that indicate
        '=== fields that should NOT be compared for differences. This is useful for special cases that are
        '=== known to change, allowing re-fetching from server to be usefully compared to previous local data.
        Select Case Tbl
            Case "Receipts Data"
                IgnoreFields = " Print "
            Case Else
                IgnoreFields = ""
        End Select
    End Function

    ''' <summary>
    ''' Fills dt from " | "-separated server text. For example, "2 | 2 | Id | Name | 1 | A | 2 | B"
    ''' gives 2 rows and the fields Id and Name, with rows (1,A) and (2,B). It ends with j=8, past
    ''' the last index of 7, so txtRS becomes empty.
    ''' </summary>
    Function ParseToRS(ByRef txtRS As String, ByRef dt As MyDataTable) As Integer
        Dim errCount As Long
        Dim FieldCount As Long
        Dim Fields() As String
        Dim i As Long
        Dim j As Long
        Dim fld As Integer
        Dim Pieces() As String
        Dim RowCount As Long
        Dim rownew As DataRow
        Dim Token As String

        '=== ParseToRS returns, via the reference parameter txtRS, the remainder of txtRS that was not
        '=== processed. The function return result is the number of rows parsed.

        ParseToRS = -1

        errCount = 0

        '=== Pieces(0) = Number of Rows
        '=== Pieces(1) = Number of Fields
        '=== Pieces(2) = First Field name
        '=== Pieces (n) = nth Field name
        '=== Pieces (n+1) = (1,1)
        '=== Pieces (n+2) = (1,2) ...
        '--has been fixed to use spaces after/before the pipe. This required changing the server to insure
        '--that a single space is present instead of a blank string. Also must replace all problem strings in the
        '--various tables.

        Pieces = Split(txtRS, " | ")
        ' Fewer than two pieces means the row and field counts themselves are missing.
        If UBound(Pieces) < 1 Then Err.Raise(vbObjectError + 1, "Offering Helper", "Unexpected recordset text from server.")
        RowCount = Val(Pieces(0))
        FieldCount = Val(Pieces(1))
        ' Rejects negative counts, rows with no fields, and text with too few pieces for the
        ' header plus every cell. CDbl makes the row-times-field product double arithmetic instead
        ' of Long. In the example above, 2+2+2*2=8 pieces are needed and 8 are present.
        If RowCount < 0 OrElse FieldCount < 0 OrElse (FieldCount = 0 AndAlso RowCount > 0) _
            OrElse 2 + FieldCount + CDbl(RowCount) * FieldCount > Pieces.Length Then
            Err.Raise(vbObjectError + 1, "Offering Helper", "Unexpected recordset text from server.")
        End If
        ' ReDim gives FieldCount+1 slots, and only the first FieldCount are filled.
        ReDim Fields(FieldCount)
        j = 2 'First field names starts with the 2nd string in the array
        For i = 0 To FieldCount - 1
            ' A doubled pipe inside a piece stands for a literal pipe character.
            Fields(i) = Replace(Pieces(j), "||", "|")
            j += 1
        Next

        For i = 1 To RowCount
            '=== Process each row.
            rownew = dt.NewRow
            For fld = 0 To FieldCount - 1
                '=== Process a field. Assume text if not empty.
                Token = Replace(Pieces(j), "||", "|")
                ' An empty token leaves the column at the DataTable's default value for a new row.
                If Token <> "" Then
                    ' Errors are trapped per cell, so a value that fails conversion or names an
                    ' unknown column is counted and logged while the row is still added.
                    On Error Resume Next
                    ' A token of two double-quote characters stands for an empty string, as
                    ' distinct from an empty token.
                    If Token = """""" Then
                        rownew(Fields(fld)) = ""
                    Else
                        If dt.Columns(Fields(fld)).DataType.Equals(Type.GetType("System.Boolean")) Then
                            rownew(Fields(fld)) = CBool(Token)
                        Else
                            rownew(Fields(fld)) = Token
                        End If
                    End If
                    If Err.Number <> 0 Then
                        errCount += 1
                        ' Only the first 499 errors are logged in detail, the 500th writes a
                        ' single suppression notice, and later ones are only counted.
                        If errCount < 500 Then
                            WriteLog("Error in ParseToRS: " & Err.Description & " (" & Err.Number & ")")
                            WriteLog("   Field=" & Fields(fld) & "; Value=" & Token)
                        ElseIf errCount = 500 Then
                            WriteLog("FURTHER ERRORS IN PARSETORS SUPPRESSED.")
                        End If
                    End If
                    On Error GoTo 0
                End If
                j += 1
            Next
            dt.Rows.Add(rownew)
        Next i

        ' The row count is only seen by the caller when no cell errors occurred, because the raise
        ' at the end replaces the return.
        ParseToRS = RowCount

        '=== Process the remaining string.
        If j > UBound(Pieces) Then
            txtRS = ""
        Else
            For i = 0 To j - 1
                Pieces(i) = ""
            Next
            txtRS = Join(Pieces, " | ")
            txtRS = Mid(txtRS, j * 3)
        End If

        ' The raise comes after dt has been filled and txtRS updated, so rows parsed before the
        ' error stay in the table.
        If errCount Then Err.Raise(vbObjectError + 1, "Offering Helper", "Errors were encountered converting text to recordset.  See log file for more info.")

    End Function

    ''' <summary>
    ''' Builds "Column=value" pairs for every column, separated by commas, using each value's
    ''' ToString.
    ''' </summary>
    Public Function RowValues(dr As DataRow) As String
        RowValues = ""
        For i As Integer = 0 To dr.Table.Columns.Count - 1
            If i > 0 Then RowValues &= ", "
            RowValues &= dr.Table.Columns(i).ColumnName & "=" & dr(i).ToString
        Next
    End Function

    ''' <summary>
    ''' Reads the last upload marker from Local Data, gets the log text via RecentLogContents, and
    ''' sends "0", the computer name and the log. The marker is saved back only when the server
    ''' replies exactly "0&gt;&gt;Ok".
    ''' </summary>
    Public Sub UploadLogfile()
        Dim lastUploadID As String
        Dim log As String
        Dim msg As String
        Dim res As String

        builder.Item("Data Source") = PathAppend(GetOurPath(), "Offering Helper.mdb")
        ' The UPDATE below needs write access, which the constructor's Read mode would not give.
        builder.Item("Mode") = "ReadWrite"

        Using db As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            Dim sql As String = "SELECT `Data1` FROM `Local Data` WHERE `Key` = 'LastLogUpload'"
            lastUploadID = db.ExecuteSQL(sql, False)

            '=== Get recent log contents
            log = RecentLogContents(lastUploadID)

            If TrimWhiteSpace(log) <> "" Then
                '=== Upload the log to the server.
                msg = mInetCtl.MakePacketElement("0") & mInetCtl.MakePacketElement(GetComputerName()) _
                        & mInetCtl.MakePacketElement(log)
                res = mInetCtl.ServerCmd(mServerURL, SVRCMD_UploadLog, msg)
                If res = "0>>Ok" Then
                    '=== Update the logfile upload ID
                    sql = "UPDATE `Local Data` SET `Data1`='" & QuoteApostrophe(lastUploadID) & "' WHERE `Key`='LastLogUpload'"
                    db.ExecuteSQL(sql, False)
                Else
                    WriteLog("UploadLogfile failed from OHCompare : " & mInetCtl.StatusDescription)
                End If
            End If

        End Using
    End Sub

    ''' <summary>
    ''' The Order argument decides which of the five linked tables come first. Collection.Add raises
    ''' on a duplicate key, and On Error Resume Next skips those duplicates. For example, Services
    ''' from GetOfferingsTables is skipped, so it keeps the position given by Order. Any other Order
    ''' value raises before anything is added.
    ''' </summary>
    Function GetAllTables(Optional Order As String = "ParentFirst") As Collection
        Dim TableList As New Collection
        Dim tName As String
        Dim NamesTables() As String

        If Order = "ParentFirst" Then
            TableList.Add("Services", "Services")
            TableList.Add("Offerings", "Offerings")
            TableList.Add("Designations", "Designations")
            TableList.Add("Receipt Sets", "Receipt Sets")
            TableList.Add("Receipts Data", "Receipts Data")
        ElseIf Order = "ChildFirst" Then
            TableList.Add("Designations", "Designations")
            TableList.Add("Offerings", "Offerings")
            TableList.Add("Services", "Services")
            TableList.Add("Receipts Data", "Receipts Data")
            TableList.Add("Receipt Sets", "Receipt Sets")
        Else
            Err.Raise(vbObjectError, "Offering Helper", "Unexpected parameter value.")
        End If

        On Error Resume Next ' get out if collection already has a key because the tables lists may overlap.

        '==== Now add the standard offering and names tables.
        For Each tName In GetOfferingsTables()
            TableList.Add(tName, tName)
        Next
        NamesTables = GetNamesTables()
        For Each tName In NamesTables
            TableList.Add(tName, tName)
        Next

        Return TableList
    End Function

    ''' <summary>
    ''' Returned as Object holding a String array, and callers index it with LBound and UBound.
    ''' </summary>
    Public Function GetOfferingsTables() As Object
        GetOfferingsTables = {
            "Defaults",
            "Designation Categories",
            "Gifts in Kind",
            "Label Definitions",
            "Services",
            "Offerings",
            "Designations",
            "OH Data",
            "OH Table",
            "PAD Definitions",
            "Pledges",
            "Receipt Sets",
            "Receipts Data"}
    End Function

    Public Function GetNamesTables() As String()
        GetNamesTables = {"Names", "UDFieldsExt"}
    End Function

    ''' <summary>
    ''' Takes the column names of Names from the stored CREATE TABLE text and then appends the
    ''' user-defined fields. After the split on commas, a piece whose text before the first backtick
    ''' is blank is a column. For example, "  `LastName` TEXT(50)" yields `LastName`, while "2)"
    ''' from DECIMAL(10,2) or "PRIMARY KEY (`Id`)" is skipped.
    ''' </summary>
    Public Function GetNamesFields() As String
        Dim Fields As New List(Of String)
        Dim SingleField As String
        Dim Pieces() As String
        Dim FieldParts As Object
        Dim SqlCmd As Object
        Dim DDL As String

        ' The stored DDL lives in Offering Helper.mdb under the program path, not under
        ' strDataPath.
        builder.Item("Data Source") = PathAppend(GetOurPath(), "Offering Helper.mdb")
        Using db As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            SqlCmd = "SELECT `Data` FROM Storage WHERE `Key`='ServerTables.SQL.Names'"
            DDL = db.ExecuteSQL(SqlCmd, False)
            Pieces = Split(DDL, "CREATE TABLE `Names` (")
            Pieces = Split(Pieces(1), ",")
            For Each SingleField In Pieces
                FieldParts = Split(SingleField, "`")
                If Trim(Replace(FieldParts(0), vbCrLf, "")) = "" Then Fields.Add("`" & FieldParts(1) & "`")
            Next
        End Using

        builder.Item("Data Source") = PathAppend(strDataPath, strNamesFile)
        Using db As New MyOleDb(builder.ConnectionString, MyOleDb.ParamTypeEnum.ConnectionString)
            Dim Reader As OleDbDataReader
            ' User-defined field names come from the names file, in the order of its [Order]
            ' column, so they follow the Names columns in the list.
            Reader = db.GetDataReader("SELECT * FROM UDFieldsExt ORDER BY UDFieldsExt.[Order];")
            If Reader.HasRows Then
                While Reader.Read()
                    Fields.Add("`" & Reader("Name") & "`")
                End While
            End If
            Reader.Close()
        End Using

        ' The backtick-quoted names are joined with ", " so Compare can drop the result straight
        ' into its SELECT list.
        Return String.Join(", ", Fields.ToArray)

    End Function
End Class
