' Stand-in for the Windows Script Host Object Model (COM, IWshRuntimeLibrary), compiled in where
' there is no COM. It holds only what Installer.CreateShortcut calls: Save writes a small text file
' with the target and the arguments in place of a .lnk file.
Namespace Global.IWshRuntimeLibrary

    Public Class IWshShell_Class

        Public Function CreateShortcut(PathLink As String) As Object
            Return New IWshShortcut(PathLink)
        End Function

    End Class

    Public Class IWshShortcut

        Private ReadOnly _strFullName As String

        Friend Sub New(FullName As String)
            _strFullName = FullName
        End Sub

        Public Property TargetPath As String = String.Empty
        Public Property Arguments As String = String.Empty

        ''' <summary>
        ''' Fails with DirectoryNotFoundException when the folder is missing, as the real one does.
        ''' </summary>
        Public Sub Save()
            IO.File.WriteAllText(_strFullName, $"TargetPath={TargetPath}{vbCrLf}Arguments={Arguments}{vbCrLf}")
        End Sub

    End Class

End Namespace
