Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

' InstallHelper as the installer starts it, and its answers to the installer's window messages.
' No process on X11 can send another one a window message, so the installer's side runs here, in
' the same process, through a subclass of the form.
Public Class InstallHelperTests

    <DllImport("libglib-2.0.so.0")>
    Private Shared Function g_quark_to_string(quark As UInteger) As IntPtr
    End Function

    Private Class Installer
        Inherits InstallHelper.InstallHelper

        Public Function Ask(question As String) As Integer
            Dim m As Message = Message.Create(Handle, CInt(RegisterWindowMessage(question)), IntPtr.Zero, IntPtr.Zero)
            WndProc(m)
            Return m.Result.ToInt32()
        End Function

        Public Function AtomText(question As String) As String
            Return Marshal.PtrToStringAnsi(g_quark_to_string(CUInt(Ask(question))))
        End Function
    End Class

    <Fact>
    Public Sub DownloadsTheFileAsTheInstallerStartsIt()
        Dim target As String = Path.Combine(TempFolder(), "setup.msi")
        Using site As New Listener("installer payload")
            Using helper As Process = StartProgram("InstallHelper.exe", site.Url & "files/setup.msi """ & target & """")
                Try
                    Assert.True(SpinWait.SpinUntil(Function() File.Exists(target) AndAlso File.ReadAllText(target) = "installer payload", 30000))
                    Thread.Sleep(500)
                    Assert.False(helper.HasExited)
                Finally
                    helper.Kill()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnswersProgressAndTheErrorText()
        Using form As New Installer
            form.Show()
            Application.DoEvents()
            ' A test process never has exactly the two arguments.
            Assert.Equal(-1, form.Ask("WM_OHREQUESTPROGRESS"))
            Assert.Equal("Invalid command line parameters", form.AtomText("WM_OHREQUESTMESSAGE"))
            form.DownloadCompleteCallback(Nothing, New AsyncCompletedEventArgs(Nothing, False, Nothing))
            Assert.Equal(101, form.Ask("WM_OHREQUESTPROGRESS"))
            Dim failure As New Net.WebException("The remote server returned an error: (404) Not Found.", New IOException("No such file"))
            form.DownloadCompleteCallback(Nothing, New AsyncCompletedEventArgs(failure, False, Nothing))
            Assert.Equal(-1, form.Ask("WM_OHREQUESTPROGRESS"))
            Assert.Equal(failure.Message & vbNewLine & "No such file", form.AtomText("WM_OHREQUESTMESSAGE"))
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownClosesTheForm()
        Using form As New Installer
            form.Show()
            Application.DoEvents()
            form.Ask("WM_OHREQUESTSHUTDOWN")
            Assert.True(form.IsDisposed)
            ' The cancelled download then completes, with no error.
            form.DownloadCompleteCallback(Nothing, New AsyncCompletedEventArgs(Nothing, True, Nothing))
        End Using
    End Sub

End Class
