Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json

''' <summary>
''' Raised when the compression headers do not match the body.
''' </summary>
Public Class JsonSerializerException
    Inherits Exception

    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Stellt Funktionen zum Serialisieren und Deserialisieren von Json zur Verfügung. Die Json Funktionen arbeiten mit dem System.Runtime.Serialization.Json.DataContractJsonSerializer. Die Klasse wurde hauptsächlich deshalb geschaffen, um die Deserialisierung mit Hilfe des DataContractJsonSerializer für VB.NET-Projekte handhabbar zu machen. Die Verwendung des DataContractJsonSerializer ist in VB.NET sehr umständlich. Die Klasse kümmert sich um Eigenheiten der Json-Serialisierung.
''' </summary>
Public NotInheritable Class JsonSerializer

    Private Const JsonLengthHeaderInfo As String = "jsonlength"
    Private Const CompressionHeaderInfo As String = "compression"
    Private Const DeflateHeaderValue As String = "deflate"

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Deserialisiert das übergebene Datenarray in eine gültige .NET-Instanz.
    ''' </summary>
    ''' <typeparam name="T">Der Typ des Objekts, aus dem die Daten stammen.</typeparam>
    ''' <param name="ContentData">Die Daten, die deserialisiert werden.</param>
    Public Shared Function Deserialize(Of T)(ContentData() As Byte, Headers As HttpHeaders) As T
        Dim result() As Byte
        ' Decompression happens only when a "compression" header is present. Its first value must
        ' be "deflate" and "jsonlength" must also be present, as CreateJsonContent writes them.
        If Headers?.Contains(CompressionHeaderInfo) Then
            If Not Headers.GetValues(CompressionHeaderInfo).First.Equals(DeflateHeaderValue) Then Throw New JsonSerializerException("Invalid compression header value")
            If Not Headers.Contains(JsonLengthHeaderInfo) Then Throw New JsonSerializerException($"Missing header info: {JsonLengthHeaderInfo}")

            ' jsonlength is the uncompressed byte count, so a body that inflates to a different
            ' size is rejected before parsing. Inflating stops just past that count, so a longer body
            ' is not inflated whole. A non-numeric value makes CInt throw.
            Dim Length = CInt(Headers.GetValues(JsonLengthHeaderInfo).First)
            result = CompressionHelper.Decompress(ContentData, Length)
            If result.Length <> Length Then Throw New JsonSerializerException($"Invalid length of byte array. Expected length is {Length}, current length is {result.Length}")
        Else
            result = ContentData
        End If

        Dim Serializer = New DataContractJsonSerializer(GetType(T), GetDataContractJsonSerializerSettings)
        Using ms As New MemoryStream(result)
            Deserialize = CType(Serializer.ReadObject(ms), T)
        End Using
    End Function

    Private Shared Function GetDataContractJsonSerializerSettings() As DataContractJsonSerializerSettings
        ' Dates are read and written in this fixed format.
        Return New DataContractJsonSerializerSettings With {.DateTimeFormat = New DateTimeFormat("yyyy-MM-dd HH:mm:ss.fff")}
    End Function

    Public Shared Function CreateJsonContent(Of T)(value As T) As ByteArrayContent
        Dim result As ByteArrayContent = Nothing
        Dim Content As ByteArrayContent = Nothing
        Try
            Dim bResult() As Byte = SerializeObject(value)
            ' Bodies over 1024 bytes are deflated and tagged. For example, 5000 bytes of JSON are
            ' sent compressed with jsonlength "5000".
            If bResult.Length > 1024 Then
                Dim c() As Byte = CompressionHelper.Compress(bResult)
                Content = New ByteArrayContent(c)
                Content.Headers.Add(CompressionHeaderInfo, DeflateHeaderValue)
                Content.Headers.Add(JsonLengthHeaderInfo, bResult.Length.ToString)
            Else
                Content = New ByteArrayContent(bResult)
            End If
            result = Content
            ' Clearing Content hands ownership to the caller, so Finally disposes it only when an
            ' exception left it set.
            Content = Nothing
        Finally
            If Content IsNot Nothing Then Content.Dispose()
        End Try
        Return result
    End Function

    Public Shared Function SerializeObject(Of T)(value As T) As Byte()
        ' Uses the runtime type of value, so derived instances write their own members. A Nothing
        ' value throws here.
        Dim Serializer As New DataContractJsonSerializer(value.GetType, GetDataContractJsonSerializerSettings)
        Using ms As New MemoryStream
            Serializer.WriteObject(ms, value)
            Return ms.ToArray
        End Using
    End Function
End Class

''' <summary>
''' Raw deflate data, with no zlib or gzip header.
''' </summary>
Public NotInheritable Class CompressionHelper

    Private Sub New()

    End Sub

    Public Shared Function Decompress(data() As Byte, Optional MaxLength As Integer = Integer.MaxValue) As Byte()
        Using ms As New MemoryStream(data)
            ' Reads in 1024-byte chunks until Read returns 0 or more than MaxLength bytes are read.
            Using ds As New Compression.DeflateStream(ms, Compression.CompressionMode.Decompress, True)
                Dim l As New List(Of Byte)
                Dim intBytesRead As Integer
                Dim Buffer(1023) As Byte
                Do
                    intBytesRead = ds.Read(Buffer, 0, Buffer.Length)
                    If intBytesRead > 0 Then
                        l.AddRange(Enumerable.Take(Buffer, intBytesRead))
                    End If
                Loop While intBytesRead > 0 AndAlso l.Count <= MaxLength
                Decompress = l.ToArray
            End Using
        End Using
    End Function

    Public Shared Function Compress(data() As Byte) As Byte()
        Using ms As New MemoryStream
            ' The inner Using must close the DeflateStream before ToArray, so the last block is
            ' flushed. leaveOpen keeps ms usable after that.
            Using ds As New Compression.DeflateStream(ms, Compression.CompressionMode.Compress, True)
                ds.Write(data, 0, data.Length)
            End Using
            Return ms.ToArray
        End Using
    End Function
End Class
