Imports System.Text
Imports System.Net
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' COM registration under these GUIDs: the public members form the COM interface, and DataReady is
''' delivered through the events interface.
''' </summary>
<ComClass(InetCtrl.ClassId, InetCtrl.InterfaceId, InetCtrl.EventsId)> _
Public Class InetCtrl

#Region "COM GUIDs"
    Public Const ClassId As String = "017019c6-7306-400a-a2b6-aa31509519d4"
    Public Const InterfaceId As String = "914c3d7d-1a28-46ad-a3cd-752c220a4abf"
    Public Const EventsId As String = "15e4cd36-da3a-4b27-b075-210baa11eb22"
#End Region

#Region "Public Interface..."
    ''' <summary>
    ''' LastContents starts as Nothing, so LastContentsHasValue is False until an async request
    ''' reports.
    ''' </summary>
    Public Sub New()
        mLastContents = Nothing
    End Sub
    ''' <summary>
    ''' Raised on the worker thread of GetURLAsync or ServerCmdAsync when it finishes without having
    ''' been cancelled or replaced. Contents is "" after any failure.
    ''' </summary>
    Public Event DataReady(ByVal Contents As String)

    '
    '   Property ErrorLogPat : Path and name for the erro log file. DO NOT enclose in quotes.
    '       If it is is an empty string (the default) then no erro log will be writtne to. It
    '       is up to the OHLibUser to implement the error loggging facility.
    Public Property ErrorLogPath() As String
        Get
            Return mErrorLogPath
        End Get
        Set(ByVal value As String)
            mErrorLogPath = value
        End Set
    End Property

    '    Property DBUSername : Sets OHLibs value of DbUsername which is user
    '       internally
    Public Property DbUsername() As String
        Get
            Return mDbUsername
        End Get
        Set(ByVal value As String)
            mDbUsername = value
        End Set
    End Property

    '    Property DbPAssword : Sets OHLibs value of DbPassword which is user
    '       internally
    Public Property DbPassword() As String
        Get
            Return mDbPassword
        End Get
        Set(ByVal value As String)
            mDbPassword = value
        End Set
    End Property

    '    Property Database : Sets OHLibs value of Database which is user
    '       internally
    Public Property Database() As String
        Get
            Return mDatabase
        End Get
        Set(ByVal value As String)
            mDatabase = value
        End Set
    End Property


    '   Property WebUserName     : If set to an alphanumeric value then it
    '   will be used when computing the Basis Authorization header.
    '   The default value of "" indicates that no username has been set
    '   and that no Basic Authorization should be used.
    Public Property WebUsername() As String
        Get
            Return mWebUsername
        End Get
        Set(ByVal value As String)
            mWebUsername = value
        End Set
    End Property

    '   Property WebPassword     : If WebUserName has been set then this is a
    '   required property. It is used as the password in the request for basic
    '   authorization.
    Public Property WebPassword() As String
        Get
            Return mWebPassword
        End Get
        Set(ByVal value As String)
            mWebPassword = value
        End Set
    End Property

    '   Property StatusCode : The original code returned by the server call
    '   which can be used to retry a call if necessary. Error codes less than
    '   zero are defined as class specific error codes. They are
    '
    '   0     - undefined. Means that thestatus code was not set in the call
    '           which is fine and has no bearing on the success of the call.
    '   -996  - Unexpected error while sending the command
    '   -997  - Server reported bad packet format
    '   -998  - Unknown response from server
    '   -999  - Bad Checksum
    '
    '   Other negative values are the negated status of a failed web request.
    Public Property StatusCode() As Integer
        Get
            Return mStatusCode
        End Get
        Set(ByVal Value As Integer)
            mStatusCode = Value
        End Set
    End Property

    '   Property StatusDescription : The description of the Statuscode than if succestfull will
    '   probablly be "OK"
    Public Property StatusDescription() As String
        Get
            Return mStatusDescription
        End Get
        Set(ByVal Value As String)
            mStatusDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Written only after an async request reports and its handler did not start another one.
    ''' Synchronous calls leave it alone.
    ''' </summary>
    Private mLastContents As String
    Public ReadOnly Property LastContents() As String
        Get
            Return mLastContents
        End Get
    End Property

    Public ReadOnly Property LastContentsHasValue() As Boolean
        Get
            Return (mLastContents IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Performs a GET of url and returns the body, or "" on failure with the status recorded and
    ''' logged. The same function serves as GetURLAsync's thread body, where it also raises
    ''' DataReady.
    ''' </summary>
    Public Function GetURL(ByVal url As String) As String
        mAsyncInProgress = True

        Dim Response As String

        Try
            Dim request As HttpWebRequest = CType(HttpWebRequest.Create(url), HttpWebRequest)

            ' Nothing counts as "" here, so Basic authentication is used only when either
            ' credential has text.
            If mWebPassword <> "" Or mWebUsername <> "" Then
                SetBasicAuthHeader(request, mWebUsername, mWebPassword)
            End If

            Using wr As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

                Dim sr As New IO.StreamReader(wr.GetResponseStream())

                Response = sr.ReadToEnd()

                ' HttpStatusCode converts to its numeric value, for example 200 for OK.
                mStatusCode = CInt(wr.StatusCode)
                mStatusDescription = wr.StatusDescription

                wr.Close()
            End Using

        Catch ex As WebException

            ' Only a ProtocolError carries a server response whose status is worth reading.
            ' Closing that response frees its connection.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                Dim res As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                mStatusCode = CInt(res.StatusCode)
                mStatusDescription = res.StatusDescription
                res.Close()
            Else
                ' The negated WebExceptionStatus keeps network failures below zero and apart from
                ' HTTP codes; for example, ConnectFailure gives -2.
                mStatusCode = (0 - CInt(ex.Status))
                mStatusDescription = ex.Message
            End If

            WriteLog("Error in GetURL: " & mStatusDescription & " (" & mStatusCode & ")")
            WriteLog("Url = " & url)
            WriteLog(ex.StackTrace)
            Response = ""

        Catch ex As Exception

            WriteLog("Error in GetURL: " & ex.Message)
            WriteLog("Url = " & url)
            WriteLog(ex.StackTrace)
            Response = ""

        End Try

        ' Report only from the async thread that is still current and not cancelled. The flag is
        ' cleared before the event so the handler can start a new request. If it does, the flag is
        ' set again and LastContents stays Nothing for that new request.
        If Thread.CurrentThread.Equals(mAsyncThread) AndAlso Not mCancelOperation Then
            mAsyncInProgress = False
            RaiseEvent DataReady(Response)
            If Not mAsyncInProgress Then
                mLastContents = Response
            End If
        Else
            mAsyncInProgress = False
        End If

        GetURL = Response

    End Function

    ''' <summary>
    ''' Starts GetURL on a background thread and returns at once; results come through DataReady and
    ''' LastContents. Refuses while an earlier async thread is alive and marked in progress.
    ''' </summary>
    Public Sub GetURLAsync(ByVal url As String)

        Try
            If mAsyncThread IsNot Nothing AndAlso mAsyncThread.IsAlive AndAlso mAsyncInProgress Then
                WriteLog("Error in GetURLAsync. Previous internet request is still in progress.")
                WriteLog("URL=" & url)
                ' Raised inside the Try, so the Catch logs it a second time and rethrows it to the
                ' caller before any thread starts.
                Err.Raise(vbObjectError + 1, "Offering Helper", "Previous internet request is still in progress.")
            End If

            mCancelOperation = False

            ' The value given to Start becomes GetURL's url parameter.
            mAsyncThread = New Thread(AddressOf GetURL)
            mAsyncThread.IsBackground = True

            mLastContents = Nothing

            mAsyncInProgress = True
            mAsyncThread.Start(url)

        Catch ex As Exception
            WriteLog("Error in routine GetURLAsync : " & ex.Message)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Every request, synchronous or asynchronous, overwrites the status fields. After overlapping
    ''' calls they describe whichever request wrote last.
    ''' </summary>
    Private mErrorLogPath As String
    Private mStatusCode As Integer
    Private mStatusDescription As String
    ''' <summary>
    ''' The current async worker. It is compared with the current thread at completion, and
    ''' CancelAsyncOperation sets it to Nothing.
    ''' </summary>
    Private mAsyncThread As Thread
    ''' <summary>
    ''' While this is True, a finishing worker stays silent; each new async start clears it.
    ''' </summary>
    Private mCancelOperation As Boolean
    ''' <summary>
    ''' True while a request runs. Together with a live mAsyncThread, it blocks a second async
    ''' start.
    ''' </summary>
    Private mAsyncInProgress As Boolean

    ''' <summary>
    ''' Database credentials that MakeCmdPacket places in every packet. Set them before sending
    ''' commands.
    ''' </summary>
    Public Sub SetDbParameters(ByVal Username As String, ByVal Password As String, ByVal DbName As String)
        DbUsername = Username
        DbPassword = Password
        Database = DbName
    End Sub

    ''' <summary>
    ''' Web credentials for HTTP Basic authentication. Leaving both empty sends no Authorization
    ''' header.
    ''' </summary>
    Public Sub SetWebParameters(ByVal Username As String, ByVal Password As String)
        WebUsername = Username
        WebPassword = Password
    End Sub

    Private mDbUsername As String
    Private mDbPassword As String
    Private mDatabase As String
    Private mWebUsername As String
    Private mWebPassword As String
    ''' <summary>
    ''' Inputs handed to ServerCmdDoWork through fields. The worker reads mCmd and mData once at the
    ''' start and mUrl on every post.
    ''' </summary>
    Private mUrl As String
    Private mCmd As String
    Private mData As String


    ''' <summary>
    ''' Runs the whole command exchange on the calling thread. Returns the verified reply text, or
    ''' "" with StatusCode explaining the failure.
    ''' </summary>
    Public Function ServerCmd(ByVal Url As String, ByVal Cmd As String, Optional ByVal Data As String = "") As String
        mUrl = Url
        mCmd = Cmd
        mData = Data
        Return ServerCmdDoWork()
    End Function

    ''' <summary>
    ''' Runs the same exchange on a background thread. The busy check comes before the Try, so its
    ''' exception reaches the caller as thrown, while failures in starting the thread are logged and
    ''' wrapped.
    ''' </summary>
    Public Sub ServerCmdAsync(ByVal Url As String, ByVal Cmd As String, Optional ByVal Data As String = "")

        If mAsyncThread IsNot Nothing AndAlso mAsyncThread.IsAlive AndAlso mAsyncInProgress Then
            WriteLog("Error in ServerCmdAsnyc. Previous internet request is still in progress.")
            WriteLog("Cmd=" & Cmd & "; Data=" & Data)
            Throw New Exception("Error in InetCtl.ServerCmdAsync : Previous internet request is still in progress.")
        End If

        mUrl = Url
        mCmd = Cmd
        mData = Data

        Try

            mCancelOperation = False

            ' The function's return value is discarded. The result reaches the caller only through
            ' DataReady and LastContents.
            mAsyncThread = New Thread(AddressOf ServerCmdDoWork)
            mAsyncThread.IsBackground = True

            mLastContents = Nothing

            mAsyncInProgress = True
            mAsyncThread.Start()


        Catch ex As Exception
            WriteLog("Error in routine InetCtl.ServerCmdAsync : " & ex.Message)
            Throw New Exception("Error in routine InetCtl.ServerCmdAsync : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Packs, hashes and encrypts the command, then posts it with up to three tries per round
    ''' against network errors and parses the reply. Replies take the form
    ''' "&gt;&gt;code&gt;&gt;rest". For OK, rest is a 40-character hex SHA-1 followed by base64 data
    ''' whose decoded text must match it. A checksum failure either way starts another round, up to
    ''' four rounds.
    ''' </summary>
    Private Function ServerCmdDoWork() As String

        Dim retry As Integer = 0
        Dim shaM As New SHA1Managed
        Dim ReceivedData As String = ""
        Dim Send As String
        Dim Hash As String
        Dim Parts() As String
        Dim GoodResponse As Boolean
        Dim ServerHash As String
        Dim HashMismatch As Boolean

        ' Make the command array
        Send = MakeCmdPacket(mCmd)
        ' mData is sent as is, so the caller frames it beforehand, as the example does with
        ' MakePacketElement.
        Send = Send & mData
        Hash = ""

        ' And finally finalize the data.
        FinalizePostData(Send, Hash)

        Do

            Dim i As Integer
            For i = 1 To 3
                Try

                    Dim request As HttpWebRequest = CType(HttpWebRequest.Create(mUrl), HttpWebRequest)
                    ' Timeout limits the wait for the response and ReadWriteTimeout limits each
                    ' stream read or write; both are 15 seconds.
                    request.Timeout = 15000
                    request.ReadWriteTimeout = 15000
                    request.Method = "POST"
                    request.ContentType = "text/plain"

                    ' The body is the 40-character hash plus base64 text, both ASCII, so the
                    ' character count equals the byte count. For example, a 20-byte packet
                    ' encrypts to 24 bytes and encodes to 32 characters, giving 72.
                    request.ContentLength = Len(Send) + 40

                    ' Sends the body without waiting for a 100-continue reply.
                    request.ServicePoint.Expect100Continue = False

                    If mWebPassword <> "" Or mWebUsername <> "" Then
                        SetBasicAuthHeader(request, mWebUsername, mWebPassword)
                    End If

                    Dim writer As New IO.StreamWriter(request.GetRequestStream())
                    ' The hash goes first, then the encrypted packet, with no separator; the
                    ' server splits at character 40.
                    writer.Write(Hash)
                    writer.Write(Send)
                    writer.Close()

                    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

                        Dim responseStream As IO.Stream = response.GetResponseStream()

                        ReceivedData = New IO.StreamReader(responseStream).ReadToEnd()

                        mStatusCode = CInt(response.StatusCode)
                        mStatusDescription = response.StatusDescription

                        responseStream.Close()
                        response.Close()
                    End Using

                    ' Success leaves the loop. A WebException falls through to the next try, and
                    ' after the third failure ReceivedData is "".
                    Exit For

                Catch ex As System.Net.WebException

                    If ex.Status = WebExceptionStatus.ProtocolError Then
                        Dim res As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                        mStatusCode = CInt(res.StatusCode)
                        mStatusDescription = res.StatusDescription
                        res.Close()
                    Else
                        mStatusCode = (0 - CInt(ex.Status))
                        mStatusDescription = ex.Message
                    End If

                    WriteLog("Error in OHLib.InetCtrl.ServerCmdDoWork: " & mStatusDescription & " (" & mStatusCode & ")")
                    WriteLog("Url = " & mUrl)
                    WriteLog(ex.StackTrace)
                    ReceivedData = ""

                Catch ex As Exception
                    mStatusCode = -996
                    mStatusDescription = "Unexpected error in ServerCmdDoWork. See error log."

                    WriteLog("Error in OHLib.InetCtrl.ServerCmdDoWork: " & ex.Message)
                    WriteLog("Url = " & mUrl)
                    WriteLog(ex.StackTrace)
                    ReceivedData = ""
                    ' Unexpected errors are not retried.
                    Exit For
                End Try
            Next i

            ' A failed exchange ends all rounds. HashMismatch is cleared, so the -999 handling
            ' below is skipped and the network status stays.
            If ReceivedData = "" Then
                HashMismatch = False
                Exit Do
            End If

            ' Trap server response errors here
            HashMismatch = False
            ' ">>OK>>abc" splits into "", "OK" and "abc". Any other shape, including a reply with
            ' an extra ">>", fails the test below.
            Parts = Split(ReceivedData, ">>")
            GoodResponse = True

            Dim returncode As String
            If UBound(Parts) = 2 And Len(Parts(0)) = 0 Then
                returncode = Parts(1)

                If returncode = "BadChecksum" Then
                    ' The server's check of our packet failed. Send and Hash are unchanged, so the
                    ' next round repeats the same post.
                    HashMismatch = True
                    WriteLog("Bad checksum on outgoing data. Resending original data to server.")

                ElseIf returncode = "BadPacketFormat" Then

                    mStatusCode = -997
                    mStatusDescription = "Server reported bad packet format. See error log."

                    WriteLog("Server reported bad packet format : " & vbCrLf & ReceivedData)
                    ReceivedData = ""

                ElseIf returncode = "OK" Then

                    ' Get to the server response by parsing off the header.
                    ReceivedData = Parts(2)

                    ' Get the hash value and the returned data
                    ServerHash = Left(ReceivedData, 40)
                    ' Mid is 1-based, so starting at 41 drops exactly the 40 hash characters.
                    ReceivedData = Mid(ReceivedData, 41)

                    ' Compute the Hash
                    Dim b() As Byte
                    Try
                        b = Convert.FromBase64String(ReceivedData)
                    Catch ex As FormatException
                        ' Not base64: the checksum below fails, so a resend is asked for.
                        b = {}
                        ServerHash = ""
                    End Try
                    ' The hash covers the UTF-8 bytes of the decoded text, hence the round trip to
                    ' a string and back. Invalid UTF-8 would come back as different bytes and fail
                    ' the check.
                    ReceivedData = Encoding.UTF8.GetString(b)
                    b = Encoding.UTF8.GetBytes(ReceivedData)
                    Hash = BitConverter.ToString(shaM.ComputeHash(b)).Replace("-", "").ToLower()

                    If Hash <> ServerHash Then
                        ' The checksum of the received data didn't match so request a resend
                        Send = MakeCmdPacket("Resend")
                        ' From here on, each round sends a resend request that carries only the
                        ' credentials, not mData.
                        FinalizePostData(Send, Hash)
                        HashMismatch = True
                        WriteLog("Bad checksum on incoming data. Requesting a resend from server.")
                    End If
                Else
                    GoodResponse = False
                End If
            End If

            ' Catches both a badly shaped reply and an unknown code. BadPacketFormat keeps -997
            ' because the shape and GoodResponse stay valid.
            If UBound(Parts) <> 2 OrElse Len(Parts(0)) <> 0 OrElse Not GoodResponse Then

                mStatusCode = -998
                mStatusDescription = "Unknown response from server. See error log."
                WriteLog("Unknown response from server: " & vbCrLf & ReceivedData)
                ReceivedData = ""

            End If

            ' Four rounds at most; with three posts each, that is up to twelve posts.
            retry = retry + 1

        Loop Until (Not HashMismatch) Or retry >= 4


        ' True only if the last round still had a mismatch.
        If HashMismatch Then
            mStatusCode = -999
            mStatusDescription = "Bad checksum"

            WriteLog("Error in ServerCmd: Bad checksum.")
            WriteLog("Url = " & mUrl)
            ReceivedData = ""
        End If

        ' Same rule as at the end of GetURL: only the current, uncancelled async thread reports.
        If Thread.CurrentThread.Equals(mAsyncThread) AndAlso Not mCancelOperation Then
            mAsyncInProgress = False
            RaiseEvent DataReady(ReceivedData)
            If Not mAsyncInProgress Then
                mLastContents = ReceivedData
            End If
        Else
            mAsyncInProgress = False
        End If

        ServerCmdDoWork = ReceivedData

    End Function

    ''' <summary>
    ''' Returns 0 if a live async thread was marked cancelled, otherwise -1. The thread is not
    ''' stopped; it finishes its request quietly. Because the in-progress flag is cleared, a new
    ''' async request may start straight away.
    ''' </summary>
    Public Function CancelAsyncOperation() As Integer
        On Error GoTo ErrHandler
        If Not mAsyncThread Is Nothing Then
            If (mAsyncThread.IsAlive) Then
                mCancelOperation = True
                mAsyncThread = Nothing
                mAsyncInProgress = False
                Return 0
            End If
        End If
        Return -1
ErrHandler:
        WriteLog("Error in routine CancelAsyncOperation : " & Err.Description)
    End Function

    ''' <summary>
    ''' Encodes "user:password" in the system default encoding, converts it to base64 and sends it
    ''' after "Basic "; for example, "a" and "b" give "Basic YTpi".
    ''' </summary>
    Private Sub SetBasicAuthHeader(ByRef request As System.Net.WebRequest, _
               ByVal userName As String, ByVal userPassword As String)
        On Error GoTo ErrHandler
        Dim authInfo As String = userName & ":" & userPassword
        authInfo = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(authInfo))
        request.Headers("Authorization") = "Basic " & authInfo
        Exit Sub
ErrHandler:
        WriteLog("Error in routine SetBasicAuthHeader! : " & Err.Description)
    End Sub

    ''' <summary>
    ''' Appends a timestamped entry. Returns at once when no path is set, and a failing write shows
    ''' a message box.
    ''' </summary>
    Private Sub WriteLog(ByVal s As String)

        On Error GoTo Errhandler

        If mErrorLogPath = "" Then Exit Sub

        Dim ss As String

        ss = Format(Now(), "yyyy-MM-dd HH:mm:ss")

        ' Prepend the date to the string
        s = ss & " - " & s

        ' And add spaces at the begining of subsequent lines
        s = Replace(s, vbCrLf, "<br>" & Space(Len(ss)) & " - ")
        ' Each continuation line is indented by spaces as wide as the timestamp, followed by " -
        ' ", so entries stay aligned. A lone LF is not converted.
        s = Replace(s, vbCr, "<br>" & Space(Len(ss)) & " - ")

        s = Replace(s, "<br />", "<br>" & Space(Len(ss)) & " - ")

        ' Change all the line breaks to carriage return line feeds
        s = Replace(s, "<br>", vbCrLf)

        ' The third argument appends, creating the file when it does not exist.
        FileIO.FileSystem.WriteAllText(mErrorLogPath, s & vbCrLf, True)

        Exit Sub

Errhandler:
        MsgBox("Error in routine InetCtl.WriteLog! : " & Err.Description)
    End Sub

    ''' <summary>
    ''' The hash must be computed before encryption replaces Send, because the server checks it
    ''' against the decrypted text.
    ''' </summary>
    Private Sub FinalizePostData(ByRef Send As String, ByRef Hash As String)
        ' This routine sets the finishing touches to a post.
        On Error GoTo Errhandler
        Dim b() As Byte
        Dim shaM As New SHA1Managed

        ' Compute the hash of the Send data and then encrypt the data.
        b = Encoding.UTF8.GetBytes(Send)
        Hash = BitConverter.ToString(shaM.ComputeHash(b)).Replace("-", "").ToLower()
        Send = Convert.ToBase64String(EncryptTripleDES(Send))
        Exit Sub

Errhandler:
        WriteLog("Error in routine FinalizePostData! : " & Err.Description)
    End Sub


    ''' <summary>
    ''' The server expects this order: command, user, password, database, each length-prefixed.
    ''' Unset values become "0000000000".
    ''' </summary>
    Private Function MakeCmdPacket(ByVal Cmd As String) As String

        Dim s As String
        s = MakePacketElement(Cmd)
        s = s & MakePacketElement(mDbUsername)
        s = s & MakePacketElement(mDbPassword)
        s = s & MakePacketElement(mDatabase)

        Return s

    End Function

    Public Function MakePacketElement(ByVal Element As String) As String
        On Error GoTo ErrHandler
        ' A ten-digit zero-padded character count precedes the text, so "hello" becomes
        ' "0000000005hello". The count is of characters, not bytes.
        Return Format(Len(Element), "0000000000") & Element
ErrHandler:
        WriteLog("Error in routine MakePacketElement! : " & Err.Description)
    End Function

    ''' <summary>
    ''' Triple DES in ECB mode with zero padding, under a 24-byte key taken from a fixed ASCII
    ''' string. The output length is the UTF-8 byte count rounded up to a multiple of 8, so 20 bytes
    ''' give 24.
    ''' </summary>
    Friend Function EncryptTripleDES(ByVal sIn As String) As Byte()
        On Error GoTo ErrHandler
        Dim d As New TripleDESCryptoServiceProvider
        d.Key = ASCIIEncoding.ASCII.GetBytes("REPLACE_WITH_24_CHAR_KEY")
        d.Mode = CipherMode.ECB
        d.Padding = PaddingMode.Zeros

        Dim en As System.Security.Cryptography.ICryptoTransform = d.CreateEncryptor()
        Dim bin As Byte() = UTF8Encoding.UTF8.GetBytes(sIn)
        Return en.TransformFinalBlock(bin, 0, bin.Length)
ErrHandler:
        WriteLog("Error in routine EncryptTripleDES! : " & Err.Description)
    End Function

    ''' <summary>
    ''' Version string exposed to COM callers.
    ''' </summary>
    Public Function Version() As String
        Return "1.5"
    End Function


#End Region
End Class
