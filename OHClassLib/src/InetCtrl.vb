Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Threading

''' <summary>
''' Exposes the class to COM under these three GUIDs, so a COM client such as the example program
''' can create it with CreateObject and receive DataReady through the events interface.
''' </summary>
<ComClass(InetCtrl.ClassId, InetCtrl.InterfaceId, InetCtrl.EventsId)>
Public Class InetCtrl

  Public Const ClassId As String = "017019c6-7306-400a-a2b6-aa31509519d4"
  Public Const InterfaceId As String = "914c3d7d-1a28-46ad-a3cd-752c220a4abf"
  Public Const EventsId As String = "15e4cd36-da3a-4b27-b075-210baa11eb22"

  ''' <summary>
  ''' Raised only by the worker thread of GetURLAsync or ServerCmdAsync, and only while that thread
  ''' is still the current async thread and was not cancelled. Handlers therefore run on the worker
  ''' thread, not the caller's. Contents is an empty string after any failure.
  ''' </summary>
  Public Event DataReady(ByVal Contents As String)

  Dim mErrorLogPath As String
  Dim mStatusCode As Integer
  Dim mStatusDescription As String
  ''' <summary>
  ''' The thread of the latest asynchronous request. At completion the worker compares it with the
  ''' current thread to decide whether to report, and CancelAsyncOperation sets it to Nothing.
  ''' </summary>
  Dim mAsyncThread As Thread
  ''' <summary>
  ''' Set by CancelAsyncOperation and cleared when a new async request starts. While it is set, a
  ''' finishing worker raises no event and stores no LastContents.
  ''' </summary>
  Dim mCancelOperation As Boolean
  ''' <summary>
  ''' True from the start of a request until its result is ready. The async starters refuse a new
  ''' request while this is True and the thread is alive. Synchronous calls also set it and then
  ''' clear it.
  ''' </summary>
  Dim mAsyncInProgress As Boolean

#Region "Parameter properties"

  Dim mDbUsername As String
  Dim mDbPassword As String
  Dim mDatabase As String
  Dim mWebUsername As String
  Dim mWebPassword As String

  ''' <summary>
  ''' An empty or Nothing path turns logging off, because WriteLog returns at once when this
  ''' compares equal to "".
  ''' </summary>
  Property ErrorLogPath() As String
    Get
      Return mErrorLogPath
    End Get
    Set(value As String)
      mErrorLogPath = value
    End Set
  End Property

  Property DbUsername() As String
    Get
      Return mDbUsername
    End Get
    Set(value As String)
      mDbUsername = value
    End Set
  End Property

  Property DbPassword() As String
    Get
      Return mDbPassword
    End Get
    Set(value As String)
      mDbPassword = value
    End Set
  End Property

  Property Database() As String
    Get
      Return mDatabase
    End Get
    Set(value As String)
      mDatabase = value
    End Set
  End Property

  Property WebUsername() As String
    Get
      Return mWebUsername
    End Get
    Set(value As String)
      mWebUsername = value
    End Set
  End Property

  Property WebPassword() As String
    Get
      Return mWebPassword
    End Get
    Set(value As String)
      mWebPassword = value
    End Set
  End Property

  ''' <summary>
  ''' Every request overwrites this. An HTTP response gives the HTTP status. A network failure gives
  ''' the negated WebExceptionStatus, so a timeout (enum value 14) gives -14. ServerCmdDoWork uses
  ''' -996 to -999 for the class's own failures.
  ''' </summary>
  Property StatusCode() As Integer
    Get
      Return mStatusCode
    End Get
    Set(value As Integer)
      mStatusCode = value
    End Set
  End Property

  Property StatusDescription() As String
    Get
      Return mStatusDescription
    End Get
    Set(value As String)
      mStatusDescription = value
    End Set
  End Property

#End Region

#Region "GetURL"

  ''' <summary>
  ''' Fetches url with a GET and returns the body, or "" on any failure after recording the status
  ''' and logging. Called directly it only returns the text; run as GetURLAsync's thread it also
  ''' raises DataReady.
  ''' </summary>
  Function GetURL(url As String) As String

    Dim resp As HttpWebResponse = Nothing
    Dim req As HttpWebRequest
    Dim sr As StreamReader
    Dim result As String

    mAsyncInProgress = True
    Try

      ' Use TLS 1.2 protocol.
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

      req = HttpWebRequest.Create(url)
      ' VB compares Nothing as equal to "", so the header is added only when at least one of the
      ' two web credentials has text.
      If mWebPassword <> "" Or mWebUsername <> "" Then SetBasicAuthHeader(req, mWebUsername, mWebPassword)
      resp = DirectCast(req.GetResponse(), HttpWebResponse)
      sr = New StreamReader(resp.GetResponseStream)
      result = sr.ReadToEnd
      mStatusCode = resp.StatusCode
      mStatusDescription = resp.StatusDescription
      resp.Close()

    Catch ex As WebException

      ' A ProtocolError means the server answered with an error status, so the real code and text
      ' come from the attached response. Other failures have no response to read.
      If ex.Status = WebExceptionStatus.ProtocolError Then
        resp = ex.Response
        mStatusCode = resp.StatusCode
        mStatusDescription = resp.StatusDescription
      Else
        ' Negating keeps network failures apart from HTTP statuses, which are positive.
        mStatusCode = -(ex.Status)
        mStatusDescription = ex.Message
      End If

      WriteLog("Error in GetURL: " & mStatusDescription & " (" & mStatusCode & ")")
      WriteLog("Url = " & url)
      WriteLog(ex.StackTrace)
      result = ""

    Catch ex As Exception

      WriteLog("Error in GetURL: " & ex.Message)
      WriteLog("Url = " & url)
      WriteLog(ex.StackTrace)
      result = ""

    Finally
      If resp IsNot Nothing Then resp.Close()
    End Try

    ' Only the worker that is still the current async thread, and not cancelled, reports. After a
    ' cancel, mAsyncThread is Nothing, so this test fails. The flag is cleared before the event so
    ' that a handler may start another request. If the handler does, the flag is True again and
    ' LastContents stays Nothing for that new request.
    If (Thread.CurrentThread.Equals(mAsyncThread) AndAlso Not mCancelOperation) Then
      mAsyncInProgress = False
      RaiseEvent DataReady(result)
      If Not mAsyncInProgress Then mLastContents = result
    Else
      mAsyncInProgress = False
    End If
    GetURL = result

  End Function

  ''' <summary>
  ''' Runs GetURL for url on a background thread and returns at once. The result arrives through
  ''' DataReady and then LastContents. Throws if an earlier async thread is alive and still marked
  ''' in progress.
  ''' </summary>
  Sub GetURLAsync(url As String)
    Try
      If Not (mAsyncThread Is Nothing) Then
        If mAsyncThread.IsAlive AndAlso mAsyncInProgress Then
          WriteLog("Error in GetURLAsync. Previous internet request is still in progress.")
          WriteLog("URL=" & url)
          ' This raises into the Catch below, which logs again and rethrows to the caller, so no
          ' thread is started.
          Err.Raise(vbObjectError + 1, "Offering Helper", "Previous internet request is still in progress.")
        End If
      End If
      mCancelOperation = False
      ' Start(url) hands url to the thread, which passes it as GetURL's argument. As a background
      ' thread it does not keep the process alive.
      mAsyncThread = New Thread(AddressOf GetURL)
      mAsyncThread.IsBackground = True
      ' Cleared before start so LastContentsHasValue stays False until this request reports.
      mLastContents = Nothing
      mAsyncInProgress = True
      mAsyncThread.Start(url)
    Catch ex As Exception
      WriteLog("Error in routine GetURLAsync : " & ex.Message)
      Throw
    End Try
  End Sub

#End Region

#Region "Server packets"

  ''' <summary>
  ''' Stores the database credentials that MakeCmdPacket puts into every command packet. Set them
  ''' before calling ServerCmd or ServerCmdAsync.
  ''' </summary>
  Sub SetDbParameters(Username As String, Password As String, DbName As String)

    DbUsername = Username
    DbPassword = Password
    Database = DbName

  End Sub

  Sub SetWebParameters(Username As String, Password As String)

    WebUsername = Username
    WebPassword = Password

  End Sub

  ''' <summary>
  ''' Request inputs shared with the worker. ServerCmdDoWork reads mCmd and mData when it builds the
  ''' packet and reads mUrl on every post. Changing them while an async command runs therefore
  ''' changes what that worker sends.
  ''' </summary>
  Dim mUrl As String
  Dim mCmd As String
  Dim mData As String

  Dim mLastContents As String = Nothing

  ''' <summary>
  ''' Holds the result of the last async request that reported. Synchronous calls never set it.
  ''' </summary>
  Public ReadOnly Property LastContents() As String
    Get
      Return mLastContents
    End Get
  End Property

  Public ReadOnly Property LastContentsHasValue() As Boolean
    Get
      Return Not (mLastContents Is Nothing)
    End Get
  End Property

  ''' <summary>
  ''' Sends Cmd and Data to the server at Url on the calling thread. Returns the verified response
  ''' text, or "" on failure, with StatusCode telling why.
  ''' </summary>
  Function ServerCmd(Url As String, Cmd As String, Optional Data As String = "") As String

    mUrl = Url
    mCmd = Cmd
    mData = Data
    ServerCmd = ServerCmdDoWork()

  End Function

  ''' <summary>
  ''' Same exchange as ServerCmd, but on a background thread, with the result delivered through
  ''' DataReady and LastContents. The in-progress check sits outside the Try, so its exception
  ''' reaches the caller unchanged.
  ''' </summary>
  Sub ServerCmdAsync(Url As String, Cmd As String, Optional Data As String = "")

    ' Refuse if a previous thread is still in progress
    If Not (mAsyncThread Is Nothing) Then
      If mAsyncThread.IsAlive AndAlso mAsyncInProgress Then
        WriteLog("Error in ServerCmdAsnyc. Previous internet request is still in progress.")
        WriteLog("Cmd=" & Cmd & "; Data=" & Data)
        Throw New Exception("Error in InetCtl.ServerCmdAsync : Previous internet request is still in progress.")
      End If
    End If

    ' Set parms
    mUrl = Url
    mCmd = Cmd
    mData = Data

    ' Do the asynchronous call
    Try
      mCancelOperation = False
      mAsyncThread = New Thread(Sub() ServerCmdDoWork())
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
  ''' Builds and encrypts the packet, then posts it, trying up to 3 times per round on network
  ''' errors. A valid reply starts "&gt;&gt;code&gt;&gt;". For OK, the rest is a 40-character
  ''' lowercase hex SHA-1 followed by base64 text. A checksum failure in either direction repeats
  ''' the round, up to 4 rounds, so at most 12 posts.
  ''' </summary>
  Private Function ServerCmdDoWork() As String

    Dim ChecksumFail As Boolean
    Dim AttemptCnt As Integer
    Dim ResponseParts() As String
    Dim ResponseHash As String
    Dim ResponseDataByte() As Byte
    Dim sha1 As New SHA1Managed()
    Dim stream As Stream
    Dim Send As String
    Dim GoodResponse As Boolean
    Dim Hash As String
    Dim reader As StreamReader
    Dim writer As StreamWriter
    Dim myHttpWebRequest As HttpWebRequest
    Dim resp As HttpWebResponse = Nothing
    Dim result As String = ""

    '****************************************************
    ' Get response.  Will retry at most 3 times if
    ' there is a bad checksum.
    '****************************************************

    ' Create the packet
    Send = MakeCmdPacket(mCmd)
    ' Data is appended as given, so the caller must already have framed it, for example with
    ' MakePacketElement.
    Send = Send & mData

    ' Finalize the packet
    Hash = ""
    ' Both arguments are ByRef: Hash receives the SHA-1 of the plain packet, and Send is replaced
    ' by its encrypted base64 form.
    FinalizePostData(Send, Hash)

    AttemptCnt = 0
    Do

      '****************************************************
      ' Send packet to server and retrieve response.
      ' Web errors are retried up to 3 times.
      '****************************************************

      For i As Integer = 1 To 3
        Try

          myHttpWebRequest = WebRequest.Create(mUrl)
          myHttpWebRequest.Timeout = 15000
          myHttpWebRequest.ReadWriteTimeout = 15000
          myHttpWebRequest.Method = "POST"
          myHttpWebRequest.ContentType = "text/plain"
          ' Hash is 40 hex characters and Send is base64, both ASCII, so characters equal bytes.
          ' For example, a 30-byte packet encrypts to 32 bytes and encodes to 44 characters,
          ' giving 84.
          myHttpWebRequest.ContentLength = Len(Send) + 40
          ' Sends the body at once instead of waiting for a 100-continue reply.
          myHttpWebRequest.ServicePoint.Expect100Continue = False

          ' Do an authorization if web password or user name is specified
          If mWebPassword <> "" Or mWebUsername <> "" Then SetBasicAuthHeader(myHttpWebRequest, mWebUsername, mWebPassword)

          ' Send the request to the server
          writer = New StreamWriter(myHttpWebRequest.GetRequestStream())
          ' The hash goes first, so the server can take the first 40 characters and check them
          ' against the decrypted rest.
          writer.Write(Hash)
          writer.Write(Send)
          writer.Close()

          ' Get the response stream
          resp = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)
          stream = resp.GetResponseStream
          reader = New StreamReader(stream)
          result = reader.ReadToEnd
          mStatusCode = resp.StatusCode
          mStatusDescription = resp.StatusDescription
          stream.Close()
          resp.Close()

        Catch ex As WebException

          If ex.Status = WebExceptionStatus.ProtocolError Then
            resp = ex.Response
            mStatusCode = resp.StatusCode
            mStatusDescription = resp.StatusDescription
          Else
            mStatusCode = -(ex.Status)
            mStatusDescription = ex.Message
          End If

          WriteLog("Error in OHLib.InetCtrl.ServerCmdDoWork: " & mStatusDescription & " (" & mStatusCode & ")")
          WriteLog("Url = " & mUrl)
          WriteLog(ex.StackTrace)
          result = ""
          ' Only web failures are retried. After the third failure the loop ends with result "".
          Continue For

        Catch ex As Exception

          mStatusCode = -996
          mStatusDescription = "Unexpected error in ServerCmdDoWork. See error log."
          WriteLog("Error in OHLib.InetCtrl.ServerCmdDoWork: " & ex.Message)
          WriteLog("Url = " & mUrl)
          WriteLog(ex.StackTrace)
          result = ""

        Finally
          If resp IsNot Nothing Then resp.Close()
        End Try
        ' Reached after success or after an unexpected error, which is not retried. The error
        ' leaves result "", so processing ends below.
        Exit For
      Next

      '****************************************************
      ' Process response
      '****************************************************

      If result = "" Then GoTo ExitSubHere

      ' Reset each round. A network failure jumps past this point, so the -999 block is skipped
      ' and the network status remains.
      ChecksumFail = False

      ' Make sure data came back as a valid packet.  Valid packets begin with
      ' two closing brackets.
      ResponseParts = Split(result, ">>")
      GoodResponse = True
      ' Split on ">>" gives three parts with an empty first part only for a reply of the form
      ' ">>code>>rest". For example, ">>OK>>abc" gives "", "OK" and "abc". Any extra ">>" makes
      ' more parts, and the reply counts as unknown.
      If UBound(ResponseParts) = 2 And Len(ResponseParts(0)) = 0 Then

        Select Case ResponseParts(1)

          ' The server could not verify the request. Send and Hash are unchanged, so the next
          ' round posts the same packet again.
          Case "BadChecksum"

            ' Set flag to redo operation.
            ChecksumFail = True
            WriteLog("Bad checksum on outgoing data. Resending original data to server.")

          Case "BadPacketFormat"
            mStatusCode = -997
            mStatusDescription = "Server reported bad packet format. See error log."
            WriteLog("Server reported bad packet format : " & vbNewLine & result)
            result = ""

          Case "OK"

            ' We have a good packet to process
            result = ResponseParts(2)
            ' The first 40 characters are the server's hex SHA-1; the rest is the base64 payload.
            ResponseHash = Left(result, 40)
            result = Mid(result, 41)

            ' Convert base64 from server into character string,
            ' and then into a byte array.  Double conversion is
            ' required because response data contains encrypted
            ' information.
            Try
              ResponseDataByte = Convert.FromBase64String(result)
            Catch ex As FormatException
              ' Not base64: the checksum below fails, so a resend is asked for.
              ResponseDataByte = {}
              ResponseHash = ""
            End Try
            ' The hash covers the UTF-8 bytes of the decoded text, so the bytes go to text and
            ' back. Invalid UTF-8 would return as different bytes and fail the check.
            result = Encoding.UTF8.GetString(ResponseDataByte) ' Convert to characters
            ResponseDataByte = Encoding.UTF8.GetBytes(result)  ' Convert to bytes

            ' Calculate hash on response and verify
            Hash = BitConverter.ToString(sha1.ComputeHash(ResponseDataByte)).Replace("-", "").ToLower()
            If Hash <> ResponseHash Then

              ' Setup redo of command since we have a checksum failure
              Send = MakeCmdPacket("Resend")
              ' The next round asks for a resend instead of repeating the command. That packet
              ' carries the credentials but no mData.
              FinalizePostData(Send, Hash)
              ChecksumFail = True
              WriteLog("Bad checksum on incoming data. Requesting a resend from server.")

            End If

          Case Else
            GoodResponse = False

        End Select
      End If

      ' Handle bad packet condition
      If UBound(ResponseParts) <> 2 OrElse Len(ResponseParts(0)) <> 0 OrElse Not GoodResponse Then
        ' Reached both for a wrongly shaped reply and for an unknown code. BadPacketFormat keeps
        ' its -997 because it leaves the shape valid and GoodResponse True.
        mStatusCode = -998
        mStatusDescription = "Unknown response from server. See error log."
        WriteLog("Unknown response from server: " & vbNewLine & result)
        result = ""
      End If

      ' Increment attempt counter and check for redo
      AttemptCnt = AttemptCnt + 1
    Loop While ChecksumFail And AttemptCnt < 4

    ' Handle bad checksum condition
    If ChecksumFail Then
      ' Set only when the fourth round still ended in a checksum failure.
      mStatusCode = -999
      mStatusDescription = "Bad checksum"
      WriteLog("Error in ServerCmd: Bad checksum.")
      WriteLog("Url = " & mUrl)
      result = ""
    End If
ExitSubHere:

    ' Same reporting rule as at the end of GetURL: only the live, uncancelled async thread raises
    ' DataReady. It also stores LastContents, unless the handler started a new request.
    If (Thread.CurrentThread.Equals(mAsyncThread) AndAlso Not mCancelOperation) Then
      mAsyncInProgress = False
      RaiseEvent DataReady(result)
      If Not mAsyncInProgress Then mLastContents = result
    Else
      mAsyncInProgress = False
    End If
    ServerCmdDoWork = result

  End Function

  ''' <summary>
  ''' Returns 0 when a live async thread was found and -1 otherwise. It does not stop the thread:
  ''' that request runs to its end but raises no event and sets no LastContents. A new async request
  ''' may start at once.
  ''' </summary>
  Function CancelAsyncOperation() As Integer

    On Error GoTo ErrorHandler
    If Not mAsyncThread Is Nothing Then
      If mAsyncThread.IsAlive Then
        mCancelOperation = True
        mAsyncThread = Nothing
        mAsyncInProgress = False
        CancelAsyncOperation = 0
        Exit Function
      End If
    End If
    CancelAsyncOperation = -1
    Exit Function

ErrorHandler:
    WriteLog("Error in routine CancelAsyncOperation : " & Err.Description)
    Exit Function

  End Function

#End Region

#Region "Utilities"

  ''' <summary>
  ''' Builds an HTTP Basic header from "user:password" in base64; for example, user "a" and password
  ''' "b" give "Basic YTpi". The system default encoding decides how non-ASCII characters are
  ''' encoded.
  ''' </summary>
  Private Sub SetBasicAuthHeader(ByRef request As WebRequest, ByVal userName As String, ByVal userPassword As String)
    Dim authInfo As String

    On Error GoTo ErrorHandler

    authInfo = userName & ":" & userPassword
    authInfo = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(authInfo))
    request.Headers("Authorization") = "Basic " & authInfo
    Exit Sub

ErrorHandler:
    WriteLog("Error in routine SetBasicAuthHeader! : " & Err.Description)

  End Sub

  ''' <summary>
  ''' Appends one timestamped entry to the log file. Does nothing when ErrorLogPath is empty, and
  ''' shows a message box if writing fails.
  ''' </summary>
  Private Sub WriteLog(ByVal s As String)

    Dim s1 As String

    On Error GoTo ErrorHandler

    If mErrorLogPath = "" Then Exit Sub

    s1 = Format(Now, "yyyy-MM-dd HH:mm:ss")
    s = s1 & " - " & s

    ' Change all line breaks to <br>.
    s = Replace(s, vbCrLf, "<br>" & Space(Len(s1)) & " - ")
    ' Each CR LF, lone CR or "<br />" becomes a line break whose next line is indented by spaces
    ' as wide as the timestamp, so continuation lines align after the stamp. A lone LF is left as
    ' it is.
    s = Replace(s, vbCr, "<br>" & Space(Len(s1)) & " - ")
    s = Replace(s, "<br />", "<br>" & Space(Len(s1)) & " - ")

    ' Convert all <br> to vbCrLf before writing to log
    s = Replace(s, "<br>", vbCrLf)
    WriteAllText(mErrorLogPath, s & vbCrLf, True)
    Exit Sub

ErrorHandler:
    MsgBox("Error in routine InetCtl.WriteLog! : " & Err.Description)

  End Sub

  ''' <summary>
  ''' Puts the hex SHA-1 of the plain packet's UTF-8 bytes into Hash, then replaces Send with the
  ''' base64 of its Triple DES encryption. The hash must come first because it covers the text
  ''' before encryption.
  ''' </summary>
  Private Sub FinalizePostData(ByRef Send As String, ByRef Hash As String)
    On Error GoTo ErrorHandler

    ' Create the checksum.  Must create a copy of the
    ' string as byte array before computing checksum.
    Dim sha1 As New SHA1Managed()
    Dim bpData() As Byte = System.Text.Encoding.UTF8.GetBytes(Send)
    Hash = BitConverter.ToString(sha1.ComputeHash(bpData)).Replace("-", "").ToLower()

    ' Encrypt data and then encode in base64
    Send = Convert.ToBase64String(EncryptTripleDES(Send))
    Exit Sub

ErrorHandler:
    WriteLog("Error in routine FinalizePostData! : " & Err.Description)

  End Sub

  ''' <summary>
  ''' Frames the command and the three database settings in a fixed order. An unset setting counts
  ''' as empty, so command "X" with no settings gives "0000000001X" followed by "0000000000" three
  ''' times.
  ''' </summary>
  Private Function MakeCmdPacket(Cmd As String) As String
    MakeCmdPacket = MakePacketElement(Cmd) & MakePacketElement(mDbUsername) & MakePacketElement(mDbPassword) & MakePacketElement(mDatabase)
  End Function

  Public Function MakePacketElement(Element As String) As String
    On Error GoTo ErrorHandler
    ' Ten-digit zero-padded length followed by the text: "abc" gives "0000000003abc". Len counts
    ' characters, not UTF-8 bytes.
    MakePacketElement = Format(Len(Element), "0000000000") & Element
    Exit Function

ErrorHandler:
    WriteLog("Error in routine MakePacketElement! : " & Err.Description)
    Exit Function
  End Function

  ''' <summary>
  ''' Encrypts the UTF-8 bytes of sIn with Triple DES under a 24-byte key taken from a fixed ASCII
  ''' string. ECB needs no IV. Zero padding rounds the output up to a multiple of 8 bytes, so 13
  ''' bytes give 16 and 16 stay 16.
  ''' </summary>
  Friend Function EncryptTripleDES(ByVal sIn As String) As Byte()
    'Blocksize=64bit
    'Keysize=192bit
    Dim algo As TripleDESCryptoServiceProvider
    Dim trans As ICryptoTransform
    Dim bpData() As Byte
    On Error GoTo ErrorHandler
    algo = New TripleDESCryptoServiceProvider
    algo.Key = Encoding.ASCII.GetBytes("REPLACE_WITH_24CHAR_KEY_")
    algo.Mode = CipherMode.ECB
    algo.Padding = PaddingMode.Zeros
    trans = algo.CreateEncryptor()
    bpData = Encoding.UTF8.GetBytes(sIn)
    EncryptTripleDES = trans.TransformFinalBlock(bpData, 0, bpData.Length)
    Exit Function

ErrorHandler:
    WriteLog("Error in routine EncryptTripleDES! : " & Err.Description)
    ' On any error the caller receives Nothing instead of bytes.
    EncryptTripleDES = Nothing
    Exit Function

  End Function

  Function Version() As String
    Version = "1.6"
  End Function

#End Region

End Class
