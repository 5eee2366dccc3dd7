''' <summary>
''' Downloads a file named on the command line and reports its state to another process through
''' registered window messages. On Shown, it reads the URL and target path and starts an
''' asynchronous WebClient download. The two callbacks then keep DownloadProgress and ErrorMsg
''' current. WndProc answers each registered message by returning that progress, returning an atom
''' holding the error text, or cancelling and closing.
''' </summary>
Public Class InstallHelper

    Dim WM_REQUESTPROGRESS As Long
    Dim WM_REQUESTMESSAGE As Long
    Dim WM_REQUESTSHUTDOWN As Long
    ''' <summary>
    ''' Values are 0 to 100 percent while downloading, 101 once finished without error, and -1 after
    ''' any failure or cancel.
    ''' </summary>
    Dim DownloadProgress As Long
    Dim ErrorMsg As String

    Dim Inet As New System.Net.WebClient

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="RegisterWindowMessage", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Public Shared Function RegisterWindowMessage(ByVal lpString As String) As UInt32
    End Function

    Public Declare Auto Function GlobalAddAtom Lib _
      "kernel32.dll" (ByVal lpString As String) _
      As UInt16

    Private Sub InstallHelper_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any process registering the same string gets the same id, so the requesting program can
        ' send these messages here.
        WM_REQUESTPROGRESS = RegisterWindowMessage("WM_OHREQUESTPROGRESS")
        WM_REQUESTMESSAGE = RegisterWindowMessage("WM_OHREQUESTMESSAGE")
        WM_REQUESTSHUTDOWN = RegisterWindowMessage("WM_OHREQUESTSHUTDOWN")
    End Sub

    Private Sub InstallHelper_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim Args() As String
        Dim DownloadURL As Uri
        Dim LocalFilePath As String

        System.Net.ServicePointManager.Expect100Continue = True
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Args = Environment.GetCommandLineArgs

        ' Args(0) is the program path, so an upper bound of 2 means exactly two arguments: the URL
        ' and the local path.
        If (UBound(Args) = 2) Then
            AddHandler Inet.DownloadFileCompleted, New ComponentModel.AsyncCompletedEventHandler(AddressOf Me.DownloadCompleteCallback)
            AddHandler Inet.DownloadProgressChanged, New Net.DownloadProgressChangedEventHandler(AddressOf Me.DownloadProgressCallback)
            ' Appending the tick count, for example "?x=123456", makes each request URL differ.
            DownloadURL = New System.Uri(Args(1) + "?x=" & Environment.TickCount)
            LocalFilePath = Args(2)

            Try
                Inet.DownloadFileAsync(DownloadURL, LocalFilePath)
            Catch ex As Exception
                ' Errors thrown while starting the download are reported the same way as those
                ' from the completion callback.
                DownloadProgress = -1
                ErrorMsg = ex.Message
                If (Not ex.InnerException Is Nothing) Then ErrorMsg += vbNewLine & ex.InnerException.Message
            End Try
        Else
            DownloadProgress = -1
            ErrorMsg = "Invalid command line parameters"
        End If
    End Sub


    Public Sub DownloadProgressCallback(ByVal sender As Object, ByVal e As Net.DownloadProgressChangedEventArgs)
        DownloadProgress = e.ProgressPercentage
    End Sub


    Public Sub DownloadCompleteCallback(ByVal sender As Object, ByVal e As ComponentModel.AsyncCompletedEventArgs)
        If (Not e.Cancelled) AndAlso (e.Error Is Nothing) Then
            ' 101 lies beyond any percentage, so the caller can tell a finished download from one
            ' at 100 percent.
            DownloadProgress = 101
        Else
            DownloadProgress = -1
            ' A cancelled download may come with no error.
            If (Not e.Error Is Nothing) Then
                ErrorMsg = e.Error.Message
                If (Not e.Error.InnerException Is Nothing) Then ErrorMsg += vbNewLine & e.Error.InnerException.Message
            End If
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef ThisMessage As System.Windows.Forms.Message)
        If (ThisMessage.Msg = WM_REQUESTPROGRESS) Then
            ThisMessage.Result = DownloadProgress
        ElseIf (ThisMessage.Msg = WM_REQUESTMESSAGE) Then
            ' The text is returned as a global atom number, which the other process looks up to
            ' read ErrorMsg.
            ThisMessage.Result = GlobalAddAtom(ErrorMsg)
        ElseIf (ThisMessage.Msg = WM_REQUESTSHUTDOWN) Then
            ' CancelAsync raises the completion callback with Cancelled set, so a pending download
            ' ends with progress -1.
            Inet.CancelAsync()
            Me.Close()
        Else
            MyBase.WndProc(ThisMessage)
        End If
    End Sub

End Class
