' Tracks download progress: bytes received against an expected total, a whole percentage, and that
' percentage scaled to a 310-unit bar. InitializeDownload resets the count and sets the total.
' ReadAsByteArrayAsync then reads a response body in 1024-byte chunks and adds each chunk to the
' shared count. The percentage is recomputed on the dispatcher when one exists, and
' ProgressChanged is raised whenever the percentage changes. Clearing IsBusy resets the count.
Imports System.Net.Http
Imports System.Threading

Public Class ProgressManager
    Inherits DataObjectBase

    ''' <summary>
    ''' Width of the progress bar; ProgressPercentageAnzeige maps 0 to 100 percent onto 0 to this
    ''' width.
    ''' </summary>
    Private Const Width As Integer = 310

    Public Event ProgressChanged As EventHandler

    Public Property CancellationToken As CancellationToken

    Private _lngBytesReceived As Long = 0
    Public ReadOnly Property BytesReceived As Long
        Get
            Return _lngBytesReceived
        End Get
    End Property

    Public Sub SetBytesReceived(value As Long)
        ' SetProperty returns True only on an actual change, so setting the same count does not
        ' recalculate anything.
        If SetProperty(_lngBytesReceived, value, NameOf(BytesReceived)) Then
            RefreshProgressPercentage()
        End If
    End Sub

    Private _lngTotalBytesToReceive As Long = 0
    Public ReadOnly Property TotalBytesToReceive As Long
        Get
            Return _lngTotalBytesToReceive
        End Get
    End Property

    ''' <summary>
    ''' Only InitializeDownload sets the total.
    ''' </summary>
    Private Sub SetTotalBytesToReceive(value As Long)
        SetProperty(_lngTotalBytesToReceive, value, NameOf(TotalBytesToReceive))
    End Sub

    Private _intProgressPercentage As Integer = 0
    Public ReadOnly Property ProgressPercentage As Integer
        Get
            Return _intProgressPercentage
        End Get
    End Property

    Public ReadOnly Property ProgressPercentageAnzeige As Integer
        Get
            If ProgressPercentage > 0 AndAlso ProgressPercentage < 100 Then
                ' For example, 25 percent gives CInt(310 * 25 / 100) = CInt(77.5) = 78, since
                ' rounding goes to the even number; values below 1 or above 100 give 0.
                Return CInt(Width * ProgressPercentage / 100)
            ElseIf ProgressPercentage = 100 Then
                Return Width
            Else
                Return 0
            End If
        End Get
    End Property

    Private Sub RefreshProgressPercentage()
        ' Without a dispatcher the update runs on the calling thread; otherwise Invoke runs it
        ' synchronously on the dispatcher thread at Send priority, so the notifications fire
        ' there.
        If ApiClient.CurrentDispatcher Is Nothing Then
            DoRefreshProgressPercentage()
            Return
        End If
        ApiClient.CurrentDispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New Action(AddressOf DoRefreshProgressPercentage))
    End Sub

    ''' <summary>
    ''' Resets only the percentage, not the byte counts, and raises both notifications even if the
    ''' value was already 0.
    ''' </summary>
    Public Sub ProgressPercentageNull()
        _intProgressPercentage = 0
        OnPropertyChanged(NameOf(ProgressPercentage))
        OnPropertyChanged(NameOf(ProgressPercentageAnzeige))
    End Sub

    Private Sub DoRefreshProgressPercentage()
        ' A total of 0 gives 0, since the Double division would give a value CInt cannot convert.
        ' Example: 512 of 2048 bytes gives 25.
        If SetProperty(_intProgressPercentage, If(TotalBytesToReceive = 0, 0, CInt(100 / TotalBytesToReceive * BytesReceived)), NameOf(ProgressPercentage)) Then
            OnPropertyChanged(NameOf(ProgressPercentageAnzeige))
            RaiseEvent ProgressChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private _booIsBusy As Boolean = False
    Public Property IsBusy As Boolean
        Get
            Return _booIsBusy
        End Get
        Set(value As Boolean)
            ' Only a change to False resets the count; setting True, or repeating the current
            ' value, does nothing more.
            If SetProperty(_booIsBusy, value) AndAlso Not value Then
                SetBytesReceived(0)
            End If
        End Set
    End Property

    Public Sub InitializeDownload(ContentLength As Long)
        SetBytesReceived(0)
        SetTotalBytesToReceive(ContentLength)
        ' Needed because SetBytesReceived(0) recalculates nothing when the count was already 0,
        ' yet the new total must still be reflected.
        RefreshProgressPercentage()
    End Sub

    Friend Function ReadAsByteArrayAsync(ResponseMessage As HttpResponseMessage) As Task(Of Byte())
        Return Task.Run(Async Function()
                            ' The loop ends only after this many bytes arrive, so Content-Length
                            ' must be present; .Value throws when it is Nothing.
                            Dim lngBytesToRead = ResponseMessage.Content.Headers.ContentLength.Value
                            Dim l As New List(Of Byte)
                            Dim intRetries = 0
                            Using ResponseStream = Await ResponseMessage.Content.ReadAsStreamAsync
                                Do While lngBytesToRead > 0
                                    Dim Buffer(1023) As Byte
                                    Dim intBytesRead = Await ResponseStream.ReadAsync(Buffer, 0, Buffer.Length)
                                    ' Cancellation is checked only after a read returns, so a
                                    ' pending ReadAsync is not interrupted.
                                    If CancellationToken.IsCancellationRequested Then CancellationToken.ThrowIfCancellationRequested()
                                    If intBytesRead > 0 Then
                                        l.AddRange(Enumerable.Take(Buffer, intBytesRead))
                                        lngBytesToRead -= intBytesRead
                                        ' Parallel downloads add to the same count, so the add is locked.
                                        SyncLock Me
                                            SetBytesReceived(BytesReceived + intBytesRead)
                                        End SyncLock
                                        intRetries = 0
                                    Else
                                        ' An empty read before the expected length is retried
                                        ' after 100 ms, and any data resets the counter. More than
                                        ' 600 consecutive empty reads, about a minute, raise
                                        ' TimeoutException.
                                        Thread.Sleep(100)
                                        intRetries += 1
                                        If intRetries > 600 Then Throw New TimeoutException
                                    End If
                                Loop
                            End Using
                            Return l.ToArray
                        End Function)
    End Function
End Class
