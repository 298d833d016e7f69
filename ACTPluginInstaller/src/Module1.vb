' Console entry point that installs or removes a plugin file in the target application's plugin
' folder, reports whether the application is running, or runs it once with English resources. Main
' picks one action from the arguments in a fixed order: /i install, /r remove, then the actruns
' and startenglish flags; arguments matching none of them end with 0 and no action. Each action
' creates an ACTApplication and uses its folder lookup, IsRunning, Kill and Start. Failed checks
' return exit code 1 and success returns 0, so a batch file can test the result; /actruns returns
' 1 when the application is not running.
Imports System.Windows.Forms

Module Module1
    ''' <summary>
    ''' Options start with a slash; the single-letter options take their value from the next
    ''' argument.
    ''' </summary>
    Private Const cOptionMarker As String = "/"
    Private Const cStringOptionRemovePlugin As String = "r"
    Private Const cStringOptionInstallPlugin As String = "i"
    ''' <summary>
    ''' Flag texts that GetBooleanOption looks for anywhere after the slash.
    ''' </summary>
    Private Const cBooleanOptionACTRuns As String = "actruns"
    Private Const cBooleanOptionStartEnglish As String = "startenglish"
    Private Const cBooleanOptionStartGerman As String = "startgerman"

    Private m_sPluginFileToInstall As String
    Private m_sPluginFileToRemove As String
    Private m_sPluginFileNameOnly As String
    Private m_sPluginFolder As String

    Private m_ACTApp As ACTApplication
    ''' <summary>
    ''' Text source for messages; DumpError and DumpEnter read from it, so it must exist before they
    ''' run.
    ''' </summary>
    Private m_Res As Res

    Public Function Main(ByVal Args() As String) As Integer
        ' Created first, because even the no-argument path calls DumpEnter, which reads from
        ' m_Res.
        m_Res = New Res("ACTPluginInstaller.ACTPluginInstaller")

        Dim iArgs As Integer = Args.Length

        DumpTitle()

        ' With no arguments, the usage text is shown and the program waits for Enter before
        ' returning 0.
        If iArgs = 0 Then
            DumpInfo()
            DumpEnter()
            Return 0
        End If

        ' Both options are read, but install wins when both are given because it is tested first.
        m_sPluginFileToInstall = GetStringOption(Args, cStringOptionInstallPlugin).Trim
        m_sPluginFileToRemove = GetStringOption(Args, cStringOptionRemovePlugin).Trim

        If m_sPluginFileToInstall.Length > 0 Then
            DumpMsg(m_Res.GetText(Res.Text.MsgInstallingPlugin))

            ' A path without a colon is taken as relative to the program folder, so '/i My.dll'
            ' becomes '<program folder>\My.dll'.
            If m_sPluginFileToInstall.IndexOf(":") < 0 Then
                m_sPluginFileToInstall = String.Format("{0}\{1}", GetAppFolder, m_sPluginFileToInstall)
            End If

            If Not System.IO.File.Exists(m_sPluginFileToInstall) Then
                DumpError(m_Res.GetText(Res.Text.ErrFileIsNotExisting, m_sPluginFileToInstall))
                Return 1
            End If

            m_ACTApp = New ACTApplication

            ' This only proves the application is installed; the plugin folder is resolved and
            ' checked next.
            m_sPluginFolder = m_ACTApp.GetFolder(ACTApplication.FolderType.Install).Trim
            If m_sPluginFolder.Length = 0 Then
                DumpError(m_Res.GetText(Res.Text.ErrACTApplicationIsNotInstalled, m_sPluginFileToInstall))
                Return 1
            End If

            m_sPluginFolder = m_ACTApp.GetFolder(ACTApplication.FolderType.Plugin)
            If Not System.IO.Directory.Exists(m_sPluginFolder) Then
                DumpError(m_Res.GetText(Res.Text.ErrFolderIsNotExisting, m_sPluginFolder))
                Return 1
            End If

            ' Plugins are not changed while an instance owned by the current user is running.
            If m_ACTApp.IsRunning Then
                DumpError(m_Res.GetText(Res.Text.ErrACTApplicationIsRunning))
                Return 1
            End If

            m_sPluginFileNameOnly = System.IO.Path.GetFileName(m_sPluginFileToInstall)

            Try
                ' Overwrite is allowed, so installing a file with the same name replaces the
                ' existing plugin.
                System.IO.File.Copy(m_sPluginFileToInstall, m_sPluginFolder & "\" & m_sPluginFileNameOnly, True)
            Catch ex As Exception
                DumpError(m_Res.GetText(Res.Text.ErrPluginNotCopied, m_sPluginFileToInstall, m_sPluginFolder) & vbCrLf & ex.Message)
                Return 1
            End Try

            ' Reached only after a successful copy, because a failed copy has already returned 1.
            m_ACTApp.ClearPluginDependency()

            DumpMsg(m_Res.GetText(Res.Text.MsgPluginInstalled, m_sPluginFileNameOnly, m_sPluginFolder))
            Return 0
        ElseIf m_sPluginFileToRemove.Length > 0 Then
            DumpMsg(m_Res.GetText(Res.Text.MsgRemovingPlugin))

            m_ACTApp = New ACTApplication

            m_sPluginFolder = m_ACTApp.GetFolder(ACTApplication.FolderType.Install).Trim
            If m_sPluginFolder.Length = 0 Then
                DumpError(m_Res.GetText(Res.Text.ErrACTApplicationIsNotInstalled, m_sPluginFileToInstall))
                Return 1
            End If

            m_sPluginFolder = m_ACTApp.GetFolder(ACTApplication.FolderType.Plugin)
            If Not System.IO.Directory.Exists(m_sPluginFolder) Then
                DumpError(m_Res.GetText(Res.Text.ErrFolderIsNotExisting, m_sPluginFolder))
                Return 1
            End If

            If m_ACTApp.IsRunning Then
                DumpError(m_Res.GetText(Res.Text.ErrACTApplicationIsRunning))
                Return 1
            End If

            ' The /r value is relative to the plugin folder, so '/r My.dll' targets '<plugin
            ' folder>\My.dll'.
            m_sPluginFileToRemove = String.Format("{0}\{1}", m_sPluginFolder, m_sPluginFileToRemove)

            m_sPluginFileNameOnly = System.IO.Path.GetFileName(m_sPluginFileToRemove)

            ' A plugin that is already missing is reported and counts as success, with exit code
            ' 0.
            If Not System.IO.File.Exists(m_sPluginFileToRemove) Then
                DumpMsg(m_Res.GetText(Res.Text.MsgFileIsNotExisting, m_sPluginFileNameOnly, m_sPluginFolder))
                Return 0
            End If

            Try
                System.IO.File.Delete(m_sPluginFileToRemove)
            Catch ex As Exception
                DumpError(m_Res.GetText(Res.Text.ErrPluginNotRemoved, m_sPluginFileToRemove, m_sPluginFolder) & vbCrLf & ex.Message)
                Return 1
            End Try

            m_ACTApp.ClearPluginDependency()

            DumpMsg(m_Res.GetText(Res.Text.MsgPluginRemoved, m_sPluginFileNameOnly, m_sPluginFolder))
            Return 0
        ElseIf GetBooleanOption(Args, cBooleanOptionACTRuns) Then
            If m_ACTApp Is Nothing Then m_ACTApp = New ACTApplication

            If m_ACTApp.IsRunning Then
                DumpMsg("ACT! ist gestartet.")
                Return 0
            Else
                DumpMsg("ACT! ist nicht gestartet.")
                Return 1
            End If
        ElseIf GetBooleanOption(Args, cBooleanOptionStartEnglish) Then
            Dim sACTInstallFolder As String
            Dim sACTPreferencesFolder As String
            Dim sACTDeutschFolder As String
            Dim sACTDeutschFolderDisabled As String
            Dim aFiles() As String
            Dim sFile As String

            DumpMsg("Option: ACT! mit englischen Resourcen starten.")

            If m_ACTApp Is Nothing Then m_ACTApp = New ACTApplication

            If m_ACTApp.IsRunning Then
                DumpMsg("ACT! wird zunächst beendet...")
                ' Kill only asks the window to close, so the code waits 5 seconds and returns 1 if
                ' the instance is still running.
                m_ACTApp.Kill()
                DumpMsg("Warte 5 Sekunden...")
                Application.DoEvents()
                System.Threading.Thread.Sleep(5000)
                Application.DoEvents()
                If m_ACTApp.IsRunning Then
                    DumpError("Es konnte ACT! nicht beendet werden.")
                    Return 1
                End If
            End If

            sACTInstallFolder = m_ACTApp.GetFolder(ACTApplication.FolderType.Install)
            If sACTInstallFolder.Length = 0 Then
                DumpError("Es konnte kein Installationsordner von ACT! gefunden werden.")
                Return 1
            End If

            ' The preferences folder depends on the detected major version, so an unrecognised
            ' version stops here with 1.
            sACTPreferencesFolder = m_ACTApp.GetFolder(ACTApplication.FolderType.Preferences)
            If sACTPreferencesFolder.Length = 0 Then
                DumpError("Es konnte kein Preferences-Ordner von ACT! gefunden werden.")
                Return 1
            End If

            sACTDeutschFolder = sACTInstallFolder & "\de-DE"
            ' The folder is renamed rather than deleted, so later steps can move the German
            ' resources back.
            sACTDeutschFolderDisabled = sACTInstallFolder & "\deaktivert de-DE"

            If System.IO.Directory.Exists(sACTDeutschFolder) Then
                DumpMsg(String.Format("Der Resourcen-Ordner '{0}' wird deaktiviert...", sACTDeutschFolder))
                System.IO.Directory.Move(sACTDeutschFolder, sACTDeutschFolderDisabled)
            End If

            DumpMsg("Unnötige Preference-Dateien werden entfernt...")
            ' Deletes each file whose full path contains Preferences_EXPLORER_NAVBAR_, ignoring
            ' case; a failed delete is reported and the loop goes on.
            aFiles = System.IO.Directory.GetFiles(sACTPreferencesFolder)
            For Each sFile In aFiles
                If sFile.ToLower.IndexOf("Preferences_EXPLORER_NAVBAR_".ToLower) >= 0 Then
                    Try
                        System.IO.File.Delete(sFile)
                    Catch ex As Exception

                        DumpError("Fehler: " & ex.Message)

                    End Try
                End If
            Next

            DumpMsg("ACT! wird mit englischen Resourcen gestartet...")
            m_ACTApp.Start()

            DumpMsg("Warte 8 Sekunden...")
            Application.DoEvents()
            ' Gives the new process 8 seconds before checking; if it is not running, the resource
            ' folder is moved back before returning 1.
            System.Threading.Thread.Sleep(8000)
            Application.DoEvents()

            If Not m_ACTApp.IsRunning Then
                DumpError("Es konnte ACT! nicht gestartet werden.")
                If System.IO.Directory.Exists(sACTDeutschFolderDisabled) Then System.IO.Directory.Move(sACTDeutschFolderDisabled, sACTDeutschFolder)
                Return 1
            End If

            DumpMsg("ACT! wurde mit englischen Resourcen gestartet.")
            DumpMsg("Sie können jetzt die nötigen Einstellungen in ACT! vornehmen.")
            DumpMsg("Wenn Sie damit fertig sind,")
            DumpMsg("drücken Sie bitte in diesem Fenster auf die Enter-Taste.")
            DumpMsg("")
            ' Blocks until Enter so the user can change settings in the English session.
            DumpEnter()


            If m_ACTApp.IsRunning Then
                DumpMsg("ACT! wird zunächst beendet...")
                m_ACTApp.Kill()
                DumpMsg("Warte 5 Sekunden...")
                Application.DoEvents()
                System.Threading.Thread.Sleep(5000)
                Application.DoEvents()
                If m_ACTApp.IsRunning Then
                    DumpError("Es konnte ACT! nicht beendet werden.")
                    If System.IO.Directory.Exists(sACTDeutschFolderDisabled) Then System.IO.Directory.Move(sACTDeutschFolderDisabled, sACTDeutschFolder)
                    Return 1
                End If
            End If

            DumpMsg("Unnötige Preference-Dateien werden entfernt...")
            aFiles = System.IO.Directory.GetFiles(sACTPreferencesFolder)
            For Each sFile In aFiles
                If sFile.ToLower.IndexOf("Preferences_EXPLORER_NAVBAR_".ToLower) >= 0 Then
                    Try
                        System.IO.File.Delete(sFile)
                    Catch ex As Exception

                        DumpError("Fehler: " & ex.Message)

                    End Try
                End If
            Next

            ' Renames the folder back only if the disabled name exists, which also restores a
            ' folder left disabled by an earlier interrupted run.
            If System.IO.Directory.Exists(sACTDeutschFolderDisabled) Then
                DumpMsg(String.Format("Der Resourcen-Ordner '{0}' wird wieder aktiviert...", sACTDeutschFolder))
                System.IO.Directory.Move(sACTDeutschFolderDisabled, sACTDeutschFolder)
            End If

            DumpMsg("ACT! wird mit deutschen Resourcen gestartet...")
            ' Starts again with the German resources restored; Main then falls through to return
            ' 0.
            m_ACTApp.Start()
        End If

        Return 0
    End Function

    Private Sub DumpMsg(ByVal MessageText As String)
        Console.WriteLine()
        Console.WriteLine(MessageText)
    End Sub

    Private Sub DumpError(ByVal ErrorText As String)
        Console.WriteLine()
        ' Writes the localized word for error, a colon and the text, with a blank line before and
        ' after.
        Console.WriteLine(m_Res.GetText(Res.Text.WordError) & ": {0}", ErrorText)
        Console.WriteLine()
    End Sub

    Private Sub DumpTitle()
        Console.WriteLine()
        Console.WriteLine("ACTPluginInstaller © 2006 by Example Software")
    End Sub

    Private Sub DumpInfo()
        Console.WriteLine("ACTPluginInstaller [/R PluginFile] [/I [Path\]PluginFile]")
        Console.WriteLine("Options:")
        Console.WriteLine("/R : Remove Plugin")
        Console.WriteLine("/I : Install Plugin")
        Console.WriteLine("/ACTRuns : Check for running ACT!")
    End Sub

    Private Sub DumpEnter()
        Console.WriteLine(m_Res.GetText(Res.Text.MsgPressEnter))
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' True if any argument starts with the slash, is longer than one character and contains
    ''' OptionChar anywhere, ignoring case; for example, '/ACTRuns' matches 'actruns'.
    ''' </summary>
    Private Function GetBooleanOption(ByVal Args() As String, ByVal OptionChar As String) As Boolean
        Dim iIn As Integer
        Dim iArgs As Integer = Args.Length

        For iIn = 0 To iArgs - 1
            If (Args(iIn).IndexOf(cOptionMarker) = 0) AndAlso _
            (Args(iIn).Length > 1) AndAlso _
            (Args(iIn).ToLower.IndexOf(OptionChar.ToLower) >= 0) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Accepts only two-character arguments such as '/I' or '/r' and returns the argument that
    ''' follows; {'/i','X.dll'} with 'i' gives 'X.dll', while a matching option in last place, or no
    ''' match, gives an empty string.
    ''' </summary>
    Private Function GetStringOption(ByVal Args() As String, ByVal OptionChar As String) As String
        Dim iIn As Integer
        Dim iArgs As Integer = Args.Length
        Dim sChar As String

        For iIn = 0 To iArgs - 1
            If (Args(iIn).IndexOf(cOptionMarker) = 0) AndAlso _
            (Args(iIn).Length = 2) Then
                sChar = Args(iIn).Chars(1)
                If sChar.ToLower = OptionChar.ToLower Then
                    If iIn < iArgs - 1 Then
                        Return Args(iIn + 1)
                    End If
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Folder of the running assembly, used to resolve relative /i paths.
    ''' </summary>
    Private Function GetAppFolder() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
End Module
