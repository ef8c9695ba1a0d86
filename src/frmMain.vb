Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Net

''' <summary>
''' Runs the updater: Load fetches a desktop shortcut and navigates the banner, WebBanner_Navigated
''' starts tmrStart only when the banner title matches, and the tick calls Initialize, which either
''' downloads the setup program or runs ProcessUpdate. ProcessUpdate and DownloadDirectory share the
''' XPath held in NodeStr1 and NodeStr2.
''' </summary>
Public Class frmMain
    Private WithEvents _Downloader As WebFileDownloader
    ''' <summary>
    ''' Set only in Initialize when the install file is missing. It makes the download handlers also
    ''' drive prog2 and launch the setup program on completion.
    ''' </summary>
    Dim NotInstalled As Boolean = False
    Dim SetupFile As String = ""
    ''' <summary>
    ''' Holds the XPath of the current directory depth. DownloadDirectory appends "/Directory" at
    ''' each level, so ProcessUpdate must set it to "/update/Directory" before the first call.
    ''' </summary>
    Dim NodeStr1 As String
    Dim NodeStr2 As String
    ''' <summary>
    ''' Read from the manifest and shown as the denominator of the file count label by
    ''' IncrementProgress.
    ''' </summary>
    Dim FileCounts As Short
    Dim TotalFileSize As Long
    Dim CommandLine As String
    Dim reg As Microsoft.Win32.RegistryKey

    Private Function GetQueryStringParameters() As System.Collections.Specialized.NameValueCollection
        Try
            Dim nvc As New System.Collections.Specialized.NameValueCollection()

            ' On a launch that is not network-deployed the collection stays empty, so the caller's
            ' Get("option") returns Nothing and its Trim throws; the caller's inner Catch turns
            ' that into the Command() fallback.
            If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
                nvc = System.Web.HttpUtility.ParseQueryString(System.Deployment.Application.ApplicationDeployment.CurrentDeployment.ActivationUri.Query)
            End If

            Return nvc

        Catch ex As Exception
            MessageBox.Show("GetQueryStringParameters Error!!!")
        End Try

        ' Reached only after the Catch, so the caller's Get call then fails and it falls back to
        ' Command().
        Return Nothing

    End Function

    ''' <summary>
    ''' End stops the whole process, including any download still running.
    ''' </summary>
    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        End
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Loadcfg()

        Try
            Try
                Dim QueryParam As Specialized.NameValueCollection = GetQueryStringParameters()
                ' A query string option takes precedence over the process arguments. CommandLine
                ' is later appended when launching the installed program.
                If QueryParam.Get("option").Trim() <> "" Then
                    CommandLine = QueryParam.Get("option").Trim()
                Else
                    CommandLine = Command()
                End If
            Catch ex As Exception
                CommandLine = Command()
            End Try

            Me.Text = AppName & " Updater"
            ' Navigation starts the rest of the chain. The update begins only from
            ' WebBanner_Navigated, after this handler returns.
            WebBanner.Navigate(BannerSite)
        Catch ex As Exception
            MessageBox.Show("frmMain_Load Error!!!" & ex.Message)
        End Try

        Try
            Dim objDownloader As New System.Net.WebClient
            ' The folder comes from the ServerFolder app setting. The download is synchronous on
            ' the UI thread, and a failure ends the application before any update runs.
            objDownloader.DownloadFile(System.Configuration.ConfigurationManager.AppSettings("ServerFolder") & "/MockTrading.lnk", (Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\MockTrading.lnk"))
        Catch ex As Exception
            MsgBox("DownloadFile [Link File] : " & ex.Message)
            End
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        End
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Try
            If File.Exists(InstallFile) Then
                ' InstallFile and CommandLine are passed as one command string. End runs
                ' afterwards whether or not the file existed.
                Shell(InstallFile & " " & CommandLine, AppWinStyle.NormalFocus)
            End If
        Catch ex As Exception
            MessageBox.Show("btnStart_Click Error!!!")
        End Try
        End
    End Sub

    Private Sub Initialize()
        Try
            Application.DoEvents()
            ' TempDir must exist before the setup download or DownloadFiles writes temporary files
            ' into it.
            If Directory.Exists(TempDir) = False Then Directory.CreateDirectory(TempDir)
            ' When Installed is true, a missing InstallFile leads to downloading the setup program
            ' instead of updating. When Installed is false, the update always runs.
            If Installed Then
                If File.Exists(InstallFile) = False Then
                    MsgBox("프로그램이 설치되지 않았습니다." & vbCrLf & "설치프로그램을 다운로드합니다.", MsgBoxStyle.Exclamation, System.Windows.Forms.Application.ProductName)
                    Try
                        NotInstalled = True
                        lblFileCount.Text = "0 / 1"
                        ' GetFileNameFromURL returns a leading backslash, so simple concatenation
                        ' yields a path. SetupFile is kept for the completion handler.
                        SetupFile = TempDir & GetFileNameFromURL(SetupFileUrl)
                        _Downloader = New WebFileDownloader
                        _Downloader.DownloadFileWithProgress(SetupFileUrl, TempDir & GetFileNameFromURL(SetupFileUrl))
                    Catch ex As Exception
                        MsgBox("Error: " & ex.Message)
                    End Try
                Else
                    ProcessUpdate()
                End If
            Else
                ProcessUpdate()
            End If

        Catch ex As Exception
            MessageBox.Show("Initialize Error!!!" & ex.Message)
        End Try
    End Sub

    Private Function GetFileNameFromURL(ByVal URL As String) As String
        If URL.IndexOf("/"c) = -1 Then Return String.Empty

        Return "\" & URL.Substring(URL.LastIndexOf("/"c) + 1)

    End Function

    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles _Downloader.FileDownloadSizeObtained
        'you know the size of the file to be downloaded now

        prog1.Value = 0
        ' Convert.ToInt32 throws OverflowException for sizes above Int32.MaxValue.
        prog1.Maximum = Convert.ToInt32(iFileSize)

        If NotInstalled Then
            prog2.Value = 0
            prog2.Maximum = Convert.ToInt32(iFileSize)
        End If
    End Sub

    Private Sub _Downloader_FileDownloadComplete() Handles _Downloader.FileDownloadComplete
        ' Completion is handled only in setup mode. In update mode, DownloadFiles carries on by
        ' itself.
        If NotInstalled Then
            lblFileCount.Text = "1 / 1"
            lblStatus.Text = File.Exists(SetupFile).ToString
            MsgBox("파일 다운로드가 완료되었습니다." & vbCrLf & "설치프로그램을 실행합니다.", MsgBoxStyle.OkOnly, Nothing)
            Try
                ' This relative path resolves against the current working directory.
                System.IO.File.Delete("Updater.cfg")
            Catch ex As Exception
                MsgBox("Remove File : " & ex.Message)
            End Try
            ' If the expected download path is absent, a fixed path is launched instead.
            If File.Exists(SetupFile) Then
                Shell(SetupFile)
            Else
                Shell("C:\Temp\SCSetup.exe")
            End If
            End
        End If
    End Sub

    Private Sub _Downloader_FileDownloadFailed(ByVal ex As Exception) Handles _Downloader.FileDownloadFailed
        'an error has occured
        MsgBox("An error has occured during download: " & ex.Message)
    End Sub

    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles _Downloader.AmountDownloadedChanged

        'percentage downloaded changed
        prog1.Value = Convert.ToInt32(iNewProgress)
        ' The division is done in Double. For example, 512 bytes of 2048 gives 0.25 * 100, shown
        ' as "25%".
        lblStatus.Text = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & WebFileDownloader.FormatFileSize(prog1.Maximum) & " downloaded ( " & ((iNewProgress / prog1.Maximum) * 100).ToString("0") & "% )"
        If NotInstalled Then
            prog2.Value = Convert.ToInt32(iNewProgress)
        End If
        Application.DoEvents()
    End Sub

    Private Sub tmrStart_Tick(sender As Object, e As EventArgs) Handles tmrStart.Tick
        ' Stopping first makes Initialize run once, even though Initialize pumps messages through
        ' DoEvents.
        tmrStart.Stop()
        Initialize()
    End Sub

    Private Sub WebBanner_Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles WebBanner.Navigated
        ' Only an exact title match lets the update start; any other title ends the application.
        If WebBanner.DocumentTitle = BannerTitle Then
            tmrStart.Start()
        Else
            MsgBox("This program is Expired !!!" & vbCrLf & "Please download New Program.", MsgBoxStyle.Information, System.Windows.Forms.Application.ProductName)
            End
        End If
    End Sub

    Private Sub ProcessUpdate()
        Dim objDownloader As New System.Net.WebClient
        Try
            lblStatus.Text = "Checking server a manifest file..."
            Application.DoEvents()
            ' The manifest is saved relative to the working directory. The deletion at the end
            ' uses StartupPath, so both refer to the same file only when those folders match.
            objDownloader.DownloadFile((RemoteUri & "/" & ManifestFile), ManifestFile)
            lblStatus.Text = "Download Complete : Server a manifest file."
            Application.DoEvents()
        Catch ex As Exception
            MsgBox("Failed : download a manifest a file." & vbCrLf & vbCrLf & "Error : " & ex.ToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, AppName)
            End
        End Try

        Dim m_xmldManifest As XmlDocument = Nothing
        Dim m_nodeDirectorlist As XmlNodeList
        Dim m_nodeFilelist As XmlNodeList
        Dim m_node As XmlNode = Nothing
        Try
            m_xmldManifest = New XmlDocument()
            m_xmldManifest.Load(ManifestFile)

            NodeStr1 = "/update/FileCount"
            Dim m_nodelist As XmlNodeList = m_xmldManifest.SelectNodes(NodeStr1)
            ' If several FileCount nodes exist, the last one wins; if there are none, FileCounts
            ' keeps its previous value.
            For Each m_node In m_nodelist
                FileCounts = CShort(m_node.Attributes.GetNamedItem("FileCount").Value)
            Next

            NodeStr1 = "/update/FileSize"
            m_nodelist = m_xmldManifest.SelectNodes(NodeStr1)
            For Each m_node In m_nodelist
                TotalFileSize = CLng(m_node.Attributes.GetNamedItem("FileSize").Value)
            Next

            ' Both files and directories advance prog2, so FileCounts must count both for the bar
            ' to reach its maximum and enable btnStart.
            InitProgress(FileCounts)

            ' Only top-level files are selected here. Passing "" as the directory keeps those
            ' whose Path element is empty.
            NodeStr2 = "update/File"
            m_nodeFilelist = m_xmldManifest.SelectNodes(NodeStr2)
            DownloadFiles(m_xmldManifest, m_nodeFilelist, "")

            NodeStr1 = "/update/Directory"
            m_nodeDirectorlist = m_xmldManifest.SelectNodes(NodeStr1)
            DownloadDirectory(m_xmldManifest, m_nodeDirectorlist)

            System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "\" & ManifestFile)

            lblStatus.Text = "Update Completed !!!"
            lblFileNames.Text = ""
            Application.DoEvents()
            Try
                System.IO.File.Delete("Updater.cfg")
            Catch ex As Exception
                MsgBox("Remove File : " & ex.Message)
            End Try

            ' Without RunAfterUpdate, the user starts the program through btnStart once progress
            ' is full.
            If RunAfterUpdate Then
                Shell(InstallDir & "\" & InstallFile & " " & CommandLine, AppWinStyle.NormalFocus)
                End
            End If

        Catch ex As Exception
            MessageBox.Show("ProcessUpdate : " & ex.ToString)
            End
        End Try

    End Sub

    ''' <summary>
    ''' A trailing backslash is added to both sides so "C:\App\" does not match "C:\AppX\f\".
    ''' GetFullPath resolves "..", so a path like "\..\x" falls outside and returns False.
    ''' </summary>
    Private Function IsUnderInstallDir(ByVal LocalPath As String) As Boolean
        Dim BaseDir As String = Path.GetFullPath(InstallDir & "\")
        Dim FullPath As String = Path.GetFullPath(LocalPath).TrimEnd("\"c) & "\"
        Return FullPath.StartsWith(BaseDir, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub DirectoryCreate(ByVal DirectoryPath As String)
        ' DirectoryPath is either empty or begins with a backslash, so appending it to InstallDir
        ' forms a subpath.
        If IsUnderInstallDir(InstallDir & DirectoryPath) AndAlso Directory.Exists(InstallDir & DirectoryPath) = False Then
            lblStatus.Text = "Create Directory " & InstallDir & DirectoryPath & "..."
            Directory.CreateDirectory(InstallDir & DirectoryPath)
        End If
    End Sub
    ''' <summary>
    ''' Each call handles every Directory node at the depth in NodeStr1, across the whole document.
    ''' Recursion goes one level deeper while any node has children and stops when SelectNodes finds
    ''' none, which leaves HasChildNode False.
    ''' </summary>
    Private Sub DownloadDirectory(ByVal m_xmld As XmlDocument, ByVal m_nodeDirectorylist As XmlNodeList)
        Dim m_node As XmlNode
        Dim m_nodeFilelist As XmlNodeList
        Dim HasChildNode As Boolean

        For Each m_node In m_nodeDirectorylist
            Dim Name As String = m_node.Attributes.GetNamedItem("Name").Value
            ' The first child holds the relative directory path. It is prefixed with "\" so it
            ' compares equal to the path DownloadFiles builds.
            Dim FilePath As String = "\" & m_node.ChildNodes.Item(0).InnerText
            DirectoryCreate(FilePath)
            NodeStr2 = NodeStr1 & "/File"
            ' This selects the files under every directory at this depth. DownloadFiles keeps only
            ' those whose path equals FilePath, so the same list is scanned once per directory at
            ' that level.
            m_nodeFilelist = m_xmld.SelectNodes(NodeStr2)
            DownloadFiles(m_xmld, m_nodeFilelist, FilePath)
            IncrementProgress()
            If m_node.HasChildNodes Then
                HasChildNode = True
            End If
        Next

        If HasChildNode Then
            NodeStr1 &= "/Directory"
            m_nodeDirectorylist = m_xmld.SelectNodes(NodeStr1)
            DownloadDirectory(m_xmld, m_nodeDirectorylist)
        End If

    End Sub

    ''' <summary>
    ''' Child elements are read by position: file name, last write, last modified, path and size.
    ''' The manifest must keep that order.
    ''' </summary>
    Private Sub DownloadFiles(ByVal m_xmld As XmlDocument, ByVal m_nodeFilelist As XmlNodeList, ByVal DirectoryPath As String)
        Dim m_node As XmlNode = Nothing
        Dim TempFileName As String
        Dim UpdateResult As Boolean

        For Each m_node In m_nodeFilelist
            Dim Name As String = m_node.Attributes.GetNamedItem("Name").Value
            Dim FileName As String = m_node.ChildNodes.Item(0).InnerText
            Dim LastWrite As String = m_node.ChildNodes.Item(1).InnerText
            Dim LastModified As String = m_node.ChildNodes.Item(2).InnerText
            Dim FilePath As String = m_node.ChildNodes.Item(3).InnerText
            Dim FileSize As String = m_node.ChildNodes.Item(4).InnerText

            If FilePath <> "" Then
                FilePath = "\" & FilePath
            End If

            ' The temporary name is the milliseconds since midnight, such as
            ' "TempDir\45296789.123".
            TempFileName = TempDir & "\" & Now.TimeOfDay.TotalMilliseconds
            UpdateResult = False

            Dim LocalFullName As String = InstallDir & FilePath & "\" & FileName
            ' The date is parsed with the current culture and then compared with the local file's
            ' UTC write time.
            Dim LastModifiedDate As DateTime = Convert.ToDateTime(LastModified)

            If FilePath = DirectoryPath Then
                DirectoryCreate(FilePath)

                Dim FileExist As Boolean = File.Exists(LocalFullName)
                lblFileNames.Text = "File Name : " & FileName & " ......"
                If FileExist = False Then
                    UpdateResult = True
                Else
                    ' Any difference, earlier or later, triggers a download; only exact equality
                    ' skips the file.
                    UpdateResult = Not (LastModifiedDate = File.GetLastWriteTimeUtc(LocalFullName))
                End If

                Try
                    ' And does not short-circuit, so IsUnderInstallDir is evaluated even when no
                    ' update is needed. The two ServerManifest executables are never overwritten.
                    If UpdateResult And LocalFullName <> (InstallDir & "\ServerManifest.exe") And LocalFullName <> (InstallDir & "\ServerManifest.vshost.exe") And IsUnderInstallDir(LocalFullName) Then
                        lblStatus.Text = "Update file : " & FileName & " ......"
                        Application.DoEvents()
                        ' Backslashes become URL separators. For example, "\bin\x" becomes
                        ' "/bin/x".
                        FilePath = FilePath.Replace("\", "/")
                        _Downloader = New WebFileDownloader
                        _Downloader.DownloadFileWithProgress(RemoteUri & FilePath & "/" & FileName, TempFileName)
                        System.IO.File.Copy(TempFileName, LocalFullName, True)
                        ' Stamping the manifest time makes the next run see equality and skip this
                        ' file.
                        System.IO.File.SetLastWriteTimeUtc(LocalFullName, LastModifiedDate)
                        System.IO.File.Delete(TempFileName)
                    End If
                Catch ex As Exception
                    ' The temp file is removed before rethrowing. ProcessUpdate then shows the
                    ' error and ends.
                    System.IO.File.Delete(TempFileName)
                    Throw
                End Try
                ' Only files that belong to the current directory advance the progress count.
                IncrementProgress()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Commas are treated as dots, and each part is zero-padded to five digits, so "1,2,3,4"
    ''' becomes "00001000020000300004". Fewer than four parts throws IndexOutOfRangeException.
    ''' </summary>
    Private Function GetVersion(ByVal Version As String) As String
        Version = Version.Replace(",", ".")

        Dim arrVersion() As String = Split(Version, ".")
        ' Up to four parts use the first format. Five or more parts use only the first five.
        If UBound(arrVersion) < 4 Then
            Return String.Format("{0:00000}{1:00000}{2:00000}{3:00000}",
                                 Int(arrVersion(0)), Int(arrVersion(1)), Int(arrVersion(2)), Int(arrVersion(3)))
        End If
        Return String.Format("{0:00000}{1:00000}{2:00000}{3:00000}{4:00000}",
                                 Int(arrVersion(0)), Int(arrVersion(1)), Int(arrVersion(2)), Int(arrVersion(3)), Int(arrVersion(4)))
    End Function

    Private Sub InitProgress(ByVal lMax As Integer)

        prog2.Value = 0
        prog2.Maximum = lMax
        ' Str adds a leading space for non-negative numbers, giving "0 /  5".
        lblFileCount.Text = "0 / " & Str(lMax)
        Application.DoEvents()

    End Sub
    Private Sub IncrementProgress()
        With prog2
            ' The value is clamped, so extra increments never exceed Maximum.
            If .Value < .Maximum Then
                .Value = .Value + 1
            End If
            lblFileCount.Text = Str(.Value) & " / " & Str(FileCounts)
            Application.DoEvents()
        End With
        ' Start becomes available only when every counted item has been processed.
        If prog2.Value = prog2.Maximum Then btnStart.Enabled = True
    End Sub
End Class
