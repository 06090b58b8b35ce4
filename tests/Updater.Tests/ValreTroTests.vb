Imports System.IO
Imports System.Threading
Imports ValreTro
Imports Xunit

Public Class IniFileTests

    <Fact>
    Public Sub EditsSectionsAndKeysAndSavesThem()
        ' GetTempFileName creates an empty file, which is then overwritten with a comment line
        ' ahead of two sections.
        Dim iniPath As String = Path.GetTempFileName()
        File.WriteAllText(iniPath, ";settings" & vbLf & "[Main]" & vbLf & "Name=Demo" & vbLf & "Version=1" & vbLf & "[Old]" & vbLf & "x=1" & vbLf)
        Dim ini As New INIFile(iniPath)
        ' Lookups ignore case in both the section and the key: "main" and "NAME" find Main and
        ' Name.
        Assert.Equal("Demo", ini.GetValue("main", "NAME"))
        ini.SetValue("Main", "Version", "2")
        ' Setting a key in a section that does not exist adds the section; the saved file is
        ' checked for it below.
        ini.SetValue("New", "Key", "v")
        ini.DeleteKey("Main", "Name")
        ini.RenameSection("Old", "Renamed")
        ini.RenameKey("Renamed", "x", "y")
        ' Nothing reaches disk until SaveFile; the reload below checks what was written, not the
        ' object in memory.
        ini.SaveFile()

        Dim saved As New INIFile(iniPath)
        ' The ";settings" line before the first header is kept as a comment key in the first
        ' section, so comments survive a load and save.
        Assert.True(saved.Sections(0).Keys(0).IsComment)
        Assert.Null(saved.FindKey("Main", "Name"))
        Assert.Equal("2", saved.GetValue("Main", "Version"))
        ' After RenameSection the old name finds nothing, and its key, renamed from x to y, keeps
        ' its value 1.
        Assert.Null(saved.FindSection("Old"))
        Assert.Equal("1", saved.GetValue("Renamed", "y"))
        ' The shared GetValue and DeleteSection take the path and work on the file itself, with no
        ' instance needed.
        Assert.Equal("v", INIFile.GetValue("New", "Key", iniPath))
        INIFile.DeleteSection("New", iniPath)
        ' Only a fresh load proves that DeleteSection wrote the file.
        Assert.Null(New INIFile(iniPath).FindSection("New"))

        ' Where every section has a header, a Nothing section name finds none until a key is set.
        File.WriteAllText(iniPath, "[Main]" & vbLf & "x=1" & vbLf)
        Dim headed As New INIFile(iniPath)
        ' With no headerless section, a Nothing name gives Nothing rather than falling back to
        ' Main's x.
        Assert.Null(headed.GetValue(Nothing, "x"))
        ' SetValue with Nothing creates a headerless section holding x=2, while Main's x stays 1,
        ' so the two keys are separate.
        headed.SetValue(Nothing, "x", "2")
        Assert.Equal("2", headed.GetValue(Nothing, "x"))
        Assert.Equal("1", headed.GetValue("Main", "x"))
    End Sub

    <Fact>
    Public Sub LoadingOrSavingWithoutAFileThrows()
        ' Built without a path, so loading, or saving to an empty path, throws
        ' FileNotSpecifiedException instead of touching a file.
        Dim ini As New INIFile()
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.LoadFile())
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.SaveFile(""))
    End Sub

End Class

Public Class IniSettingsTests

    ''' <summary>
    ''' The shipped ValreTro.dll.ini (beside ValreTro.dll) lists DemoApp; it is merged into the
    ''' installed list through the kernel32 stand-in.
    ''' </summary>
    <Fact>
    Public Sub MergesShippedProgramsIntoTheInstalledList()
        ' Prepare deletes any installed ini, and the Finally below deletes it again, so other
        ' tests never see the file this one writes.
        Prepare()
        Try
            ' The installed list has one program, OtherApp, with a current timestamp, and DemoApp
            ' is not listed, so the merge has to append it.
            File.WriteAllText(InstalledIniFile, "[UpdateApps]" & vbLf & "AppCount=1" & vbLf & "AppName1=OtherApp" & vbLf & "ProcessName1=Other" & vbLf & "Timestamp1=" & Now.ToString() & vbLf)
            Dim settings As New DradaNiaIniSettings()
            ' Worked merge: one installed entry plus DemoApp from the shipped file gives AppCount
            ' 2, with DemoApp at index 2 holding its VersionIniKey and a new timestamp.
            Assert.Equal("2", settings("UpdateApps", "AppCount"))
            ' The settings indexer ignores case in both the section and the key.
            Assert.Equal("OtherApp", settings("updateapps", "APPNAME1"))
            Assert.Equal("DemoApp", settings("UpdateApps", "AppName2"))
            Assert.Equal("Version", settings("UpdateApps", "VersionIniKey2"))
            Assert.NotEqual("", settings("UpdateApps", "Timestamp2"))

            ' A listed program whose entry is older than the shipped file is replaced.
            File.WriteAllText(InstalledIniFile, "[UpdateApps]" & vbLf & "AppCount=1" & vbLf & "AppName1=DemoApp" & vbLf & "ProcessName1=OldName" & vbLf & "Timestamp1=" & New Date(2000, 1, 1).ToString() & vbLf)
            settings = New DradaNiaIniSettings()
            ' Replacing keeps AppCount at 1; the process name takes the shipped value and the
            ' timestamp is renewed.
            Assert.Equal("1", settings("UpdateApps", "AppCount"))
            Assert.Equal("DemoApp", settings("UpdateApps", "ProcessName1"))
            Assert.True(CDate(settings("UpdateApps", "Timestamp1")) > New Date(2000, 1, 1))
        Finally
            File.Delete(InstalledIniFile)
        End Try
    End Sub

End Class

Public Class UpdateStoreTests

    <Fact>
    Public Sub PurgeDropsCanceledFailedAndInstalledUpdates()
        Prepare()
        ' Each call saves one PurgeApp update under a new GUID, so the six rows stay distinct
        ' while sharing the name used for lookup and cleanup.
        Dim add = Sub(download As DradaNiaUpdate.DOWNLOAD_STATE, install As DradaNiaUpdate.INSTALL_STATE)
                      Dim update As New DradaNiaUpdate("Program Update - PurgeApp", "PurgeApp", install, "1.0", "", "", Guid.NewGuid(), "none", "http://127.0.0.1/none", download, DradaNiaUpdate.DOWNLOAD_PRIORITY.DL_PRIORITY_HIGH, Date.MinValue)
                      Assert.True(update.Save())
                  End Sub
        add(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_CANCELLED, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY)
        add(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_ERROR, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY)
        add(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_ERROR)
        add(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_INSTALLED)
        add(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY)
        ' Still downloading, but its download job is gone: dropped after the rows above.
        add(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_TRANSFERRING, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY)
        Try
            ' Purge works on the process-wide store, which is one reason the assembly turns off
            ' parallel test runs.
            DradaNiaUpdates.Instance().Purge()
            Dim left() As DradaNiaUpdate = DradaNiaUpdates.Instance().GetUpdatesByProgramName("PurgeApp")
            ' Five of the six rows are dropped: the canceled download, the failed download, the
            ' failed install, the installed update and the transferring update with no job; only
            ' the ready one is left.
            Assert.Single(left)
            Assert.Equal(DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY, left(0).InstallState)
        Finally
            ' Cleanup runs in Finally, so rows left by a failed assertion do not leak into other
            ' tests that share the store.
            DeleteUpdates("PurgeApp")
        End Try
    End Sub

End Class

Public Class CatalogServiceTests

    <Fact>
    Public Sub LooksUpProgramsOnTheCatalogService()
        Prepare()
        ' An empty string from TestWebService means the catalog service answered without an error.
        Assert.Equal("", modMisc.TestWebService())
        Dim version As String = "", url As String = "", errorMessage As String = ""
        ' Version, URL and error message come back through ByRef arguments; the Boolean result
        ' tells whether the program was found.
        Assert.True(GetLatestOnlineProgramVersionAndUpdaterPath("DemoApp", version, url, errorMessage))
        Assert.Equal("2.0", version)
        ' Only the end of the URL is checked, because its host part carries the random port chosen
        ' in Prepare.
        Assert.EndsWith("/files/DemoAppSetup.exe", url)
        ' An unknown program gives False; the same ByRef variables are reused for it.
        Assert.False(GetLatestOnlineProgramVersionAndUpdaterPath("NoSuchApp", version, url, errorMessage))
    End Sub

End Class

Public Class InstallOutcomeTests

    ''' <summary>
    ''' The engine starts ZenmeLor.exe from beside ValreTro.dll and installs through it; the setup's
    ''' exit code decides the outcome.
    ''' </summary>
    <Fact>
    Public Sub SetupExitCodesGiveRestartOrCanceled()
        Prepare()
        Dim manager As New DradaNiaUpdateManager()
        Dim statuses As New List(Of String)
        ' An AutoResetEvent clears itself after each successful WaitOne, so one event can wait for
        ' both installs in turn.
        Dim ended As New AutoResetEvent(False)
        Dim restart As Boolean
        ' Each status is recorded as "program:status", so the checks below can match one program's
        ' outcome in a shared list.
        AddHandler manager.InstallationStatusChanged, Sub(programName, updateName, version, status) statuses.Add(programName & ":" & status)
        AddHandler manager.InstallationFinished, Sub(programName, restartRequired)
                                                     restart = restartRequired
                                                     ended.Set()
                                                 End Sub
        Try
            ' A setup that exits with 99 ends as "Needs Restart", and the finished event reports
            ' that a restart is required.
            AddReadyUpdate("RestartApp", SetupScript(99))
            manager.InstallUpdates("RestartApp")
            Assert.True(ended.WaitOne(60000))
            Assert.Contains("RestartApp:Needs Restart", statuses)
            Assert.True(restart)

            ' A setup that exits with 5 ends as "Canceled" instead.
            AddReadyUpdate("CancelApp", SetupScript(5))
            manager.InstallUpdates("CancelApp")
            Assert.True(ended.WaitOne(60000))
            Assert.Contains("CancelApp:Canceled", statuses)
        Finally
            DeleteUpdates("RestartApp")
            DeleteUpdates("CancelApp")
        End Try
    End Sub

    ''' <summary>
    ''' A run that installs nothing still ends with its event, and Installing is False after it.
    ''' </summary>
    <Fact>
    Public Sub ARunThatCannotInstallStillEnds()
        Prepare()
        Dim manager As New DradaNiaUpdateManager()
        Dim ended As New AutoResetEvent(False)
        Dim canceled As New AutoResetEvent(False)
        AddHandler manager.InstallationFinished, Sub(programName, restartRequired) ended.Set()
        AddHandler manager.InsatallationCanceled, Sub(programName) canceled.Set()
        Dim host As String = Path.Combine(OutputFolder, "ZenmeLor.exe")
        Try
            ' No stored updates for the program.
            manager.InstallUpdates("NoUpdatesApp")
            ' Even with nothing to install, InstallationFinished fires and Installing is reset.
            Assert.True(ended.WaitOne(60000))
            Assert.False(manager.Installing)

            ' No installer host.
            AddReadyUpdate("NoHostApp", SetupScript(0))
            ' With the host moved aside it cannot be started, so the run ends through
            ' InsatallationCanceled instead of InstallationFinished.
            File.Move(host, host & ".away")
            manager.InstallUpdates("NoHostApp")
            Assert.True(canceled.WaitOne(60000))
            Assert.False(manager.Installing)
            ' The host is put back before the next case; the Finally also puts it back if an
            ' assertion fails first.
            File.Move(host & ".away", host)

            ' A transferred download that can't be completed: its temporary file is gone.
            Dim localPath As String = Path.Combine(ConfigFolder, "UncompletableSetup.exe")
            Dim job As SharpBits.Base.BitsJob = New SharpBits.Base.BitsManager().CreateJob("Program Update - UncompletableApp", SharpBits.Base.JobType.Download)
            ' The file comes from the catalog's /files/ route, and the authority taken from the
            ' client endpoint keeps the random port.
            job.AddFile(modMisc.gwebSvc.Endpoint.Address.Uri.GetLeftPart(UriPartial.Authority) & "/files/DemoAppSetup.exe", localPath)
            job.Resume()
            ' Transferred means the data has arrived but the job has not yet been completed, which
            ' would write localPath.
            WaitUntil(Function() job.State = SharpBits.Base.JobState.Transferred)
            ' Without the .bitstmp file, completing the job cannot produce localPath, so the
            ' install step has no setup to run.
            File.Delete(localPath & ".bitstmp")
            ' This constructor takes the live job, so the engine has to complete it during
            ' InstallUpdates.
            Dim update As New DradaNiaUpdate("Program Update - UncompletableApp", "UncompletableApp", DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY, "2.0", "", "", localPath, "", job, Date.MinValue)
            update.Save()
            manager.InstallUpdates("UncompletableApp")
            Assert.True(ended.WaitOne(60000))
            Assert.False(manager.Installing)
        Finally
            If File.Exists(host & ".away") Then File.Move(host & ".away", host)
            DeleteUpdates("NoHostApp")
            DeleteUpdates("UncompletableApp")
        End Try
    End Sub

End Class
