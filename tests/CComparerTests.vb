Imports System.IO
Imports System.Threading
Imports OHCompare

' One web server stand-in and one pair of data folders for all of CComparerTests: Mono reads a
' registry key from disk once per process, so the setup must always write the same values.
Public Class CComparerFixture
    Implements IDisposable

    Public ReadOnly Data As String = TempFolder()
    Public ReadOnly ServerData As String = TempFolder()
    Public ReadOnly Server As New WebServerStandIn(ServerData, "REPLACE_WITH_24_CHAR_KEY", "dbuser", "dbpass")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server process is killed and waited for before its data folder is deleted, so the
        ' process is gone by the time its files are removed.
        Server.Dispose()
        Directory.Delete(Data, True)
        Directory.Delete(ServerData, True)
    End Sub
End Class

' OHCompare's jobs through CComparer as Form1 uses it, on the setup stand-in's data (made anew by
' the setup program before each test) and against the web server stand-in.
Public Class CComparerTests
    Implements IClassFixture(Of CComparerFixture), IDisposable

    Private ReadOnly Data As String
    Private ReadOnly ServerData As String
    ''' <summary>
    ''' The error log sits in the folder GetOurPath gives, and
    ''' ParseToRSRaisesOnTooLittleTextAndOnValuesThatDoNotConvert reads its failure lines from
    ''' there.
    ''' </summary>
    Private ReadOnly Log As String = Path.Combine(GetOurPath(), "errorlog.txt")

    Public Sub New(fixture As CComparerFixture)
        Data = fixture.Data
        ServerData = fixture.ServerData
        Dim arguments As String = String.Format("""/OHCompare={0}"" ""/Data={1}"" /Server={2} ""/ServerData={3}"" /DbUser=dbuser /DbPassword=dbpass /Database=Church",
                                                GetOurPath(), Data, New Uri(fixture.Server.Url).Authority, ServerData)
        ' xUnit makes a new CComparerTests for each test, so Setup.exe runs to the end before
        ' every test, and each test starts on freshly made data.
        Using setup As Process = StartProgram("Setup.exe", arguments)
            setup.WaitForExit()
        End Using
        ' Both files are removed so that later assertions on their contents see only what this
        ' test wrote. File.Delete does not raise when the file is absent.
        File.Delete(Log)
        File.Delete(Path.Combine(ServerData, "UploadLog.txt"))
        ' The tests read CComparer's messages from MainForm.txtMsg, so each test gets a new form,
        ' and Dispose disposes it again.
        MainForm = New Form1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MainForm.Dispose()
    End Sub

    ''' <summary>
    ''' Each statement is run with its second argument True; the same MyOleDb class is used for the
    ''' local .mdb file and for the server's Church.db.
    ''' </summary>
    Private Sub Change(file As String, ParamArray sql() As String)
        Using db As New MyOleDb(file, MyDb.ParamTypeEnum.DbPath)
            For Each s As String In sql
                db.ExecuteSQL(s, True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' With no changes made, Compare is expected to return an empty log and DbState Same, and to
    ''' list each compared table on its own line in txtMsg.
    ''' </summary>
    <Fact>
    Public Sub CompareFindsNoDifferenceWhereLocalAndServerAgree()
        Dim oc As New CComparer
        Assert.Equal("", oc.Compare())
        Assert.Equal(CComparer.DbStateEnum.Same, oc.DbState)
        For Each table As String In {"Defaults", "Receipts Data", "Names", "UDFieldsExt"}
            Assert.Contains(table & vbCrLf, MainForm.txtMsg.Text)
        Next
    End Sub

    <Fact>
    Public Sub ReadAllTableDataReadsEveryLocalTable()
        Call New CComparer().ReadAllTableData()
        For Each table As String In {"Storage", "Local Data", "Pledges", "Names", "UDFieldsExt"}
            Assert.Contains(table & vbCrLf, MainForm.txtMsg.Text)
        Next
    End Sub

    <Fact>
    Public Sub UploadLogSendsWhatCameAfterTheLastUpload()
        WriteLog("First part")
        Using program As Process = StartProgram("OHCompare.exe", "/Task=UploadLog")
            Assert.True(program.WaitForExit(60000))
        End Using
        Dim uploads As String = Path.Combine(ServerData, "UploadLog.txt")
        Assert.Contains("First part", File.ReadAllText(uploads))
        WriteLog("Second part")
        Call New CComparer().UploadLogfile()
        Dim text As String = File.ReadAllText(uploads)
        Assert.Contains("Second part", text)
        Assert.Equal(text.IndexOf("First part"), text.LastIndexOf("First part"))
    End Sub

    <Fact>
    Public Sub CompareReportsEachKindOfDifferenceAndPassesOverWhatItIgnores()
        ' Each local change makes one kind of difference: an extra local row, two changed values,
        ' and a change in Receipts Data that the test expects Compare to pass over.
        Change(Path.Combine(Data, "Offerings.mdb"),
               "INSERT INTO `Services` (`Name`) VALUES ('Local only')",
               "UPDATE `Pledges` SET `Amount` = 99 WHERE `ID` = 1",
               "UPDATE `Offerings` SET `Amount` = 5 WHERE `ID` = 2",
               "UPDATE `Receipts Data` SET `Print` = 0 WHERE `ID` = 1")
        ' The remote changes give an extra remote row and differing values. They also set a
        ' Changed value with a fractional second in Gifts in Kind, which must go unreported, while
        ' the Defaults change must be reported. The LocalNote change must not appear in the log.
        Change(Path.Combine(ServerData, "Church.db"),
               "INSERT INTO `Designations` (`Name`) VALUES ('Remote only')",
               "UPDATE `Gifts in Kind` SET `Changed` = '2024-01-01 09:00:00.400' WHERE `ID` = 1",
               "UPDATE `Defaults` SET `Changed` = '2024-01-01 09:00:07' WHERE `ID` = 1",
               "UPDATE `Names` SET `FirstName` = 'Anne', `LocalNote` = 'Other' WHERE `ID` = 1",
               "UPDATE `Names` SET `Phone` = '555-0199' WHERE `ID` = 2")
        Dim oc As New CComparer
        Dim log As String = oc.Compare()
        Assert.Equal(CComparer.DbStateEnum.Different, oc.DbState)
        Assert.Contains("TABLE=SERVICES" & vbCrLf & "Extra row in Local table: " & vbCrLf & "     ID=3, Name=Local only", log)
        Assert.Contains("TABLE=DESIGNATIONS" & vbCrLf & "Extra row in Remote table: " & vbCrLf & "     ID=3, Name=Remote only", log)
        ' Each differing field is expected as local value <<>> remote value; for example Amount=99
        ' locally against 10.5 on the server, and NULL standing for a missing remote value.
        Assert.Contains("Name=Pledges 1, Amount=99 <<>> 10.5", log)
        Assert.Contains("Name=Offerings 2, Amount=5 <<>> NULL", log)
        Assert.Contains("TABLE=DEFAULTS" & vbCrLf & "Row Different:", log)
        ' Fields that agree, such as Phone here, are still listed as plain values next to the
        ' differing ones, and the line ends with a line break.
        Assert.Contains("FirstName=Ann <<>> Anne, Phone=555-0101" & vbCrLf, log)
        Assert.Contains("Phone=NULL <<>> 555-0199" & vbCrLf, log)
        Assert.DoesNotContain("GIFTS IN KIND", log)
        Assert.DoesNotContain("RECEIPTS DATA", log)
        Assert.DoesNotContain("LocalNote", log)
    End Sub

    <Fact>
    Public Sub CompareHaltsWhileTheMainProgramRuns()
        Dim held As New ManualResetEvent(False)
        Dim done As New ManualResetEvent(False)
        ' A Mutex is released only by the thread that owns it, so a separate thread holds
        ' "OffHlp.Running". The held event ensures it is owned before Compare runs, and done lets
        ' it go.
        Dim main As New Thread(Sub()
                                   Using m As New Mutex(True, "OffHlp.Running")
                                       held.Set()
                                       done.WaitOne()
                                       m.ReleaseMutex()
                                   End Using
                               End Sub)
        main.Start()
        held.WaitOne()
        Dim oc As New CComparer
        Try
            Assert.Equal("OHCompare Halted : Offering Helper is running.", oc.Compare())
            Assert.True(oc.Interrupted)
        Finally
            done.Set()
            main.Join()
        End Try
        Assert.False(oc.IsOHRunning())
    End Sub

    <Fact>
    Public Sub ParseToRSRaisesOnTooLittleTextAndOnValuesThatDoNotConvert()
        Dim oc As New CComparer
        Using db As New MyOleDb(Path.Combine(Data, "Offerings.mdb"), MyDb.ParamTypeEnum.DbPath)
            Dim dt As MyDataTable = db.GetDataTable("Pledges", False)
            Assert.ThrowsAny(Of Exception)(Function() oc.ParseToRS("", dt))
            Assert.ThrowsAny(Of Exception)(Function() oc.ParseToRS("2 | 2 | ID | Name | 1 | One", dt))
            Assert.ThrowsAny(Of Exception)(Function() oc.ParseToRS("1 | 2 | ID | Amount | 1 | plenty", dt))
            Assert.Contains("Field=Amount; Value=plenty", File.ReadAllText(Log))
            ' Traced: 1 row, 2 fields ID and Name, values 4 and a||b. Expected results: ParseToRS
            ' returns 1, the added row's Name becomes "a|b", and the variable is emptied through
            ' ByRef.
            Dim text As String = "1 | 2 | ID | Name | 4 | a||b"
            Assert.Equal(1, oc.ParseToRS(text, dt))
            Assert.Equal("a|b", dt.Rows(dt.Rows.Count - 1)("Name"))
            Assert.Equal("", text)
        End Using
    End Sub

    <Fact>
    Public Sub RecentLogContentsGivesWhatCameAfterTheMarker()
        WriteLog("Before")
        Dim marker As String = ""
        Assert.Contains("Before", RecentLogContents(marker))
        Assert.EndsWith("Before" & vbCrLf, marker)
        WriteLog("After")
        Dim recent As String = RecentLogContents(marker)
        Assert.Contains("After", recent)
        Assert.DoesNotContain("Before", recent)
        Dim unknown As String = "not in the log"
        Assert.Contains("Before", RecentLogContents(unknown))
    End Sub

End Class
