' Provides shared helpers: a timestamped log appended to errorlog.txt in the program folder,
' incremental reads of that log's tail, the program folder, and per-install registry settings.
' Registry key names come from the program path with directory separators turned into underscores.
' So each install folder, and under it each data path, reads its own settings. MainForm is filled
' in by the form's Load handler.
Imports System.IO
Module Module1
    Public MainForm As Form1

    Public Const MSGBOX_TITLE As String = "Offering Helper Module"
    Public Const SVRCMD_TestConnection As String = "TestConnection"
    Public Const SVRCMD_TestData As String = "TestData"
    Public Const SVRCMD_ChangePassword As String = "ChangePassword"
    Public Const SVRCMD_FetchRS As String = "FetchRS"
    Public Const SVRCMD_AddData As String = "AddData"
    Public Const SVRCMD_ExecSQL As String = "ExecSql"
    Public Const SVRCMD_ExecSQL2 As String = "ExecSql2"
    Public Const SVRCMD_LockTable As String = "LockTable"
    Public Const SVRCMD_UploadLog As String = "UploadLog"

    Public Sub WriteLog(s As String)
        On Error GoTo Err_Handler

        ' Static, so it survives between calls; it holds lines that could not be written, and the
        ' next successful call writes them ahead of its own line.
        Static sLogErr As String = ""

        Dim t As String
        t = Format(Now(), "yyyy-MM-dd HH:mm:ss")
        s = t & " - " & s
        ' Every break form (CRLF, then CR, then "<br />") becomes "<br>" plus spaces the width of
        ' the stamp and " - ", and "<br>" then becomes CRLF. So "x" CRLF "y" logs as "stamp - x"
        ' followed by a line of 19 spaces and " - y". CRLF is replaced before CR so the pair is
        ' not split.
        s = Replace(s, vbCrLf, "<br>" & Space(Len(t)) & " - ")
        s = Replace(s, vbCr, "<br>" & Space(Len(t)) & " - ")
        s = Replace(s, "<br />", "<br>" & Space(Len(t)) & " - ")
        s = Replace(s, "<br>", vbCrLf)
        If sLogErr <> "" Then
            FileIO.FileSystem.WriteAllText(GetOurPath() & "\errorlog.txt", sLogErr, True)
            sLogErr = ""
        End If
        FileIO.FileSystem.WriteAllText(GetOurPath() & "\errorlog.txt", s & vbCrLf, True)
        Exit Sub

Err_Handler:
        If (Err.Number = 57) Then 'device I/O error, trap this condition so we don't get caught in an infinite error loop!
            ' Error 57 queues the line, which already has its timestamp, instead of showing a
            ' dialog.
            sLogErr = sLogErr & s & vbCrLf
        Else
            MsgBox("Error in routine WriteLog!" & vbCr & vbCr & Err.Description & " (" & Err.Number & ")", MsgBoxStyle.Critical, "Offering Helper")
        End If
    End Sub

    Public Function GetComputerName() As String
        ' On development machines the name is the base name of the program folder, read through a
        ' late-bound FileSystemObject.
        If (IsDevEnvironment()) Then
            Dim fs
            fs = CreateObject("Scripting.FileSystemObject")
            Return fs.GetBaseName(GetOurPath())
        Else
            Return System.Environment.MachineName
        End If
    End Function

    Public Function RecentLogContents(ByRef FromLine As String) As String
        Dim s As String

        Using reader As New StreamReader(GetOurPath() & "\errorlog.txt")
            ' Reads at most the last 50000 bytes: a 120000-byte log starts at 70000, and a smaller
            ' one from the start.
            reader.BaseStream.Seek(Math.Max(0, reader.BaseStream.Length - 50000), SeekOrigin.Begin)
            s = reader.ReadToEnd
            Dim n As Integer, Ret As String

            Ret = s
            If (FromLine <> "") Then
                ' FromLine is the 150-character tail saved by the previous call; only text after
                ' its last occurrence is returned. If it is empty or not found, the whole tail is
                ' returned.
                n = InStrRev(s, FromLine)
                If (n > 0) Then Ret = Mid(s, n + Len(FromLine))
            End If
            RecentLogContents = Ret
            ' Updates the caller's marker, so the next call returns only what was logged after
            ' this one.
            FromLine = Right(s, 150)
        End Using
    End Function

    Public Function GetOurPath() As String
        ' Inside Visual Studio a fixed development folder is used instead of the executable's
        ' folder.
        If (RunningInVS()) Then
            Return "C:\Projects\Offerings\Versions\V601 Dev"
        Else
            Return My.Application.Info.DirectoryPath
        End If
    End Function

    Public Function GetRegPath(ByVal strValueName As String) As String
        Dim strPath As String

        ' The platform's path separators become underscores so the program path forms one key name,
        ' giving one key per install folder.
        strPath = "HKEY_CURRENT_USER\Software\Selvelio Consulting\Offering Helper Plus\" & Replace(GetOurPath, Path.DirectorySeparatorChar, "_")
        GetRegPath = ReadRegKey(strPath, strValueName)
    End Function

    Public Function LoadCloudSetting(ByVal strValueName As String) As String
        Dim strPath As String

        strPath = "HKEY_CURRENT_USER\Software\Selvelio Consulting\Offering Helper Plus\" & Replace(GetOurPath, Path.DirectorySeparatorChar, "_")
        ' Cloud settings sit under the install key, in a subkey named from the stored DataPath
        ' with separators turned into underscores.
        strPath = strPath & "\Cloud Settings\" & Replace(GetRegPath("DataPath"), Path.DirectorySeparatorChar, "_")
        LoadCloudSetting = ReadRegKey(strPath, strValueName)
    End Function

    Public Function IsDevEnvironment() As Boolean
        ' Development mode holds only when the machine-wide DevEnv value reads exactly "1".
        Return (ReadRegKey("HKEY_LOCAL_MACHINE\Software\Selvelio Consulting\Offering Helper Plus", "DevEnv") = "1")
    End Function

End Module
