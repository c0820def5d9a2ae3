' Window that shows an exception's full text: the outer message, each inner exception's message on
' its own line prefixed with "--> ", then only the outer stack trace. The text is bound from the
' window itself and can be copied to the clipboard.
Imports System.Text
Imports System.Windows

Public Class DetailsView
    Private _objException As Exception

    Sub New(Exception As Exception)
        InitializeComponent()
        _objException = Exception
        ' Binding to the window itself lets the XAML read the Exception property.
        Me.DataContext = Me
    End Sub

    Public ReadOnly Property Exception As String
        Get
            Return GetExceptionMessage(_objException)
        End Get
    End Property

    Public Shared Function GetExceptionMessage(ex As Exception) As String
        Return GetExceptionMessage(ex, False)
    End Function

    ''' <summary>
    ''' Inner calls pass True, so only the outermost call appends a stack trace. For example, A
    ''' wrapping B wrapping C gives the lines "A", "--&gt; B", "--&gt; C", then A's trace.
    ''' </summary>
    Private Shared Function GetExceptionMessage(ex As Exception, InnerException As Boolean) As String
        Dim strMessage As New StringBuilder(ex.Message)
        If ex.InnerException IsNot Nothing Then
            strMessage.AppendLine()
            strMessage.Append("--> " & GetExceptionMessage(ex.InnerException, True))
        End If
        If Not InnerException Then
            strMessage.AppendLine()
            strMessage.AppendLine("StackTrace:")
            strMessage.AppendLine(ex.StackTrace)
        End If
        Return strMessage.ToString
    End Function

    Private Sub CopyButton_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetText(Exception)
    End Sub

    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        KontaktInfoView.ShowKontaktInfo()
    End Sub

    Private Sub Border_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' DragMove requires the left mouse button to be down, which this handler ensures.
        DragMove()
    End Sub

End Class
