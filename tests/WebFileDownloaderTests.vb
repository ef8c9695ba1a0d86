Public Class WebFileDownloaderTests
    Private WithEvents Downloader As New Updater.WebFileDownloader
    Private SizeObtained As Long = -1
    Private Progress As New List(Of Long)
    Private Completed As Boolean
    Private Failure As Exception

    Private Sub Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles Downloader.FileDownloadSizeObtained
        SizeObtained = iFileSize
    End Sub

    Private Sub Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles Downloader.AmountDownloadedChanged
        Progress.Add(iNewProgress)
    End Sub

    Private Sub Downloader_FileDownloadComplete() Handles Downloader.FileDownloadComplete
        Completed = True
    End Sub

    Private Sub Downloader_FileDownloadFailed(ByVal ex As Exception) Handles Downloader.FileDownloadFailed
        Failure = ex
    End Sub

    <Fact>
    Public Sub DownloadFileWithProgress_WritesTheFileAndReportsSizeProgressAndComplete()
        Dim LocalPath As String = Path.GetTempFileName()
        Dim Served As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/http/UpdaterM/update/manifest.xml"))

        Downloader.DownloadFileWithProgress("http://127.0.0.1:8765/UpdaterM/update/manifest.xml", LocalPath)

        Assert.Equal(Served, File.ReadAllBytes(LocalPath))
        Assert.Equal(Served.LongLength, SizeObtained)
        Assert.NotEmpty(Progress)
        ' Progress is cumulative, so its last value is the full length.
        Assert.Equal(Served.LongLength, Progress(Progress.Count - 1))
        Assert.True(Completed)
        Assert.Null(Failure)
    End Sub

    <Fact>
    Public Sub DownloadFileWithProgress_RaisesFailedAndNotCompleteForAMissingFile()
        ' The missing file makes GetResponse throw, so FileDownloadFailed is raised and
        ' FileDownloadComplete is not.
        Downloader.DownloadFileWithProgress("http://127.0.0.1:8765/UpdaterM/update/missing.txt", Path.GetTempFileName())

        Assert.NotNull(Failure)
        Assert.False(Completed)
    End Sub
End Class
