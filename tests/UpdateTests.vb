Imports System.Reflection

Public Class UpdateTests
    ''' <summary>
    ''' The folder the HTTP stub serves under /UpdaterM/update; downloaded files are compared byte
    ''' for byte with it.
    ''' </summary>
    Private Shared ReadOnly ServedDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/http/UpdaterM/update"))

    'The form's code behind the expiry check in WebBanner_Navigated, as tmrStart_Tick runs it.
    Private Shared Sub RunInitialize(ByVal Form As Updater.frmMain)
        ' Initialize is non-public, so it is called by reflection, and any exception it throws
        ' comes wrapped in a TargetInvocationException.
        GetType(Updater.frmMain).GetMethod("Initialize", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, Nothing)
    End Sub

    <Fact>
    Public Sub Initialize_UpdatesTheInstalledProgramFromTheManifest()
        Dim Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim InstallDir As String = Directory.CreateDirectory(Path.Combine(Root, "App")).FullName
        Environment.CurrentDirectory = InstallDir
        ' Loadcfg writes Updater.cfg into InstallDir, which is the current directory; the
        ' assertion after the form closes expects that file to be gone.
        Updater.modConfig.Loadcfg()
        Updater.modConfig.InstallDir = InstallDir
        Updater.modConfig.TempDir = Path.Combine(Root, "Temp")
        ' Keeps the updated program from being started.
        Updater.modConfig.RunAfterUpdate = False
        File.WriteAllText(Path.Combine(InstallDir, Updater.modConfig.InstallFile), "installed program")
        'readme.txt is up to date by its time, settings.ini is out of date
        Dim UpToDate As String = Path.Combine(InstallDir, "readme.txt")
        File.WriteAllText(UpToDate, "local copy")
        ' readme.txt must keep its local content, so a file with this write time is not downloaded
        ' again.
        File.SetLastWriteTimeUtc(UpToDate, New DateTime(2026, 11, 2, 10, 0, 0))
        File.WriteAllText(Path.Combine(InstallDir, "settings.ini"), "old settings")
        ' settings.ini is older and must be replaced, ending with the served content and the write
        ' time asserted below rather than the download time.
        File.SetLastWriteTimeUtc(Path.Combine(InstallDir, "settings.ini"), New DateTime(2025, 1, 1))

        Using Form As New Updater.frmMain()
            RunInitialize(Form)

            Assert.Equal("Update Completed !!!", Form.lblStatus.Text)
            Assert.True(Form.btnStart.Enabled)
        End Using
        Assert.False(File.Exists(Path.Combine(InstallDir, "Updater.cfg")))
        Assert.Equal("local copy", File.ReadAllText(UpToDate))
        ' The update creates nested folders such as data/history before writing into them.
        Assert.True(Directory.Exists(Path.Combine(InstallDir, "data", "history")))
        For Each Served As String In {"settings.ini", "data/prices.csv", "data/history/2024.csv"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(ServedDir, Served)), File.ReadAllBytes(Path.Combine(InstallDir, Served)))
        Next
        Assert.Equal(New DateTime(2026, 11, 3, 11, 30, 0), File.GetLastWriteTimeUtc(Path.Combine(InstallDir, "settings.ini")))
        Assert.Equal(New DateTime(2026, 11, 4, 9, 15, 0), File.GetLastWriteTimeUtc(Path.Combine(InstallDir, "data/prices.csv")))
        Assert.Equal(New DateTime(2026, 11, 5, 8, 0, 0), File.GetLastWriteTimeUtc(Path.Combine(InstallDir, "data/history/2024.csv")))
    End Sub

    <Fact>
    Public Sub DownloadFiles_RaisesAndRemovesTheTempFileWhenAFileInUseCannotBeReplaced()
        Dim Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' Set directly because this test skips Loadcfg, and modConfig keeps values from earlier
        ' tests.
        Updater.modConfig.RemoteUri = "http://127.0.0.1:8765/UpdaterM/update"
        Updater.modConfig.InstallDir = Directory.CreateDirectory(Path.Combine(Root, "App")).FullName
        Updater.modConfig.TempDir = Directory.CreateDirectory(Path.Combine(Root, "Temp")).FullName
        Dim Manifest As New Xml.XmlDocument()
        Manifest.Load(Path.Combine(ServedDir, "manifest.xml"))
        'settings.ini is out of date and open in the program
        Dim InUse As String = Path.Combine(Updater.modConfig.InstallDir, "settings.ini")
        File.WriteAllText(InUse, "old settings")

        ' Reader allows other handles only to read, so replacing or deleting settings.ini fails
        ' while it is open.
        Using Form As New Updater.frmMain(), Reader As New FileStream(InUse, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim DownloadFiles As MethodInfo = GetType(Updater.frmMain).GetMethod("DownloadFiles", BindingFlags.Instance Or BindingFlags.NonPublic)
            ' Passes the loaded manifest and its update/File nodes, and Invoke wraps the failure
            ' in a TargetInvocationException.
            Assert.Throws(Of TargetInvocationException)(Sub() DownloadFiles.Invoke(Form, {Manifest, Manifest.SelectNodes("update/File"), ""}))
        End Using
        ' The downloaded temp file must be removed after the failed replace, leaving TempDir
        ' empty.
        Assert.Empty(Directory.GetFiles(Updater.modConfig.TempDir))
    End Sub
End Class
