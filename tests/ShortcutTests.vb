''' <summary>
''' Tests desktop and start-menu shortcut creation against fresh folders holding only the files each
''' test names. The shared constructor runs before any test here and puts the stubs folder first on
''' PATH, so the powershell.exe found there writes each .lnk as plain text lines that the tests read
''' back, looking for TargetPath= and WorkingDirectory= entries. InstalledGame builds each fake
''' install folder, one small file per name. The desktop test uses a unique link name and removes
''' what it created, and the start-menu test swaps the working folder and restores it afterwards.
''' </summary>
Public Class ShortcutTests
    Shared Sub New()
        ' The stand-in powershell.exe in stubs/ writes the links, found through PATH as the program finds it.
        Dim stubs = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "stubs"))
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Private Shared Function InstalledGame(ParamArray names As String()) As String
        Dim dir = NewDir()
        For Each name In names
            File.WriteAllText(Path.Combine(dir, name), "exe")
        Next
        Return dir
    End Function

    <Fact>
    Public Sub DesktopShortcutNamesTheInstalledGame()
        Dim install = InstalledGame("RECLAIM.exe")
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ' Records whether the Desktop folder already existed, so Finally removes only what this
        ' test made.
        Dim madeDesktop = Not Directory.Exists(desktop)
        Directory.CreateDirectory(desktop)
        ' A GUID in the link name avoids clashing with any link already on the desktop.
        Dim linkName = "RECLAIM test " & Guid.NewGuid().ToString("N")
        Try
            InstallEngine.CreateDesktopShortcut(install, linkName)
            Dim link = File.ReadAllLines(Path.Combine(desktop, linkName & ".lnk"))
            Assert.Contains("TargetPath=" & Path.Combine(install, "RECLAIM.exe"), link)
            Assert.Contains("WorkingDirectory=" & install, link)
        Finally
            File.Delete(Path.Combine(desktop, linkName & ".lnk"))
            If madeDesktop Then Directory.Delete(desktop, True)
        End Try
    End Sub

    <Fact>
    Public Sub DesktopShortcutNeedsTheGameExe()
        Assert.Throws(Of FileNotFoundException)(Sub() InstallEngine.CreateDesktopShortcut(InstalledGame("RECLAIM.pck")))
    End Sub

    <Fact>
    Public Sub StartMenuHasTheGameAndTheUpdaterWhereItIsInstalled()
        ' Mono has no start-menu folder, so the links land in RECLAIM/ under the working folder.
        Dim before = Environment.CurrentDirectory
        Environment.CurrentDirectory = NewDir()
        Try
            Dim menu = Path.Combine(Environment.CurrentDirectory, "RECLAIM")
            InstallEngine.CreateStartMenuShortcut(InstalledGame("RECLAIM.pck"))
            ' Without RECLAIM.exe, not even the menu folder is created.
            Assert.False(Directory.Exists(menu))

            InstallEngine.CreateStartMenuShortcut(InstalledGame("RECLAIM.exe"))
            ' Without ReclaimUpdater.exe, only the game's link is made.
            Assert.Equal({"RECLAIM.lnk"}, Directory.GetFiles(menu).Select(AddressOf Path.GetFileName))

            Dim withUpdater = InstalledGame("RECLAIM.exe", "ReclaimUpdater.exe")
            ' The same menu folder is reused, and its game link must now point at this newer
            ' install.
            InstallEngine.CreateStartMenuShortcut(withUpdater)
            Assert.Contains("TargetPath=" & Path.Combine(withUpdater, "RECLAIM.exe"), File.ReadAllLines(Path.Combine(menu, "RECLAIM.lnk")))
            Assert.Contains("TargetPath=" & Path.Combine(withUpdater, "ReclaimUpdater.exe"), File.ReadAllLines(Path.Combine(menu, "RECLAIM Updater.lnk")))
        Finally
            Environment.CurrentDirectory = before
        End Try
    End Sub
End Class
