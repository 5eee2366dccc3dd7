' The caller's part of OHClassLib, as the main program does it through COM:
'   mono Example.exe <server url> <db user> <db password> <database> <web user> <web password> <select>
Module Example

    Private WithEvents Ctl As OHClassLib.InetCtrl
    Private ReadOnly Ready As New Threading.ManualResetEvent(False)

    Sub Main(args() As String)
        Ctl = CreateObject("OHClassLib.InetCtrl")
        Ctl.SetDbParameters(args(1), args(2), args(3))
        Ctl.SetWebParameters(args(4), args(5))
        Ctl.ErrorLogPath = IO.Path.Combine(IO.Path.GetTempPath(), "OHClassLib.log")

        Console.WriteLine("ServerCmd:")
        Dim rs As String = Ctl.ServerCmd(args(0), "FetchRS", Ctl.MakePacketElement(args(6)))
        Console.WriteLine(rs)
        Console.WriteLine("Status: " & Ctl.StatusCode & " " & Ctl.StatusDescription)

        Ctl.ServerCmdAsync(args(0), "FetchRS", Ctl.MakePacketElement(args(6)))
        Ready.WaitOne(30000)
        Console.WriteLine("Status: " & Ctl.StatusCode & " " & Ctl.StatusDescription & "; errors, if any, in " & Ctl.ErrorLogPath)
    End Sub

    Private Sub Ctl_DataReady(Contents As String) Handles Ctl.DataReady
        Console.WriteLine("ServerCmdAsync, through DataReady:")
        Console.WriteLine(Contents)
        Ready.Set()
    End Sub

End Module
