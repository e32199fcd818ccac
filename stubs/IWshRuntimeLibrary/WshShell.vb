' Stand-in for the Windows Script Host object model (COM's IWshRuntimeLibrary), which these machines lack.
' CreateShortcut gives a shortcut whose Save() writes a small text file at the shortcut's path.
Namespace Global.IWshRuntimeLibrary

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As IWshShortcut
            Return New IWshShortcut With {.FullName = PathLink}
        End Function
    End Class

    Public Class IWshShortcut
        Public Property FullName As String
        Public Property TargetPath As String
        Public Property WorkingDirectory As String
        Public Property Arguments As String
        Public Property IconLocation As String
        Public Property Description As String
        Public Property WindowStyle As Integer

        Public Sub Save()
            System.IO.File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "Arguments=" & Arguments,
                                                    "IconLocation=" & IconLocation, "Description=" & Description, "WindowStyle=" & WindowStyle})
        End Sub
    End Class
End Namespace
