'Runs clsFtp against vsftpd on 127.0.0.1:2121 serving stubs/ftp/root anonymously.
Public Class FtpTests
    Private WithEvents Ftp As New Updater.clsFtp("127.0.0.1", 2121)
    Private Events As New List(Of String)
    Private Received As Integer

    Private Sub Ftp_BeforeDownloading(ByVal pFileSize As Integer, ByVal pfilename As String) Handles Ftp.BeforeDownloading
        Events.Add("Before " & pFileSize & " " & pfilename)
    End Sub

    Private Sub Ftp_Downloading(ByVal pGetSize As Integer, ByVal pCuntSize As Integer, ByVal tTotalSize As Integer, ByVal pVel As Single) Handles Ftp.Downloading
        Received += pGetSize
        Events.Add("Downloading " & pCuntSize & " of " & tTotalSize)
    End Sub

    Private Sub Ftp_AfterDownloading(ByVal pFileSize As Integer, ByVal pfilename As String) Handles Ftp.AfterDownloading
        Events.Add("After " & pFileSize & " " & pfilename)
    End Sub

    <Fact>
    Public Sub DownloadFile_FetchesAFileOfASubfolder()
        Dim Served As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ftp/root/pub/quotes.txt"))
        Dim LocalPath As String = Path.GetTempFileName()
        Ftp.Username = "anonymous"
        Ftp.Password = "updater@localhost"

        Ftp.Open()
        Assert.Equal(Served.Length, Ftp.GetFileSize("pub/quotes.txt"))
        Ftp.SetCurrentDirectory("pub")
        Ftp.SetTransferMode(Updater.clsFtp.TransferMode.Binary)
        Ftp.DownloadFile(LocalPath, "quotes.txt")
        Ftp.CloseConnection()

        Assert.Equal(Served, File.ReadAllBytes(LocalPath))
        Assert.Equal(Served.Length, Received)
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
        Dim ex As Exception = Assert.Throws(Of Updater.clsFtp.FtpClientException)(Sub() Ftp.DownloadFile(Path.GetTempFileName(), "pub/quotes.txt"))

        Assert.Contains("Connection not open", ex.Message)
    End Sub
End Class
