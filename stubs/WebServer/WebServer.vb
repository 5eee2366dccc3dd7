' Stand-in for the web server script serverlink4.php that InetCtrl (OHClassLib's and OHCompare's)
' talks to. It listens on 127.0.0.1 only; every setting comes from its command line:
'   mono WebServer.exe /Port=8080 /Data=folder /Key=24-character-key /WebUser=u /WebPassword=p /DbUser=u /DbPassword=p
' A request is a POST with Basic authorization: 40 hex digits, the SHA-1 of the plain packet, then
' the base64 of the packet encrypted with TripleDES (ECB, zero padding). The packet is elements
' (a 10-digit length, then the text): command, DB user, DB password, database, then the command's
' data. A database is the SQLite file <database>.db in the data folder; UploadLog appends the
' uploaded text to UploadLog.txt there.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Mono.Data.Sqlite

Module WebServer

    Private ReadOnly Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private LastAnswer As String = ""

    Sub Main(args() As String)
        For Each arg As String In args
            Dim pair() As String = Split(arg, "=", 2)
            Settings(pair(0).TrimStart("/"c)) = pair(1)
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & Settings("Port") & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & Settings("Port") & "/serverlink4.php")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String
            Dim login As String = Settings("WebUser") & ":" & Settings("WebPassword")
            If context.Request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(login)) Then
                context.Response.StatusCode = 401
                answer = "Unauthorized"
            Else
                answer = Reply(New StreamReader(context.Request.InputStream).ReadToEnd())
            End If
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Sha1Hex(text As String) As String
        Return BitConverter.ToString(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
    End Function

    Private Function Decrypt(data As String) As String
        Dim algo As New TripleDESCryptoServiceProvider With {
            .Key = Encoding.ASCII.GetBytes(Settings("Key")), .Mode = CipherMode.ECB, .Padding = PaddingMode.Zeros}
        Dim bytes() As Byte = Convert.FromBase64String(data)
        Return Encoding.UTF8.GetString(algo.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length)).TrimEnd(ChrW(0))
    End Function

    ' The packet's elements, or Nothing when it doesn't parse.
    Private Function Elements(packet As String) As List(Of String)
        Dim list As New List(Of String)
        Dim pos As Integer = 0
        Dim length As Integer
        While pos < packet.Length
            If pos + 10 > packet.Length OrElse Not Integer.TryParse(packet.Substring(pos, 10), Globalization.NumberStyles.None, Nothing, length) _
                OrElse pos + 10 + length > packet.Length Then Return Nothing
            list.Add(packet.Substring(pos + 10, length))
            pos += 10 + length
        End While
        Return list
    End Function

    Private Function Ok(text As String) As String
        LastAnswer = text
        Return ">>OK>>" & Sha1Hex(text) & Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    Private Function Reply(body As String) As String
        Dim packet As String
        Try
            packet = Decrypt(body.Substring(40))
        Catch ex As Exception
            Return ">>BadPacketFormat>>"
        End Try
        If Sha1Hex(packet) <> body.Substring(0, 40) Then Return ">>BadChecksum>>"
        Dim parts As List(Of String) = Elements(packet)
        If parts Is Nothing OrElse parts.Count < 4 Then Return ">>BadPacketFormat>>"
        If parts(1) <> Settings("DbUser") OrElse parts(2) <> Settings("DbPassword") Then Return "Access denied"
        Try
            Select Case parts(0)
                Case "Resend"
                    Return Ok(LastAnswer)
                Case "FetchRS"
                    Return Ok(FetchRS(parts(3), parts(4)))
                Case "UploadLog"
                    File.AppendAllText(Path.Combine(Settings("Data"), "UploadLog.txt"), parts(6))
                    Return Ok("0>>Ok")
                Case Else
                    Return "Unknown command " & parts(0)
            End Select
        Catch ex As Exception
            Return parts(0) & " failed: " & ex.Message
        End Try
    End Function

    ' Row count, field count, the field names, then the values row by row, joined by " | ".
    Private Function FetchRS(database As String, sql As String) As String
        Dim pieces As New List(Of String)
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Settings("Data"), database & ".db") & ";FailIfMissing=True;Read Only=True")
            con.Open()
            Using reader As SqliteDataReader = New SqliteCommand(sql, con).ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    pieces.Add(reader.GetName(i).Replace("|", "||"))
                Next
                Dim rows As Integer = 0
                While reader.Read()
                    rows += 1
                    For i As Integer = 0 To reader.FieldCount - 1
                        pieces.Add(Text(reader.GetValue(i)))
                    Next
                End While
                pieces.InsertRange(0, {CStr(rows), CStr(reader.FieldCount)})
            End Using
        End Using
        Return String.Join(" | ", pieces)
    End Function

    ' NULL is an empty value, an empty string is "", a "|" is doubled.
    Private Function Text(value As Object) As String
        If IsDBNull(value) Then Return ""
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim s As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        Return If(s = "", """""", s.Replace("|", "||"))
    End Function

End Module
