Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

#Region "DradaNiaIniSettings"
''' <summary>
''' Reads keys from the shared ini under CommonApplicationData, and on construction first merges
''' into it the entries of the ini that ships beside the library.
''' </summary>
Public Class DradaNiaIniSettings
    ''' <summary>
    ''' Writes one key of a section; Win32 creates the file, section and key if they are missing.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)> _
    Private Shared Function WritePrivateProfileString(ByVal lpAppName As String, _
    ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    End Function


    ''' <summary>
    ''' Returns the number of characters copied, without the terminating null, so a missing key with
    ''' the default "" gives 0.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)> _
    Private Shared Function GetPrivateProfileString(ByVal lpAppName As String, _
    ByVal lpKeyName As String, ByVal lpDefault As String, _
    ByVal lpReturnedString As StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    End Function

    ''' <summary>
    ''' Set only in the constructor, to the same installed path that ReconcileIniFiles writes; Item
    ''' reads from nowhere else.
    ''' </summary>
    Private _iniFile As String

    ''' <summary>
    ''' Returns "" for a missing key, an empty value or any exception. The 500-character buffer
    ''' includes the null, so a longer value comes back cut to 499 characters.
    ''' </summary>
    Private Function ReadIni(ByVal iniFile As String, ByVal Section As String, ByVal Key As String) As String
        Dim value As String = ""
        Try
            Dim value_length As Int32
            Dim sb As New StringBuilder(500)
            value_length = GetPrivateProfileString(Section, Key, "", sb, sb.Capacity, iniFile)
            ' A missing key and an empty value both give 0 here, so callers cannot tell them
            ' apart.
            If value_length > 0 Then
                value = sb.ToString
            End If
        Catch oEx As Exception

        End Try
        Return value
    End Function

    ''' <summary>
    ''' Indexed by section and key, for example obj("UpdateApps", "AppCount").
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal section As String, ByVal key As String) As String
        Get
            Return ReadIni(_iniFile, section, key)
        End Get
    End Property

    ''' <summary>
    ''' There are four cases. If both files exist, bundled apps are merged into the installed file.
    ''' If only the bundled file exists, it is copied and stamped. If only the installed file
    ''' exists, or neither does, nothing changes.
    ''' </summary>
    Private Sub ReconcileIniFiles()
        ' The bundled ini is named after the full path of the assembly that defines
        ' DradaNiaUpdateManager, with ".ini" appended.
        Dim iniFile As String = System.Reflection.Assembly.GetAssembly(GetType(DradaNiaUpdateManager)).Location & ".ini"
        Dim installedIniFile As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CyveBex\ValreTro.dll.ini")
        Dim iniFileAppCount As Integer
        Dim installedIniFileAppCount As Integer
        Dim i As Integer
        Dim j As Integer
        Dim tmpTimestamp As String
        Dim tmpInstalledAppName As String
        Dim tmpInstalledProcessName As String
        Dim tmpProcessName As String
        Dim tmpInstalledAppTitleLike As String
        Dim tmpAppTitleLike As String
        Dim tmpInstalledTimestamp As String
        Dim tmpInstalledAppCount As String
        Dim tmpAppCount As String
        Dim appNameMatch As Boolean = False
        Dim replaceSection As Boolean = False
        Dim tmpTimestamp1 As String
        Dim tmpApp1Name As String
        Dim tmpApp1IniFile As String
        Dim tmpApp1VersionIniSection As String
        Dim tmpApp1VersionIniKey As String
        Dim tmpApp1IniCatalogsSection As String

        If File.Exists(installedIniFile) Then
            If File.Exists(iniFile) Then
                Try
                    Dim iniInfo As New FileInfo(iniFile)

                    ' An installed file with no AppCount is treated as empty and is overwritten by
                    ' the bundled one in the Else branch.
                    tmpInstalledAppCount = ReadIni(installedIniFile, "UpdateApps", "AppCount")
                    If tmpInstalledAppCount.Length > 0 Then
                        tmpAppCount = ReadIni(iniFile, "UpdateApps", "AppCount")
                        ' CInt throws on an empty or non-numeric count. The Catch below then ends
                        ' the merge, and any keys already written stay written.
                        installedIniFileAppCount = CInt(tmpInstalledAppCount)
                        iniFileAppCount = CInt(tmpAppCount)
                        For i = 1 To iniFileAppCount
                            appNameMatch = False
                            replaceSection = False
                            ' Assigning Now to a String formats it in the current culture; CDate
                            ' further down parses it back in the same culture.
                            tmpTimestamp1 = Now
                            tmpApp1Name = ReadIni(iniFile, "UpdateApps", "AppName" & i.ToString)
                            tmpProcessName = ReadIni(iniFile, "UpdateApps", "ProcessName" & i.ToString)
                            tmpAppTitleLike = ReadIni(iniFile, "UpdateApps", "AppTitleLike" & i.ToString)
                            tmpApp1IniFile = ReadIni(iniFile, "UpdateApps", "IniFile" & i.ToString)
                            tmpApp1VersionIniSection = ReadIni(iniFile, "UpdateApps", "VersionIniSection" & i.ToString)
                            tmpApp1VersionIniKey = ReadIni(iniFile, "UpdateApps", "VersionIniKey" & i.ToString)
                            tmpApp1IniCatalogsSection = ReadIni(iniFile, "UpdateApps", "IniCatalogsSection" & i.ToString)
                            ' The first installed entry that matches wins. For example, bundled
                            ' ProcessName "p" with AppName "a" matches an installed entry with
                            ' ProcessName "p" and an empty AppName.
                            For j = 1 To installedIniFileAppCount
                                tmpInstalledAppName = ReadIni(installedIniFile, "UpdateApps", "AppName" & j.ToString)
                                tmpInstalledProcessName = ReadIni(installedIniFile, "UpdateApps", "ProcessName" & j.ToString)
                                tmpInstalledAppTitleLike = ReadIni(installedIniFile, "UpdateApps", "AppTitleLike" & j.ToString)
                                ' When both process names are present and equal, app names decide
                                ' only if both are set. If they differ, there is no match and
                                ' titles are not compared.
                                If tmpProcessName.Length > 0 And tmpInstalledProcessName.Length > 0 And tmpProcessName = tmpInstalledProcessName Then
                                    If tmpInstalledAppName.Length > 0 And tmpApp1Name.Length > 0 Then
                                        If tmpInstalledAppName = tmpApp1Name Then
                                            appNameMatch = True
                                        End If
                                    Else
                                        appNameMatch = True
                                    End If
                                ElseIf tmpInstalledAppName.Length > 0 And tmpApp1Name.Length > 0 And tmpInstalledAppName = tmpApp1Name Then
                                    appNameMatch = True
                                ElseIf tmpInstalledAppTitleLike.Length > 0 And tmpAppTitleLike.Length > 0 And tmpAppTitleLike = tmpInstalledAppTitleLike Then
                                    appNameMatch = True
                                End If


                                ' The entry is rewritten only when its timestamp is missing or
                                ' older than the bundled file's last write time. A newer stamp
                                ' means this bundled file was already merged.
                                If appNameMatch Then
                                    tmpInstalledTimestamp = ReadIni(installedIniFile, "UpdateApps", "Timestamp" & j.ToString)
                                    If tmpInstalledTimestamp.Length = 0 Then
                                        replaceSection = True
                                    ElseIf CDate(tmpInstalledTimestamp) < iniInfo.LastWriteTime Then
                                        replaceSection = True
                                    End If
                                    ' Leaving the loop keeps j at the matched index, which the
                                    ' writes below use.
                                    Exit For
                                End If
                            Next

                            ' An unmatched bundled app is appended as entry AppCount+1, and the
                            ' new count is stored first.
                            If Not appNameMatch Then
                                replaceSection = True
                                installedIniFileAppCount += 1
                                j = installedIniFileAppCount
                                WritePrivateProfileString("UpdateApps", "AppCount", installedIniFileAppCount.ToString, installedIniFile)
                            End If

                            ' All eight keys of entry j are written, and Timestamp is set to now,
                            ' so the next run skips the entry unless the bundled file changes
                            ' again.
                            If replaceSection Then
                                WritePrivateProfileString("UpdateApps", "AppName" & j.ToString, tmpApp1Name, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "ProcessName" & j.ToString, tmpProcessName, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "AppTitleLike" & j.ToString, tmpAppTitleLike, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "IniFile" & j.ToString, tmpApp1IniFile, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "VersionIniSection" & j.ToString, tmpApp1VersionIniSection, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "VersionIniKey" & j.ToString, tmpApp1VersionIniKey, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "IniCatalogsSection" & j.ToString, tmpApp1IniCatalogsSection, installedIniFile)
                                WritePrivateProfileString("UpdateApps", "Timestamp" & j.ToString, tmpTimestamp1.ToString, installedIniFile)
                            End If
                        Next
                    Else
                        ' The copy brings every key over. Each entry then gets the same Now stamp
                        ' so that later merges can compare against it.
                        tmpTimestamp = Now
                        File.Copy(iniFile, installedIniFile, True)
                        tmpAppCount = ReadIni(iniFile, "UpdateApps", "AppCount")
                        iniFileAppCount = CInt(tmpAppCount)
                        For i = 1 To iniFileAppCount
                            WritePrivateProfileString("UpdateApps", "Timestamp" & i.ToString, tmpTimestamp.ToString, installedIniFile)
                        Next
                    End If
                Catch oEx As Exception

                End Try
            End If
        ElseIf File.Exists(iniFile) Then
            ' This branch has no Try, so an empty AppCount or a failed copy raises its exception
            ' to the constructor.
            tmpTimestamp = Now
            File.Copy(iniFile, installedIniFile, True)
            tmpAppCount = ReadIni(iniFile, "UpdateApps", "AppCount")
            iniFileAppCount = CInt(tmpAppCount)
            For i = 1 To iniFileAppCount
                WritePrivateProfileString("UpdateApps", "Timestamp" & i.ToString, tmpTimestamp.ToString, installedIniFile)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The merge runs during construction, so every Item read sees the reconciled file.
    ''' </summary>
    Public Sub New()
        _iniFile = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CyveBex\ValreTro.dll.ini")
        ReconcileIniFiles()
    End Sub

End Class
#End Region
