' Stand-in for the main program's side of OHCompare: what the main program and an Access install
' leave on a machine before OHCompare runs, for a given OHCompare folder, data folder and server:
' the registry values that OHCompare reads, the Access version and workgroup file, the database
' files (through OHCompare's Access stand-in) with the tables that CComparer names and a few rows,
' and the same tables in the web server stand-in's database <Database>.db.
'   mono Setup.exe /OHCompare=folder /Data=folder /Server=127.0.0.1:8080 /ServerData=folder /DbUser=u /DbPassword=p /Database=name
Imports System.IO
Imports Microsoft.Win32
Imports OHCompare

Module Setup

    Private Const ProgramKey As String = "HKEY_CURRENT_USER\Software\Selvelio Consulting\Offering Helper Plus\"
    Private Const NamesDDL As String = "CREATE TABLE `Names` (" & vbCrLf & "`ID` int NOT NULL," & vbCrLf & "`LastName` varchar(50)," & vbCrLf &
        "`FirstName` varchar(50)," & vbCrLf & "PRIMARY KEY (`ID`)" & vbCrLf & ")"

    Sub Main(args() As String)
        Dim s As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each arg As String In args
            Dim pair() As String = Split(arg, "=", 2)
            s(pair(0).TrimStart("/"c)) = pair(1)
        Next
        Run(s("OHCompare"), s("Data"), s("Server"), s("ServerData"), s("DbUser"), s("DbPassword"), s("Database"))
    End Sub

    Private Sub Run(ohFolder As String, dataFolder As String, server As String, serverData As String,
                   dbUser As String, dbPassword As String, database As String)
        ohFolder = Path.GetFullPath(ohFolder).TrimEnd(Path.DirectorySeparatorChar)
        dataFolder = Path.GetFullPath(dataFolder).TrimEnd(Path.DirectorySeparatorChar)
        Directory.CreateDirectory(dataFolder)
        Directory.CreateDirectory(serverData)
        Dim ourKey As String = ProgramKey & ohFolder.Replace(Path.DirectorySeparatorChar, "_"c)
        Registry.SetValue(ourKey, "DataPath", dataFolder)
        Registry.SetValue(ourKey, "NamesFilename", "Names.mdb")
        Dim cloudKey As String = ourKey & "\Cloud Settings\" & dataFolder.Replace(Path.DirectorySeparatorChar, "_"c)
        Registry.SetValue(cloudKey, "WebStore Server", server)
        Registry.SetValue(cloudKey, "WebStore User", dbUser)
        Registry.SetValue(cloudKey, "WebStore Password", Encode(dbPassword))
        Registry.SetValue(cloudKey, "WebStore Database", database)

        ' Access 16 with its workgroup file.
        Registry.SetValue("HKEY_CLASSES_ROOT\Access.Application\CurVer", "", "Access.Application.16")
        Dim workgroup As String = Path.Combine(dataFolder, "System.mdw")
        MakeDatabase(workgroup)
        Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Access Connectivity Engine\Engines", "SystemDB", workgroup)

        Dim comparer As New CComparer
        Dim offerings() As String = comparer.GetOfferingsTables()
        Dim frontEnd() As String = {"Storage", "Local Data"}
        MakeDatabase(Path.Combine(dataFolder, "Offerings.mdb"), offerings)
        MakeDatabase(Path.Combine(dataFolder, "Names.mdb"), comparer.GetNamesTables())
        MakeDatabase(Path.Combine(dataFolder, "Offering Helper.mdb"), frontEnd)
        If ohFolder <> dataFolder Then MakeDatabase(Path.Combine(ohFolder, "Offering Helper.mdb"), frontEnd)
        MakeDatabase(Path.Combine(serverData, database & ".db"), offerings.Concat(comparer.GetNamesTables()).ToArray())
    End Sub

    ' The form that Decrypt(HexToChar(...)) reads: "7" starts the offsets at the first of 4, -5, 11.
    Private Function Encode(password As String) As String
        Dim offsets() As Integer = {4, -5, 11}
        Encode = Hex(Asc("7"))
        For i As Integer = 0 To password.Length - 1
            Encode &= Hex(Asc(password(i)) + offsets(i Mod 3)).PadLeft(2, "0"c)
        Next
    End Function

    ' A new database file with the tables named, each with an AutoNumber ID and a few rows.
    Private Sub MakeDatabase(file As String, ParamArray tables() As String)
        If IO.File.Exists(file) Then IO.File.Delete(file)
        MyOleDb.CreateDatabase(file)
        Using db As New MyOleDb(file, MyDb.ParamTypeEnum.DbPath)
            For Each table As String In tables
                Dim rows As New List(Of Object())
                Dim columns As String
                Select Case table
                    Case "Names"
                        columns = "`LastName` TEXT, `FirstName` TEXT, `Phone` TEXT, `LocalNote` TEXT"
                        rows.Add({1, "Smith", "Ann", "555-0101", "Calls on Sundays"})
                        rows.Add({2, "Jones", "Bob", Nothing, Nothing})
                    Case "UDFieldsExt"
                        columns = "`Name` TEXT, `Order` INTEGER"
                        rows.Add({1, "Phone", 1})
                    Case "Storage"
                        columns = "`Key` TEXT, `Data` TEXT"
                        rows.Add({1, "ServerTables.SQL.Names", NamesDDL})
                    Case "Local Data"
                        columns = "`Key` TEXT, `Data1` TEXT"
                        rows.Add({1, "LastLogUpload", ""})
                    Case "Receipts Data"
                        columns = "`Name` TEXT, `Amount` DOUBLE, `Changed` DATETIME, `Print` BIT"
                        rows.Add({1, "Receipt 1", 25.0, #1/10/2024 9:00:00 AM#, True})
                        rows.Add({2, "Receipt 2", Nothing, #2/10/2024 4:30:00 PM#, False})
                    Case Else
                        columns = "`Name` TEXT, `Amount` DOUBLE, `Changed` DATETIME"
                        rows.Add({1, table & " 1", 10.5, #1/1/2024 9:00:00 AM#})
                        rows.Add({2, table & " 2", Nothing, #2/1/2024 10:30:00 AM#})
                End Select
                db.ExecuteSQL("CREATE TABLE `" & table & "` (`ID` INTEGER PRIMARY KEY AUTOINCREMENT, " & columns & ")", True)
                Dim dt As MyDataTable = db.GetDataTable(table, False, True)
                For Each row As Object() In rows
                    dt.Rows.Add(row)
                Next
                dt.Update()
            Next
        End Using
    End Sub

End Module
