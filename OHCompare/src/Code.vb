''' <summary>
''' Base for one database provider. Subclasses supply the connection, command, adapter and
''' parameter objects and the RowUpdated handler. The code here stays provider-neutral.
''' </summary>
Public MustInherit Class MyDb
    Implements IDisposable
    Private disposed As Boolean = False
    Public mCon As System.Data.Common.DbConnection
    Friend DbPath As String

    Public Enum ParamTypeEnum
        DbPath
        ConnectionString
    End Enum


    Public Sub New()

    End Sub


    Public Sub New(strVal As String, ParamType As ParamTypeEnum) ' connection string or conection provider
        ' Any ParamType other than DbPath treats strVal as a connection string.
        If ParamType = ParamTypeEnum.DbPath Then ' conn provider
            DbPath = strVal
            If Not My.Computer.FileSystem.FileExists(Me.DbPath) Then
                Err.Raise(vbObjectError + 1, "MyDAO", "Error 'File not found' in MyDAO.New")
            End If
            mCon = Me.GetConnectionObject()
        Else ' conn string
            mCon = Me.GetConnectionObject(strVal)
            ' DbPath is taken from DataSource. GetDataReader later checks it as a file path,
            ' so it returns Nothing when DataSource is not an existing file.
            DbPath = mCon.DataSource
        End If
    End Sub


    Public Sub New(con As System.Data.Common.DbConnection)
        mCon = con
        DbPath = con.DataSource
    End Sub


    Friend MustOverride Function GetConnectionObject(Optional ConnectionString As String = "") As System.Data.Common.DbConnection


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Close is attempted on both the Dispose and the finalizer paths. Any error from it,
    ''' including a null mCon after the parameterless constructor, is ignored by On Error Resume
    ''' Next.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If _
            disposed Then
            Exit Sub
        End If

        If disposing Then
            disposed = True
            ' free managed resources here

        End If

        ' free unmanaged resources here. They get freed whether or not the
        ' reference is called explicitly

        On Error Resume Next
        mCon.Close()
    End Sub


    Public Sub Close()
        Dispose()
    End Sub

    Protected MustOverride Sub SetRowUpdatedHandler(tbl As MyDataTable)

    Public Function GetDataTable(source As String, FillDataTable As Boolean, Optional WantIDs As Boolean = False) _
        As _
        MyDataTable
        Dim tbl As New MyDataTable(Me)
        ' add SQL keyword if not present
        If InStr(source, "SELECT ", vbTextCompare) = 0 Then
            source = "SELECT * FROM `" & source & "`"
        End If
        ' create the data adapter object
        tbl.Adapter = Me.GetDataAdapter(source, Me.mCon)
        ' make sure we can open the connection
        If Me.mCon.State <> ConnectionState.Open Then
            Me.mCon.Open()
        End If
        ' make sure the schema has been loaded
        tbl.Adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        If FillDataTable Then
            ' get the data from the data source
            tbl.Adapter.Fill(tbl)
        Else
            ' load only the schema
            tbl.Adapter.FillSchema(tbl, SchemaType.Mapped)
        End If

        ' make sure we know the primary key
        If tbl.PrimaryKey.Count = 0 Then
            Err.Raise(vbObjectError + 4938, "MyDAO", "The specified SQL statement does not return a primary key")
        End If
        ' Only the first key column is used in the UPDATE and DELETE WHERE clauses.
        Dim key As String = tbl.PrimaryKey(0).ColumnName
        ' assume the primary key is an AutoNumber field
        tbl.Columns(key).ReadOnly = False
        ' create and assign update commands
        Me.BuildCommandObjects(tbl.Adapter, tbl, key)

        ' set the handler for getting new IDs
        If WantIDs Then
            Me.SetRowUpdatedHandler(tbl)
        End If

        Return tbl
    End Function

    Private Function GetBaseTableName(Source As String) As String
        Dim sel As System.Data.Common.DbCommand = Me.GetCommandObject(Source, Me.mCon)
        Dim rd As System.Data.Common.DbDataReader = Nothing

        rd = sel.ExecuteReader(CommandBehavior.KeyInfo)

        Dim dt As DataTable = rd.GetSchemaTable()
        Return "[" & dt.Rows(0)("BaseTableName") & "]"
    End Function


    Private Sub BuildCommandObjects(mAdapter As System.Data.Common.DbDataAdapter, Tbl As MyDataTable,
                                    PrimaryKey As String)
        Dim ar As New ArrayList ' holds the column names
        Dim arv As New ArrayList ' holds the value placeholders (?)
        Dim InsertCmd As System.Data.Common.DbCommand = GetCommandObject("", Me.mCon)
        Dim par As System.Data.Common.DbParameter
        Dim cmdText As String
        Dim UpdateCmd As System.Data.Common.DbCommand = GetCommandObject("", Me.mCon)
        Dim DeleteCmd As System.Data.Common.DbCommand = Me.GetCommandObject("", Me.mCon)
        ' Loop on all columns
        Dim col As DataColumn
        ' Parameters are added in the same column order as the names in ar. The "?"
        ' placeholders are positional, so the two must stay aligned.
        For Each col In Tbl.Columns
            ' add all columns except the AutoNumber primary key
            If Not col.Equals(Tbl.PrimaryKey(0)) Then
                ar.Add("[" & col.ColumnName & "]")
                ' add a value placeholder, regardless of parameter type
                arv.Add("?")
                ' add a parameter object to the INSERT and the UPDATE command
                InsertCmd.Parameters.Add(GetParameterObject(col))
                UpdateCmd.Parameters.Add(GetParameterObject(col))
            End If
        Next col
        ' Get the INSERT command.
        ' create the CommandText statement
        cmdText = "INSERT INTO [" & Tbl.TableName & "] (" &
                      Join(ar.ToArray(), ", ") &
                      ") VALUES (" & Join(arv.ToArray(), ", ") & ")"
        ' link the INSERT command to the Adapter object
        InsertCmd.CommandText = cmdText
        mAdapter.InsertCommand = InsertCmd


        ' get the UPDATE command
        ' define the fields
        cmdText = "UPDATE [" & Tbl.TableName & "] SET " & Join(ar.ToArray(), "=?, ")
        ' add the WHERE clause, comparing the PK with a ? placeholder
        cmdText &= "=? WHERE " & PrimaryKey & "=?"
        UpdateCmd.CommandText = cmdText
        ' add a parameter for the last WHERE clause field
        ' but using the Original version of the value
        par = GetParameterObject()
        par.SourceColumn = PrimaryKey
        ' The Original version lets a row whose key value was changed still be found by its
        ' stored value.
        par.SourceVersion = DataRowVersion.Original
        UpdateCmd.Parameters.Add(par)
        mAdapter.UpdateCommand = UpdateCmd


        ' get the DELETE command
        cmdText = "DELETE FROM [" & Tbl.TableName & "] WHERE " & PrimaryKey & "=?"
        DeleteCmd.CommandText = cmdText
        ' delete using the Original version of the value
        par = Me.GetParameterObject()
        par.SourceColumn = PrimaryKey
        par.SourceVersion = DataRowVersion.Original
        DeleteCmd.Parameters.Add(par)
        mAdapter.DeleteCommand = DeleteCmd
    End Sub

    Public Function GetDataReader(sql As String) As System.Data.Common.DbDataReader
        If Not My.Computer.FileSystem.FileExists(DbPath) Then
            Return Nothing
        End If
        Dim cmd As System.Data.Common.DbCommand = Me.GetCommandObject(sql, Me.mCon)
        ' make sure we can open the connection
        If Me.mCon.State <> ConnectionState.Open Then
            Me.mCon.Open()
        End If
        ' execute the command and return the resulting DataReader
        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ' Utility methods that return strongly-typed parameter objects

    Protected Function GetDbType1(sysType As Type) As DbType
        If sysType Is GetType(String) Then
            Return DbType.AnsiString
        End If
        If sysType Is GetType(Int32) Then
            Return DbType.Int32
        End If
        If sysType Is GetType(Boolean) Then
            Return DbType.Boolean
        End If
        If sysType Is GetType(DateTime) Then
            Return DbType.DateTime
        End If
        If sysType Is GetType(Char) Then
            Return DbType.Byte
        End If
        If sysType Is GetType(Decimal) Then
            Return DbType.Decimal
        End If
        If sysType Is GetType(Double) Then
            Return DbType.Double
        End If
        If sysType Is GetType(Single) Then
            Return DbType.Single
        End If
        If sysType Is GetType(Byte()) Then
            Return DbType.Byte
        End If
        If sysType Is GetType(Guid) Then
            Return DbType.Guid
        End If
    End Function

    ''' <summary>
    ''' Parsing by the CLR type name works only where it matches a DbType member, such as Int32,
    ''' String or Decimal. Char or Byte[] raise instead.
    ''' </summary>
    Protected Function GetDbType(sysType As Type) As DbType
        Try
            ' just enough for most most cases...
            Return CType([Enum].Parse(GetType(DbType), sysType.Name), DbType)
        Catch ex As Exception
            Err.Raise(vbObjectError + 1, Description:="Unexpected value in GetDbType")
        End Try
    End Function


    Protected MustOverride Function GetParameterObject(Optional col As DataColumn = Nothing) As _
        System.Data.Common.DbParameter

    ' Utility methods that return strongly-typed command objects
    Protected MustOverride Function GetCommandObject(Sql As String, Connection As System.Data.Common.DbConnection) _
        As _
        System.Data.Common.DbCommand

    Protected MustOverride Function GetDataAdapter(SelectCmd As String, Connection As System.Data.Common.DbConnection) _
        As _
        System.Data.Common.DbDataAdapter

    ''' <summary>
    ''' With ReturnRecordsAffected the result is the row count. Otherwise it is the first column
    ''' of the first row, or Nothing when no rows come back. The connection is left open.
    ''' </summary>
    Public Function ExecuteSQL(Sql As String, Optional ReturnRecordsAffected As Boolean = False) As Object
        If mCon.State <> ConnectionState.Open Then mCon.Open()
        Dim cmd As System.Data.Common.DbCommand = GetCommandObject(Sql, mCon)
        If ReturnRecordsAffected Then
            Return cmd.ExecuteNonQuery()
        End If
        Return cmd.ExecuteScalar()
    End Function
    Protected Overrides Sub Finalize()
        Dispose(False)
        MyBase.Finalize()
    End Sub
End Class

Module Code1

Public Function FileExists(Path As String) As Boolean
    'If File Exists - Function Returns True
    FileExists = My.Computer.FileSystem.FileExists(Path)
End Function

Function FolderExists(Path As String) As Boolean
    FolderExists = My.Computer.FileSystem.DirectoryExists(Path)
End Function

Function RunningInVS() As Boolean
    'Try to find out if the programm runs from Visual Studio ------------------------------------------------
    Return Process.GetCurrentProcess().ProcessName.ToLower().Contains("vshost")
End Function

''' <summary>
''' Path must start with a hive name such as HKEY_CURRENT_USER. A missing value returns Nothing.
''' </summary>
Function ReadRegKey(Path As String, KeyName As String)
    'Usage: ? ReadRegKey("HKEY_CURRENT_USER\test\","vartype") ---------------------------------------
    ReadRegKey =
        My.Computer.Registry.GetValue(Path, KeyName, Nothing)
End Function

Function Decrypt(codestr) As String
    Dim key As Object
    Dim keystr As Object
    Dim kp() As String = {4, -5, 11}
    Dim ts As Object

    If codestr = "" Then Return ""

    keystr = ""
    ' The first character's code minus 55 picks which of the three offsets starts the cycle.
    key = Asc(Left(codestr, 1)) - 55

    ' A first character outside 0..2 after the subtraction gives an empty result.
    If key < 0 Or key > 2 Then
        keystr = ""
    Else
        For ts = 2 To Len(codestr)
            ' Each later character is shifted by the current offset, which then cycles 0, 1,
            ' 2, 0. Starting at 1, characters 2, 3 and 4 use kp(1), kp(2) and kp(0).
            keystr = keystr & Chr(Asc(Mid(codestr, ts, 1)) - kp(key))
            key = (key + 1) Mod 3
        Next ts
    End If

    Decrypt = keystr
End Function

Function HexToChar(HexStr As String) As String
    Dim Result As String = ""

    ' Two hex digits make one character, so "4142" gives "AB".
    Do While Len(HexStr) >= 2
        ' Val reads up to the first non-hex digit. Only an odd leftover length raises.
        Result = Result & Chr(Val("&H" & Left(HexStr, 2)))
        HexStr = Mid(HexStr, 3)
    Loop

    If HexStr <> "" Then
        Err.Raise(vbObjectError + 1, "Offering Helper", "Invalid hex string")
    End If

    HexToChar = Result
End Function


Function PathAppend(path1 As String, path2 As String) As String
    Return System.IO.Path.Combine(path1, path2)
End Function

Function TrimWhiteSpace(target As String) As String
    Dim StartPos As Long
    Dim EndPos As Long

    StartPos = 0

    Do
        StartPos = StartPos + 1
    Loop Until _
        InStr(1, " " & vbCrLf & vbTab, Mid(target, StartPos, 1), vbBinaryCompare) = 0 Or StartPos > Len(target)

    If StartPos > Len(target) Then
        TrimWhiteSpace = ""
        Exit Function
    End If

    ' No lower bound is needed here, since a non-whitespace character exists at StartPos. "
    ' ab" followed by a tab gives StartPos 3 and EndPos 4, so the result is "ab".
    EndPos = Len(target) + 1

    Do
        EndPos = EndPos - 1
    Loop While _
        InStr(1, " " & vbCrLf & vbTab, Mid(target, EndPos, 1), vbBinaryCompare) <> 0

    TrimWhiteSpace = Mid(target, StartPos, EndPos - StartPos + 1)
End Function

'double your ' for a sql statement or any other string
' Returns the string to use with a script
Function QuoteApostrophe(aString) As String
    QuoteApostrophe = QuoteChars(aString, "'")
End Function

Function QuoteQuote(aString) As String
    QuoteQuote = QuoteChars(aString, """") 'Quote sign so generated HTML wil display  
End Function

' This function doubles quotes for the string
' aString is the string to modify
' SpecialChars is a string made up of the characters that need scripting

Function QuoteChars(aString As String, SpecialChars As String) As String
    Dim i

    ' Double the special characters
    i = 1
    ' Len is re-evaluated on every pass because the string grows as characters are doubled.
    Do While i <= Len(aString)
        ' Find quotes
        If InStr(SpecialChars, Mid(aString, i, 1)) Then
            ' Turn " into "" by doubling it
            ' Left(aString,i-1) is the part before the character
            ' Mid(aString,i,1) is the character, written twice
            ' Mid(aString,i+1) is the remainder of the string 
            aString = Left(aString, i - 1) & Mid(aString, i, 1) & Mid(aString, i, 1) &
                      Mid(aString, i + 1)
            ' This skips the inserted copy so it is not doubled again. "it's" becomes "it''s".
            i = i + 1
        End If
        i = i + 1
    Loop

    QuoteChars = aString
End Function

End Module
