Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Xunit

Public Class DownloadRulesTests

    ''' <summary>
    ''' Builds a result whose BaseAddress is Length copies of "a", so the body size depends on
    ''' Length alone; FullAddress stays fixed so each test can check that it comes back unchanged.
    ''' </summary>
    Private Shared Function Json(Length As Integer) As ResultBlobContainerSas
        Return New ResultBlobContainerSas With {.BaseAddress = New String("a"c, Length), .FullAddress = "x/[DATEI]"}
    End Function

    <Fact>
    Public Sub LargeBodyIsDeflatedTaggedAndReadBack()
        ' The test expects a 2000-character body to be sent deflated, tagged with "compression:
        ' deflate" and with a "jsonlength" header that gives the uncompressed byte count.
        Dim objContent = JsonSerializer.CreateJsonContent(Json(2000))
        Dim bytes = objContent.ReadAsByteArrayAsync().Result

        Assert.Equal("deflate", objContent.Headers.GetValues("compression").Single)
        Dim intLength = CInt(objContent.Headers.GetValues("jsonlength").Single)
        ' The compressed bytes must be shorter than the announced length, and inflating them must
        ' give exactly that many bytes; a long run of "a" compresses well, which keeps this check
        ' stable.
        Assert.True(bytes.Length < intLength)
        Assert.Equal(intLength, CompressionHelper.Decompress(bytes).Length)

        ' Deserialize gets the headers so that it inflates the body; reading all 2000 characters
        ' back shows that the round trip loses nothing.
        Dim objResult = JsonSerializer.Deserialize(Of ResultBlobContainerSas)(bytes, objContent.Headers)
        Assert.Equal(2000, objResult.BaseAddress.Length)
        Assert.Equal("x/[DATEI]", objResult.FullAddress)
    End Sub

    <Fact>
    Public Sub SmallBodyIsSentPlain()
        ' A 10-character body is expected to go out without a compression header, and Nothing in
        ' place of headers must be enough to read plain bytes back.
        Dim objContent = JsonSerializer.CreateJsonContent(Json(10))
        Assert.False(objContent.Headers.Contains("compression"))
        Dim objResult = JsonSerializer.Deserialize(Of ResultBlobContainerSas)(objContent.ReadAsByteArrayAsync().Result, Nothing)
        Assert.Equal(New String("a"c, 10), objResult.BaseAddress)
    End Sub

    <Fact>
    Public Sub DeserializeRefusesWrongCompressionOrLength()
        ' The JSON text is 19 bytes, so "jsonlength 19" is correct: the first case has only a
        ' wrong compression value, and the second has only a wrong length of 20.
        Dim bytes = CompressionHelper.Compress(Encoding.UTF8.GetBytes("{""BaseAddress"":""b""}"))

        Dim objWrongValue = New ByteArrayContent(bytes)
        objWrongValue.Headers.Add("compression", "gzip")
        objWrongValue.Headers.Add("jsonlength", "19")
        Assert.Throws(Of JsonSerializerException)(Function() JsonSerializer.Deserialize(Of ResultBlobContainerSas)(bytes, objWrongValue.Headers))

        Dim objWrongLength = New ByteArrayContent(bytes)
        objWrongLength.Headers.Add("compression", "deflate")
        objWrongLength.Headers.Add("jsonlength", "20")
        Assert.Throws(Of JsonSerializerException)(Function() JsonSerializer.Deserialize(Of ResultBlobContainerSas)(bytes, objWrongLength.Headers))

        ' A megabyte that jsonlength announces as 19 bytes is refused without inflating all of it.
        Dim objTooLong = New ByteArrayContent(CompressionHelper.Compress(New Byte(1048575) {}))
        objTooLong.Headers.Add("compression", "deflate")
        objTooLong.Headers.Add("jsonlength", "19")
        ' The message must end in a current length of at most four digits, below 10000, which
        ' shows that inflation stopped far short of the 1048576 zero bytes.
        Dim objException = Assert.Throws(Of JsonSerializerException)(Function() JsonSerializer.Deserialize(Of ResultBlobContainerSas)(objTooLong.ReadAsByteArrayAsync().Result, objTooLong.Headers))
        Assert.Matches("current length is \d{1,4}$", objException.Message)
    End Sub

    <Fact>
    Public Sub SerializedDateIsReadBack()
        ' The value carries 123 milliseconds, so the round trip also checks sub-second precision
        ' and not only whole seconds.
        Dim datValue As New DateTime(2026, 12, 15, 10, 30, 45, 123)
        Assert.Equal(datValue, JsonSerializer.Deserialize(Of DateTime)(JsonSerializer.SerializeObject(datValue), Nothing))
    End Sub

    <Fact>
    Public Sub ClientBinFilesStagesSubfoldersAndOverwrites()
        ' A random folder under temp keeps runs apart, and Finally deletes it even when an
        ' assertion fails.
        Dim strRoot = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Try
            Dim strApp = Path.Combine(strRoot, "app")
            Directory.CreateDirectory(Path.Combine(strApp, "de"))
            ' An old de/b.dll is already in the app folder, so SaveFiles has to overwrite it
            ' rather than create it.
            File.WriteAllText(Path.Combine(strApp, "de", "b.dll"), "old")

            Dim objFiles As New ClientBinFiles(Path.Combine(strRoot, "install"))
            objFiles.AddFile("a.exe", Encoding.UTF8.GetBytes("A"))
            objFiles.AddFile(Path.Combine("de", "b.dll"), Encoding.UTF8.GetBytes("B"))
            ' AddFile is expected to write each file straight into the staging folder, including
            ' the de subfolder, before SaveFiles runs.
            Assert.True(File.Exists(Path.Combine(strRoot, "install", "de", "b.dll")))

            ' SaveFiles moves the staged files into the app folder; both the new top-level file
            ' and the replaced file in the subfolder must hold the new content.
            objFiles.SaveFiles(strApp)
            Assert.Equal("A", File.ReadAllText(Path.Combine(strApp, "a.exe")))
            Assert.Equal("B", File.ReadAllText(Path.Combine(strApp, "de", "b.dll")))
        Finally
            Directory.Delete(strRoot, True)
        End Try
    End Sub

End Class
