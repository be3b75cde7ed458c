Imports PELVIFEN.Server.Configuration
Imports PELVIFEN.Utils.Text

''' <summary>
''' The installer as the InstallUtil example starts it (examples/InstallUtil), on a copy of the
''' install folder (out/) at a path with upper-case letters and a metabase that the test writes
''' under a windir of its own. The shortcuts land in /Scout (the Start-menu folder is "" under
''' Mono), which the tests remove.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Walks up from the folder the tests run in until it finds the solution file; the out and
    ''' stubs folders are then found from that folder.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' A new instance is built for each test, so every test gets its own install copy and its own
    ''' windir, both under fresh temp folders.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly windir As String = NewFolder()
    Private ReadOnly metabase As String = Path.Combine(windir, "system32", "inetsrv", "MetaBase.xml")
    Private Const Shortcuts As String = "/Scout"

    Private Shared Function FindRoot() As String
        Dim candidate As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(candidate.FullName, "PELVIFEN.sln"))
            candidate = candidate.Parent
        End While
        Return candidate.FullName
    End Function

    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, so each call makes a new folder whose
    ''' name is unique.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Pelvifen-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' EnvironmentVariables only reaches the child process when UseShellExecute is False.
    ''' MONO_IOMAP=all lets Mono resolve the Windows-style paths (backslashes, any letter case) that
    ''' the installer builds. A run that hangs is killed after two minutes, and its exit code is
    ''' then checked like any other.
    ''' </summary>
    Private Shared Sub Run(ByVal program As String, ByVal arguments As String, Optional ByVal windir As String = Nothing, Optional ByVal exitCode As Integer = 0)
        Dim start As New ProcessStartInfo(program, arguments)
        start.UseShellExecute = False
        If windir IsNot Nothing Then start.EnvironmentVariables("windir") = windir
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using process As Process = Process.Start(start)
            If Not process.WaitForExit(120000) Then process.Kill()
            Assert.Equal(exitCode, process.ExitCode)
        End Using
    End Sub

    Public Sub New()
        ' The -T option copies the contents of out into the folder NewFolder already made, instead
        ' of into a subfolder of it.
        Run("cp", "-rT " & Path.Combine(Root, "out") & " " & folder)
        ' An index left there by an earlier start would make Install ask whether to delete it.
        If Directory.Exists(Path.Combine(folder, "index")) Then Directory.Delete(Path.Combine(folder, "index"), True)
        Run("cp", "-rT " & Path.Combine(Root, "stubs", "windir") & " " & windir)
        ' Empty .cs and .resx files are planted so the first test can check that Install removes
        ' them from Web.
        File.WriteAllText(Path.Combine(folder, "Web", "Default.aspx.cs"), "")
        File.WriteAllText(Path.Combine(folder, "Web", "bin", "Default.resx"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The check is needed because the uninstall test already removes Shortcuts, and some tests
        ' never create it.
        If Directory.Exists(Shortcuts) Then Directory.Delete(Shortcuts, True)
        Directory.Delete(windir, True)
    End Sub

    Private Sub WriteMetabase(ByVal sites As String)
        File.WriteAllText(metabase, "<IIsComputer Name=""localhost""><IIsWebService Name=""W3SVC"">" & sites & "</IIsWebService></IIsComputer>")
    End Sub

    ''' <summary>
    ''' Options are appended with no separator, so callers pass a leading space. For example, " /u"
    ''' makes InstallUtil see /u as args(0) and the assembly as the last argument.
    ''' </summary>
    Private Sub Install(Optional ByVal options As String = "", Optional ByVal exitCode As Integer = 0)
        Run("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallUtil.exe") & options & " " & Path.Combine(folder, "WebSiteInstaller.exe"), windir, exitCode)
    End Sub

    ''' <summary>
    ''' Reloads the file on each call so it sees what the installer saved.
    ''' </summary>
    Private Function VirtualDirectories() As XmlNodeList
        Dim document As New XmlDocument()
        document.Load(metabase)
        Return document.SelectNodes("//IIsWebServer[@Name='1']/IIsWebVirtualDir[@Name='Root']/IIsWebVirtualDir")
    End Function

    <Fact>
    Public Sub InstallSetsUpTheSiteTheSettingsAndTheShortcuts()
        WriteMetabase("<IIsWebServer Name=""1"" ServerComment=""Default Web Site""><IIsWebVirtualDir Name=""Root"" /></IIsWebServer>")

        Install()

        ' The metabase starts with an empty Root, so the first virtual directory under it is the
        ' one the installer added.
        Dim scout As XmlElement = VirtualDirectories().Item(0)
        Assert.Equal("Scout", scout.GetAttribute("Name"))
        Assert.Equal(folder & "\Web", scout.GetAttribute("Path"))
        Assert.Equal("False", scout.GetAttribute("AuthAnonymous"))
        Assert.Equal("513", scout.GetAttribute("AccessFlags"))
        ' AppCreate joins the names from W3SVC down to the entry, leaving out the machine entry,
        ' and puts /LM in front: /LM + /W3SVC/1/Root/Scout.
        Assert.Equal("/LM/W3SVC/1/Root/Scout", scout.GetAttribute("AppRoot"))

        Dim config As IndexerConfig = IndexerConfig.Load(Path.Combine(folder, "config.xml"))
        Assert.Equal(folder & "\index", config.IndexPath)
        Assert.Equal("Eval", config.licenseDetails.getLicenseType())
        Assert.Equal("5000", config.licenseDetails.getLicensedDocuments())
        Assert.Equal(Today.AddDays(15), DateTimeUtil.parseDate(config.licenseDetails.getLicenseExpires()))
        Assert.Contains("key=""indexPath"" value=""" & folder & "\index""", File.ReadAllText(Path.Combine(folder, "Web", "web.config")))
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "Web"), "*.cs", SearchOption.AllDirectories))
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "Web"), "*.resx", SearchOption.AllDirectories))
        Assert.Contains("TargetPath=" & folder & "\ScoutServerManager.exe", File.ReadAllText(Path.Combine(Shortcuts, "Scout Server Manager.lnk")))
        Assert.True(File.Exists(Path.Combine(Shortcuts, "Scout Installation Guide.lnk")))
        ' Polls 100 times at 100 ms each, up to ten seconds, because the log may appear only after
        ' the installer has exited.
        For i As Integer = 1 To 100
            If File.Exists(Path.Combine(folder, "ScoutServerManager.log")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(File.Exists(Path.Combine(folder, "ScoutServerManager.log")), "the server manager was not started")
    End Sub

    <Fact>
    Public Sub InstallReusesAnExistingVirtualDirectory()
        WriteMetabase("<IIsWebServer Name=""1"" ServerComment=""Default Web Site""><IIsWebVirtualDir Name=""Root""><IIsWebVirtualDir Name=""Scout"" Path=""old"" /></IIsWebVirtualDir></IIsWebServer>")

        Install()

        ' Single shows that the existing Scout entry was updated in place, with "old" replaced,
        ' and that no second entry was added.
        Dim scout As XmlElement = Assert.Single(VirtualDirectories().Cast(Of XmlElement)())
        Assert.Equal(folder & "\Web", scout.GetAttribute("Path"))
    End Sub

    <Fact>
    Public Sub InstallThatFailsEndsInAnError()
        ' On the one site of the stand-in metabase that the test's windir holds.
        File.WriteAllText(Path.Combine(folder, "config.xml"), "<IndexerConfig>")

        ' The installer shows the error in a message box: answer it as a user does.
        Using answer As Process = Process.Start("xdotool", "search --sync --name ^WebSiteInstaller$ windowfocus --sync key Return")
            ' xdotool waits for the window titled exactly WebSiteInstaller and presses Return. It
            ' is started before Install so it is already waiting when the message box opens.
            Install(exitCode:=1)
        End Using
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheShortcuts()
        ' The folder holds one file so the test shows that /u removes the whole folder, not only
        ' the shortcut files.
        Directory.CreateDirectory(Shortcuts)
        File.WriteAllText(Path.Combine(Shortcuts, "Scout Server Manager.lnk"), "")

        Install(" /u")

        Assert.False(Directory.Exists(Shortcuts))
    End Sub

    <Fact>
    Public Sub SiteSelectionListsTheWebSitesByServerComment()
        ' The IIsFilters entry sits among the sites to check that only IIsWebServer entries are
        ' listed.
        WriteMetabase("<IIsWebServer Name=""1"" ServerComment=""Default Web Site"" /><IIsFilters Name=""Filters"" /><IIsWebServer Name=""7"" ServerComment=""Intranet"" />")
        Environment.SetEnvironmentVariable("windir", windir)

        Using form As New Global.WebSiteInstaller.frmSelectSite()
            form.Show()
            Dim sites As Windows.Forms.ComboBox = form.Controls("cboSites")
            Assert.Equal(New String() {"Default Web Site", "Intranet"}, sites.Items.Cast(Of Global.WebSiteInstaller.SiteDesc)().Select(Function(s) s.SiteName).ToArray())
            sites.SelectedIndex = 1
            ' SelectedValue is the site's Name attribute, not its ServerComment: index 1,
            ' Intranet, gives "7".
            Assert.Equal("7", sites.SelectedValue)
        End Using
    End Sub

End Class
