' Stand-in for ACT! itself (act9.exe, product version 9), which can't be had here. It registers
' its own folder as ACT!'s install (HKLM\SOFTWARE\ACT\Install, value InstallPath), makes sure the
' Plugins folder and the per-user Preferences folder exist, then shows a main window until it is
' closed.
Module Act9
    Sub Main()
        Using installKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\ACT\Install")
            installKey.SetValue("InstallPath", Application.StartupPath)
        End Using
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "Plugins"))
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ACT", "ACT For Windows 9", "Preferences"))

        Application.Run(New Form With {.Text = "ACT! (stand-in)"})
    End Sub
End Module
