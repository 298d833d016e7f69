''' <summary>
''' Runs the built ACTPluginInstaller.exe under mono (MONO_IOMAP=all) as a user does, against the
''' ACT! stand-in act9.exe in a temporary folder that also holds the registry and application data.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test object gets its own folder under the temp path, so the tool, the act folder, the
    ''' registry and the application data of one test never mix with another's; Dispose removes the
    ''' whole tree.
    ''' </summary>
    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_Tool As String = Path.Combine(m_Root, "tool")
    Private ReadOnly m_Act As String = Path.Combine(m_Root, "act")
    Private ReadOnly m_Plugins As String = Path.Combine(m_Act, "Plugins")
    ''' <summary>
    ''' Matches the per-user folder of a version 9 install, because StartInfo points XDG_CONFIG_HOME
    ''' at m_Root/config, which Mono uses as the ApplicationData folder.
    ''' </summary>
    Private ReadOnly m_User As String = Path.Combine(m_Root, "config", "ACT", "ACT For Windows 9")
    ''' <summary>
    ''' StartAct polls for this folder, and nothing else, to tell when the started program is ready.
    ''' </summary>
    Private ReadOnly m_Preferences As String = Path.Combine(m_User, "Preferences")
    Private m_ActProcess As Process
    Private m_Output As String

    Public Sub New()
        ' CodeBase is a file URI; LocalPath turns it into a path, and its folder is where the
        ' build left the installer, System.Management.dll and act9.exe.
        Dim built As String = Path.GetDirectoryName(New Uri(GetType(InstallerTests).Assembly.CodeBase).LocalPath)
        Directory.CreateDirectory(m_Tool)
        Directory.CreateDirectory(m_Act)
        ' The installer and System.Management.dll go into the same tool folder so the copied exe
        ' loads that System.Management.dll from beside itself.
        File.Copy(Path.Combine(built, "ACTPluginInstaller.exe"), Path.Combine(m_Tool, "ACTPluginInstaller.exe"))
        File.Copy(Path.Combine(built, "System.Management.dll"), Path.Combine(m_Tool, "System.Management.dll"))
        ' act9.exe is one of the names GetEXEPath looks for in the install folder.
        File.Copy(Path.Combine(built, "act9.exe"), Path.Combine(m_Act, "act9.exe"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills this test's act9.exe processes before the folder tree is deleted, including any
        ' that the installer itself started.
        KillActProcesses()
        Directory.Delete(m_Root, True)
    End Sub

    Private Function StartInfo(ByVal program As String, ByVal arguments As String) As ProcessStartInfo
        ' The program path is quoted so a space in the temp path stays one argument; the arguments
        ' are appended as given.
        Dim info As New ProcessStartInfo("mono", """" & program & """ " & arguments)
        ' UseShellExecute must be False for the stream redirection and the environment variables
        ' below to take effect.
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        ' MONO_IOMAP=all lets Mono resolve the backslash paths built by ACTApplication, such as
        ' "{0}\{1}" and "\Plugins", on a Unix file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Keeps the registry that Mono reads and writes for this process inside m_Root.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(m_Root, "registry")
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(m_Root, "config")
        Return info
    End Function

    ''' <summary>Starts the ACT! stand-in and waits until it has registered its install.</summary>
    Private Sub StartAct()
        ' Runs through StartInfo, so the program sees the same registry and config folders as the
        ' installer later does.
        m_ActProcess = Process.Start(StartInfo(Path.Combine(m_Act, "act9.exe"), ""))
        Dim waited As Integer = 0
        ' Polls every 100 ms; after about 30 s it stops waiting without failing, so a program that
        ' never comes up shows up in a later assertion instead.
        Do Until Directory.Exists(m_Preferences) OrElse waited > 30000
            Threading.Thread.Sleep(100)
            waited += 100
        Loop
        ' An extra half second after the Preferences folder appears, before the test goes on.
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>ACT! installed, as after it ran once, and not running.</summary>
    Private Sub InstallAct()
        StartAct()
        ' Waiting for exit makes sure the process is gone before the installer's running check.
        m_ActProcess.Kill()
        m_ActProcess.WaitForExit()
    End Sub

    ''' <summary>The stand-ins of this test's install that run, found by their command line.</summary>
    Private Function ActProcessIds() As List(Of Integer)
        Dim result As New List(Of Integer)
        ' Every /proc entry is tried; folders without a readable cmdline, or whose name is not a
        ' number, throw and are skipped, as are processes that end during the scan.
        For Each folder As String In Directory.GetDirectories("/proc")
            Try
                ' cmdline holds the full path of act9.exe inside this test's random folder, so
                ' only processes of this test's install match.
                If File.ReadAllText(folder & "/cmdline").Contains(m_Act) Then result.Add(CInt(Path.GetFileName(folder)))
            Catch ex As Exception
            End Try
        Next
        Return result
    End Function

    Private Sub KillActProcesses()
        For Each processId As Integer In ActProcessIds()
            Process.GetProcessById(processId).Kill()
        Next
    End Sub

    ''' <summary>
    ''' The arguments are joined with single spaces and not quoted, so none of them may contain a
    ''' space.
    ''' </summary>
    Private Function StartInstaller(ByVal ParamArray args() As String) As Process
        Return Process.Start(StartInfo(Path.Combine(m_Tool, "ACTPluginInstaller.exe"), String.Join(" ", args)))
    End Function

    Private Function Finish(ByVal installer As Process) As Integer
        ' Answers the installer's final prompt for Enter.
        installer.StandardInput.WriteLine()
        ' Reads all output before WaitForExit, so a full output pipe cannot block the installer
        ' while the test waits on it.
        m_Output &= installer.StandardOutput.ReadToEnd()
        installer.WaitForExit()
        Return installer.ExitCode
    End Function

    Private Function Run(ByVal ParamArray args() As String) As Integer
        ' Clears the output first, so the assertions after each Run see only that run's text.
        m_Output = ""
        Return Finish(StartInstaller(args))
    End Function

    ''' <summary>Reads the installer's output up to its prompt for Enter.</summary>
    Private Sub ReadUntilPrompt(ByVal installer As Process)
        Dim line As Threading.Tasks.Task(Of String)
        Do
            ' An ACT! that the installer started holds its output open after it ends.
            line = installer.StandardOutput.ReadLineAsync()
            Assert.True(line.Wait(30000) AndAlso line.Result IsNot Nothing, "No prompt in: " & m_Output)
            m_Output &= line.Result & vbLf
        Loop Until line.Result.EndsWith("Enter-Taste...")
    End Sub

    <Fact>
    Public Sub NoArgumentsPrintsUsageAndWaitsForEnter()
        Dim installer As Process = StartInstaller()
        ReadUntilPrompt(installer)
        Assert.Contains("/I : Install Plugin", m_Output)
        ' The installer is still alive one second after the prompt, which shows that it waits for
        ' Enter.
        Assert.False(installer.WaitForExit(1000))

        Assert.Equal(0, Finish(installer))
    End Sub

    <Fact>
    Public Sub InstallCopiesPluginFromToolFolderAndClearsDependencyCache()
        InstallAct()
        ' The tool folder holds "new" and the Plugins folder holds "old", so the content check
        ' below proves the file was overwritten from the tool folder.
        File.WriteAllText(Path.Combine(m_Tool, "Plugin.dll"), "new")
        File.WriteAllText(Path.Combine(m_Plugins, "Plugin.dll"), "old")
        File.WriteAllText(Path.Combine(m_Plugins, "DependentDlls.xml"), "")
        ' m_User exists because StartAct waited for its Preferences subfolder.
        File.WriteAllText(Path.Combine(m_User, "DependentDlls.xml"), "")

        Assert.Equal(0, Run("/I", "Plugin.dll"))
        Assert.Contains("'Plugin.dll' wurde im Ordner", m_Output)
        Assert.Equal("new", File.ReadAllText(Path.Combine(m_Plugins, "Plugin.dll")))
        Assert.False(File.Exists(Path.Combine(m_Plugins, "DependentDlls.xml")))
        Assert.False(File.Exists(Path.Combine(m_User, "DependentDlls.xml")))
    End Sub

    <Fact>
    Public Sub RemoveDeletesPluginAndClearsDependencyCacheThenReportsItAbsent()
        InstallAct()
        File.WriteAllText(Path.Combine(m_Plugins, "Plugin.dll"), "")
        File.WriteAllText(Path.Combine(m_Plugins, "DependentDlls.xml"), "")
        File.WriteAllText(Path.Combine(m_User, "DependentDlls.xml"), "")

        Assert.Equal(0, Run("/R", "Plugin.dll"))
        Assert.Contains("'Plugin.dll' wurde aus dem Ordner", m_Output)
        Assert.False(File.Exists(Path.Combine(m_Plugins, "Plugin.dll")))
        Assert.False(File.Exists(Path.Combine(m_Plugins, "DependentDlls.xml")))
        Assert.False(File.Exists(Path.Combine(m_User, "DependentDlls.xml")))

        ' A second removal of the same plugin still ends with exit code 0, now reporting that the
        ' file is not in the folder.
        Assert.Equal(0, Run("/R", "Plugin.dll"))
        Assert.Contains("'Plugin.dll' ist im Ordner", m_Output)
    End Sub

    <Fact>
    Public Sub InstallRefusesMissingFile()
        InstallAct()

        Assert.Equal(1, Run("/I", "Missing.dll"))
        Assert.Contains("Missing.dll' existiert nicht", m_Output)
    End Sub

    ''' <summary>/I and /R of Plugin.dll (there in the tool's and the Plugins folder) both end in exit code 1 with the message.</summary>
    Private Sub AssertInstallAndRemoveRefuse(ByVal message As String)
        File.WriteAllText(Path.Combine(m_Tool, "Plugin.dll"), "new")
        ' Without an install the Plugins folder may not exist, so the old copy is written only
        ' when the folder is there.
        If Directory.Exists(m_Plugins) Then File.WriteAllText(Path.Combine(m_Plugins, "Plugin.dll"), "old")

        Assert.Equal(1, Run("/I", "Plugin.dll"))
        Assert.Contains(message, m_Output)
        Assert.Equal(1, Run("/R", "Plugin.dll"))
        Assert.Contains(message, m_Output)
    End Sub

    <Fact>
    Public Sub InstallAndRemoveRefuseWithoutACTInstalled()
        ' No InstallAct here, so the test registry holds no install path.
        AssertInstallAndRemoveRefuse("ACT! ist nicht installiert")
    End Sub

    <Fact>
    Public Sub InstallAndRemoveRefuseWithoutPluginsFolder()
        InstallAct()
        ' After this, GetFolder(Plugin) gives "" even though the install folder still exists.
        Directory.Delete(m_Plugins)

        AssertInstallAndRemoveRefuse("existiert nicht")
    End Sub

    <Fact>
    Public Sub InstallAndRemoveRefuseWhileACTRuns()
        StartAct()

        AssertInstallAndRemoveRefuse("ACT! ist gestartet")
        ' The refused install left the old plugin in place.
        Assert.Equal("old", File.ReadAllText(Path.Combine(m_Plugins, "Plugin.dll")))
    End Sub

    <Fact>
    Public Sub InstallReportsFailedCopy()
        InstallAct()
        File.WriteAllText(Path.Combine(m_Tool, "Plugin.dll"), "")
        ' Mono copies onto a folder into it, so the folder holds a folder of the same name.
        Directory.CreateDirectory(Path.Combine(m_Plugins, "Plugin.dll", "Plugin.dll"))
        File.WriteAllText(Path.Combine(m_Plugins, "DependentDlls.xml"), "")

        Assert.Equal(1, Run("/I", "Plugin.dll"))
        Assert.Contains("konnte nicht in den Ordner", m_Output)
        Assert.True(File.Exists(Path.Combine(m_Plugins, "DependentDlls.xml")))
    End Sub

    <Fact>
    Public Sub ACTRunsAnswersByExitCode()
        ' Nothing has been started yet, so the answer is exit code 1.
        Assert.Equal(1, Run("/ACTRuns"))
        Assert.Contains("ACT! ist nicht gestartet", m_Output)

        StartAct()
        Assert.Equal(0, Run("/ACTRuns"))
        Assert.Contains("ACT! ist gestartet", m_Output)
    End Sub

    <Fact>
    Public Sub StartEnglishRestartsACTWithoutGermanResourcesThenWithThem()
        StartAct()
        Dim german As String = Path.Combine(m_Act, "de-DE")
        Dim disabled As String = Path.Combine(m_Act, "deaktivert de-DE")
        Dim navbar As String = Path.Combine(m_Preferences, "Preferences_EXPLORER_NAVBAR_1.xml")
        Dim other As String = Path.Combine(m_Preferences, "Preferences_OTHER.xml")
        Directory.CreateDirectory(german)
        File.WriteAllText(navbar, "")
        File.WriteAllText(other, "")

        Dim installer As Process = StartInstaller("/StartEnglish")
        ReadUntilPrompt(installer)
        ' The ACT started by StartAct has exited and another is running, so the installer closed
        ' it and started a new one.
        Assert.True(m_ActProcess.HasExited)
        Assert.NotEmpty(ActProcessIds())
        Assert.False(Directory.Exists(german))
        ' The German resource folder was renamed to "deaktivert de-DE"; only the navbar
        ' preferences file was deleted, the other one was kept.
        Assert.True(Directory.Exists(disabled))
        Assert.False(File.Exists(navbar))
        Assert.True(File.Exists(other))
        ' Recreated so the checks after Enter show that the file is deleted again there.
        File.WriteAllText(navbar, "")

        ' The ACT! it starts again holds the installer's output open, so that isn't read to its end.
        installer.StandardInput.WriteLine()
        Assert.True(installer.WaitForExit(60000))
        Assert.Equal(0, installer.ExitCode)
        Assert.True(Directory.Exists(german))
        Assert.False(Directory.Exists(disabled))
        Assert.False(File.Exists(navbar))
        Assert.NotEmpty(ActProcessIds())
    End Sub

    <Fact>
    Public Sub StartEnglishRestoresGermanResourcesWhenACTDoesNotComeUp()
        InstallAct()
        Dim german As String = Path.Combine(m_Act, "de-DE")
        Directory.CreateDirectory(german)

        Dim installer As Process = StartInstaller("/StartEnglish")
        ' Every ACT! that it starts ends at once.
        Do Until installer.WaitForExit(100)
            ' Kills whatever the installer has started until the installer exits, so no ACT ever
            ' stays up.
            KillActProcesses()
        Loop
        Assert.Equal(1, installer.ExitCode)
        ' ReadToEnd is safe here because no started ACT is left to keep the output open.
        Assert.Contains("nicht gestartet", installer.StandardOutput.ReadToEnd())
        Assert.True(Directory.Exists(german))
    End Sub
End Class
