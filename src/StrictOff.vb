''' <summary>
''' Creates a desktop shortcut named Title that points at FileName and starts in DirName. It uses
''' the Windows Script Host shell through late-bound COM calls, and returns False on any failure.
''' </summary>
Module StrictOff
    Public Function CreateShortCut(ByVal DirName As String, ByVal FileName As String, ByVal Title As String) As Boolean

        Dim shell As Object
        Dim Shortcut As Object
        Dim DesktopDir As String
        Try


            shell = CreateObject("WScript.Shell")
            DesktopDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
            ' The shortcut file is Title plus ".lnk" in the current user's desktop folder; saving
            ' overwrites an existing shortcut of the same name.
            Shortcut = shell.CreateShortcut(DesktopDir & "\" & Title & ".lnk")
            Shortcut.TargetPath = FileName
            Shortcut.WorkingDirectory = DirName
            Shortcut.Save()

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

End Module
