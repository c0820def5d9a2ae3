' Stand-in for the app server (rzaapi) and its file store, for runs and tests away from the real
' ones. It serves, on 127.0.0.1, what Installer asks for:
'   GET /rzaapi/AutoUpdate/GetBlobContainerSasUri  the file store's BaseAddress and FullAddress
'   GET BaseAddress   (/clientbin)                 one line "relative/path;last write;size" per file
'   GET FullAddress   (/clientbin/<name>)          that file's bytes
' Start: mono AppServer.exe <folder> <port>
Imports System.IO
Imports System.Net
Imports System.Text

Public Class Server
    Implements IDisposable

    Private Const ListPath As String = "/clientbin"

    Private ReadOnly _strFolder As String
    Private ReadOnly _strAddress As String
    Private ReadOnly _objListener As New HttpListener

    Sub New(Folder As String, Port As Integer)
        _strFolder = Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar)
        _strAddress = $"http://127.0.0.1:{Port}"
        _objListener.Prefixes.Add(_strAddress & "/")
    End Sub

    Public Sub Start()
        _objListener.Start()
        Task.Run(AddressOf Listen)
    End Sub

    Private Sub Listen()
        Do
            Dim objContext As HttpListenerContext
            Try
                objContext = _objListener.GetContext()
            Catch ex As Exception When Not _objListener.IsListening
                Return
            End Try
            Task.Run(Sub() Answer(objContext))
        Loop
    End Sub

    Private Sub Answer(Context As HttpListenerContext)
        Using objResponse = Context.Response
            ' Only GET is answered; any other method gets an empty path and so a 404.
            Dim strPath = If(Context.Request.HttpMethod = "GET", Uri.UnescapeDataString(Context.Request.Url.AbsolutePath), String.Empty)
            Dim arrBytes As Byte() = Nothing
            If strPath = "/rzaapi/AutoUpdate/GetBlobContainerSasUri" Then
                objResponse.ContentType = "application/json"
                arrBytes = Encoding.UTF8.GetBytes($"{{""BaseAddress"":""{_strAddress}{ListPath}"",""FullAddress"":""{_strAddress}{ListPath}/[DATEI]""}}")
            ElseIf strPath = ListPath Then
                objResponse.ContentType = "text/plain"
                arrBytes = Encoding.UTF8.GetBytes(FileList())
            ElseIf strPath.StartsWith(ListPath & "/") Then
                ' Only files inside the folder are served.
                Dim strFile = Path.GetFullPath(Path.Combine(_strFolder, strPath.Substring(ListPath.Length + 1)))
                If strFile.StartsWith(_strFolder & Path.DirectorySeparatorChar) AndAlso File.Exists(strFile) Then arrBytes = File.ReadAllBytes(strFile)
            End If

            If arrBytes Is Nothing Then
                objResponse.StatusCode = 404
            Else
                objResponse.ContentLength64 = arrBytes.Length
                objResponse.OutputStream.Write(arrBytes, 0, arrBytes.Length)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Every file under the folder, one line each, joined by CRLF: "relative/path;last write;size".
    ''' </summary>
    Protected Overridable Function FileList() As String
        Return String.Join(vbCrLf, From strFile In Directory.GetFiles(_strFolder, "*", SearchOption.AllDirectories)
                                   Select $"{strFile.Substring(_strFolder.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c)};{File.GetLastWriteTimeUtc(strFile):yyyy-MM-dd HH:mm:ss};{New FileInfo(strFile).Length}")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _objListener.Close()
    End Sub

End Class

Module Program

    Sub Main(args As String())
        Dim objServer As New Server(args(0), CInt(args(1)))
        objServer.Start()
        Console.WriteLine($"Listening on http://127.0.0.1:{args(1)}, serving {args(0)}. Stop with Ctrl+C.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
