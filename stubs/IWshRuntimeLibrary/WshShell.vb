' Stand-in for IWshRuntimeLibrary, the COM interop of Windows Script Host, which can't be had here.
' It holds only what PrivaRex calls to make its Startup shortcut, and writes the shortcut as a small
' text file at the shortcut's path holding its target, working folder and description.
Imports System.IO

Public Interface IWshShortcut
    Property TargetPath As String
    Property WorkingDirectory As String
    Property Description As String
    Sub Save()
End Interface

Public Class WshShellClass
    Public Function CreateShortcut(ByVal pathLink As String) As Object
        Return New WshShortcut(pathLink)
    End Function
End Class

Friend Class WshShortcut
    Implements IWshShortcut

    Private ReadOnly _pathLink As String

    Public Sub New(ByVal pathLink As String)
        _pathLink = pathLink
    End Sub

    Public Property TargetPath As String Implements IWshShortcut.TargetPath
    Public Property WorkingDirectory As String Implements IWshShortcut.WorkingDirectory
    Public Property Description As String Implements IWshShortcut.Description

    Public Sub Save() Implements IWshShortcut.Save
        File.WriteAllLines(_pathLink, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "Description=" & Description})
    End Sub
End Class
