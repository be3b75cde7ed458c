' Empty entry point, marked single-threaded apartment as Windows Forms requires.
Option Explicit On
Module main

    <STAThread()> _
    Public Sub Main()

    End Sub

End Module
