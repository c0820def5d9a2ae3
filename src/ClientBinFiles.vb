' Collects files under an install directory and later copies that whole tree into an application
' directory. AddFile writes one file beneath the install directory, creating its parent folder if
' needed, and SaveFiles mirrors everything there, recursively, into the target.
Imports System.IO

Public Class ClientBinFiles

    Private _strInstallDirectory As String = String.Empty

    Sub New(InstallDirectory As String)
        _strInstallDirectory = InstallDirectory
    End Sub

    Public Sub AddFile(FileName As String, Bytes() As Byte)
        ' FileName may include subfolders, so the parent folder is taken from the combined path
        ' rather than from the install directory.
        Dim strFile = Path.Combine(_strInstallDirectory, FileName)
        Dim strDirectory = Path.GetDirectoryName(strFile)
        If Not Directory.Exists(strDirectory) Then Directory.CreateDirectory(strDirectory)

        File.WriteAllBytes(strFile, Bytes)
    End Sub
    Public Sub SaveFiles(AppDirectory As String)
        CopyFiles(_strInstallDirectory, AppDirectory)
    End Sub

    Private Sub CopyFiles(SourceDirectory As String, TargetDirectory As String)
        If Not Directory.Exists(TargetDirectory) Then Directory.CreateDirectory(TargetDirectory)

        Dim SourceDirectoryInfo = New DirectoryInfo(SourceDirectory)
        For Each FileInfoItem As FileInfo In SourceDirectoryInfo.GetFiles
            ' Overwrite is True, so same-named files in the target are replaced, while files found
            ' only in the target are left untouched.
            File.Copy(FileInfoItem.FullName, Path.Combine(TargetDirectory, FileInfoItem.Name), True)
        Next
        For Each SubDirectoryInfoItem In SourceDirectoryInfo.GetDirectories
            CopyFiles(SubDirectoryInfoItem.FullName, Path.Combine(TargetDirectory, SubDirectoryInfoItem.Name))
        Next
    End Sub
End Class
