' Helpers for an updater: they keep update records as an XML-backed DataSet under the user's
' application-data folder, close running programs by window title or process name, ask a SOAP
' catalog service for the latest program and catalog versions and installer paths, compare dotted
' version strings, expand a leading %folder% token in paths, and write to the Windows event log.
' LoadUpdatesDataSet runs through VerifyFolder, and when the file is missing it seeds it with
' CreateUpdatesDataSet and SaveUpdatesDataSet before reading it back. The online functions share
' the module-level gwebSvc proxy and recreate it whenever it is Nothing or faulted. Many functions
' report failure as False, an empty string or a message instead of throwing.
Imports System.IO
Imports System.Diagnostics
Imports System.ServiceModel

Module modMisc

    ''' <summary>
    ''' Load and Save both join this name to AppDataFolder, so they always read and write the same
    ''' file.
    ''' </summary>
    Const XMLFileName = "DradaNiaUpdates.xml"

    Public gstrCurrentInstallIDString As String
    Public gblnChecking As Boolean
    ''' <summary>
    ''' This proxy is created on first use from the "DradaNiaCatSvcSoap" endpoint configuration and
    ''' is then reused by every online call.
    ''' </summary>
    Public gwebSvc As DradaNiaCatSvcRef.DradaNiaCatSvcSoapClient

    ''' <summary>
    ''' Builds an empty DataSet with one table keyed on the GUID column. Because that column is the
    ''' primary key, adding a row whose GUID is null or already present throws. The state and
    ''' priority columns are typed Byte, so they accept only 0 to 255. Callers reach the table by
    ''' index 0, not by name.
    ''' </summary>
    Friend Function CreateUpdatesDataSet() As DataSet

        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim dcol(0) As DataColumn, idcol As DataColumn

        'add primary key
        idcol = dt.Columns.Add("GUID", GetType(Guid))
        ' DataTable.PrimaryKey takes an array of columns, so the single key column goes into a
        ' one-element array.
        dcol(0) = idcol
        dt.Columns.Add("UpdateName", GetType(String))
        dt.Columns.Add("ProgramName", GetType(String))
        dt.Columns.Add("LocalFilePath", GetType(String))
        dt.Columns.Add("RemoteFilePath", GetType(String))
        dt.Columns.Add("DownloadState", GetType(Byte))
        dt.Columns.Add("DownloadPriority", GetType(Byte))
        dt.Columns.Add("InstallState", GetType(Byte))
        dt.Columns.Add("Version", GetType(String))
        dt.Columns.Add("CloseBeforeInstallAppTitleLike", GetType(String))
        dt.Columns.Add("CloseBeforeInstallProcessName", GetType(String))
        ' This is the last column. LoadUpdatesDataSet adds it to files that were written without
        ' it.
        dt.Columns.Add("InstallStartDate", GetType(Date)) '1.0.0.5

        'set primary key
        dt.PrimaryKey = dcol
        ds.Tables.Add(dt)

        Return ds

    End Function

    ''' <summary>
    ''' Returns the roaming application-data folder combined with a fixed subfolder. If building the
    ''' path throws, it returns an empty string.
    ''' </summary>
    Friend Function AppDataFolder() As String

        Try
            'app folder for updates data
            AppDataFolder = Path.Combine( _
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), _
                "CyveBex\DradaNiaUpdt")
        Catch ex As Exception
            AppDataFolder = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the updates folder already exists or has just been created.
    ''' </summary>
    Friend Function CreateAppDataFolder() As Boolean

        Try
            Dim fp As String
            'app folder for update data
            fp = AppDataFolder()
            CreateAppDataFolder = VerifyFolder(fp)
        Catch ex As Exception
            CreateAppDataFolder = False
        End Try

    End Function

    ''' <summary>
    ''' DirectoryInfo.Create also creates any missing parent folders. An empty or invalid path
    ''' throws inside the Try, so the result is False.
    ''' </summary>
    Friend Function VerifyFolder(ByVal folderPath As String) As Boolean

        Try
            Dim di As DirectoryInfo
            'verify folder
            di = New DirectoryInfo(folderPath)
            If Not di.Exists Then
                di.Create()
            End If
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills the caller's DataSet from the XML file and returns whether that worked. If the file is
    ''' missing, an empty schema-bearing file is written first and then read, so the columns and
    ''' primary key always come from the file.
    ''' </summary>
    Friend Function LoadUpdatesDataSet(ByVal ds As DataSet) As Boolean

        Dim fp As String
        Dim filePath As String

        fp = AppDataFolder()
        If VerifyFolder(fp) Then
            filePath = fp & "\" & XMLFileName
            Try
                ' Clear removes rows but keeps tables and columns. After a failed read the
                ' caller's DataSet may be left empty.
                ds.Clear()
                Dim fi As New FileInfo(filePath)
                If fi.Exists Then
                    ds.ReadXml(filePath)
                Else
                    'add empty updates dataset to filepath
                    Dim dsu As DataSet = CreateUpdatesDataSet()
                    ' When the seed file cannot be written, False is returned before any read is
                    ' tried.
                    If SaveUpdatesDataSet(dsu) Then
                        ds.ReadXml(filePath)
                    Else
                        Return False
                    End If
                End If
                ' Files saved before this column existed lack it, so it is added to keep later
                ' code that sets it working. If the file held no table, Tables(0) throws and the
                ' Catch returns False.
                If Not ds.Tables(0).Columns.Contains("InstallStartDate") Then '1.0.0.5
                    ds.Tables(0).Columns.Add("InstallStartDate", GetType(Date))
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' WriteSchema stores column types and the primary key alongside the rows, so
    ''' LoadUpdatesDataSet restores the same structure. This function does not create the folder, so
    ''' it returns False when the folder is absent.
    ''' </summary>
    Friend Function SaveUpdatesDataSet(ByVal ds As DataSet) As Boolean

        Dim fp As String
        Dim filePath As String

        fp = AppDataFolder()
        filePath = fp & "\" & XMLFileName
        Try
            ds.WriteXml(filePath, XmlWriteMode.WriteSchema)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the main window handle of the first process whose window title contains
    ''' partialTitle, compared case-insensitively in the current culture, or IntPtr.Zero when
    ''' nothing matches. An empty partialTitle matches the first process enumerated, because IndexOf
    ''' of an empty string returns 0.
    ''' </summary>
    Function GetWindowHandle(ByVal partialTitle As String) As IntPtr

        Dim p As Process

        For Each p In Process.GetProcesses()
            If p.MainWindowTitle.IndexOf(partialTitle, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                Return p.MainWindowHandle
            End If
        Next

        Return IntPtr.Zero

    End Function

    ''' <summary>
    ''' Only the first process whose title matches is handled. CloseMainWindow asks the window to
    ''' close and does not kill the process, so a program that shows a prompt can keep running until
    ''' the timeout, which is 60000 ms (one minute) by default.
    ''' </summary>
    Public Function CloseWindowLike(ByVal partialTitle As String, Optional ByVal timeoutInMilliseconds As Integer = 60000) As Boolean

        Dim p As Process
        Dim blnCtrlDone As Boolean = True
        Dim blnClosed As Boolean = False

        For Each p In Process.GetProcesses()
            If p.MainWindowTitle.IndexOf(partialTitle, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                If Not p.EnableRaisingEvents Then
                    p.EnableRaisingEvents = True
                End If
                p.CloseMainWindow()
                ' The outcome depends only on whether the process exited within the timeout, not
                ' on what CloseMainWindow returned.
                blnCtrlDone = WaitForProcessExit(p, timeoutInMilliseconds)
                blnClosed = blnCtrlDone
                Exit For
            End If
        Next

        If blnClosed Then
            WriteToEventLog("Window with title like '*" & partialTitle & "*'  closed")
        Else
            WriteToEventLog("Unable to close window with title like '*" & partialTitle & "*'", , EventLogEntryType.Warning)
        End If

        ' When no window matches, the warning is logged but True is still returned, because
        ' blnCtrlDone keeps its starting value. Otherwise the result is whether the process exited
        ' within the timeout, whatever CloseMainWindow answered.
        Return blnCtrlDone

    End Function

    ''' <summary>
    ''' Matches by name without case. Given "app.exe", strBaseName is "app", so a process whose
    ''' ProcessName is "app" (no dot) matches. A process name that itself contains a dot is compared
    ''' with the full processName instead. Like CloseWindowLike, it returns True when no process
    ''' matches and logs a warning in that case.
    ''' </summary>
    Public Function CloseProcessName(ByVal processName As String, Optional ByVal timeoutInMilliseconds As Integer = 60000) As Boolean

        Dim p As Process
        Dim i As Integer
        Dim strProcName As String
        Dim strBaseName As String
        Dim strTargetName As String
        Dim blnClosed As Boolean
        Dim blnCtrlDone As Boolean = True

        blnClosed = False

        'check if processName includes an extension
        i = InStrRev(processName, ".")
        ' InStrRev is 1-based and returns 0 when there is no dot, so Left(processName, i - 1)
        ' keeps everything before the last dot.
        If i > 0 Then
            'process name includes an extension. Compare to process's main module file name
            strBaseName = Left(processName, i - 1)
        Else
            'process name doesn't include an extension. Compare to process's base name
            strBaseName = processName
        End If

        For Each p In Process.GetProcesses()
            ' Mono reads a process's name only when asked, and throws for one that has ended since
            ' the list was taken.
            Try
                strProcName = p.ProcessName
            Catch ex As InvalidOperationException
                Continue For
            End Try
            ' InStr is 1-based as well. Any dot in the process's own name selects comparison
            ' against the full processName.
            i = InStr(strProcName, ".")
            If i > 0 Then
                'process name includes an extension.
                'compare to name with extension
                strTargetName = processName
            Else
                'process name doesn't include an extension. Compare to name without extension
                strTargetName = strBaseName
            End If
            ' ToUpper on both sides makes the comparison case-insensitive. Like CloseWindowLike,
            ' only the first match is closed before the loop exits.
            If strProcName.ToUpper = strTargetName.ToUpper Then
                If Not p.EnableRaisingEvents Then
                    p.EnableRaisingEvents = True
                End If
                p.CloseMainWindow()
                blnCtrlDone = WaitForProcessExit(p, timeoutInMilliseconds)
                blnClosed = blnCtrlDone
                Exit For
            End If
        Next

        If blnClosed Then
            WriteToEventLog("Process named " & processName & " closed")
        Else
            WriteToEventLog("Unable to close process named " & processName, , EventLogEntryType.Warning)
        End If

        Return blnCtrlDone

    End Function

    ''' <summary>
    ''' Under Mono, WaitForExit answers False at once for a process that this one did not start, so
    ''' HasExited is polled until the timeout instead.
    ''' </summary>
    Private Function WaitForProcessExit(ByVal p As Process, ByVal timeoutInMilliseconds As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Polls every 100 ms, so the default 60000 ms timeout means about 600 checks. The elapsed
        ' time is checked before sleeping, which lets the wait run up to about 100 ms past the
        ' timeout. A process that has already exited returns True even with a timeout of zero.
        Do Until p.HasExited
            If watch.ElapsedMilliseconds > timeoutInMilliseconds Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Returns the file's FileVersion resource string, which can be Nothing for a file without
    ''' version information. A missing file makes GetVersionInfo throw FileNotFoundException, and
    ''' that exception reaches the caller.
    ''' </summary>
    Public Function FileVersion(ByVal filePath As String) As String

        Dim vi As FileVersionInfo
        vi = FileVersionInfo.GetVersionInfo(filePath)
        Return vi.FileVersion

    End Function

    ''' <summary>
    ''' GetEnvironmentVariable returns Nothing when SystemRoot is not defined, so the result can be
    ''' Nothing as well as a path. The preset empty string is kept only if reading the variable
    ''' throws.
    ''' </summary>
    Public Function SystemDirectory() As String

        On Error Resume Next
        SystemDirectory = ""
        SystemDirectory = Environment.GetEnvironmentVariable("SystemRoot")

    End Function

    ''' <summary>
    ''' An INIFile object passed in takes precedence over filePath. Otherwise the file at filePath
    ''' is loaded for this one lookup. The result is an empty string when neither is given, when
    ''' FindKey returns Nothing, or when anything throws.
    ''' </summary>
    Public Function ReadIniFileSetting(ByVal sectionName As String, ByVal keyName As String, Optional ByVal filePath As String = "", Optional ByVal ini As INIFile = Nothing) As String

        Dim k As Key

        ReadIniFileSetting = ""
        Try
            If Not ini Is Nothing Then
                k = ini.FindKey(sectionName, keyName)
                If Not k Is Nothing Then
                    ReadIniFileSetting = k.Value
                End If
            ElseIf filePath.Length > 0 Then
                ini = New INIFile(filePath)
                k = ini.FindKey(sectionName, keyName)
                If Not k Is Nothing Then
                    ReadIniFileSetting = k.Value
                End If
            End If
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Asks for the catalog version under manufacturerName(0) and falls back to manufacturerName(1)
    ''' when that version is empty. The installer is then fetched under whichever name produced the
    ''' version. version and updaterPath are set only on success, and errorMessage only when an
    ''' exception is caught.
    ''' </summary>
    Public Function GetLatestOnlineCatalogVersionAndUpdaterPath(ByVal manufacturerName() As String, ByVal iniFileName As String, ByRef version As String, ByRef updaterPath() As String, ByRef errorMessage As String) As Boolean

        Dim strVer As String
        Dim strUpd() As String
        Dim i As Integer

        Try

            ' A faulted WCF channel cannot be reused, so the shared proxy is rebuilt from the
            ' named endpoint configuration before any call.
            If gwebSvc Is Nothing OrElse gwebSvc.State = CommunicationState.Faulted Then
                gwebSvc = New DradaNiaCatSvcRef.DradaNiaCatSvcSoapClient("DradaNiaCatSvcSoap")
            End If

            ' A one-element array reaching the fallback, or a Nothing version, throws an exception
            ' that the Catch turns into False with a logged message.
            strVer = gwebSvc.LatestCatalogVersion(manufacturerName(0), iniFileName)
            i = 0
            If strVer.Length = 0 Then
                strVer = gwebSvc.LatestCatalogVersion(manufacturerName(1), iniFileName)
                i = 1
            End If
            'verify version
            If strVer.Length > 0 Then
                'version found
                'get updater
                strUpd = gwebSvc.LatestCatalogInstaller(manufacturerName(i), iniFileName)
                ' Only the first element of the returned array is checked. An empty first path
                ' counts as no installer even if later elements are filled.
                If strUpd(0).Length = 0 Then
                    'updater not found
                    Return False
                Else
                    version = strVer
                    updaterPath = strUpd
                    Return True
                End If
            Else
                'version not found
                Return False
            End If

        Catch ex As Exception
            errorMessage = "Unable to get online catalog updater info: " & ex.Message
            WriteToEventLog(errorMessage, , EventLogEntryType.Warning)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works like the catalog lookup but with a single program name and a single updater path. The
    ''' ByRef outputs are changed only on success or, for errorMessage, on an exception.
    ''' </summary>
    Public Function GetLatestOnlineProgramVersionAndUpdaterPath(ByVal programName As String, ByRef version As String, ByRef updaterPath As String, ByRef errorMessage As String) As Boolean

        Dim strVer As String
        Dim strUpd As String

        Try

            If gwebSvc Is Nothing OrElse gwebSvc.State = CommunicationState.Faulted Then
                gwebSvc = New DradaNiaCatSvcRef.DradaNiaCatSvcSoapClient("DradaNiaCatSvcSoap")
            End If

            ' The service answers an empty string when it has no version, and that leads to False
            ' without errorMessage being set.
            strVer = gwebSvc.LatestProgramVersion(programName)
            'verify version
            If strVer.Length > 0 Then
                'version found
                'get updater
                strUpd = gwebSvc.LatestProgramUpdater(programName)
                If strUpd.Length = 0 Then
                    'updater not found
                    Return False
                Else
                    version = strVer
                    updaterPath = strUpd
                    Return True
                End If
            Else
                'version not found
                Return False
            End If

        Catch ex As Exception
            errorMessage = "Unable to get online program updater info: " & ex.Message
            WriteToEventLog(errorMessage, , EventLogEntryType.Warning)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' An empty return means the Test call succeeded. Any failure, including a timeout, comes back
    ''' as message text rather than an exception.
    ''' </summary>
    Public Function TestWebService() As String

        'Test web service
        Try
            'create service proxy
            If gwebSvc Is Nothing OrElse gwebSvc.State = CommunicationState.Faulted Then
                gwebSvc = New DradaNiaCatSvcRef.DradaNiaCatSvcSoapClient("DradaNiaCatSvcSoap")
            End If
            ' The binding belongs to the shared proxy's endpoint, so this 15-second send timeout
            ' is set on the same object that the later online calls use.
            gwebSvc.Endpoint.Binding.SendTimeout = New TimeSpan(0, 0, 15)
            gwebSvc.Test()
            Return ""
        Catch ex As Exception
            Return "Web service test failure: " & ex.Message
        End Try

    End Function

    Public Function IsVersionNewer(ByVal latestVersion As String, ByVal currentVersion As String) As Boolean

        Dim varLatestVer As String()
        Dim varCurrVer As String()
        Dim intMaxLen As Integer
        Dim i As Integer
        Dim j As Integer
        Dim intLatestPart As Integer
        Dim intCurrPart As Integer

        IsVersionNewer = False
        If latestVersion.Length > 0 AndAlso currentVersion.Length > 0 Then
            varLatestVer = Split(latestVersion, ".")
            varCurrVer = Split(currentVersion, ".")
            intMaxLen = varLatestVer.Count
            ' Limiting the loop to the shorter array keeps both indexes in range.
            If varCurrVer.Count < intMaxLen Then
                intMaxLen = varCurrVer.Count
            End If
            For i = 0 To intMaxLen - 1
                ' Numeric comparison keeps "10" above "9", which a text comparison would put below
                ' it.
                If Integer.TryParse(varLatestVer(i), intLatestPart) AndAlso Integer.TryParse(varCurrVer(i), intCurrPart) Then
                    j = intLatestPart.CompareTo(intCurrPart)
                Else
                    ' In text mode "10a" against "9b" compares "1" with "9", so the latest version
                    ' counts as older.
                    j = StrComp(varLatestVer(i), varCurrVer(i), CompareMethod.Text)
                End If
                If j > 0 Then
                    IsVersionNewer = True
                    Exit For
                ElseIf j < 0 Then
                    Exit For
                End If
            Next
            ' Equal as far as both go: the one with more parts is the newer.
            If j = 0 AndAlso varLatestVer.Count > varCurrVer.Count Then IsVersionNewer = True
        End If

    End Function

    ''' <summary>
    ''' Expands only a token that starts at the very first character and ends at the next "%".
    ''' "%ApplicationData%\Sub\file.ini" becomes the roaming application-data path followed by
    ''' "\Sub\file.ini". Tokens not in the list below, such as "%TEMP%", and paths with no closing
    ''' "%" are returned unchanged.
    ''' </summary>
    Public Function ReplaceVariablesInPath(ByVal pathInput As String) As String

        Dim intPct1 As Integer = -1
        Dim intPct2 As Integer = -1
        Dim outPath As String = ""
        Dim sVar As String = ""
        Dim sUVar As String = ""
        Dim sFolder As String = ""
        Dim sSub As String = ""

        outPath = pathInput
        intPct1 = pathInput.IndexOf("%", StringComparison.InvariantCultureIgnoreCase)
        If intPct1 = 0 Then
            ' "%%" gives an empty token, which goes to Case Else and leaves the path as it is.
            intPct2 = pathInput.IndexOf("%", intPct1 + 1, StringComparison.InvariantCultureIgnoreCase)
            If intPct2 >= 0 Then
                sVar = pathInput.Substring(intPct1 + 1, intPct2 - intPct1 - 1)
                ' Uppercasing makes the token match without regard to case. sVar keeps its
                ' original casing for the replacement below.
                sUVar = UCase(sVar)
                Select Case sUVar
                    Case UCase("ApplicationData")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                    Case UCase("CommonApplicationData")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                    Case UCase("LocalApplicationData")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                    Case UCase("Cookies")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Cookies)
                    Case UCase("Desktop")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                    Case UCase("Favorites")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Favorites)
                    Case UCase("History")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.History)
                    Case UCase("InternetCache")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
                    Case UCase("Programs")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
                    Case UCase("MyMusic")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
                    Case UCase("MyPictures")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
                    Case UCase("Recent")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
                    Case UCase("SendTo")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
                    Case UCase("StartMenu")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
                    Case UCase("Startup")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
                    Case UCase("System")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    Case UCase("Templates")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Templates)
                    Case UCase("DesktopDirectory")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                    Case UCase("Personal")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    ' MyDocuments and Personal both map to the same folder.
                    Case UCase("MyDocuments")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    Case UCase("ProgramFiles")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                    Case UCase("CommonProgramFiles")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
                    Case UCase("AdminTools")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.AdminTools)
                    Case UCase("CDBurning")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CDBurning)
                    Case UCase("CommonAdminTools")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonAdminTools)
                    Case UCase("CommonDocuments")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
                    Case UCase("CommonMusic")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonMusic)
                    Case UCase("CommonOemLinks")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonOemLinks)
                    Case UCase("CommonPictures")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures)
                    Case UCase("CommonStartMenu")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu)
                    Case UCase("CommonPrograms")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms)
                    Case UCase("CommonStartup")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)
                    Case UCase("CommonDesktopDirectory")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
                    Case UCase("CommonTemplates")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonTemplates)
                    Case UCase("CommonVideos")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonVideos)
                    Case UCase("Fonts")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
                    Case UCase("MyVideos")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
                    Case UCase("NetworkShortcuts")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.NetworkShortcuts)
                    Case UCase("PrinterShortcuts")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.PrinterShortcuts)
                    Case UCase("UserProfile")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                    Case UCase("CommonProgramFilesX86")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86)
                    Case UCase("ProgramFilesX86")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
                    Case UCase("Resources")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Resources)
                    Case UCase("LocalizedResources")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.LocalizedResources)
                    Case UCase("SystemX86")
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
                    ' SYSROOT and SYSTEMROOT are extra aliases for the Windows folder.
                    Case UCase("Windows"), "SYSROOT", "SYSTEMROOT"
                        sSub = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
                    Case Else
                        'other environment variables
                        Return outPath
                End Select
                ' GetFolderPath returns an empty string for a folder this system does not have, so
                ' the token can be replaced by nothing. The binary comparison uses the token
                ' exactly as written, and every occurrence of it in the path is replaced.
                outPath = Replace(outPath, "%" & sVar & "%", sSub, , , CompareMethod.Binary)
            End If
        End If

        Return outPath

    End Function

    ''' <summary>
    ''' Returns True when the entry was written and False on any exception. The most common failure
    ''' is registering a new source, which usually needs administrative rights.
    ''' </summary>
    Public Function WriteToEventLog(ByVal entry As String,
       Optional ByVal appName As String = "ValreTro.dll",
       Optional eventType As  _
       EventLogEntryType = EventLogEntryType.Information,
       Optional ByVal logName As String = "ValreTro") As Boolean
        'MSDN Documentation For EventLogEntryType
        'http://msdn.microsoft.com/en-us/library/xww960w1.aspx

        Dim objEventLog As New EventLog()

        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(appName) Then
                EventLog.CreateEventSource(appName, logName)
            End If

            objEventLog.Source = appName

            'WriteEntry is overloaded; this is one
            'of 10 ways to call it
            objEventLog.WriteEntry(entry, eventType)

            Return True

        Catch Ex As Exception
            Return False
        Finally
            ' The EventLog is disposed in Finally, so it is released whether the write succeeded
            ' or failed.
            objEventLog.Dispose()
        End Try

    End Function

End Module
