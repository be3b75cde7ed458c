' Stand-in for Windows Script Host's WshShell (COM library IWshRuntimeLibrary), which this machine
' does not have: CreateShortcut gives a shortcut whose Save writes its properties, one per line
' as Name=Value, into the file at its path.
Public Class WshShell

    Public Function CreateShortcut(ByVal pathLink As String) As IWshShortcut
        Return New IWshShortcut(pathLink)
    End Function

End Class

''' <summary>
''' The shortcut that WshShell.CreateShortcut gives.
''' </summary>
Public Class IWshShortcut

    Private ReadOnly fullName As String

    Public TargetPath As String
    Public WindowStyle As Integer
    Public Description As String
    Public WorkingDirectory As String
    Public IconLocation As String

    Friend Sub New(ByVal pathLink As String)
        fullName = pathLink
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(fullName, New String() {"[Shortcut]", "TargetPath=" & TargetPath, "WindowStyle=" & WindowStyle, _
            "Description=" & Description, "WorkingDirectory=" & WorkingDirectory, "IconLocation=" & IconLocation})
    End Sub

End Class
