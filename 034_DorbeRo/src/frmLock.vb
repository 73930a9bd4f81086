''' <summary>
''' Lock window that can only be closed once AllowedToClose is set, and that re-asserts TopMost
''' every second.
''' </summary>
Public Class frmLock

    Public m_AllowedToClose As Boolean = False
    Public UnlockPassword As String = ""
    ''' <summary>
    ''' Started in Load, stopped in FormClosed. Each Elapsed sets TopMost again.
    ''' </summary>
    Private WithEvents tmrTopMost As New Timers.Timer

    ''' <summary>
    ''' Gets or sets Var to indicate if we are allowed to close this window.
    ''' </summary>
    Public Property AllowedToClose() As Boolean
        Get
            Return m_AllowedToClose
        End Get
        Set(ByVal value As Boolean)
            m_AllowedToClose = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the label directly, so a value set before Load is kept.
    ''' </summary>
    Public Property ReasonLocked As String
        Get
            Return lblInformation.Text
        End Get
        Set(value As String)
            lblInformation.Text = value
        End Set
    End Property

    Public Property UnlockPass As String
        Get
            Return UnlockPassword
        End Get
        Set(value As String)
            UnlockPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Always runs after the FormClosing check has let the close through.
    ''' </summary>
    Private Sub frmLock_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        clsUtils.DebugToFile("winlogin-formLock_formclosed")
        tmrTopMost.Stop()
        Me.Dispose()
    End Sub

    Private Sub frmLock_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        clsUtils.DebugToFile("winlogin-formLock_formclosing")
        ' Closing goes ahead only when AllowedToClose is True and the user asked to close. Any
        ' other close reason is cancelled, even when AllowedToClose is set.
        If m_AllowedToClose = False Or e.CloseReason <> CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmLock_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        clsUtils.DebugToFile("winlogin-formLock_load")
        Try
            ' The designer text is "x", so this default applies only when ReasonLocked was set to
            ' an empty string.
            If lblInformation.Text = "" Then
                lblInformation.Text = "This computer has been locked"
            End If
            lblInformation.Font = New Font(lblInformation.Font.Name, 20, FontStyle.Bold)

            ' The logo file replaces the built-in image only if it exists and loads. A failed load
            ' is logged and the built-in image stays.
            If IO.File.Exists(logoFile) Then
                Try
                    imgHeader.Image = System.Drawing.Image.FromFile(logoFile)
                Catch ex As Exception
                    clsUtils.LogToFile("winlogonScreen_frmLock_load ERROR loading image - " & " " & ex.ToString, "C:\DebugLog.txt")
                End Try
            End If

            ' Inside the outer Try, so a failure earlier in Load leaves the timer stopped.
            tmrTopMost.Interval = 1000
            tmrTopMost.AutoReset = True
            tmrTopMost.Enabled = True
        Catch ex As Exception
            clsUtils.LogToFile("winlogonScreen_frmLock_load ERROR loading form - " & " " & ex.ToString, "C:\DebugLog.txt")
        End Try
    End Sub

    Public Shared ReadOnly Property defaultTextColor() As System.Drawing.Color
        Get
            Return System.Drawing.Color.Red
        End Get
    End Property

    Public Shared ReadOnly Property logoFile() As String
        Get
            Return Application.StartupPath & "\yourLogo.png"
        End Get
    End Property

    Public Shared ReadOnly Property CustomFile() As String
        Get
            Return Application.StartupPath & "\CustomBackImage.png"
        End Get
    End Property

    Public Property ImageLogo() As Image
        Get
            Return imgHeader.Image
        End Get
        Set(ByVal value As Image)
            ' Scaled to the header's current size, so the result depends on the layout at the time
            ' it is set.
            imgHeader.Image = clsUtils.scaleImageDownWtAspectRatio(value, imgHeader.Size)
        End Set
    End Property

    Public Property BackImage() As Image
        Get
            Return Me.BackgroundImage
        End Get
        Set(ByVal value As Image)
            Me.SuspendLayout()
            Me.BackgroundImageLayout = ImageLayout.Stretch
            ' Clearing the image restores the header and the default red text. Setting one hides
            ' the header but keeps the current text color.
            If value Is Nothing Then
                imgHeader.Visible = True
                lblInformation.ForeColor = defaultTextColor
            Else
                imgHeader.Visible = False
            End If
            Me.BackgroundImage = value
            Me.ResumeLayout()
            Me.Refresh()
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return lblInformation.ForeColor
        End Get
        Set(ByVal value As Color)
            lblInformation.ForeColor = value
        End Set
    End Property

    Public Sub New()
        ' Set before InitializeComponent so that font-based auto-scaling starts from the message
        ' box font.
        Me.Font = System.Drawing.SystemFonts.MessageBoxFont
        InitializeComponent()
    End Sub

    Private Sub TextBoxX1_TextChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub TableLayoutPanel1_Paint(sender As Object, e As PaintEventArgs) Handles TableLayoutPanel1.Paint

    End Sub

    Private Sub imgHeader_Click(sender As Object, e As EventArgs) Handles imgHeader.Click

    End Sub

    Private Sub tmrTopMost_Tick(sender As Object, e As EventArgs) Handles tmrTopMost.Elapsed
        ' Elapsed is raised on a pool thread, so TopMost is set on the UI thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(AddressOf tmrTopMost_Tick), sender, e)
        Else
            Me.TopMost = True
        End If
    End Sub
End Class
