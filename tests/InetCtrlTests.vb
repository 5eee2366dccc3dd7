Imports System.IO
Imports System.Text
Imports System.Threading
Imports OHCompare

' OHClassLib's InetCtrl as the main program uses it, against the web server stand-in; listeners of
' the test's own give the answers that the stand-in never gives.
Public Class InetCtrlTests
    Implements IDisposable

    ''' <summary>
    ''' The web server uses the key's ASCII bytes as the TripleDES key, so it must be 24 characters
    ''' long.
    ''' </summary>
    Private Const Key As String = "REPLACE_WITH_24CHAR_KEY_"
    Private Const SQL As String = "SELECT * FROM `Gifts in Kind` ORDER BY `ID`"
    Private ReadOnly Folder As String = TempFolder()
    Private ReadOnly Server As WebServerStandIn
    Private ReadOnly Ctl As New OHClassLib.InetCtrl
    ''' <summary>
    ''' The log is inside Folder, so Dispose removes it along with the database.
    ''' </summary>
    Private ReadOnly Log As String = Path.Combine(Folder, "errorlog.txt")

    Public Sub New()
        Dim file As String = Path.Combine(Folder, "Church.db")
        MyOleDb.CreateDatabase(file)
        Using db As New MyOleDb(file, MyDb.ParamTypeEnum.DbPath)
            db.ExecuteSQL("CREATE TABLE `Gifts in Kind` (`ID` INTEGER PRIMARY KEY, `Item` TEXT, `Note` TEXT)", True)
            ' Row 1 has a NULL Note and row 2 has an empty one, so the answer shows both of the
            ' server's encodings, and the "|" in row 2 shows its doubling.
            db.ExecuteSQL("INSERT INTO `Gifts in Kind` VALUES (1, 'Books', NULL), (2, 'a|b', '')", True)
        End Using
        Server = New WebServerStandIn(Folder, Key, "dbuser", "dbpass")
        Ctl.SetDbParameters("dbuser", "dbpass", "Church")
        ' These must match the web login that WebServerStandIn always gives the server, or every
        ' request gets 401.
        Ctl.SetWebParameters("ohclient", "YOUR_WEB_PASSWORD")
        Ctl.ErrorLogPath = Log
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ServerCmdSendsACommandAndGetsTheDecodedAnswer()
        Dim rs As String = Ctl.ServerCmd(Server.Url, "FetchRS", Ctl.MakePacketElement(SQL))
        ' Traced: 2 rows, 3 fields, then the names. Row 1 is 1, Books and NULL, which becomes an
        ' empty value between separators. Row 2 is 2, a||b for "a|b", and "" for the empty string.
        Assert.Equal("2 | 3 | ID | Item | Note | 1 | Books |  | 2 | a||b | """"", rs)
        Assert.Equal(200, Ctl.StatusCode)
        Assert.Equal("OK", Ctl.StatusDescription)
    End Sub

    <Fact>
    Public Sub ServerCmdAsyncAnswersThroughDataReady()
        Dim got As String = Nothing
        Dim ready As New ManualResetEvent(False)
        AddHandler Ctl.DataReady, Sub(c)
                                      got = c
                                      ready.Set()
                                  End Sub
        Ctl.ServerCmdAsync(Server.Url, "FetchRS", Ctl.MakePacketElement(SQL))
        Assert.True(ready.WaitOne(30000))
        Assert.StartsWith("2 | 3 | ID", got)
        ' LastContentsHasValue can still be False when DataReady fires, so the test waits for it
        ' before comparing.
        Assert.True(SpinWait.SpinUntil(Function() Ctl.LastContentsHasValue, 5000))
        Assert.Equal(got, Ctl.LastContents)
    End Sub

    <Fact>
    Public Sub ServerCmdAsyncRefusesASecondCallAndCancels()
        Dim raised As Boolean = False
        AddHandler Ctl.DataReady, Sub(c) raised = True
        ' CancelAsyncOperation is expected to return -1 when nothing is running and 0 when it
        ' cancels a running call.
        Assert.Equal(-1, Ctl.CancelAsyncOperation())
        Using held As New Listener(">>OK>>" & Sha1Hex("late") & Convert.ToBase64String(Encoding.UTF8.GetBytes("late")))
            held.Gate.Reset()
            ' With the gate reset, the first call stays pending, so the second call must raise.
            Ctl.ServerCmdAsync(held.Url, "FetchRS", Ctl.MakePacketElement(SQL))
            Assert.ThrowsAny(Of Exception)(Sub() Ctl.ServerCmdAsync(held.Url, "FetchRS", Ctl.MakePacketElement(SQL)))
            Assert.Equal(0, Ctl.CancelAsyncOperation())
            held.Gate.Set()
            Assert.True(SpinWait.SpinUntil(Function() held.Bodies.Count = 1, 5000))
            ' The request reaches the listener only after the cancel. The pause gives a late
            ' DataReady time to show up; the test expects none and no LastContents.
            Thread.Sleep(1000)
        End Using
        Assert.False(raised)
        Assert.False(Ctl.LastContentsHasValue)
    End Sub

    <Fact>
    Public Sub GetURLFetchesAPageWithBasicAuthorizationAndAsynchronously()
        Using page As New Listener("<p>Welcome</p>")
            Assert.Equal("<p>Welcome</p>", Ctl.GetURL(page.Url))
            Assert.Equal(200, Ctl.StatusCode)
            ' GetURL sends the login from SetWebParameters as Basic authorization; an InetCtrl
            ' without SetWebParameters is expected to send no header at all.
            Assert.Equal("Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("ohclient:YOUR_WEB_PASSWORD")), page.Authorizations(0))

            Dim plain As New OHClassLib.InetCtrl
            Dim got As String = Nothing
            Dim ready As New ManualResetEvent(False)
            AddHandler plain.DataReady, Sub(c)
                                            got = c
                                            ready.Set()
                                        End Sub
            plain.GetURLAsync(page.Url)
            Assert.True(ready.WaitOne(30000))
            Assert.Equal("<p>Welcome</p>", got)
            Assert.Null(page.Authorizations(1))
        End Using
    End Sub

    <Fact>
    Public Sub FailedCommandsGiveTheirStatusAnEmptyResultAndALogLine()
        ' A server that never accepts the checksum: one with another key.
        Using other As New WebServerStandIn(Folder, "ANOTHER_24_CHARACTER_KEY", "dbuser", "dbpass")
            ' A bad checksum is expected to give status -999 and an empty result.
            Assert.Equal("", Ctl.ServerCmd(other.Url, "FetchRS", Ctl.MakePacketElement(SQL)))
            Assert.Equal(-999, Ctl.StatusCode)
        End Using
        ' An answer whose hash fails: the client asks for it again and takes what comes back.
        Using garbled As New Listener(">>OK>>" & Sha1Hex("other") & Convert.ToBase64String(Encoding.UTF8.GetBytes("fresh")),
                                      ">>OK>>" & Sha1Hex("fresh") & Convert.ToBase64String(Encoding.UTF8.GetBytes("fresh")))
            ' The first answer's hash belongs to "other" but its content is "fresh", so the check
            ' fails. The request sent after it is expected to be a different one, not the same
            ' body again.
            Assert.Equal("fresh", Ctl.ServerCmd(garbled.Url, "FetchRS", Ctl.MakePacketElement(SQL)))
            Assert.Equal(2, garbled.Bodies.Count)
            Assert.NotEqual(garbled.Bodies(0), garbled.Bodies(1))
        End Using
        ' An answer that isn't base64 is asked for again as well, by OHCompare's InetCtrl too.
        For Each c As Object In {Ctl, New OHCompare.InetCtrl}
            Using garbled As New Listener(">>OK>>" & Sha1Hex("fresh") & "not base64",
                                          ">>OK>>" & Sha1Hex("fresh") & Convert.ToBase64String(Encoding.UTF8.GetBytes("fresh")))
                Assert.Equal("fresh", c.ServerCmd(garbled.Url, "FetchRS", Ctl.MakePacketElement(SQL)))
                Assert.Equal(2, garbled.Bodies.Count)
            End Using
        Next
        Using bad As New Listener(">>BadPacketFormat>>")
            Assert.Equal("", Ctl.ServerCmd(bad.Url, "FetchRS", Ctl.MakePacketElement(SQL)))
            ' An answer of ">>BadPacketFormat>>" is expected to give -997.
            Assert.Equal(-997, Ctl.StatusCode)
        End Using
        Ctl.SetDbParameters("dbuser", "wrong", "Church")
        Assert.Equal("", Ctl.ServerCmd(Server.Url, "FetchRS", Ctl.MakePacketElement(SQL)))
        Assert.Equal(-998, Ctl.StatusCode)
        ' FreePort returns a port that nothing listens on, so the connection fails and the status
        ' must be negative.
        Dim nowhere As String = "http://127.0.0.1:" & FreePort() & "/serverlink4.php"
        Assert.Equal("", Ctl.ServerCmd(nowhere, "FetchRS", Ctl.MakePacketElement(SQL)))
        Assert.True(Ctl.StatusCode < 0)
        Assert.Equal("", Ctl.GetURL(nowhere))
        Assert.True(Ctl.StatusCode < 0)

        Dim text As String = File.ReadAllText(Log)
        ' Each failure above must leave its own line in the error log.
        For Each line As String In {"Bad checksum on outgoing data", "Error in ServerCmd: Bad checksum", "Requesting a resend",
                                    "Server reported bad packet format", "Unknown response from server", "Access denied",
                                    "Error in OHLib.InetCtrl.ServerCmdDoWork", "Error in GetURL"}
            Assert.Contains(line, text)
        Next
    End Sub

End Class
