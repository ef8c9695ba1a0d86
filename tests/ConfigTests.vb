<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute makes these tests run one at a time, because they set the process-wide
''' Environment.CurrentDirectory and share modConfig's fields.
''' </summary>
Public Class ConfigTests
    <Fact>
    Public Sub Loadcfg_FetchesUpdaterIniThroughTheSetting()
        ' A fresh empty directory, so the Updater.cfg asserted below can only have been written by
        ' Loadcfg.
        Dim WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Environment.CurrentDirectory = WorkDir

        ' Loadcfg fills the shared modConfig fields that are checked below.
        Updater.modConfig.Loadcfg()

        Assert.True(File.Exists(Path.Combine(WorkDir, "Updater.cfg")))
        Assert.Equal("MockTrading", Updater.modConfig.AppName)
        Assert.Equal("http://127.0.0.1:8765/UpdaterM/banner.html", Updater.modConfig.BannerSite)
        Assert.Equal("MockTrading Banner", Updater.modConfig.BannerTitle)
        Assert.Equal("/tmp/MockTrading/Temp", Updater.modConfig.TempDir)
        Assert.True(Updater.modConfig.Installed)
        Assert.Equal("/tmp/MockTrading/App", Updater.modConfig.InstallDir)
        Assert.Equal("MockTrading.sh", Updater.modConfig.InstallFile)
        Assert.Equal("http://127.0.0.1:8765/UpdaterM/update", Updater.modConfig.RemoteUri)
        Assert.Equal("manifest.xml", Updater.modConfig.ManifestFile)
        Assert.True(Updater.modConfig.RunAfterUpdate)
    End Sub

    <Fact>
    Public Sub EnCryptAndDeCrypt_TakeASettingsLineWithSpacesBackAsLoadcfgReadsIt()
        Dim Line As String = "My App|http://127.0.0.1/banner.html|My Banner Title|C:\Temp|False"
        Dim Encoded As String = Updater.Encryption.EnCrypt(Line)

        ' DeCrypt yields "~" in place of the spaces, so the round trip matches only after
        ' replacing them back.
        Assert.Equal(Line, Updater.Encryption.DeCrypt(Encoded).Replace("~", " "))
    End Sub
End Class
