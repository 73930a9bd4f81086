Imports System.Windows.Forms

Namespace Common.Controls
''' <summary>
''' this class is solely for the purpose for generating screenshots of web pages
''' </summary>
Public Class WebBrowserControl
    Inherits WebBrowser

    ''' <summary>
    ''' Navigation timeout in seconds. The loop compares the whole-seconds part of the elapsed time,
    ''' so it gives up only once that part exceeds 5, which takes about 6 seconds.
    ''' </summary>
    Private Const _navigationStopTimer As Integer = 5

    Private Shared m_instance As WebBrowserControl

    Public Shared ReadOnly Property Instance() As WebBrowserControl
        Get
            If m_instance Is Nothing Then
                m_instance = New WebBrowserControl()
            End If
            Return m_instance
        End Get
    End Property

    ''' <summary>
    ''' Fixed 1024x768 viewport with no scroll bars. The screenshot bitmap uses the same size.
    ''' </summary>
    Private Sub New()
        ScrollBarsEnabled = False
        ScrollBarsEnabled = False
        ScriptErrorsSuppressed = True
        Me.Width = 1024
        Me.Height = 768
    End Sub

    ''' <summary>
    ''' ignoreScreenshot is only ever set to True here, never reset to False, so the caller must
    ''' pass it in as False.
    ''' </summary>
    ' Mono's WebBrowser has no ActiveX document behind it and throws here; the screenshot then
    ' holds the background only.
    Public Shadows ReadOnly Property ActiveXInstance As Object
        Get
            Try
                Return MyBase.ActiveXInstance
            Catch ex As NotSupportedException
                Return Nothing
            End Try
        End Get
    End Property

    Public Shared Function GenerateScreenshot(ByRef url As String, ByRef ignoreScreenshot As Boolean) As System.Drawing.Bitmap
        Return Instance.GenerateScreenshot_pri(url, ignoreScreenshot)
    End Function

    Private Function GenerateScreenshot_pri(ByRef url As String, ByRef ignoreScreenshot As Boolean) As System.Drawing.Bitmap

        Me.Navigate(url)
        Dim stopTimer As DateTime = Date.Now
        ' Navigation completes on this thread. DoEvents pumps messages so the page can keep
        ' loading while it is polled every 250 ms.
        While (Me.ReadyState <> WebBrowserReadyState.Complete)
            If (Date.Now - stopTimer).Seconds > _navigationStopTimer Then
                Exit While
            End If
            System.Threading.Thread.Sleep(250)
            Application.DoEvents()
        End While
        If Me.DocumentTitle = "Navigation Canceled" Then
            ignoreScreenshot = True
        End If
        ' Creates a drawing of a control
        Dim drawing As System.Drawing.Bitmap = New System.Drawing.Bitmap(Me.Width, Me.Height)
        NativeMethods.GetImage(Me.ActiveXInstance, drawing, System.Drawing.Color.White)
        Return drawing
    End Function
End Class
End Namespace
