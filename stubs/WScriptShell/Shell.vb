' Stand-in for COM's WScript.Shell (no COM here): CreateShortcut gives a shortcut whose Save writes
' a text file naming the target and the working folder.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class Shell
    Public Function CreateShortcut(ByVal path As String) As Shortcut
        Return New Shortcut With {.FullName = path}
    End Function
End Class

Public Class Shortcut
    Public FullName As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String

    Public Sub Save()
        Dim ruta As String = FullName.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ruta))
        File.WriteAllLines(ruta, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory})
    End Sub
End Class
