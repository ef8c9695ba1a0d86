Option Strict On

Imports System.Net.Sockets
Imports System.Text

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class clsFtp
#Region "Constants"
    ''' <summary>
    ''' Chunk size shared by the socket receive buffers, the local file buffer and each Receive call
    ''' in DownloadFile. Byte arrays declared with it as their upper bound hold one extra element.
    ''' </summary>
    Const BUFFSIZE As Integer = 8192
#End Region

#Region "Private Member Variables"
    ''' <summary>
    ''' Code and text of the latest server reply, overwritten by every ReplyContains call and then
    ''' used to build the thrown exception. The code stays "0" when a reply does not start with
    ''' three digits, so CInt on it yields a number.
    ''' </summary>
    Private strErrorCode As String = ""
    Private strErrorMessage As String = ""
    ''' <summary>
    ''' Set only after a full login succeeds in Open and cleared by CloseConnection.
    ''' SetCurrentDirectory, DownloadFile and the data-socket setup check it before using the
    ''' command socket.
    ''' </summary>
    Private bConnectionOpen As Boolean = False
    Private m_sUsername As String
    Private m_sPassword As String
    Private m_sHost As String
    ''' <summary>
    ''' Stays 21 unless a constructor or the Port property changes it before Open.
    ''' </summary>
    Private m_iPort As Integer = 21
    Private m_Transfermode As TransferMode
    Private m_CommandSocket As Socket
    Private m_DataSocket As Socket
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Appends CRLF to end the command line and writes it as ASCII on the command socket. Any
    ''' socket failure is rethrown as FtpClientException with code 0.
    ''' </summary>
    Private Sub SendFTPCommand(ByVal command As String)
        Try
            Dim cmd As Byte() = Encoding.ASCII.GetBytes(command & vbCrLf)
            m_CommandSocket.Send(cmd)
            Threading.Thread.Sleep(20)
        Catch ex As Exception
            Throw New FtpClientException(0, "SendFTPCommand" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the control channel one byte at a time until the accumulated text ends with a final
    ''' reply line, so no bytes of a following reply are consumed. With bMultiLine, lines separated
    ''' only by LF are joined as well. Returns "No response received" instead of an empty string
    ''' when nothing arrived or the socket was not connected.
    ''' </summary>
    Private Function ReadReply(Optional ByVal bMultiLine As Boolean = False) As String

        Dim strReply As Byte() = New Byte(BUFFSIZE) {}
        Dim strResult As String = ""
        Dim bytesRead As Int32 = 0
        Dim strTokens(-1) As String
        Dim i As Integer

        If m_CommandSocket.Connected Then

            ' The loop stops when the peer closes the connection (zero bytes) or when the text
            ' ends with a line of three digits and a space. For example, "220-Welcome\r\n220
            ' Ready\r\n" is read through its second line, because "220-" marks a continuation
            ' line.
            Do
                ' Receives a single byte into index 0. With the five second ReceiveTimeout set in
                ' Open, a silent server surfaces here as a socket exception.
                bytesRead = m_CommandSocket.Receive(strReply, 1, SocketFlags.None)

                If bytesRead > 0 Then
                    strResult = strResult + Encoding.ASCII.GetString(strReply, 0, bytesRead)
                End If

            Loop While bytesRead > 0 AndAlso Not RegularExpressions.Regex.IsMatch(strResult, "(^|\n)\d{3} .*\n$")

        End If

        ' Removing the CRLF pairs joins all lines into one string, so the codes of every line stay
        ' searchable by ReplyContains.
        strResult = strResult.Replace(vbCrLf, "")
        If bMultiLine Then
            strTokens = Split(strResult, vbLf)
            strResult = ""
            For i = 0 To strTokens.GetLength(0) - 1
                strResult = strResult + strTokens(i)
            Next
        End If

        If strResult.Length = 0 Then
            strResult = "No response received"
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Success means strCode appears anywhere in the reply, not only at its start. The ByRef
    ''' outputs are parsed separately from the first three characters: "530 Login incorrect." gives
    ''' code "530" and message "Login incorrect.".
    ''' </summary>
    Private Function ReplyContains(ByVal strCode As String, ByVal sOut As String, _
                                   ByRef strErrorCode As String, ByRef strErrorMessage As String) As Boolean

        Dim bResult As Boolean = (sOut.IndexOf(strCode) > -1)
        strErrorMessage = ""
        strErrorCode = "0"
        If sOut.Length > 3 AndAlso IsNumeric(sOut.Substring(0, 3)) Then
            strErrorCode = sOut.Substring(0, 3)
            strErrorMessage = sOut.Substring(3).Trim()
        End If
        Return bResult

    End Function

    Private Sub ParsePASVResult(ByVal sOut As String, ByRef strIPAddress As String, _
                                ByRef intPortNumber As Integer)

        Try
            Dim sEncasedOctets As String
            Dim iFirstParen As Integer
            Dim iLastParen As Integer
            Dim sOctets() As String

            iFirstParen = sOut.IndexOf("(")
            ' Searching from iFirstParen ignores any ")" that appears before the opening
            ' parenthesis.
            iLastParen = sOut.IndexOf(")", iFirstParen)
            sEncasedOctets = sOut.Substring(iFirstParen + 1, iLastParen - iFirstParen - 1)

            sOctets = sEncasedOctets.Split(New Char() {","c})
            strIPAddress = sOctets(0) & "." & sOctets(1) & "." & sOctets(2) & "." & sOctets(3)
            intPortNumber = CInt(sOctets(4)) * 256 + CInt(sOctets(5))
        Catch ex As Exception
            Throw New FtpClientException(0, "Malformed PASV result." & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the passive data connection and only then issues the transfer command, because the
    ''' server announces the data port in its PASV reply. On return, mTCPData is connected and the
    ''' server has answered 150 or 125. The caller reads from the socket and closes it.
    ''' </summary>
    Private Sub ReadyDataSocketAndSendCommand(ByVal strCommand As String, ByVal strMethodName As String, ByRef mTCPData As Socket)

        Dim sOut As String
        Dim strHost As String = ""
        Dim iPort As Integer = 0

        If Not bConnectionOpen Then
            Throw New FtpClientException(0, strMethodName & vbCrLf & _
                                         "Connection not open")
        End If

        SendFTPCommand("PASV")

        sOut = ReadReply(False)

        If Not ReplyContains("227", sOut, strErrorCode, strErrorMessage) Then
            Throw New FtpClientException(CInt(strErrorCode), "PASV" & vbCrLf & _
                                         strErrorMessage)
        Else
            ParsePASVResult(sOut, strHost, iPort)
        End If

        ' Lets the Windows Forms message loop run before the blocking connect.
        System.Windows.Forms.Application.DoEvents()

        Try
            mTCPData = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            mTCPData.Connect(strHost, iPort)

        Catch ex As Exception
            Throw New FtpClientException(0, "Open Socket" & vbCrLf & _
                                         strHost & " " & iPort.ToString & vbCrLf & _
                                         ex.Message)
        End Try

        mTCPData.ReceiveBufferSize = BUFFSIZE

        SendFTPCommand(strCommand)

        sOut = ReadReply()

        ' Either 150 or 125 means the server is opening or already using the data connection. Any
        ' other reply aborts with its code.
        If Not (ReplyContains("150", sOut, strErrorCode, strErrorMessage)) Then
            If Not (ReplyContains("125", sOut, strErrorCode, strErrorMessage)) Then
                Throw New FtpClientException(CInt(strErrorCode), strCommand & vbCrLf & _
                                             strErrorMessage)
            End If
        End If

    End Sub
#End Region

#Region "Enumerations"
    Public Enum TransferMode
        Ascii
        Binary
    End Enum
#End Region

#Region "Classes"
    ''' <summary>
    ''' Carries the FTP reply code, or 0 for local and socket failures, together with the message
    ''' text passed to Exception.
    ''' </summary>
    Friend Class FtpClientException
        Inherits Exception

        Private m_iErrorCode As Integer = 0
        Private m_ErrorMessage As String = ""
        Friend Sub New(ByVal code As Integer, ByVal message As String)
            MyBase.New(message)
            m_iErrorCode = code
            m_ErrorMessage = message
        End Sub
        Friend ReadOnly Property ErrorCode() As Integer
            Get
                Return m_iErrorCode
            End Get
        End Property
        Friend ReadOnly Property ErrorMessage() As String
            Get
                Return m_ErrorMessage
            End Get
        End Property
    End Class
#End Region

#Region "Events"

    Public Event BeforeDownloading(ByVal pFileSize As Long, ByVal pfilename As String)
    Public Event Downloading(ByVal pGetSize As Integer, ByVal pCurSize As Long, ByVal tTotalSize As Long, ByVal pVel As Single)
    Public Event AfterDownloading(ByVal pFileSize As Long, ByVal pfilename As String)
    Public Event BeforeUploading(ByVal pFileSize As Integer, ByVal pfilename As String)
    Public Event Uploading(ByVal pGetSize As Integer, ByVal pCurSize As Integer, ByVal tTotalSize As Integer, ByVal pVel As Single)
    Public Event AfterUploading(ByVal pFileSize As Integer, ByVal pfilename As String)

#End Region

#Region "Properties"

    Public Property Username() As String
        Get
            Return m_sUsername
        End Get
        Set(ByVal value As String)
            m_sUsername = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_sPassword
        End Get
        Set(ByVal value As String)
            m_sPassword = value
        End Set
    End Property

    Public Property Host() As String
        Get
            Return m_sHost
        End Get
        Set(ByVal value As String)
            m_sHost = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return m_iPort
        End Get
        Set(ByVal value As Integer)
            m_iPort = value
        End Set
    End Property

#End Region

#Region "Construction & Setup"
    Public Sub New()
        m_sHost = ""
        m_sUsername = ""
        m_sPassword = ""
        m_Transfermode = TransferMode.Binary
    End Sub

    Public Sub New(ByVal sHost As String, ByVal sUser As String, ByVal sPassword As String)
        m_sHost = sHost
        m_sUsername = sUser
        m_sPassword = sPassword
        m_Transfermode = TransferMode.Binary
    End Sub

    ''' <summary>
    ''' With this constructor and the host-and-port one, username and password stay Nothing. String
    ''' concatenation in Open treats them as empty, so USER and PASS go out with no argument unless
    ''' the properties are set first.
    ''' </summary>
    Public Sub New(ByVal sHost As String)
        m_sHost = sHost
        m_Transfermode = TransferMode.Binary
    End Sub

    Public Sub New(ByVal sHost As String, ByVal iPort As Integer)
        m_sHost = sHost
        m_iPort = iPort
        m_Transfermode = TransferMode.Binary
    End Sub

    ''' <summary>
    ''' Connects the command socket, then walks the login sequence: greeting 220, USER expecting
    ''' 331, PASS expecting 230. It throws at the first unexpected reply. Because the flag is set
    ''' only at the end, a failed Open leaves the object closed, and Open may be called again.
    ''' </summary>
    Public Sub Open()

        Dim sOut As String = ""
        If bConnectionOpen Then
            Throw New FtpClientException(0, "Open" & vbCrLf & _
                                         "FTP Connection already open")
        End If

        Try

            m_CommandSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' Five second send and receive timeouts bound every later ReadReply on this socket.
            m_CommandSocket.SendTimeout = 5000
            m_CommandSocket.ReceiveTimeout = 5000
            m_CommandSocket.ReceiveBufferSize = BUFFSIZE
            m_CommandSocket.Connect(m_sHost, m_iPort)
            Threading.Thread.Sleep(200)

        Catch Ex As SocketException
            Throw New FtpClientException(Ex.ErrorCode, "Open" & vbCrLf & _
                                         "TCPClient cannot establish a connection to " & m_sHost & " on Port " _
                                         & m_iPort.ToString & vbCrLf & _
                                         Ex.Message)
        End Try

        ' The greeting and login replies are read in multi-line mode, since servers often spread
        ' banners over several lines.
        sOut = ReadReply(True)
        If Not ReplyContains("220", sOut, strErrorCode, strErrorMessage) Then

            Throw New FtpClientException(CInt(strErrorCode), "Open" & vbCrLf & _
                                         strErrorMessage)
        End If

        SendFTPCommand("USER " & m_sUsername)
        sOut = ReadReply()
        If Not ReplyContains("331", sOut, strErrorCode, strErrorMessage) Then
            Throw New FtpClientException(CInt(strErrorCode), "User" & vbCrLf & _
                                         strErrorMessage)
        End If

        SendFTPCommand("PASS " & m_sPassword)
        sOut = ReadReply(True)
        If Not ReplyContains("230", sOut, strErrorCode, strErrorMessage) Then
            Throw New FtpClientException(CInt(strErrorCode), "Password" & vbCrLf & _
                                         strErrorMessage)
        End If

        bConnectionOpen = True

    End Sub
#End Region

#Region "Public Methods"

    Public Sub SetCurrentDirectory(ByVal sDirectory As String)

        If Not bConnectionOpen Then
            Throw New FtpClientException(0, "SetCurrentDirectory" & vbCrLf & _
                                         "Connection not open")
        End If

        SendFTPCommand("CWD " & sDirectory)
        Dim sOut As String = ReadReply()

        If Not ReplyContains("250", sOut, strErrorCode, strErrorMessage) Then
            Throw New FtpClientException(CInt(strErrorCode), strErrorMessage)
        End If

    End Sub

    ''' <summary>
    ''' Queries the remote size first for the progress events, creates or truncates the local file,
    ''' and sets the transfer type. It then streams the data connection into the file until the
    ''' server closes it. Progress is reported per chunk, and the Finally block closes the file and
    ''' data socket even when a receive or write throws.
    ''' </summary>
    Public Sub DownloadFile(ByVal sLocalFilename As String, ByVal sRemoteFilename As String)

        Dim output As IO.FileStream = Nothing
        Dim bytesTotal As Int64 = 0
        Dim mDataSocket As Socket = Nothing

        If Not bConnectionOpen Then
            Throw New FtpClientException(0, "DownloadFile" & vbCrLf & _
                                         "Connection not open")
        End If

        ' A 550 reply makes this 0, so BeforeDownloading and the progress events then report a
        ' total of 0.
        bytesTotal = GetFileSize(sRemoteFilename)

        Try
            output = New IO.FileStream(sLocalFilename, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.Read, BUFFSIZE, False)
        Catch exFileNotFound As IO.FileNotFoundException
            Throw New FtpClientException(0, "Open Local File - File Not Found" & vbCrLf & _
                                         sLocalFilename & vbCrLf & _
                                         exFileNotFound.Message)
        Catch exDirectoryNotFound As IO.DirectoryNotFoundException
            Throw New FtpClientException(0, "Open Local File - Directory Not Found" & vbCrLf & _
                                         sLocalFilename & vbCrLf & _
                                         exDirectoryNotFound.Message)
        Catch exSecurity As Security.SecurityException
            Throw New FtpClientException(0, "Open Local File" & vbCrLf & _
                                         sLocalFilename & vbCrLf & _
                                         exSecurity.Message)
        Catch exUnauthorizedAccess As UnauthorizedAccessException
            Throw New FtpClientException(0, "Open Local File" & vbCrLf & _
                                         sLocalFilename & vbCrLf & _
                                         exUnauthorizedAccess.Message)
        Catch Ex As Exception
            Throw New FtpClientException(0, "Open Local File" & vbCrLf & _
                                         sLocalFilename & vbCrLf & _
                                         Ex.Message)
        End Try

        Try
            Select Case m_Transfermode
                Case TransferMode.Ascii
                    SendFTPCommand("TYPE A")
                    ' The reply is read only to keep the command channel in step; its code does
                    ' not affect the download.
                    ReadReply()
                Case TransferMode.Binary
                    SendFTPCommand("TYPE I")
                    ReadReply()
            End Select

            ReadyDataSocketAndSendCommand("RETR " & sRemoteFilename, "DownloadFile", mDataSocket)

            RaiseEvent BeforeDownloading(bytesTotal, sRemoteFilename)

            Dim bytes(BUFFSIZE) As Byte
            Dim intRead As Integer = 0

            Dim sw As New Stopwatch
            Dim lSpeed As Long
            Dim fKBS As Single
            Dim lBytesTransferred As Int64 = 0
            Do
                sw.Start()
                intRead = mDataSocket.Receive(bytes, 0, BUFFSIZE, SocketFlags.None)
                ' A zero-byte read means the server closed the data connection, which is how the
                ' end of the file is detected.
                If intRead <= 0 Then
                    Exit Do
                End If
                output.Write(bytes, 0, intRead)

                lBytesTransferred = lBytesTransferred + intRead
                sw.Stop()
                lSpeed = sw.ElapsedMilliseconds
                sw.Reset()

                If lSpeed = 0 Then
                    fKBS = 0
                Else
                    ' Speed in KB/s for this chunk only: 8192 bytes received in 4 ms gives
                    ' (8192/1024)/(4/1000) = 2000. A chunk that took under 1 ms reports 0.
                    fKBS = CSng(((intRead / 1024) / (lSpeed / 1000.0F)))
                End If

                System.Windows.Forms.Application.DoEvents()

                RaiseEvent Downloading(intRead, lBytesTransferred, bytesTotal, fKBS)

            Loop
            bytes = Nothing
        Finally
            output.Close()
            output = Nothing
            If mDataSocket IsNot Nothing Then mDataSocket.Close()
            mDataSocket = Nothing
        End Try
        ' Takes the transfer-complete reply off the command channel, so the next command does not
        ' read it in place of its own answer.
        Threading.Thread.Sleep(100)
        ReadReply()

        RaiseEvent AfterDownloading(bytesTotal, sRemoteFilename)

    End Sub

    ''' <summary>
    ''' Clears the flag before sending QUIT, so the object counts as closed even if the send throws.
    ''' The QUIT reply is not read.
    ''' </summary>
    Public Sub CloseConnection()
        If bConnectionOpen Then
            bConnectionOpen = False
            SendFTPCommand("QUIT")
            m_CommandSocket.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns the size from a 213 reply, 0 for a 550 reply, and throws for anything else. Mid from
    ''' position 5 skips "213 ", so "213 1048576" yields 1048576, and Val stops at the first
    ''' non-numeric character.
    ''' </summary>
    Public Function GetFileSize(ByVal pFilename As String) As Long
        Dim strOut As String = ""
        SendFTPCommand("SIZE " & pFilename)

        strOut = ReadReply()
        If Not ReplyContains("213", strOut, strErrorCode, strErrorMessage) Then
            If Not ReplyContains("550", strOut, strErrorCode, strErrorMessage) Then
                Throw New FtpClientException(CInt(strErrorCode), "SIZE " & pFilename & vbCrLf & _
                                             strErrorMessage)
            Else
                GetFileSize = 0
            End If
        Else
            GetFileSize = CLng(Val(Mid(strOut, 5)))
        End If

    End Function

    ''' <summary>
    ''' Stores the new mode only after the server answers 200, so a refused TYPE leaves the previous
    ''' mode in effect for DownloadFile. Returns "OK" on success.
    ''' </summary>
    Public Function SetTransferMode(ByVal XferMode As TransferMode) As String
        Dim strResponse As String = ""

        Select Case XferMode
            Case TransferMode.Ascii
                SendFTPCommand("TYPE A")
                strResponse = ReadReply()
            Case TransferMode.Binary
                SendFTPCommand("TYPE I")
                strResponse = ReadReply()
        End Select

        If Not ReplyContains("200", strResponse, strErrorCode, strErrorMessage) Then
            Throw New FtpClientException(CInt(strErrorCode), XferMode.ToString & vbCrLf & _
                                         strErrorMessage)
        End If
        m_Transfermode = XferMode

        Return "OK"
    End Function

#End Region


End Class
