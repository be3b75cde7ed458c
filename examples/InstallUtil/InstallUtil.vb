Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Does InstallUtil's part for an installer assembly under Mono, whose installutil leaves the
''' installer's Context unset: creates each RunInstaller(True) Installer in the assembly, gives it
''' an InstallContext with assemblypath, and calls Install then Commit, or Uninstall with /u.
''' usage: InstallUtil.exe [/u] ASSEMBLY
''' </summary>
Module InstallUtil

    Sub Main(ByVal args() As String)
        Dim assemblyPath As String = IO.Path.GetFullPath(args(args.Length - 1))
        For Each installerType As Type In Reflection.Assembly.LoadFrom(assemblyPath).GetTypes()
            Dim runInstaller As RunInstallerAttribute = Attribute.GetCustomAttribute(installerType, GetType(RunInstallerAttribute))
            If runInstaller Is Nothing OrElse Not runInstaller.RunInstaller Then Continue For
            Dim installer As Installer = Activator.CreateInstance(installerType)
            ' Set after creating the context: Mono's InstallContext lower-cases each argument, its value included.
            installer.Context = New InstallContext()
            installer.Context.Parameters("assemblypath") = assemblyPath
            Dim state As New Hashtable()
            If args(0) = "/u" Then
                installer.Uninstall(state)
            Else
                installer.Install(state)
                installer.Commit(state)
            End If
        Next
    End Sub

End Module
