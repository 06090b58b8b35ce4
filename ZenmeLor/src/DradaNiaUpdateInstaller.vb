Imports ValreTro
Imports ValreTro.DradaNiaUpdateInstallerInterfaces

Namespace DradaNiaUpdateInstaller

    ''' <summary>
    ''' Published by AppContent over TCP remoting (SingleCall) for DradaNiaUpdate.Install: closes the
    ''' program being updated, runs the downloaded setup and answers with the setup's exit code.
    ''' </summary>
    Public Class DradaNiaUpdateInstaller
        Inherits MarshalByRefObject
        Implements IDradaNiaUpdateInstaller

        ''' <summary>
        ''' When the program can't be closed nothing is installed and 2 (canceled) is answered, so
        ''' that the next run retries the update.
        ''' </summary>
        Public Function Install(ByVal setupFilePath As String, ByVal closeProcessName As String, ByVal closeAppTitleLike As String) As Integer Implements IDradaNiaUpdateInstaller.Install
            Dim closed As Boolean = True
            If closeProcessName.Length > 0 Then
                closed = modMisc.CloseProcessName(closeProcessName)
            ElseIf closeAppTitleLike.Length > 0 Then
                closed = modMisc.CloseWindowLike(closeAppTitleLike)
            End If
            If Not closed Then Return 2

            Using setup As Process = Process.Start(New ProcessStartInfo(setupFilePath) With {.UseShellExecute = False})
                setup.WaitForExit()
                Return setup.ExitCode
            End Using
        End Function

        ''' <summary>
        ''' After a successful install (0, or 99 with a restart needed) the new version is written into
        ''' the program's ini.
        ''' </summary>
        Public Function Install(ByVal setupFilePath As String, ByVal closeProcessName As String, ByVal closeAppTitleLike As String, ByVal programIniFile As String, ByVal versionIniSection As String, ByVal versionIniKey As String, ByVal version As String) As Integer Implements IDradaNiaUpdateInstaller.Install
            Dim result As Integer = Install(setupFilePath, closeProcessName, closeAppTitleLike)
            If result = 0 OrElse result = 99 Then
                INIFile.SetValue(versionIniSection, versionIniKey, version, programIniFile)
            End If
            Return result
        End Function

    End Class

End Namespace
