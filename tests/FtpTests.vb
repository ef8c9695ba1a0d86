'Runs clsFtp against vsftpd on 127.0.0.1:2121 serving stubs/ftp/root anonymously.
Public Class FtpTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this client, Events and Received
    ''' start fresh every time.
    ''' </summary>
    Private WithEvents Ftp As New Updater.clsFtp("127.0.0.1", 2121)
    Private Events As New List(Of String)
    Private Received As Integer

    Private Sub Ftp_BeforeDownloading(ByVal pFileSize As Long, ByVal pfilename As String) Handles Ftp.BeforeDownloading
        Events.Add("Before " & pFileSize & " " & pfilename)
    End Sub

    Private Sub Ftp_Downloading(ByVal pGetSize As Integer, ByVal pCurSize As Long, ByVal tTotalSize As Long, ByVal pVel As Single) Handles Ftp.Downloading
        ' Sums the chunk sizes so the test can check that they add up to the file length.
        Received += pGetSize
        Events.Add("Downloading " & pCurSize & " of " & tTotalSize)
    End Sub

    Private Sub Ftp_AfterDownloading(ByVal pFileSize As Long, ByVal pfilename As String) Handles Ftp.AfterDownloading
        Events.Add("After " & pFileSize & " " & pfilename)
    End Sub

    <Fact>
    Public Sub DownloadFile_FetchesAFileOfASubfolder()
        ' Climbs four levels from the test output directory to the stubs tree that the FTP server
        ' serves.
        Dim Served As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ftp/root/pub/quotes.txt"))
        Dim LocalPath As String = Path.GetTempFileName()
        Ftp.Username = "anonymous"
        Ftp.Password = "updater@localhost"

        Ftp.Open()
        ' The size is requested with a subfolder path, before the client changes into pub.
        Assert.Equal(Served.Length, Ftp.GetFileSize("pub/quotes.txt"))
        Ftp.SetCurrentDirectory("pub")
        Ftp.SetTransferMode(Updater.clsFtp.TransferMode.Binary)
        Ftp.DownloadFile(LocalPath, "quotes.txt")
        Ftp.CloseConnection()

        Assert.Equal(Served, File.ReadAllBytes(LocalPath))
        Assert.Equal(Served.Length, Received)
        ' Expects exactly one Downloading event for this small file, already reporting the full
        ' length.
        Assert.Equal({"Before " & Served.Length & " quotes.txt", "Downloading " & Served.Length & " of " & Served.Length, "After " & Served.Length & " quotes.txt"}, Events)
    End Sub

    <Fact>
    Public Sub SetCurrentDirectory_RaisesForAFolderTheServerLacks()
        Ftp.Username = "anonymous"
        Ftp.Password = "updater@localhost"
        Ftp.Open()

        Assert.Throws(Of Updater.clsFtp.FtpClientException)(Sub() Ftp.SetCurrentDirectory("missing"))
        Ftp.CloseConnection()
    End Sub

    <Fact>
    Public Sub DownloadFile_BeforeOpenRaisesConnectionNotOpen()
        ' Open was never called, so the client must fail before any network use.
        Dim ex As Exception = Assert.Throws(Of Updater.clsFtp.FtpClientException)(Sub() Ftp.DownloadFile(Path.GetTempFileName(), "pub/quotes.txt"))

        Assert.Contains("Connection not open", ex.Message)
    End Sub

    <Fact>
    Public Sub DownloadFile_InAsciiModeTakesTheServersAsciiForm()
        Dim Served As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ftp/root/pub/quotes.txt"))
        Dim LocalPath As String = Path.GetTempFileName()
        Ftp.Username = "anonymous"
        Ftp.Password = "updater@localhost"

        Ftp.Open()
        Ftp.SetTransferMode(Updater.clsFtp.TransferMode.Ascii)
        Ftp.DownloadFile(LocalPath, "pub/quotes.txt")
        Ftp.CloseConnection()

        ' In ASCII mode the server sends line ends as CRLF, so each LF of the served text is
        ' expected as CRLF in the local file.
        Assert.Equal(Served.Replace(vbLf, vbCrLf), File.ReadAllText(LocalPath))
    End Sub

    <Fact>
    Public Sub DownloadFile_OfAFileTheServerLacksRaisesAndReleasesTheLocalFile()
        Dim LocalPath As String = Path.GetTempFileName()
        Ftp.Username = "anonymous"
        Ftp.Password = "updater@localhost"
        Ftp.Open()

        Assert.Throws(Of Updater.clsFtp.FtpClientException)(Sub() Ftp.DownloadFile(LocalPath, "pub/missing.txt"))
        Ftp.CloseConnection()
        ' Record.Exception returns Nothing only if this write succeeds, which needs DownloadFile
        ' to have closed its handle to LocalPath after failing.
        Assert.Null(Record.Exception(Sub() File.WriteAllText(LocalPath, "")))
    End Sub

    <Fact>
    Public Sub GetFileSize_ReadsASizeOverTwoGigabytes()
        Dim Large As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ftp/root/pub/large.bin")
        Using Sparse As New FileStream(Large, FileMode.Create)
            ' 3L keeps the product a Long: 3 * 2^30 = 3221225472 bytes, above Int32.MaxValue of
            ' 2147483647, and SetLength writes no data.
            Sparse.SetLength(3L * 1024 * 1024 * 1024)
        End Using
        Try
            Ftp.Username = "anonymous"
            Ftp.Password = "updater@localhost"
            Ftp.Open()

            Assert.Equal(3L * 1024 * 1024 * 1024, Ftp.GetFileSize("pub/large.bin"))
            Ftp.CloseConnection()
        Finally
            ' Deleted even when an assertion fails, so the large file does not stay in the served
            ' tree.
            File.Delete(Large)
        End Try
    End Sub

    <Fact>
    Public Sub Open_RaisesWhenTheServerClosesTheConnection()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        ' Accepts one connection and closes it at once, so the client gets no server greeting.
        Threading.Tasks.Task.Run(Sub() Listener.AcceptSocket().Close())
        Dim Closed As New Updater.clsFtp("127.0.0.1", CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)
        Dim Opening As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() Closed.Open())

        ' Wait(10000) bounds the test: if Open hangs, Wait returns False and Assert.Throws fails,
        ' while a faulted task throws an AggregateException that wraps Open's error.
        Dim ex As AggregateException = Assert.Throws(Of AggregateException)(Function() Opening.Wait(10000))
        Assert.IsType(Of Updater.clsFtp.FtpClientException)(ex.InnerException)
        Listener.Stop()
    End Sub
End Class
