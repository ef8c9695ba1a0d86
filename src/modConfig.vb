''' <summary>
''' Loads updater settings into shared module fields: Loadcfg downloads Updater.ini from the
''' ServerFolder app setting as a local Updater.cfg, decrypts its first line and splits it on "|"
''' into eleven values assigned in fixed order. Until Loadcfg runs, every field keeps its default.
''' </summary>
Module modConfig

    Public AppName As String

    Public BannerSite As String

    Public BannerTitle As String

    Public Installed As Boolean

    Public InstallDir As String

    Public InstallFile As String

    Public SetupFileUrl As String

    Public RemoteUri As String

    Public ManifestFile As String

    Public RunAfterUpdate As Boolean

    Public TempDir As String = "C:\Temp"

    Sub Loadcfg()

        Try
            Dim webclient As New Net.WebClient()
            ' A failed download shows the message and ends the program, so any older local
            ' Updater.cfg is never read.
            webclient.DownloadFile(System.Configuration.ConfigurationManager.AppSettings("ServerFolder") & "/Updater.ini", "Updater.cfg")
        Catch ex As Exception
            MsgBox("DownloadFile : " & ex.Message)
            End
        End Try

        Try
            Dim f As New IO.StreamReader("Updater.cfg")
            ' Only the first line is used; "~" becomes a space after decryption, before splitting.
            Dim sLine As String = DeCrypt(f.ReadLine).Replace("~", " ")
            Dim parse As String() = sLine.Split("|")
            f.Close()

            ' Fewer than eleven fields makes an index fail into the Catch, leaving earlier fields
            ' already assigned.
            AppName = parse(0)
            BannerSite = parse(1)
            BannerTitle = parse(2)
            TempDir = parse(3)
            ' Installed and RunAfterUpdate rely on implicit String-to-Boolean conversion, so
            ' values like "True" work and text that is neither Boolean nor numeric throws.
            Installed = parse(4)
            InstallDir = parse(5)
            InstallFile = parse(6)
            SetupFileUrl = parse(7)
            RemoteUri = parse(8)
            ManifestFile = parse(9)
            RunAfterUpdate = parse(10)
        Catch ex As Exception
            MsgBox("Loadcfg : " & "ERR(" & ex.Message & ")")
        End Try

    End Sub

End Module
