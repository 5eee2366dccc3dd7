''' <summary>
''' Runs a single database task named on the command line and then closes, or closes at once when no
''' known task is given. Load reads the "/Task=" argument, and for Compare, Test or UploadLog it
''' starts a one-tick timer, so the work runs only after Load has returned. The tick handler takes a
''' named system mutex, passes the task to a new CComparer, and logs its output or any error. It
''' then closes the form and releases the mutex. PutMsg lets other threads append lines to the
''' message box safely.
''' </summary>
Public Class Form1
    Private CloseAfterCompare As Boolean
    ''' <summary>
    ''' Holds the text after "=" from the last "/Task" argument, or "NA" when there is none.
    ''' </summary>
    Private Task As String

    Friend Delegate Sub PutMsgCallback(s As String)

    Private hMutex As System.Threading.Mutex

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set before the early exit, so module code can reach this form even when running inside
        ' Visual Studio.
        MainForm = Me

        If (RunningInVS()) Then Exit Sub

        Dim sArgs() As String
        Dim sArray() As String
        Dim s As String
        'V6: loop thru sArgs instead of assuming the first one is the desired arg....
        sArgs = System.Environment.GetCommandLineArgs()
        Task = "NA"
        For Each s In sArgs
            ' "/Task=Compare" splits to {"/Task", "Compare"}; a bare "/Task" has no second
            ' element, so reading sArray(1) throws and Task falls back to "NA".
            sArray = Split(s, "=")
            If sArray(0) = "/Task" Then
                Try
                    Task = sArray(1)
                Catch ex As Exception
                    Task = "NA"
                End Try
            End If
        Next
        If (Task = "Compare" Or Task = "Test" Or Task = "UploadLog") Then
            ' A one-millisecond interval runs the task just after the form finishes loading, and
            ' the tick handler stops the timer first, so the task runs once.
            Timer1.Interval = 1
            Timer1.Start()
            CloseAfterCompare = True
        Else
            ' Any other value, including "NA", ends the program without doing any work.
            Me.Close()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Dim oc As New CComparer

        Try
            ' Passing True asks for ownership of a machine-wide named mutex; a failure is only
            ' logged, and the task still runs.
            hMutex = New System.Threading.Mutex(True, "OHCompare.Running")
        Catch ex As Exception
            WriteLog("Error in OHCompare.Timer1_Tick[1]: " & ex.Message)
        End Try

        Try
            If (Task = "Compare") Then
                WriteLog("Table Compare")
                oc.Compare()
                WriteLog(oc.LogOutput)
                ' The warning dialog appears only on development machines, and only when the
                ' comparison found the data differs.
                If (IsDevEnvironment() And oc.DbState = CComparer.DbStateEnum.Different) Then
                    MsgBox("Offering Helper data files compare different!", vbExclamation)
                End If
            ElseIf (Task = "Test") Then
                WriteLog("OHCompare Test Start")
                oc.Test()
                WriteLog("OHCompare Test End")
            ElseIf (Task = "UploadLog") Then
                oc.UploadLogfile()
            End If
        Catch ex As Exception
            ' Writes whatever comparer output was collected before the failure, so partial results
            ' stay in the log.
            WriteLog(oc.LogOutput)
            WriteLog("Error in OHCompare.Timer1_Tick[2]: " & ex.Message & vbCrLf & ex.StackTrace)
            If (Not (ex.InnerException Is Nothing)) Then
                WriteLog("Inner Exception : " & ex.InnerException.Message & vbCrLf & ex.InnerException.StackTrace)
            End If
            If (IsDevEnvironment()) Then MsgBox("Error in OHCompare.  See log file.", vbExclamation)
        End Try
        ' Close runs before the mutex release, but the release below still runs within this same
        ' handler call.
        If (CloseAfterCompare) Then Me.Close()

        Try
            hMutex.ReleaseMutex()
            hMutex.Close()
        Catch ex As Exception
            WriteLog("Error in OHCompare.Timer1_Tick[3]: " & ex.Message)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Runs the same comparison as the Compare task, but without the mutex and without closing
        ' the form.
        Dim oc As New CComparer
        WriteLog("Table Compare")
        oc.Compare()
        WriteLog(oc.LogOutput)
    End Sub

    Private Sub Test1(sender As Object, e As EventArgs)
        hMutex = New System.Threading.Mutex(True, "OHCompare.Running")
    End Sub

    Private Sub Test2(sender As Object, e As EventArgs)
        Dim x As Integer
        Try
            Dim db As New MyOleDb("c:\_temp\offerings.mdb", MyDb.ParamTypeEnum.DbPath)
            Dim dt As MyDataTable = db.GetDataTable("offerings", False, False)
            x = 3
            x += 3
        Catch ex As Exception
            MsgBox("Error")
        End Try
    End Sub

    Private Sub Test3(sender As Object, e As EventArgs)
        MyOleDb.CreateDatabase("c:\_temp\test.mdb")
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            hMutex.ReleaseMutex()
            hMutex.Close()
        Catch ex As Exception
            WriteLog("Error in OHCompare.Button2_Click: " & ex.Message)
        End Try
    End Sub


    Friend Sub PutMsg(Optional s As String = "")
        ' On a non-UI thread, the call re-enters PutMsg through the delegate on the form's thread,
        ' with the same text.
        If (txtMsg.InvokeRequired) Then
            Dim d As New PutMsgCallback(AddressOf PutMsg)
            Me.Invoke(d, New Object() {s})
        Else
            'move cursor to end of text, append to control, scroll to end of text
            txtMsg.Text = txtMsg.Text & s & vbCrLf
            ' An empty selection at the end puts the caret after the newest line, so ScrollToCaret
            ' keeps that line in view.
            txtMsg.Select(txtMsg.Text.Length, 0)
            txtMsg.ScrollToCaret()
        End If
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        txtMsg.Text = ""
    End Sub
End Class
