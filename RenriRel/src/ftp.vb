' Provides one client for plain FTP and SFTP, chosen by the scheme of the connection string; the
' class reports progress and errors to its owner through the Message event. For FTP it drives the
' control connection itself: SendFTPCommand writes a command line, ReadReply collects the answer,
' and ReplyContains checks it for a code while filling the shared _error. Every transfer or
' listing asks ReadyDataSocketAndSendCommand for a passive data connection, moves the bytes,
' closes that connection and then reads the closing reply. SFTP work goes through one SftpClient,
' with remote paths made by prefixing _path. Open must succeed before any other call, because each
' FTP command checks _connected first.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

#Region "--- Client Class ------------------------------------------------"
Public Class FTP
    ''' <summary>
    ''' The values are the default ports of the two protocols; the connectionString setter assigns
    ''' the chosen type to _port when no port is given.
    ''' </summary>
    Public Enum ftpType
        ftp = 21
        sftp = 22
    End Enum
    ''' <summary>
    ''' Every raise in this class passes an empty second argument; the third picks the log icon
    ''' shown by the receiver.
    ''' </summary>
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    Private Event Refresh()

    ''' <summary>
    ''' Used for the socket buffer sizes, the file stream buffers and the chunk size of uploads and
    ''' listings.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 4096

    ''' <summary>
    ''' Overwritten by every ReplyContains call, so after a failed step it holds the code and text
    ''' of the last reply checked, which the error messages then include.
    ''' </summary>
    Private _error As New FTPError

    ''' <summary>
    ''' Set only after a successful login or SFTP connect. It is the guard that nearly every FTP
    ''' method checks before it writes to the control stream.
    ''' </summary>
    Private _connected As Boolean = False
    Private _username As String = ""
    Private _password As String = ""
    Private _server As String = ""
    ''' <summary>
    ''' Used as the CWD target after login and, for SFTP, as a prefix joined directly to file names,
    ''' so it needs a trailing slash: "/in/" and "a.txt" give "/in/a.txt".
    ''' </summary>
    Private _path As String = "/"
    ''' <summary>
    ''' Starts at 21 through the enum value.
    ''' </summary>
    Private _port As Integer = ftpType.ftp
    ''' <summary>
    ''' Holds the input while the setter peels parts off its front, so after parsing it keeps only
    ''' the last remainder.
    ''' </summary>
    Private _connectionString As String
    ''' <summary>
    ''' The value exactly as set, scheme and credentials included; Upload_Local appends the remote
    ''' file name to it to build a request URI.
    ''' </summary>
    Private _connectionStringComplete As String


    ''' <summary>
    ''' The control connection of the FTP mode; _cmdStream is its stream, and every command and
    ''' reply passes through that stream.
    ''' </summary>
    Private _client As TcpClient
    ''' <summary>
    ''' Replaced by a new client on each SFTP reconnect in Open; the delete, transfer and listing
    ''' calls all use whichever instance is current.
    ''' </summary>
    Private _sftpclient As SftpClient
    Private _cmdStream As NetworkStream
    Private _sftp As SftpClient

    Private _ftpType As ftpType

    ''' <summary>
    ''' Writes one command line on the control stream without waiting for an answer; callers then
    ''' call ReadReply themselves.
    ''' </summary>
    Public Sub SendFTPCommand(ByVal command As String)
        Try
            ' ASCII encoding gives one byte per character, so the command length plus two for CR
            ' LF is the byte count to write.
            _cmdStream.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(command + vbCrLf), 0, command.Length + 2)
        Catch e As Exception
            RaiseEvent Message("SendFTPCommand " & e.Message, "", frmTransferImport.LogIcons.Error)
        End Try
    End Sub

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Has the EventHandler signature so it can be attached to a timer tick; each tick runs the
    ''' same liveness check as Open.
    ''' </summary>
    Private Sub HandleTimer(ByVal sender As Object, ByVal e As System.EventArgs)
        AntiIdle()
    End Sub
    ' Sub for instantiating with Server / Port /username / password
    Public Sub New(ByVal Server As String, ByVal Port As Integer, ByVal User As String, ByVal Password As String)
        _server = Server

        _port = Port
        _username = User
        _password = Password

    End Sub


    Public Property connectionString() As String
        Get
            Return _connectionString
        End Get
        Set(ByVal value As String)
            ' Kept before any parsing, so it holds the raw value even when parsing later fails.
            _connectionStringComplete = value
            Try
                If value.StartsWith("sftp://") Then
                    _ftpType = ftpType.sftp
                    _connectionString = value.Replace("sftp://", "")
                Else
                    _ftpType = ftpType.ftp
                    _connectionString = value.Replace("ftp://", "")

                End If
                _username = _connectionString.Substring(0, _connectionString.IndexOf(":"))
                _connectionString = _connectionString.Substring(_connectionString.IndexOf(":") + 1)
                ' If there is no colon or "@", IndexOf returns -1 and Substring throws; the Catch
                ' then reports the error, while fields assigned before the throw keep their new
                ' values.
                _password = _connectionString.Substring(0, _connectionString.LastIndexOf("@"))
                _connectionString = _connectionString.Substring(_connectionString.LastIndexOf("@") + 1)

                ' A colon left after the credentials marks an explicit port. Continuing the
                ' example, "host:2121/in/" gives server "host", port 2121 and path "/in/".
                If _connectionString.Contains(":") Then
                    _server = _connectionString.Substring(0, _connectionString.IndexOf(":"))
                    _connectionString = _connectionString.Substring(_connectionString.IndexOf(":") + 1)

                    If _connectionString.Contains("/") Then
                        ' CInt throws on a non-numeric port, which ends in the same error message
                        ' as the other parse failures.
                        _port = CInt(_connectionString.Substring(0, _connectionString.IndexOf("/")))

                        _path = _connectionString.Substring(_connectionString.IndexOf("/"))

                    Else
                        _port = CInt(_connectionString)
                        _path = "/"

                    End If
                Else
                    ' With no port given, "host/in/" gives server "host" and path "/in/", and the
                    ' port comes from the enum: 21 for FTP, 22 for SFTP.
                    If _connectionString.Contains("/") Then

                        _server = _connectionString.Substring(0, _connectionString.IndexOf("/"))
                        _connectionString = _connectionString.Substring(_connectionString.IndexOf("/"))
                        _path = _connectionString
                        ' The enum value doubles as the default port number here.
                        _port = _ftpType
                    Else
                        _server = _connectionString
                        _path = "/"
                        _port = _ftpType
                    End If

                End If


            Catch e As Exception
                ' This is the only signal that parsing failed; the setter does not throw.
                RaiseEvent Message("FTP Angaben sind fehlerhaft", "", frmTransferImport.LogIcons.Error)
            End Try


        End Set
    End Property

    ' Property for for connecting with Server
    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            _username = Value
        End Set
    End Property

    ' Property for for connecting with Password.
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal Value As String)
            _server = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal Value As Integer)
            _port = Value
        End Set
    End Property


    'Property to set/get that we are connected to FTP
    Public ReadOnly Property connected() As Boolean
        Get
            Try
                ' Only an open connection is checked by Open (NOOP on FTP), which may reconnect it; a
                ' closed one stays closed, so the next connection takes the address set then.
                If _connected Then Open()
            Catch e As Exception
                _connected = False
            End Try

            Return _connected
        End Get
    End Property


    'Sub to open connection with FTP
    Public Function Open() As Boolean
        ' On FTP, an open connection is first probed with NOOP; if it does not answer with "200 ",
        ' a new control connection is made and the login runs again. On SFTP, the client's
        ' IsConnected decides whether a new SftpClient is built. The method returns True when the
        ' connection is usable.
        Dim sOut As String

        'open a passive FTP connection
        Dim isActiveMode As Boolean = Main.selectedProfile.ftpActiveMode
        sOut = ""

        If _ftpType = ftpType.ftp Then
            If _connected = True Then
                Try
                    SendFTPCommand("NOOP")
                    sOut = ReadReply()
                    ' Any reply without "200 " counts as a dead connection, so execution falls
                    ' through to a full reconnect.
                    If sOut.Contains("200 ") Then
                        Return True
                    Else
                        _connected = False
                    End If
                Catch e As Exception
                    _connected = False
                End Try
            End If

            Try
                RaiseEvent Message("Verbindungsaufbau mit ftp...", "", frmTransferImport.LogIcons.Info)
                _client = New TcpClient()
                ' The timeouts are in milliseconds, so sends and receives on the control socket
                ' give up after 20 seconds.
                _client.SendTimeout = 20000
                _client.ReceiveTimeout = 20000
                _client.ReceiveBufferSize = BUFFER_SIZE
                _client.SendBufferSize = BUFFER_SIZE
                _client.NoDelay = True
                ' Only a SocketException is caught here; it is reported, and Open returns False.
                _client.Connect(_server, _port)

            Catch e As SocketException
                RaiseEvent Message("ftp " & e.Message, "", frmTransferImport.LogIcons.Error)
                Return False
            End Try

            ' 一回接続に成功. ストリームを取得.
            _cmdStream = _client.GetStream()

            'to connect with FTP server
            sOut = ReadReply(True)
            ' FTPサーバに接続. サーバからタイムアウトを受信するまで待つ.

            If Not ReplyContains("220", sOut, _error) Then
                ' The greeting is read in multi-line mode, which waits out ReadReply's full time
                ' limit, and then it must contain "220" somewhere in the text.
                RaiseEvent Message("ftp Connection timed out", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            ' "220", タイムアウトではない.
            'SEND SERVER, USER, PASS COMMANDS TO FTP
            SendFTPCommand("USER " & _username)
            ' USER and PASS are sent back to back without reading in between, so the next read
            ' collects both replies, and the check looks for "230" anywhere in the combined text.
            SendFTPCommand("PASS " & _password)
            'READ REPLY AFTER SENDING COMMANDS
            sOut = ReadReply(True)

            If Not ReplyContains("230", sOut, _error) Then
                RaiseEvent Message("ftp Password " & _error.Message, "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            RaiseEvent Message("ftp verbunden", "", frmTransferImport.LogIcons.Success)
            _connected = True

            ' The working directory is changed to _path right after login. A failed CWD is not
            ' checked, so Open still returns True.
            SetCurrentDirectory()
            Return True
        ElseIf _ftpType = ftpType.sftp Then

            If _connected = True Then
                Try
                    ' A disposed or missing client throws here, and the Catch treats that the same
                    ' as a disconnect.
                    If _sftpclient.IsConnected = True Then
                        Return True
                    Else
                        _connected = False
                    End If
                Catch e As Exception
                    _connected = False
                End Try
            End If
            ' Uses password authentication with the fields parsed from the connection string. A
            ' failed connect shows a message box and returns False.
            _sftpclient = New SftpClient(_server, _port, _username, _password)
            Try
                _sftpclient.Connect()
                _connected = True
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        End If

    End Function

    'Sub to set the working directory to _currentDir with _path value
    Public Function SetCurrentDirectory() As Boolean
        ' Changes the FTP working directory to _path. When not connected, Exit Function returns
        ' the default False. Success means "250" appears somewhere in the reply.
        Dim sOut As String

        If Not _connected Then
            RaiseEvent Message("ftp SetCurrentDirectory Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
            Exit Function
        End If
        SendFTPCommand("CWD " & _path)

        sOut = ReadReply()

        If Not ReplyContains("250", sOut, _error) Then
            Return False
        End If

        RaiseEvent Message("in ftp Pfad " & _path & " gewechselt", "", frmTransferImport.LogIcons.Success)
        Return True
    End Function

    'Sub to set the working directory to _currentDir with _path value
    Public Function SetCurrentDirectory(ByVal sDirectory As String) As Boolean
        ' Same as the overload above, but changes to the given directory and leaves _path
        ' unchanged.
        Dim sOut As String

        If Not _connected Then
            RaiseEvent Message("ftp SetCurrentDirectory Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
            Exit Function
        End If
        SendFTPCommand("CWD " & sDirectory)

        sOut = ReadReply()

        If Not ReplyContains("250", sOut, _error) Then
            Return False
        End If

        RaiseEvent Message("in ftp Pfad " & sDirectory & " gewechselt", "", frmTransferImport.LogIcons.Success)

        Return True
    End Function

    ''' <summary>
    ''' Success is judged by "257" appearing anywhere in the reply. Without a connection the result
    ''' is the default False.
    ''' </summary>
    Public Function MakeDirectory(ByVal sDirectory As String) As Boolean
        Dim sOut As String

        If Not _connected Then
            RaiseEvent Message("ftp MakeDirectory Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
            Exit Function
        End If
        SendFTPCommand("MKD " & sDirectory)

        sOut = ReadReply()
        If ReplyContains("257", sOut, _error) Then
            Return True
        Else
            Return False
        End If
    End Function

    ' Delete a file
    Public Function DeleteFile(ByVal filename As String) As Boolean
        ' For FTP, DELE runs in the current working directory, and success is "250" in the reply.
        ' For SFTP, the file is removed at _path plus the name, and an "Automatik" setting decides
        ' whether the user is asked first.
        If _ftpType = ftpType.ftp Then
            Dim sOut As String

            If Not _connected Then
                RaiseEvent Message("ftp DeleteFile Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
                Exit Function
            End If
            SendFTPCommand("DELE " & filename)

            sOut = ReadReply()

            If ReplyContains("250", sOut, _error) Then
                Return True
            Else
                Return False
            End If
        ElseIf _ftpType = ftpType.sftp Then
            ' With the setting off, the user must confirm before deletion; answering No falls
            ' through to the final Else and returns False.
            If Main.rw.Read("Automatik", False, "") = False AndAlso MessageBox.Show("Auftragsdatei auf dem Server löschen?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Try
                    _sftpclient.DeleteFile(_path & filename)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            ElseIf Main.rw.Read("Automatik", False, "") Then
                Try
                    _sftpclient.DeleteFile(_path & filename)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If
        End If
    End Function


    ' Get a file's last modification time
    Public Function GetFileTime(ByVal sFileName As String) As String
        ' Returns the text after the "213 " code of the MDTM reply, including its trailing line
        ' break. Returns an empty string when not connected or when the server answers with any
        ' other code. Works only over the FTP control connection.
        Dim sOut As String

        If Not _connected Then
            RaiseEvent Message("ftp GetFileTime Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
            Return ""
        End If

        SendFTPCommand("MDTM " & sFileName)

        sOut = ReadReply()

        If sOut.StartsWith("213 ") = False Then
            Return ""
        Else
            ' Replace removes every "213 " in the reply, not just the leading code.
            Return sOut.Replace("213 ", "")
        End If

    End Function


    'To Keep FTP Connection alive
    Public Sub AntiIdle()
        ' On a live FTP connection, Open sends NOOP, which keeps the server from closing an idle
        ' session; a dead connection is rebuilt instead.
        Open()
    End Sub

    'Sub to download a file from FTP server
    Public Sub ReceiveFile(ByVal sLocalFilename As String, ByVal sRemoteFilename As String, ByVal XferMode As TransferMode)
        ' The local file is created, or truncated if it exists, before any data arrives. If the
        ' transfer then fails, the local file may be left empty or partial.
        Dim fStream As FileStream
        ' The import downloads into its tmp folder, which nothing else creates on a new machine.
        Directory.CreateDirectory(Path.GetDirectoryName(sLocalFilename))

        ' FTP sequence: set the type, open the passive data connection and send RETR, read until
        ' the server closes the data connection, close the local side, then read the transfer's
        ' closing reply from the control stream.
        If _ftpType = ftpType.ftp Then
            Dim mTCPData As New TcpClient
            Dim mDataStream As NetworkStream = Nothing
            If Not _connected Then
                RaiseEvent Message("ftp ReceiveFile Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            End If

            Try
                ' Every kind of open failure is reported through Message and ends the call before
                ' any command is sent.
                fStream = New FileStream(sLocalFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.Read, BUFFER_SIZE, False)
            Catch e As FileNotFoundException
                RaiseEvent Message("ftp Open Local File - File Not Found" & sLocalFilename & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As DirectoryNotFoundException
                RaiseEvent Message("ftp Open Local File - Directory Not Found" & sLocalFilename & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As System.Security.SecurityException
                RaiseEvent Message("ftp Open Local File" & vbCrLf & sLocalFilename & vbCrLf & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As UnauthorizedAccessException
                RaiseEvent Message("ftp Open Local File" & vbCrLf & sLocalFilename & vbCrLf & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As Exception
                RaiseEvent Message("ftp Open Local File" & vbCrLf & sLocalFilename & vbCrLf & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            End Try


            ' Now the file is definitely open.

            Select Case XferMode
                ' The TYPE reply is read and discarded, which keeps the control stream in step so
                ' the next read gets the PASV answer. Any other mode value sends no TYPE command.
                Case TransferMode.Ascii
                    SendFTPCommand("TYPE A")
                    ReadReply()
                Case TransferMode.Binary
                    SendFTPCommand("TYPE I")
                    ReadReply()
            End Select

            'Initialize the buffer to be used

            Application.DoEvents()

            ' Throws FTPClientException if the connection is closed, PASV fails or RETR is
            ' refused; this method does not catch it.
            ReadyDataSocketAndSendCommand("RETR " & sRemoteFilename, "ReceiveFile", mTCPData, mDataStream)


            ' Now retrieve the file

            Dim bFileBuffer(1024) As Byte
            ' The VB array bound of 1024 gives a 1025-byte buffer; a Read result of 0 means the
            ' server has closed the data connection at the end of the file.
            Dim bBytesRead As Integer = 0
            bBytesRead = mDataStream.Read(bFileBuffer, 0, bFileBuffer.Length)


            While bBytesRead > 0
                fStream.Write(bFileBuffer, 0, bBytesRead)
                bBytesRead = mDataStream.Read(bFileBuffer, 0, bFileBuffer.Length)
                Application.DoEvents()
            End While

            ' The file was downloaded, Clean up!
            fStream.Close()
            fStream = Nothing

            ' The data connection is closed before the final reply is read, because the server
            ' sends its transfer-complete reply after the data ends.
            mDataStream.Close()
            mDataStream = Nothing

            mTCPData.Close()
            mTCPData = Nothing

            ' The short pause gives that closing reply time to reach the control stream, so it is
            ' consumed here rather than mistaken for the answer to the next command.
            Thread.Sleep(200)

            ReadReply()

        ElseIf _ftpType = ftpType.sftp Then
            ' For SFTP, Open reconnects if needed; the remote path is _path joined directly to the
            ' given name.
            If Open() Then
                Try
                    fStream = New FileStream(sLocalFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.Read, BUFFER_SIZE, False)
                    ' Download errors are reported through Message only, and the local file stays
                    ' as far as it was written.
                    _sftpclient.DownloadFile(_path & sRemoteFilename, fStream)
                    fStream.Close()
                    fStream = Nothing
                    Thread.Sleep(200)
                Catch ex As Exception
                    RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                End Try


            Else
                RaiseEvent Message("ftp ReceiveFile Connection not open " & _error.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            End If
        End If

    End Sub

    'Sub to open a new TCP Connection with data to keep the streams
    Public Sub UploadStream(ByVal fStream As MemoryStream, ByVal remoteFile As String)
        ' Now that all the information is set, send the command.
        Dim mTCPData As New TcpClient
        ' Sends the stream's bytes from its current position, so a MemoryStream that was just
        ' written must be rewound first or nothing is sent. Works only for FTP; there is no SFTP
        ' branch here.
        Dim mDataStream As NetworkStream = Nothing

        ' There is no local connection check; if not connected, ReadyDataSocketAndSendCommand
        ' throws FTPClientException before any data moves.
        SendFTPCommand("TYPE I")
        ReadReply()

        Application.DoEvents()

        ' STOR is sent only after the data connection is open, so the bytes written below go into
        ' the file the server is creating.
        ReadyDataSocketAndSendCommand("STOR " & remoteFile, "SendFile", mTCPData, mDataStream)
        ' Now send the file

        Dim bFileBuffer(BUFFER_SIZE) As Byte
        Dim bBytesRead As Integer = 0
        ' The buffer has BUFFER_SIZE plus one elements, but each read fills at most BUFFER_SIZE
        ' bytes.
        bBytesRead = fStream.Read(bFileBuffer, 0, BUFFER_SIZE)


        While bBytesRead > 0
            mDataStream.Write(bFileBuffer, 0, bBytesRead)

            ' Now read the file ready for the next write

            bBytesRead = fStream.Read(bFileBuffer, 0, BUFFER_SIZE)
            Application.DoEvents()
        End While

        ' The file was uploaded, Clean up!
        fStream.Close()
        fStream = Nothing

        mDataStream.Close()
        mDataStream = Nothing

        mTCPData.Close()
        mTCPData = Nothing
        ' For whatever reason, the first reply after sending the data gets lost.
        Thread.Sleep(200)

        ' Consumes the server's completion reply for STOR; its content is not checked.
        ReadReply()
    End Sub

    'Sub to upload (send) a file to FTP server
    Public Sub Upload(ByVal localFile As String, ByVal remoteFile As String)
        ' For FTP, the local file is written to remoteFile in the current working directory
        ' through a passive data connection. For SFTP, it is written to _path plus remoteFile.
        ' Local open errors are reported through Message, not thrown.
        Dim fStream As FileStream
        ' On FTP, a closed connection throws FTPClientException before the local file is opened.
        If _ftpType = ftpType.ftp Then
            Dim mTCPData As New TcpClient
            Dim mDataStream As NetworkStream = Nothing


            ' Check that we are connected, if so there's an FTP Handle.

            If Not _connected Then
                ' ReadyDataSocketAndSendCommand will do open if not connected, but we need
                ' to know if the connection is already open, since it determines whether we
                ' need to open and close it.
                Throw New FTPClientException(0, "SendFile" & vbCrLf & "Connection not open")
            End If

            Try
                fStream = New FileStream(localFile, FileMode.Open, FileAccess.Read, FileShare.Read, BUFFER_SIZE, False)
            Catch e As FileNotFoundException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As DirectoryNotFoundException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As System.Security.SecurityException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As UnauthorizedAccessException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            Catch e As Exception
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
                Exit Sub
            End Try

            ' Now that all the information is set, send the command.


            SendFTPCommand("TYPE I")
            ReadReply()

            Application.DoEvents()

            ' Errors from PASV, the data socket or STOR propagate as FTPClientException.
            ReadyDataSocketAndSendCommand("STOR " & remoteFile, "SendFile", mTCPData, mDataStream)

            ' Now send the file

            Dim bFileBuffer(BUFFER_SIZE) As Byte
            Dim bBytesRead As Integer = 0
            bBytesRead = fStream.Read(bFileBuffer, 0, BUFFER_SIZE)


            ' Each chunk goes out as soon as it is read; DoEvents keeps the UI responsive during
            ' long transfers.
            While bBytesRead > 0
                mDataStream.Write(bFileBuffer, 0, bBytesRead)

                ' Now read the file ready for the next write
                bBytesRead = fStream.Read(bFileBuffer, 0, BUFFER_SIZE)
                Application.DoEvents()
            End While

            ' The file was uploaded, Clean up!
            fStream.Close()
            fStream = Nothing

            mDataStream.Close()
            mDataStream = Nothing

            mTCPData.Close()
            mTCPData = Nothing

            ' For whatever reason, the first reply after sending the data gets lost.
            Thread.Sleep(200)

            ' Reads the completion reply only after the data socket is closed, for the same reason
            ' as in ReceiveFile.
            ReadReply()
        ElseIf _ftpType = ftpType.sftp Then
            ' The SFTP branch needs no _connected check; any failure, including a closed client,
            ' lands in the catch blocks and is reported.
            Try
                fStream = New FileStream(localFile, FileMode.Open, FileAccess.Read, FileShare.Read, BUFFER_SIZE, False)
                _sftpclient.UploadFile(fStream, _path & remoteFile)

            Catch e As FileNotFoundException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As DirectoryNotFoundException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As System.Security.SecurityException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As UnauthorizedAccessException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As Exception
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Finally
                If fStream IsNot Nothing Then fStream.Close()
            End Try

        End If
    End Sub
    'Close the FTP connection
    Public Sub CloseConnection()
        ' For FTP, QUIT is sent only when connected; for SFTP, Disconnect is always attempted.
        If _ftpType = ftpType.ftp Then
            Dim sOut As String = ""

            If _connected Then
                ' The flag is cleared first, so the connected property will not call Open and
                ' reconnect while closing.
                _connected = False

                SendFTPCommand("QUIT")

                sOut = ReadReply()
                ' The result is only used to fill _error with the server's answer to QUIT.
                ReplyContains("221", sOut, _error)
            End If
        ElseIf _ftpType = ftpType.sftp Then
            Try
                _connected = False
                ' Any error is shown in a message box.
                _sftpclient.Disconnect()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Upload a file to FTP
    ''' </summary>
    ''' <param name="localFile">Local File</param>
    ''' <param name="remoteFile">Remote File</param>
    Public Sub Upload_Local(ByVal localFile As String, ByVal remoteFile As String)
        ' Three paths: when the selected profile has active mode set, a FtpWebRequest uploads to
        ' the URI built from the full connection string, whatever the protocol type. Otherwise FTP
        ' uses the socket path, with local file errors thrown as FTPClientException. SFTP uploads
        ' under the local file's name and refuses to replace an existing remote file.
        Dim fStream As FileStream
        If Main.selectedProfile.ftpActiveMode Then
            Dim request As FtpWebRequest = CType(WebRequest.Create(_connectionStringComplete & remoteFile), FtpWebRequest)
            request.Credentials = New NetworkCredential(_username, _password)
            request.Method = WebRequestMethods.Ftp.UploadFile

            Dim fs As Stream = File.OpenRead(localFile)
            RaiseEvent Message(localFile & " wird übertragen", "", frmTransferImport.LogIcons.Info)

            Dim s As Stream = request.GetRequestStream()

            ' The whole file is copied into the request stream; closing that stream completes the
            ' upload.
            fs.CopyTo(s)
            s.Close()
            fs.Close()
            RaiseEvent Message(localFile & " übertragen", "", frmTransferImport.LogIcons.Success)
        ElseIf _ftpType = ftpType.ftp Then
            Dim mTCPData As New TcpClient
            Dim mDataStream As NetworkStream = Nothing

            Try
                fStream = New FileStream(localFile, FileMode.Open, FileAccess.Read, FileShare.Read, BUFFER_SIZE, False)
            Catch e As FileNotFoundException
                ' Unlike Upload, these failures are rethrown, so callers must catch
                ' FTPClientException.
                Throw New FTPClientException(0, "Open Local File" & vbCrLf & localFile & vbCrLf & e.Message)
            Catch e As DirectoryNotFoundException
                Throw New FTPClientException(0, "Open Local File" & vbCrLf & localFile & vbCrLf & e.Message)
            Catch e As System.Security.SecurityException
                Throw New FTPClientException(0, "Open Local File" & vbCrLf & localFile & vbCrLf & e.Message)
            Catch e As UnauthorizedAccessException
                Throw New FTPClientException(0, "Open Local File" & vbCrLf & localFile & vbCrLf & e.Message)
            Catch e As Exception
                Throw New FTPClientException(0, "Open Local File" & vbCrLf & localFile & vbCrLf & e.Message)
            End Try

            ' The Finally closes the local file even when PASV or STOR throws; the exception still
            ' propagates to the caller.
            Try
                ' Now that all the information is set, send the command.
                SendFTPCommand("TYPE I")
                ReadReply()

                Application.DoEvents()

                ReadyDataSocketAndSendCommand("STOR " & remoteFile, "SendFile", mTCPData, mDataStream)

                ' Now send the file

                Dim bFileBuffer(BUFFER_SIZE) As Byte
                Dim bBytesRead As Integer = 0
                bBytesRead = fStream.Read(bFileBuffer, 0, BUFFER_SIZE)


                While bBytesRead > 0
                    mDataStream.Write(bFileBuffer, 0, bBytesRead)

                    ' Now read the file ready for the next write
                    bBytesRead = fStream.Read(bFileBuffer, 0, BUFFER_SIZE)
                    Application.DoEvents()
                End While
            Finally
                fStream.Close()
            End Try

            ' The file was uploaded, Clean up!
            fStream = Nothing

            mDataStream.Close()
            mDataStream = Nothing

            mTCPData.Close()
            mTCPData = Nothing

            ' For whatever reason, the first reply after sending the data gets lost.
            Thread.Sleep(200)
            ' Consumes the STOR completion reply before the success message is raised; the reply
            ' itself is not checked.
            ReadReply()

            RaiseEvent Message(localFile & " übertragen", "", frmTransferImport.LogIcons.Success)

        ElseIf _ftpType = ftpType.sftp Then
            ' The remote name comes from the local file name, so the remoteFile argument is not
            ' used on SFTP.
            Try
                fStream = New FileStream(localFile, FileMode.Open, FileAccess.Read, FileShare.Read, BUFFER_SIZE, False)
                ' An existing remote file is reported as an error instead of being replaced.
                If _sftpclient.Exists(_path & Path.GetFileName(localFile)) = False Then

                    _sftpclient.UploadFile(fStream, _path & Path.GetFileName(localFile))
                    RaiseEvent Message(localFile & " übertragen", "", frmTransferImport.LogIcons.Success)
                Else
                    RaiseEvent Message("Datei " & localFile & " existiert bereits auf dem Server und kann nicht überschrieben werden", "", frmTransferImport.LogIcons.Error)
                End If

            Catch e As FileNotFoundException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As DirectoryNotFoundException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As System.Security.SecurityException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As UnauthorizedAccessException
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
            Catch e As Exception
                RaiseEvent Message("Open Local File " & e.Message, "", frmTransferImport.LogIcons.Error)
                Throw New FTPClientException(0, "Open Local File" & vbCrLf & localFile & vbCrLf & e.Message)

            Finally
                If fStream IsNot Nothing Then fStream.Close()
            End Try
        End If
    End Sub

    ' Read file list from an FTP Dir.
    Public Function GetFileList() As ArrayList
        ' Returns plain file names. SFTP lists _path and keeps regular files. FTP runs NLST in the
        ' current working directory and keeps names that contain a dot. The result is empty when
        ' nothing matches.
        Dim FileList As ArrayList
        If _ftpType = ftpType.sftp Then
            Dim sdlist As IEnumerable(Of SftpFile) = _sftpclient.ListDirectory(_path)

            FileList = New ArrayList
            For Each item As SftpFile In sdlist
                ' Directories, links and the "." and ".." entries are all excluded by this single
                ' check.
                If item.IsRegularFile Then
                    FileList.Add(item.Name)
                End If
            Next item


            ' This retrieves a file list.
        ElseIf _ftpType = ftpType.ftp Then

            Dim mTCPData As New TcpClient
            Dim mDataStream As NetworkStream = Nothing
            Dim mEncoder As Encoding = ASCIIEncoding.ASCII

            ' NLST is sent without a TYPE command first, so the server's current transfer type
            ' applies to the listing.
            ReadyDataSocketAndSendCommand("NLST", "GetFileList", mTCPData, mDataStream)

            ' Now retrieve the directory info

            Dim bFileListBuffer(BUFFER_SIZE) As Byte
            Dim bBytesRead As Integer = 0

            Dim sDirListBuffer As String = ""


            ' The listing is read until the server closes the data connection, then decoded as
            ' ASCII.
            bBytesRead = mDataStream.Read(bFileListBuffer, 0, BUFFER_SIZE)
            While bBytesRead > 0
                sDirListBuffer = sDirListBuffer & mEncoder.GetString(bFileListBuffer, 0, bBytesRead)
                bBytesRead = mDataStream.Read(bFileListBuffer, 0, BUFFER_SIZE)
                Application.DoEvents()
            End While

            ' The directory info has been retrieved, Clean up!

            mDataStream.Close()
            mDataStream = Nothing

            mTCPData.Close()
            mTCPData = Nothing

            ' As in the transfers, the closing reply is read only after the data socket is closed.
            Thread.Sleep(200)

            ReadReply()

            'return data array
            FileList = New ArrayList

            If sDirListBuffer <> "" Then
                ' Splitting on CR leaves the LF at the start of each next entry, which Trim
                ' removes. Example: "a.txt\r\nsub\r\n" yields "a.txt", "\nsub" and "\n", and only
                ' "a.txt" is kept.
                Dim aFileList As String() = Split(sDirListBuffer, vbCr)

                For Each sFile As String In aFileList

                    If Not (sFile.Trim = "." Or sFile.Trim = "..") Then
                        ' Names without a dot, such as most directories, are dropped from the
                        ' result.
                        If sFile.Contains(".") Then
                            FileList.Add(sFile.Trim())

                        End If
                    End If
                Next
            End If
        End If
        Return FileList
    End Function


    'Function to read output from FTP server
    Public Function ReadReply(Optional ByVal bMultiLine As Boolean = False) As String

        ' Polls the control stream until a reply arrives or time runs out. Without bMultiLine, it
        ' stops once the last chunk read starts with three digits. With bMultiLine, only the time
        ' limit ends the loop, so it always waits the full period and returns everything that
        ' arrived.
        Dim sResponse As String = ""
        Dim sLastIn As String = ""
        Dim bResponseReceived As Boolean

        ' The time limit counts from entry, regardless of when data starts to arrive.
        Dim nStartTime As DateTime = Now
        Do
            Application.DoEvents()

            ' A stream that cannot be read skips straight to the end-of-loop check, so the loop
            ' keeps spinning until the time limit.
            If Not _cmdStream.CanRead Then
                ' Wait to read - after the Reader.CanRead check, as it changes. *But* we may
                ' have leftover data from the first line read, so a wait isn't always necessary.
            Else
                Dim bInput(1024) As [Byte]
                Dim iBytes As Integer = 0

                Do
                    Application.DoEvents()
                    Try
                        iBytes = 0
                        ' Read is called only when data is waiting, so the loop never blocks on
                        ' the socket and can keep pumping UI messages.
                        If _cmdStream.DataAvailable Then
                            iBytes = _cmdStream.Read(bInput, 0, bInput.Length)
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        RaiseEvent Message("ReadReply " & ex.Message, "", frmTransferImport.LogIcons.Error)
                    End Try


                    ' sLastIn holds only the newest chunk, and the stop test below looks at that
                    ' chunk alone.
                    If iBytes > 0 Then
                        sLastIn = ASCIIEncoding.ASCII.GetString(bInput, 0, iBytes)
                        sResponse = sResponse & sLastIn
                    End If
                Loop While _cmdStream.DataAvailable
            End If

            ' DateDiff counts whole seconds, so the limit fires once the count exceeds 10, which
            ' is 11 or more seconds after the start.
            bResponseReceived = ((DateDiff(DateInterval.Second, nStartTime, Now) > 10) Or (Not bMultiLine AndAlso sLastIn.Length > 2 AndAlso IsNumeric(sLastIn.Substring(0, 3))))
        Loop Until bResponseReceived
        ' As a last-ditch (Special case for bad host responses) - return This is all we got.
        If sResponse.Length = 0 Then
            ' This text holds no three-digit code, so any ReplyContains check on it fails and
            ' leaves _error cleared.
            sResponse = "No response received"
        End If

        Return sResponse

    End Function
    ' Check the control connection response for a given response code.
    Public Function ReplyContains(ByVal strCode As String, ByVal sOut As String, ByVal err As FTPError) As Boolean
        ' The True or False result depends only on whether the code appears anywhere in the reply
        ' text. err is filled separately from the first three characters.
        Dim sCode As String

        ' The code may match anywhere, including the later lines of a combined reply; for example,
        ' "331 ...\r\n230 ..." passes a "230" check.
        ReplyContains = (sOut.IndexOf(strCode) > -1)
        'catch FTP errors
        'error format: "### message"
        err.Message = ""
        ' err is cleared first, so a reply that is too short or has no numeric code leaves code 0
        ' and an empty message.
        err.Code = 0

        ' Only the leading three characters are taken as the code; the rest, trimmed, becomes the
        ' message, including any later lines.
        If sOut.Length > 3 Then
            sCode = sOut.Substring(0, 3)
            If IsNumeric(sCode) Then
                'valid error code
                err.Code = CInt(sCode)
                'error message starts after fourth char
                err.Message = sOut.Substring(3).Trim
            End If
        End If
    End Function

    ' Read the result from the Control Socket and look for the 5 tuple
    Private Sub ParsePASVResult(ByVal sOut As String, ByRef strIPAddress As String, ByRef intPortNumber As Integer)
        ' Extracts the data address from a "227" reply. The six numbers in parentheses are four
        ' address parts and two port bytes, so "(h1,h2,h3,h4,19,137)" gives port 19 × 256 + 137 =
        ' 5001.
        Try

            ' A reply without parentheses makes IndexOf return -1, and the Substring or index
            ' errors that follow are rethrown as "Malformed PASV result".
            Dim iStart As Integer = sOut.IndexOf("(")
            Dim iEnd As Integer = sOut.IndexOf(")", iStart)
            ' Get the String in between the parenthesis.
            Dim sRes() As String = (sOut.Substring(iStart + 1, iEnd - iStart - 1)).Split(CType(",", Char))

            strIPAddress = sRes(0) & "." & sRes(1) & "." & sRes(2) & "." & sRes(3)
            ' The high byte is multiplied by 256 and the low byte added to it.
            intPortNumber = CInt(sRes(4)) * 256 + CInt(sRes(5))

        Catch e As Exception
            Throw New FTPClientException(0, "Malformed PASV result." & vbCrLf & e.Message)
        End Try
    End Sub


    '  This routine opens the Data Socket on the Client (us) onto the Server.
    '
    Private Sub ReadyDataSocketAndSendCommand(ByVal strCommand As String, ByVal strMethodName As String, ByRef mTCPData As TcpClient, ByRef mDataStream As NetworkStream)
        ' Opens a passive data connection and sends the transfer command. It returns the socket
        ' and stream through the ByRef parameters, and it throws FTPClientException on any
        ' failure. The caller must read or write the stream, close both, and then read the
        ' command's closing reply.
        Dim sIP As String = String.Empty
        Dim iPort As Integer = Me.Port
        Dim sOut As String

        ' This is the guard used by transfers and listings that do not check the connection
        ' themselves.
        If Not _connected Then
            ' ReadyDataSocketAndSendCommand will do open if not connected, but we need
            ' to know if the connection is already open, since it determines whether we
            ' need to open and close it.
            RaiseEvent Message(strMethodName & " Connection not open", "", frmTransferImport.LogIcons.Error)

            Throw New FTPClientException(0, strMethodName & vbCrLf & "Connection not open")
        End If

        RaiseEvent Message("SendFTPCommand PASV", "", frmTransferImport.LogIcons.Info)
        ' PASV comes first because the server only announces its data port in this reply.
        SendFTPCommand("PASV")
        ' Send file

        'parse results: "227 Entering Passive Mode (h1,h2,h3,h4,p1,p2)"
        sOut = ReadReply()
        RaiseEvent Message(sOut, "", frmTransferImport.LogIcons.Info)

        ' Any reply without "227" aborts before a socket is opened.
        If Not ReplyContains("227", sOut, _error) Then
            RaiseEvent Message(_error.Code & " " & _error.Message, "", frmTransferImport.LogIcons.Error)
            Throw New FTPClientException(_error.Code, "PASV" & vbCrLf & _error.Message)
        End If

        ' iPort's start value from Me.Port is always replaced here or by the exception thrown.
        ParsePASVResult(sOut, sIP, iPort)

        Application.DoEvents()

        Try
            ' The data connection is opened before the command is sent, so the server has a
            ' connection to use when it starts the transfer.
            mTCPData = New System.Net.Sockets.TcpClient(sIP, iPort)
        Catch e As Exception
            RaiseEvent Message("Open Socket " & sIP & " " & iPort.ToString & e.Message, "", frmTransferImport.LogIcons.Error)
            Throw New FTPClientException(0, "Open Socket" & vbCrLf & sIP & " " & iPort.ToString & vbCrLf & e.Message)
        End Try

        mTCPData.ReceiveBufferSize = BUFFER_SIZE
        mTCPData.SendBufferSize = BUFFER_SIZE

        Try
            mDataStream = mTCPData.GetStream()
        Catch e As Exception
            RaiseEvent Message("GetStream " & sIP & " " & iPort.ToString & e.Message, "", frmTransferImport.LogIcons.Error)
            Throw New FTPClientException(0, "GetStream" & vbCrLf & sIP & " " & iPort.ToString & vbCrLf & e.Message)
        End Try

        ' Now that all the information is set, send the command.


        SendFTPCommand(strCommand)
        ' Read the response - two returns possible; Can open connection or error
        sOut = ReadReply()

        'raise error on file transfer
        If Not ReplyContains("150", sOut, _error) Then

            ' Both 150 and 125 mean the server is starting the transfer on the open data
            ' connection; any other reply is logged and thrown with the server's code.
            If Not ReplyContains("125", sOut, _error) Then
                RaiseEvent Message(_error.Code & " " & _error.Message, "", frmTransferImport.LogIcons.Error)
                Throw New FTPClientException(_error.Code, strCommand & vbCrLf & _error.Message)

            End If
        End If

    End Sub
End Class

#End Region ' --- Client Class ------------------------------------------------
