Namespace DradaNiaUpdateInstallerInterfaces

    ''' <summary>
    ''' What the installer host (ZenmeLor.exe) publishes over TCP remoting for DradaNiaUpdate.Install.
    ''' Each call answers the setup's result: 0 installed; 2 or 5 canceled; 99 installed, restart
    ''' needed; anything else an error.
    ''' </summary>
    Public Interface IDradaNiaUpdateInstaller
        Function Install(ByVal setupFilePath As String, ByVal closeProcessName As String, ByVal closeAppTitleLike As String) As Integer
        Function Install(ByVal setupFilePath As String, ByVal closeProcessName As String, ByVal closeAppTitleLike As String, ByVal programIniFile As String, ByVal versionIniSection As String, ByVal versionIniKey As String, ByVal version As String) As Integer
    End Interface

End Namespace
