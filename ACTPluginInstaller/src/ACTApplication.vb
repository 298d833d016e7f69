''' <summary>
''' Finds an installed copy of the target application and controls its process. The install and
''' plugin folders come from the InstallPath registry value under HKLM. The user and preferences
''' folders are built from the roaming application data folder plus a subfolder chosen by the major
''' product version of the executable found in the install folder. Process control goes through WMI:
''' a Win32_Process query filtered by executable name and owner gives a process ID, which IsRunning
''' tests and which BringToFront and Kill turn into a Process object. Only constant fields are kept,
''' so each call reads the registry, file system or process list afresh.
''' </summary>
Public Class ACTApplication
    ''' <summary>
    ''' Chooses what GetFolder resolves: Install and Plugin depend only on the registry, while User
    ''' and Preferences also depend on Version.
    ''' </summary>
    Public Enum FolderType
        Install
        Plugin
        User
        Preferences
    End Enum

    ''' <summary>
    ''' Unkown covers three cases: no install, no known executable, or a major version other than 7,
    ''' 8 or 9.
    ''' </summary>
    Public Enum VersionType
        ACT7
        ACT8
        ACT9
        Unkown
    End Enum

    ''' <summary>
    ''' Order matters: GetEXEPath returns the first name found in the install folder, so if act8.exe
    ''' and act.exe both exist, act8.exe is used.
    ''' </summary>
    Private m_aACTExeFiles As String() = {"act7.exe", "act8.exe", "act.exe", "actsage.exe", "act9.exe"}
    ''' <summary>
    ''' WQL condition for Win32_Process: the LIKE class [789] matches act7.exe, act8.exe and
    ''' act9.exe, and the other two terms add act.exe and actsage.exe, the same names as
    ''' m_aACTExeFiles.
    ''' </summary>
    Private m_cACTProcessQueryCondition As String = "Name like ""act[789].exe"" or Name like ""act.exe"" or Name like ""actsage.exe"""
    Private m_cACTRegistryKeyInstallFolder As String = "SOFTWARE\ACT\Install"
    Private m_cACTRegistryValueInstallFolder As String = "InstallPath"
    ''' <summary>
    ''' Suffixes begin with a backslash because they are appended directly to folder paths whose
    ''' trailing backslash has already been removed.
    ''' </summary>
    Private m_cACTSubFolderPlugin As String = "\Plugins"
    Private m_cACTSubFolderPreferences As String = "\Preferences"
    ''' <summary>
    ''' Per-version subfolders of the roaming application data folder, picked by GetUserFolder from
    ''' Version.
    ''' </summary>
    Private m_cACT7SubFolderApplicationData As String = "\ACT\ACT For Win 7"
    Private m_cACT8SubFolderApplicationData As String = "\ACT\ACT For Windows 8"
    Private m_cACT9SubFolderApplicationData As String = "\ACT\ACT For Windows 9"
    Private m_cACTPluginsDependencyFileName As String = "DependentDlls.xml"

    ''' <summary>
    ''' Win32 calls for BringToFront: IsIconic reports a minimized window, OpenIcon restores it and
    ''' SetForegroundWindow activates it.
    ''' </summary>
    Private Declare Ansi Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer
    Private Declare Auto Function IsIconic Lib "user32" (ByVal hwnd As IntPtr) As Integer
    Private Declare Auto Function OpenIcon Lib "user32" (ByVal hwnd As IntPtr) As Integer

    ''' <summary>
    ''' Recomputed on each read from the executable's file version, so every call repeats the
    ''' registry lookup and file checks.
    ''' </summary>
    Public ReadOnly Property Version() As VersionType
        Get
            If Not IsInstalled() Then Return VersionType.Unkown

            Dim EXEPath As String = GetEXEPath()

            If EXEPath.Length = 0 Then Return VersionType.Unkown

            ' Only the major part decides: a product version of 8.1 gives ProductMajorPart 8 and
            ' so ACT8.
            Select Case FileVersionInfo.GetVersionInfo(EXEPath).ProductMajorPart
                Case 7
                    Return VersionType.ACT7
                Case 8
                    Return VersionType.ACT8
                Case 9
                    Return VersionType.ACT9
                Case Else
                    Return VersionType.Unkown
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns the wanted folder without a trailing backslash, or an empty string if it cannot be
    ''' found or does not exist on disk, so callers test Length = 0 for every failure.
    ''' </summary>
    Public Function GetFolder(ByVal WantedFolder As FolderType) As String
        Dim sTheFolder As String = ""

        Select Case WantedFolder
            Case FolderType.Install
                sTheFolder = GetInstallationFolder()
            Case FolderType.Plugin
                sTheFolder = GetPluginFolder()
            Case FolderType.User
                sTheFolder = GetUserFolder()
            Case FolderType.Preferences
                sTheFolder = GetPreferencesFolder()
        End Select

        If sTheFolder.Length = 0 Then Return ""

        ' Removes one trailing backslash, so 'X:\Dir\' becomes 'X:\Dir' and callers can append
        ' '\name'.
        If sTheFolder.Substring(sTheFolder.Length - 1) = "\" Then
            sTheFolder = sTheFolder.Substring(0, sTheFolder.Length - 1)
        End If

        ' Because of this existence check, a registry path that points to a removed folder counts
        ' as not installed.
        If System.IO.Directory.Exists(sTheFolder) Then Return sTheFolder

        Return ""
    End Function

    ''' <summary>
    ''' True only when the install folder exists and holds at least one of the known executable
    ''' names.
    ''' </summary>
    Public Function IsInstalled() As Boolean
        If GetFolder(FolderType.Install).Length = 0 Then Return False
        If GetEXEPath.Length = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Counts only instances owned by the current Windows user (see GetProcessID).
    ''' </summary>
    Public Function IsRunning() As Boolean
        ' GetACTProcessID returns 0 both when no process of this user matches and when the WMI
        ' query fails.
        Return GetACTProcessID() <> 0
    End Function

    ''' <summary>
    ''' Deletes the dependency file first in the plugin folder and then in the user folder; Main
    ''' calls this after each successful plugin copy or delete.
    ''' </summary>
    Public Sub ClearPluginDependency()
        Dim sFolder As String = GetFolder(FolderType.Plugin).Trim()
        Dim sFile As String

        If sFolder.Length = 0 Then Exit Sub

        sFile = String.Format("{0}\{1}", sFolder, m_cACTPluginsDependencyFileName)

        If System.IO.File.Exists(sFile) Then
            Try
                System.IO.File.Delete(sFile)
            Catch ex As Exception
                ' A failed delete in the plugin folder ends the method, so the copy in the user
                ' folder is left in place.
                Exit Sub
            End Try
        End If

        ' The user folder depends on Version, so an unrecognised major version skips this second
        ' delete.
        sFolder = GetFolder(FolderType.User)
        If sFolder.Length = 0 Then Exit Sub
        sFile = String.Format("{0}\{1}", sFolder, m_cACTPluginsDependencyFileName)

        If System.IO.File.Exists(sFile) Then
            Try
                System.IO.File.Delete(sFile)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Restores the main window if it is minimized, then activates it; does nothing when
    ''' GetACTProcess returns Nothing.
    ''' </summary>
    Public Sub BringToFront()
        Dim ACTProcess As System.Diagnostics.Process = GetACTProcess()
        Dim ACTWindowsHandle As IntPtr

        If ACTProcess Is Nothing Then Exit Sub

        ACTWindowsHandle = ACTProcess.MainWindowHandle
        If IsIconic(ACTWindowsHandle) <> 0 Then
            OpenIcon(ACTWindowsHandle)
        End If
        SetForegroundWindow(ACTWindowsHandle)
        ACTProcess.Dispose()
    End Sub

    ''' <summary>
    ''' Only sends a close request to the main window and does not end the process, so callers wait
    ''' and then check IsRunning.
    ''' </summary>
    Public Sub Kill()
        Dim ACTProcess As System.Diagnostics.Process = GetACTProcess()

        If ACTProcess Is Nothing Then Exit Sub

        Call ACTProcess.CloseMainWindow()
        ACTProcess.Dispose()
    End Sub

    Public Sub Start()
        ' Starts the executable chosen by GetEXEPath; when the application is not installed,
        ' nothing happens and no error is raised.
        If IsInstalled() Then Call System.Diagnostics.Process.Start(GetEXEPath)
    End Sub

    ''' <summary>
    ''' Builds a text report for each process matching the WQL condition that belongs to UserName:
    ''' Username and Hostname lines, all Win32_Process properties as Name=Value lines, then the
    ''' thread lines, with two blank lines after each process.
    ''' </summary>
    Public Function GetProcessList(ByVal sWhereClause As String, ByVal UserName As String) As String
        ' Out-parameter array for Win32_Process.GetOwner, which puts the user at index 0 and the
        ' domain at index 1; index 1 is printed as Hostname.
        Dim MngObjOwner(2) As String
        Dim MngObjCollection As System.Management.ManagementObjectCollection
        Dim MngThreadsOfProcessColl As System.Management.ManagementObjectCollection
        Dim sErrorText As String
        Dim MngObj As System.Management.ManagementObject
        Dim PropertiesCollection As System.Management.PropertyDataCollection.PropertyDataEnumerator
        Dim PropertyValue As System.Management.PropertyData
        Dim MngObjThread As System.Management.ManagementObject
        Dim PropertiesThreadCollection As System.Management.PropertyDataCollection.PropertyDataEnumerator
        Dim PropertyValueThread As System.Management.PropertyData
        Dim result As String = ""
        Dim sWMIProcessQueryString As String = "select * from Win32_Process where {0}"
        Dim sWMIThreadOfProcessQueryString As String = "select * from Win32_Thread where ProcessHandle={0}"

        MngObjCollection = GetResultFromWMIQuery(String.Format(sWMIProcessQueryString, sWhereClause))
        If MngObjCollection Is Nothing Then Return ""
        For Each MngObj In MngObjCollection
            Try
                Call MngObj.InvokeMethod("GetOwner", MngObjOwner)
            Catch ex As Exception
                sErrorText = "GetOwner:" & vbCrLf & ex.ToString
                ' If GetOwner fails, control jumps to the label and returns only the error text,
                ' dropping any report already built.
                GoTo ERR_GetProcessList
            End Try

            If MngObjOwner(0) Is Nothing Then MngObjOwner(0) = ""
            If MngObjOwner(1) Is Nothing Then MngObjOwner(1) = ""

            ' Owner names compare case-insensitively, and an empty owner never matches, not even
            ' an empty UserName.
            If MngObjOwner(0).ToLower = UserName.ToLower And MngObjOwner(0).Length > 0 Then
                result &= "*** Properties ***" & vbCrLf
                result &= "Username=" & MngObjOwner(0) & vbCrLf
                result &= "Hostname=" & MngObjOwner(1) & vbCrLf

                PropertiesCollection = MngObj.Properties.GetEnumerator
                Do While PropertiesCollection.MoveNext
                    PropertyValue = PropertiesCollection.Current
                    result &= String.Format("{0}={1}", PropertyValue.Name, PropertyValue.Value) & vbCrLf
                Loop

                result &= "*** Threads ***" & vbCrLf
                MngThreadsOfProcessColl = GetResultFromWMIQuery(String.Format(sWMIThreadOfProcessQueryString, MngObj.GetPropertyValue("ProcessID")))
                Try
                    If Not MngThreadsOfProcessColl Is Nothing Then
                        For Each MngObjThread In MngThreadsOfProcessColl
                            PropertiesThreadCollection = MngObjThread.Properties.GetEnumerator
                            Do While PropertiesThreadCollection.MoveNext
                                PropertyValueThread = PropertiesThreadCollection.Current
                                ' Prints only thread properties whose name occurs within the word
                                ' Handle, such as Handle itself.
                                If "Handle".IndexOf(PropertyValueThread.Name) > -1 Then
                                    result &= vbTab & String.Format("{0}={1}", PropertyValueThread.Name, PropertyValueThread.Value) & vbCrLf
                                End If
                            Loop
                        Next
                    End If
                Catch ex As Exception
                    ' A thread query error is shown in a message box, and the report then goes on
                    ' with the next process.
                    MsgBox("Fehler beim ermitteln der Threads." & vbCrLf & ex.ToString)
                End Try
                result &= vbCrLf & vbCrLf
            End If
        Next

        GetProcessList = result
        Exit Function

ERR_GetProcessList:
        GetProcessList = sErrorText
    End Function


    ''' <summary>
    ''' Reads InstallPath from HKLM and removes one trailing backslash; a missing key gives an empty
    ''' string, and the GetValue default covers a missing value.
    ''' </summary>
    Private Function GetInstallationFolder() As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sInstallationFolder As String

        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(m_cACTRegistryKeyInstallFolder)
        If Not regKey Is Nothing Then
            sInstallationFolder = CStr(regKey.GetValue(m_cACTRegistryValueInstallFolder, ""))
            If sInstallationFolder.Length > 0 AndAlso sInstallationFolder.Substring(sInstallationFolder.Length - 1) = "\" Then
                sInstallationFolder = sInstallationFolder.Substring(0, sInstallationFolder.Length - 1)
            End If
        Else
            sInstallationFolder = ""
        End If

        Return sInstallationFolder
    End Function

    ''' <summary>
    ''' Install folder plus \Plugins; whether the folder exists is checked later, in GetFolder.
    ''' </summary>
    Private Function GetPluginFolder() As String
        Dim sPluginFolder As String

        sPluginFolder = GetInstallationFolder()

        If sPluginFolder.Length > 0 Then
            sPluginFolder = sPluginFolder & m_cACTSubFolderPlugin
        End If

        Return sPluginFolder
    End Function

    ''' <summary>
    ''' Roaming application data folder plus the per-version subfolder; Unkown gives an empty
    ''' string, which GetFolder reports as not found.
    ''' </summary>
    Private Function GetUserFolder() As String
        Dim sUserFolder As String = ""

        sUserFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        ' Version runs its own IsInstalled check, which only goes through GetFolder(Install), so
        ' this call never recurses back into the user folder.
        Select Case Version
            Case VersionType.ACT7
                sUserFolder = sUserFolder & m_cACT7SubFolderApplicationData
            Case VersionType.ACT8
                sUserFolder = sUserFolder & m_cACT8SubFolderApplicationData
            Case VersionType.ACT9
                sUserFolder = sUserFolder & m_cACT9SubFolderApplicationData
            Case VersionType.Unkown
                sUserFolder = ""
        End Select

        Return sUserFolder
    End Function

    Private Function GetPreferencesFolder() As String
        Dim sPreferencesFolder As String

        sPreferencesFolder = GetUserFolder()

        If sPreferencesFolder.Length > 0 Then
            sPreferencesFolder = sPreferencesFolder & m_cACTSubFolderPreferences
        End If

        Return sPreferencesFolder
    End Function

    ''' <summary>
    ''' Tries each name in m_aACTExeFiles in order inside the install folder and returns the first
    ''' full path that exists, or an empty string.
    ''' </summary>
    Private Function GetEXEPath() As String
        Dim sInstallationFolder As String = GetFolder(FolderType.Install)
        Dim EXE As String
        Dim EXEPath As String

        If sInstallationFolder.Length = 0 Then Return ""

        For Each EXE In m_aACTExeFiles
            EXEPath = String.Format("{0}\{1}", sInstallationFolder, EXE)
            If System.IO.File.Exists(EXEPath) Then
                Return EXEPath
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Limits the search to the logged-on Windows user, so instances run by other users on a shared
    ''' machine are ignored.
    ''' </summary>
    Private Function GetACTProcessID() As Integer
        Return GetProcessID(m_cACTProcessQueryCondition, System.Environment.UserName)
    End Function

    ''' <summary>
    ''' Converts the WMI process ID into a Process object and checks access by reading ProcessName;
    ''' on each failure it shows a message box and returns Nothing.
    ''' </summary>
    Private Function GetACTProcess() As System.Diagnostics.Process
        Dim ACTProcessID As Integer = GetACTProcessID()
        Dim ACTProcess As System.Diagnostics.Process
        Dim sProcessName As String

        If ACTProcessID = 0 Then Return Nothing

        Try
            ' GetProcessById throws if the process exited between the WMI query and this call.
            ACTProcess = System.Diagnostics.Process.GetProcessById(ACTProcessID)
        Catch ex As Exception
            MsgBox(String.Format("Fehler beim Zugriff auf ACT!-Prozess mit der ID {0}.", ACTProcessID) & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            Return Nothing
        End Try

        If ACTProcess Is Nothing Then
            MsgBox(String.Format("Der ACT!-Prozess mit der ID {0} wurde nicht gefunden.", ACTProcessID), MsgBoxStyle.Exclamation)
            Return Nothing
        End If

        Try
            ' Reading ProcessName is used as an access test; the catch message suggests adding the
            ' user to the Performance Monitor Users group on a terminal server.
            sProcessName = ACTProcess.ProcessName
        Catch ex As Exception
            MsgBox(String.Format("Fehler beim Zugriff auf den ACT!-Prozess mit der ID {0}.", ACTProcessID) & vbCrLf & ex.Message & vbCrLf & vbCrLf _
                   & String.Format("Auf einem Terminal-Server kann es helfen, den Windows-Benutzer '{0}' der Windows-Benutzergruppe 'Systemmonitorbenutzer' hinzuzufügen.", System.Environment.UserName), MsgBoxStyle.Information)
            Return Nothing
        End Try

        Return ACTProcess
    End Function


    ''' <summary>
    ''' Runs a WQL query in the default WMI namespace of the local machine; if building or running
    ''' the search throws, it shows a message box and returns Nothing.
    ''' </summary>
    Private Function GetResultFromWMIQuery(ByVal WMIQuery As String) As System.Management.ManagementObjectCollection
        Dim MngConnOpt As System.Management.ConnectionOptions
        Dim MngScope As System.Management.ManagementScope
        Dim mngObjQuery As System.Management.ObjectQuery
        Dim MngObjSearcher As System.Management.ManagementObjectSearcher
        Dim MngObjCollection As System.Management.ManagementObjectCollection

        Try
            MngConnOpt = New System.Management.ConnectionOptions()
            MngScope = New System.Management.ManagementScope("\\localhost", MngConnOpt)
            mngObjQuery = New System.Management.ObjectQuery(WMIQuery)
            MngObjSearcher = New System.Management.ManagementObjectSearcher(MngScope, mngObjQuery)

            MngObjCollection = MngObjSearcher.Get()
        Catch ex As Exception
            MsgBox(String.Format("Es ist ein Fehler bei der WMI-Abfrage '{0}' aufgetreten.", WMIQuery) & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            Return Nothing
        End Try

        Return MngObjCollection
    End Function

    ''' <summary>
    ''' Returns the ProcessId of the first matching process owned by UserName, or 0 if the query
    ''' fails or nothing matches.
    ''' </summary>
    Private Function GetProcessID(ByVal sWhereClause As String, ByVal UserName As String) As Integer
        Dim MngObjOwner(2) As String
        Dim sWMIQueryString As String = "select * from Win32_Process where {0}"
        Dim MngObjCollection As System.Management.ManagementObjectCollection
        Dim MngObj As System.Management.ManagementObject

        MngObjCollection = GetResultFromWMIQuery(String.Format(sWMIQueryString, sWhereClause))
        If MngObjCollection Is Nothing Then Return 0

        For Each MngObj In MngObjCollection
            Try
                Call MngObj.InvokeMethod("GetOwner", MngObjOwner)
            Catch ex As Exception
                MsgBox("Fehler bei Methode GetProcessID (GetOwner):" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            End Try

            If MngObjOwner(0) Is Nothing Then MngObjOwner(0) = ""
            If MngObjOwner(1) Is Nothing Then MngObjOwner(1) = ""

            If MngObjOwner(0).ToLower = UserName.ToLower And MngObjOwner(0).Length > 0 Then
                Return Convert.ToInt32(MngObj.GetPropertyValue("ProcessId"))
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Boolean form of GetProcessID for any WQL condition and user.
    ''' </summary>
    Private Function ProcessExist(ByVal sWhereClause As String, ByVal UserName As String) As Boolean
        Return GetProcessID(sWhereClause, UserName) <> 0
    End Function
End Class
