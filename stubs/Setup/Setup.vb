' Stand-in for a program's setup (a Windows installer), which can't run here. It does only a setup's
' outward part: it records that it ran, with its switches, in a .log file beside itself, and exits
' with 0 (installed). The catalog web service stand-in serves it as a program's setup.
Imports System.IO

Module Setup
    Function Main(ByVal args() As String) As Integer
        Dim exePath As String = Reflection.Assembly.GetExecutingAssembly().Location
        File.AppendAllText(exePath & ".log", Now.ToString("s") & " ran " & String.Join(" ", args) & Environment.NewLine)
        Return 0
    End Function
End Module
