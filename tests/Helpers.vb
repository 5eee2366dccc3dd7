Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers

    ''' <summary>
    ''' Makes a new, randomly named folder under the temp path; the caller deletes it.
    ''' </summary>
    Function TempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. The listener is stopped again so that the
        ' caller can bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' This is the same lowercase hex SHA-1 as the web server's, so tests can build
    ''' "&gt;&gt;OK&gt;&gt;" answers whose hash the client accepts.
    ''' </summary>
    Function Sha1Hex(text As String) As String
        Return BitConverter.ToString(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
    End Function

    ' Runs a built program under Mono, as the README starts it.
    Function StartProgram(exe As String, arguments As String) As Process
        ' The programs are taken from the test output folder, and the path is quoted for spaces.
        ' Standard output is redirected so that WebServerStandIn can read the server's first line.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets Mono find files whatever the case and separators of their paths.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

End Module

' The web server stand-in, started on a free local port.
Public Class WebServerStandIn
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly Server As Process

    Public Sub New(data As String, key As String, dbUser As String, dbPassword As String)
        Dim port As Integer = FreePort()
        Server = StartProgram("WebServer.exe", String.Format("/Port={0} ""/Data={1}"" /Key={2} /WebUser=ohclient /WebPassword=YOUR_WEB_PASSWORD /DbUser={3} /DbPassword={4}",
                                                             port, data, key, dbUser, dbPassword))
        ' The server prints its line only after listener.Start, so reading it makes the
        ' constructor wait until requests can be taken.
        Server.StandardOutput.ReadLine()
        ' The server listens on the root prefix, so it answers at this path as well.
        Url = "http://127.0.0.1:" & port & "/serverlink4.php"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server loops forever, so it can only be ended by killing it.
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class

' A listener of the test's own: gives its answers in turn (the last one again after that) and keeps
' what it was sent. Gate, when given, holds each answer until it is set.
Public Class Listener
    Implements IDisposable

    Public ReadOnly Url As String
    Public ReadOnly Bodies As New List(Of String)
    Public ReadOnly Authorizations As New List(Of String)
    ''' <summary>
    ''' The gate starts set, so answers go out at once until a test resets it.
    ''' </summary>
    Public ReadOnly Gate As New Threading.ManualResetEvent(True)
    Private ReadOnly Http As New HttpListener

    Public Sub New(ParamArray answers() As String)
        Url = "http://127.0.0.1:" & FreePort() & "/"
        Http.Prefixes.Add(Url)
        Http.Start()
        Dim thread As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim context As HttpListenerContext = Http.GetContext()
                        ' The body is added before the gate wait, so Bodies.Count already counts a
                        ' request whose answer is being held.
                        Bodies.Add(New StreamReader(context.Request.InputStream).ReadToEnd())
                        Authorizations.Add(context.Request.Headers("Authorization"))
                        Gate.WaitOne()
                        ' Request n gets answers(Min(n, count) - 1). With two answers, the third
                        ' request gets Min(3, 2) - 1 = 1, which is the last answer again.
                        Dim bytes() As Byte = Encoding.UTF8.GetBytes(answers(Math.Min(Bodies.Count, answers.Length) - 1))
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                        context.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The gate is set before closing, so a held request is answered and not left waiting.
        Gate.Set()
        Http.Close()
    End Sub
End Class
