Imports System.Runtime.Remoting
Module MainModule
    Public Sub Main()
        '   Exit if another instance is running
        Dim sysName As String = Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName
        ' GetProcessesByName expects the bare name, so the file extension is stripped first.
        Dim procName As String = IO.Path.GetFileNameWithoutExtension(sysName)
        Dim runningProcs() As Process = Process.GetProcessesByName(procName)
        ' The returned list includes this process itself, so only a count above one means another
        ' copy is running.
        If runningProcs.Length > 1 Then
            Exit Sub
        End If
        Application.Run(New AppContent())
    End Sub
End Module
