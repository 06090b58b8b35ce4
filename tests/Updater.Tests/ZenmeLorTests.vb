Imports System.IO
Imports ValreTro
Imports ValreTro.DradaNiaUpdateInstallerInterfaces
Imports Xunit

Public Class InstallerHostTests

    <Fact>
    Public Sub PublishesTheInstallerOnTheHighestFreePortAndStoresIt()
        Prepare()
        ' Clearing the stored port means the wait below succeeds only when this host run writes
        ' its own port.
        SaveSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", "")
        Using host As Process = Process.Start(New ProcessStartInfo(Path.Combine(OutputFolder, "ZenmeLor.exe")) With {.UseShellExecute = False})
            Try
                WaitUntil(Function() GetSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", "") <> "")
                Dim port As Integer = CInt(GetSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", ""))
                ' The stored port must fall in the dynamic range 49152 to 65535.
                Assert.InRange(port, 49152, 65535)
                ' The call goes through the remoting channel registered in Prepare, and Install
                ' returns the setup's exit code, here 99.
                Dim installer = CType(Activator.GetObject(GetType(IDradaNiaUpdateInstaller), "tcp://localhost:" & port & "/DradaNiaUpdateInstaller"), IDradaNiaUpdateInstaller)
                Assert.Equal(99, installer.Install(SetupScript(99), "", ""))
            Finally
                ' The host is killed in Finally, so it never outlives the test.
                host.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub InstallClosesTheProgramRunsTheSetupAndWritesTheVersion()
        Prepare()
        Dim programPath As String = Path.Combine(ConfigFolder, "TestProgram")
        ' A copy of /bin/sleep named TestProgram gives a running process that Install can find by
        ' name.
        File.Copy("/bin/sleep", programPath, True)
        Process.Start("chmod", "+x """ & programPath & """").WaitForExit()
        Dim setupPath As String = Path.Combine(ConfigFolder, "TestSetup.exe")
        File.Copy(Path.Combine(OutputFolder, "Setup.exe"), setupPath, True)
        Dim iniPath As String = Path.Combine(ConfigFolder, "TestProgram.ini")
        File.WriteAllText(iniPath, "[Program]" & vbLf & "Version=1.0" & vbLf)

        ' The program runs under a shell of its own, as a user's program is no child of the host.
        Using shell As Process = Process.Start("/bin/sh", "-c '""" & programPath & """ 300 & wait'")
            ' The program must be visible by name before Install runs, or there would be nothing
            ' to close.
            WaitUntil(Function() Process.GetProcessesByName("TestProgram").Any())
            Dim result As Integer = New ZenmeLor.DradaNiaUpdateInstaller.DradaNiaUpdateInstaller().Install(setupPath, "TestProgram", "", iniPath, "Program", "Version", "3.0")
            Assert.Equal(0, result)
            ' Install returns only after every TestProgram process is gone.
            Assert.False(Process.GetProcessesByName("TestProgram").Any())
        End Using
        ' The copied Setup.exe leaves a .log file beside itself, which shows the setup really ran.
        Assert.True(File.Exists(setupPath & ".log"))
        ' The new version is written to the given ini file, section and key.
        Assert.Equal("3.0", INIFile.GetValue("Program", "Version", iniPath))
    End Sub

End Class
