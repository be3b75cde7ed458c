Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Configuration.Install
Imports system.io
Imports system.directoryservices
Imports PELVIFEN.Server.Configuration
Imports System.Xml
Imports Microsoft.Win32.Security
Imports IWshRuntimeLibrary

<RunInstaller(True)> _
Public Class WebSiteInstaller
    Inherits System.Configuration.Install.Installer
    ''' <summary>
    ''' Holds the folder of the installed assembly. Install sets it first, from the "assemblypath"
    ''' context parameter, and createVD, the shortcut methods and createEvalLicense all build their
    ''' paths from it, so they are only valid after that step.
    ''' </summary>
    Private workingFolder As DirectoryInfo
#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        Try

            ' Every later path (Web, index, config.xml, the manager executable) is a child of this
            ' directory. For example, an assembly at C:\App\Setup.dll gives C:\App\Web and
            ' C:\App\index.
            workingFolder = New System.IO.FileInfo(Me.Context.Parameters("assemblypath")).Directory
            Dim webID As String = ""
            ' If the IIS metabase lists no web sites, the user is told, the install state is
            ' rolled back and the method returns normally rather than throwing.
            If getWebCount() = 0 Then
                MsgBox("Unable to detect a running Web Site." & vbcrlf & "Please ensure IIS is running and a Web Site is started.", MsgBoxStyle.Critical, "Error...")

                Me.Rollback(stateSaver)
                Return
            Else
                ' The sites are enumerated a second time here. With two or more sites the user
                ' picks one in frmSelectSite, and cancelling the dialog rolls back the same way as
                ' having no site.
                If getWebCount() > 1 Then
                    Dim frmInstall = New frmSelectSite()

                    If frmInstall.ShowDialog() = DialogResult.OK Then
                        webID = frmInstall.SelectedSite
                    Else
                        Me.Rollback(stateSaver)
                        Return
                    End If
                Else
                    ' With exactly one site, its metabase name is used as the site ID. That name
                    ' is later converted with CInt when ASP.NET is registered.
                    webID = getWebID(1)
                End If
                Dim VDirEntry As DirectoryEntry
                ' An existing virtual directory is reused, so reinstalling does not add a second
                ' one. Either way, the settings below are overwritten, replacing the path that
                ' createVD assigned.
                If doesVDExist(webID) Then
                    VDirEntry = getVD(webID)
                Else
                    VDirEntry = createVD(webID)
                End If
                VDirEntry.Properties("Path")(0) = workingFolder.FullName & "\Web"


                VDirEntry.Properties("AuthAnonymous")(0) = False

                VDirEntry.Properties("AccessFlags")(0) = 513
                VDirEntry.Properties("ContentIndexed")(0) = 0
                VDirEntry.Properties("FrontPageWeb")(0) = 1
                ' The property changes are committed before AppCreate is invoked, so the
                ' application is created on the saved directory settings.
                VDirEntry.CommitChanges()
                VDirEntry.Invoke("AppCreate", New Object() {True})
            End If
            ' Source and resource files are removed from every subfolder of Web. The extension is
            ' lower-cased first, so ".CS" and ".Resx" are deleted too.
            Dim deletedirinfo As New DirectoryInfo(workingFolder.FullName & "\Web")

            Dim deletedirfiles As FileInfo() = deletedirinfo.GetFiles("*.*", SearchOption.AllDirectories)

            For Each dFile In deletedirfiles
                If dFile.Extension.ToLower = ".cs" Or dFile.Extension.ToLower = ".resx" Then
                    dFile.Delete()
                End If
            Next

            Dim indexConfig As IndexerConfig = IndexerConfig.Load(workingFolder.FullName & "\config.xml")

            ' The user is asked only when an index folder already exists. A failed delete is
            ' ignored, so the old data can remain without any message.
            If System.IO.Directory.Exists(workingFolder.FullName & "\index") Then


                If MsgBox("Do you want to delete your old index data?", MsgBoxStyle.YesNo, "Found existing Index") = MsgBoxResult.Yes Then

                    Try
                        Directory.Delete(workingFolder.FullName & "\index", True)
                    Catch ex As Exception

                    End Try

                End If
            End If

            ' The index path is forced to the install folder's index subfolder whatever config.xml
            ' held before, and is saved straight away.
            indexConfig.IndexPath = workingFolder.FullName & "\index"
            indexConfig.Save(workingFolder.FullName & "\config.xml")

            Dim cfg As XmlDocument = New XmlDocument
            ' With no resolver, loading web.config does not fetch external DTDs or entities.
            cfg.XmlResolver = Nothing
            cfg.Load(workingFolder.FullName & "\Web\web.config")

            ' Every appSettings entry whose key is "indexPath" gets the same value. If no such
            ' entry exists, nothing is added and the file is saved unchanged.
            For Each node As XmlNode In cfg.SelectNodes("configuration/appSettings/add")

                If node.Attributes("key").Value = "indexPath" Then

                    node.Attributes("value").Value = workingFolder.FullName & "\index"

                End If
            Next

            cfg.Save(workingFolder.FullName & "\Web\web.config")
            Try
                ' The index folder may have just been deleted above, so it is recreated before
                ' permissions are applied.
                If New IO.DirectoryInfo(workingFolder.FullName & "\index").Exists = False Then
                    System.IO.Directory.CreateDirectory(workingFolder.FullName & "\index")
                End If

                Dim permissions As New setPerm

                ' Permissions are applied to the index folder and then to the whole install
                ' folder, both for the "EVERYONE" account.
                permissions.CreateDir(workingFolder.FullName & "\index", "EVERYONE")
                permissions.CreateDir(workingFolder.FullName, "EVERYONE")
            Catch ex As PlatformNotSupportedException
                ' No folder permissions on this platform (Mono): the folder stays as created.
            End Try
            ' Builds arguments of the form " -sn W3SVC/<id>/root/Scout". For example, site "1"
            ' gives " -sn W3SVC/1/root/Scout". A non-numeric site name would make CInt throw, and
            ' the outer handler would then roll back.
            setDotNetVersion(CInt(webID), "Scout")

            ' Both shortcut methods swallow their own errors, so a failed shortcut never stops the
            ' install.
            createShortcut()
            createShortcutPDF()

            ' Runs after the index path has been saved, and saves config.xml again only when it
            ' changes the license.
            createEvalLicense(indexConfig)

            Process.Start(workingFolder.FullName & "\\ScoutServerManager.exe")
        Catch ex As Exception
            ' Any other failure is shown in full, rolled back and rethrown, so the installer
            ' reports the install as failed.
            MsgBox(ex.ToString)

            Me.Rollback(stateSaver)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs aspnet_regiis from the framework folder under %windir% for the given site and virtual
    ''' directory. It starts the process and returns without waiting, so its exit code and output
    ''' are never checked.
    ''' </summary>
    Private Sub setDotNetVersion(ByVal webSiteNum As Integer, ByVal VDirName As String)

        ' Provide the version of ASP.NET for which you want to 
        ' register your application.
        Dim versionName As String = "v2.0.50727"
        Dim windows As String = Environment.GetEnvironmentVariable("windir")
        Dim aspnet_regiis_path As String = windows & "\Microsoft.NET\Framework\" & versionName & "\aspnet_regiis "
        Dim parameters As String = " -sn W3SVC/" & webSiteNum & "/root/" & VDirName

        ' Create the process information for the ProcessStartInfo.
        Dim myProcess As New Process
        ' Use ProcessStartInfo class.
        myProcess.StartInfo.FileName = aspnet_regiis_path
        myProcess.StartInfo.Arguments = parameters
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.StartInfo.RedirectStandardOutput = True

        myProcess.Start()
    End Sub

    ''' <summary>
    ''' Counts only children whose schema class is IIsWebServer, so other metabase nodes under W3SVC
    ''' are ignored. The result accumulates in the implicit function variable, which starts at 0.
    ''' </summary>
    Private Function getWebCount() As Integer
        Dim directoryEntry As New DirectoryEntry("IIS://localhost/W3SVC")
        For Each v As DirectoryEntry In directoryEntry.Children
            If v.SchemaClassName = "IIsWebServer" Then
                getWebCount += 1
            End If
        Next
    End Function

    ''' <summary>
    ''' The index is a 1-based position among IIsWebServer children in enumeration order. Nothing is
    ''' returned when there are fewer sites than the index.
    ''' </summary>
    Private Function getWebID(ByVal index As Integer) As String
        Dim siteCount As Integer
        Dim directoryEntry As New DirectoryEntry("IIS://localhost/W3SVC")

        For Each v As DirectoryEntry In directoryEntry.Children
            If v.SchemaClassName = "IIsWebServer" Then
                siteCount += 1
                If siteCount = index Then
                    Return (v.Name)
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    '''  Check if the virtual directory exists.
    ''' </summary>
    Private Function doesVDExist(ByVal siteID As String) As Boolean
        ' Looks under the matching site's Root virtual directory and compares child names
        ' upper-cased, so any casing of the name counts as existing.
        Dim directoryEntry As New DirectoryEntry("IIS://localhost/W3SVC")

        For Each v As DirectoryEntry In directoryEntry.Children
            If v.SchemaClassName = "IIsWebServer" Then
                If siteID = v.Name Then

                    For Each vr As DirectoryEntry In v.Children.Find("Root", "IIsWebVirtualDir").Children

                        If vr.Name.ToUpper = "SCOUT" Then
                            Return True

                        End If
                    Next
                End If
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' Uses the same search as doesVDExist but returns the entry itself. Install calls it only
    ''' after doesVDExist returned True, so the Nothing result is not expected there.
    ''' </summary>
    Private Function getVD(ByVal siteID As String) As DirectoryEntry
        Dim directoryEntry As New DirectoryEntry("IIS://localhost/W3SVC")

        For Each v As DirectoryEntry In directoryEntry.Children
            If v.SchemaClassName = "IIsWebServer" Then
                If siteID = v.Name Then

                    For Each vr As DirectoryEntry In v.Children.Find("Root", "IIsWebVirtualDir").Children

                        If vr.Name.ToUpper = "SCOUT" Then
                            Return vr

                        End If
                    Next
                End If
            End If
        Next
        Return Nothing

    End Function
    ''' <summary>
    '''  Create the virtual directory.
    ''' </summary>
    Private Function createVD(ByVal SiteID As String) As DirectoryEntry
        ' Adds the virtual directory under the site's Root, commits it, and makes it an
        ' application. The Path set here is the bare install folder, which Install then replaces
        ' with the Web subfolder. Nothing is returned if no site has the given ID.
        Dim directoryEntry As New DirectoryEntry("IIS://localhost/W3SVC")

        For Each v As DirectoryEntry In directoryEntry.Children
            If v.SchemaClassName = "IIsWebServer" Then
                If SiteID = v.Name Then

                    Dim VDirEntry As DirectoryEntry = v.Children.Find("Root", "IIsWebVirtualDir").Children.Add("Scout", "IIsWebVirtualDir")
                    VDirEntry.Properties("Path")(0) = workingFolder.FullName

                    VDirEntry.Properties("AccessFlags")(0) = 513
                    VDirEntry.Properties("FrontPageWeb")(0) = 1
                    VDirEntry.CommitChanges()

                    VDirEntry.Invoke("AppCreate", New Object() {True})
                    VDirEntry.CommitChanges()
                    Return VDirEntry
                End If
            End If
        Next
        Return Nothing

    End Function
    Private Sub deleteDir(ByVal path As String)
        Dim di As New DirectoryInfo(path)
        For Each f As FileInfo In di.GetFiles
            Try
                If f.Attributes & 1 <> 0 Then
                    f.Attributes -= 1
                    f.Delete()
                End If
            Catch ex As Exception

            End Try
        Next
        ' Errors from individual subfolders are swallowed. The final recursive Directory.Delete
        ' removes whatever remains and is the one call here that can throw to the caller.
        Dim diInfo As New DirectoryInfo(path)
        For Each d As DirectoryInfo In diInfo.GetDirectories
            Try
                deleteDir(d.FullName)

            Catch ex As Exception

            End Try
        Next
        Directory.Delete(path, True)
    End Sub

    ''' <summary>
    ''' Uninstall only removes the Start menu folder. The IIS virtual directory, config.xml,
    ''' web.config and the index data are left in place, and any error is ignored.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)

        Try
            removeShortcut()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub removeShortcut()
        ' The Start menu folder holds both shortcuts made during install, so deleting it
        ' recursively removes them together.
        Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\Scout", True)
    End Sub

    ''' <summary>
    ''' Creates the Start menu subfolder if it is missing, then writes a .lnk that starts the
    ''' manager executable from the install folder and takes its first icon.
    ''' </summary>
    Private Sub createShortcut()
        Dim WshShell As New IWshRuntimeLibrary.WshShell
        Dim targetPath As String
        Dim link As IWshRuntimeLibrary.IWshShortcut
        Try
            'Generate a path for a link in the Start menu's Programs folder.
            targetPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs)

            If New IO.DirectoryInfo(targetPath & "\Scout").Exists Then
            Else
                System.IO.Directory.CreateDirectory(targetPath & "\Scout")
            End If
            targetPath = targetPath & "\Scout"
            'Create a new WshShortcut object.
            link = WshShell.CreateShortcut(targetPath & "\Scout Server Manager.lnk")
            'Set WshShortcut object properties. WindowStyle set to 1 activates and displays the window.
            With link
                .TargetPath = workingFolder.FullName & "\ScoutServerManager.exe"
                .WindowStyle = 1
                .Description = "Scout Server Manager"
                .WorkingDirectory = workingFolder.FullName
                ' Description is assigned twice, and only this later value is saved with the
                ' shortcut.
                .Description = "The Scout Server Manager, allow you to change the Scout indexing service options."
                .IconLocation = workingFolder.FullName & "\ScoutServerManager.exe, 0"
                .Save()
            End With
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Uses the same Start menu folder as createShortcut, but the target is a web address. No
    ''' working directory or icon is set, so the shell picks its own.
    ''' </summary>
    Private Sub createShortcutPDF()
        Dim WshShell As New IWshRuntimeLibrary.WshShell
        Dim targetPath As String
        Dim link As IWshRuntimeLibrary.IWshShortcut
        Try
            'Generate a path for a link in the Start menu's Programs folder.
            targetPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs)

            If New IO.DirectoryInfo(targetPath & "\Scout").Exists Then
            Else
                System.IO.Directory.CreateDirectory(targetPath & "\Scout")
            End If
            targetPath = targetPath & "\Scout"
            'Create a new WshShortcut object.
            link = WshShell.CreateShortcut(targetPath & "\Scout Installation Guide.lnk")
            'Set WshShortcut object properties. WindowStyle set to 1 activates and displays the window.
            With link
                .TargetPath = "http://www.vendor.example/downloads/Scout_Installation_Guide.pdf"
                .WindowStyle = 1
                .Description = "Scout Installation Guide"
                .Description = "The Scout Server Installation Guide."
                .Save()
            End With
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes an evaluation license only when none exists or the current type is empty or "Eval".
    ''' Any other license type is left untouched and config.xml is not saved again. An existing
    ''' evaluation therefore gets a fresh period on every reinstall: installing on day D sets the
    ''' expiry to D plus 15 days, with a 5000-document limit and empty support fields.
    ''' </summary>
    Private Sub createEvalLicense(ByVal cnf As IndexerConfig)
        If cnf.licenseDetails Is Nothing Then
            cnf.licenseDetails = New PELVIFEN.Server.Configuration.License()
            cnf.licenseDetails.setLicenseType("Eval")

            cnf.licenseDetails.setLicensedDocuments(5000)
            cnf.licenseDetails.setPremiumSupport("")
            cnf.licenseDetails.setSupportNumber("")
            cnf.licenseDetails.setLicenseExpires(PELVIFEN.Utils.Text.DateTimeUtil.toDateString(Now.AddDays(15)))
            cnf.Save(workingFolder.FullName & "\config.xml")
        Else
            If cnf.licenseDetails.getLicenseType() = "" Or cnf.licenseDetails.getLicenseType() = "Eval" Then
                cnf.licenseDetails.setLicenseType("Eval")

                cnf.licenseDetails.setLicensedDocuments(5000)
                cnf.licenseDetails.setPremiumSupport("")
                cnf.licenseDetails.setSupportNumber("")
                cnf.licenseDetails.setLicenseExpires(PELVIFEN.Utils.Text.DateTimeUtil.toDateString(Now.AddDays(15)))
                cnf.Save(workingFolder.FullName & "\config.xml")
            End If
        End If
    End Sub

End Class
