Imports System.IO
Imports System.Security.AccessControl

''' <summary>
''' Makes sure a folder exists and grants an account full control of it, inherited by its files
''' and subfolders. Windows only: Mono throws PlatformNotSupportedException.
''' </summary>
Public Class setPerm

    Public Sub CreateDir(ByVal path As String, ByVal account As String)
        Dim folder As DirectoryInfo = Directory.CreateDirectory(path)
        Dim security As DirectorySecurity = folder.GetAccessControl()
        security.AddAccessRule(New FileSystemAccessRule(account, FileSystemRights.FullControl, _
            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
        folder.SetAccessControl(security)
    End Sub

End Class
