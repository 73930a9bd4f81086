Imports TaltetraCommon

''' <summary>
''' Full-screen, view-only viewer of a remote screen. When it closes, it reports the end to the pipe
''' server or the parent.
''' </summary>
Public Class FRMRemoteBroadcast
    Public OptionsString As String = ""
    Private c_FullScreen As Boolean = True
    ''' <summary>
    ''' Becomes False only when the options say RespectBlank is False.
    ''' </summary>
    Private c_AllowClose As Boolean = True
    Private c_connected As Boolean = False

    Private WithEvents connectionTimer As Timers.Timer
    Private WithEvents timer1 As New Timers.Timer
    Private WithEvents tmr As New Timers.Timer

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, _
       ByVal keyData As System.Windows.Forms.Keys) As Boolean

        ' Every command key but Alt+F4 is swallowed; Alt+F4 goes on to close the form, which FormClosing
        ' refuses while closing is not allowed.
        If keyData <> (Keys.Alt Or Keys.F4) Then
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

    End Function
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.FormClosed, AddressOf FRMRemoteBroadcast_FormClosed
    End Sub
    Private Sub FRMRemoteBroadcast_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing is blocked only for a user close while connected and not allowed. Every other
        ' case ends the broadcast.
        If c_AllowClose = False And e.CloseReason = CloseReason.UserClosing And c_connected = True Then
            e.Cancel = True
        Else
            connectionTimer.Stop()
            timer1.Stop()
            ' Either tells the pipe server the utilities are done, or asks the parent to shut
            ' down.
            If thisParent.CheckIfCanKillUtils("BROADCAST") Then
                myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsCreateProcess.GetSessionIdOfApplication, "UTILSDONE", False)
            Else
                thisParent.KillParent("BROADCAST")
            End If
        End If
    End Sub

    ' Windows keeps a window at least as big as its frame; Mono does not, and a client area of zero
    ' or less fails to paint there, so Load's zero size stays just above the frame.
    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, Math.Max(width, Me.Width - Me.ClientSize.Width + 1), Math.Max(height, Me.Height - Me.ClientSize.Height + 1), specified)
    End Sub

    Private Sub FRMRemoteBroadcast_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        ' Ends the connection and shows the cursor hidden in Shown again.
        Try
            RC.Break()
            tmr.Stop()
            Cursor.Show()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FRMRemoteBroadcast_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Created here, so it exists only after Load has run.
        connectionTimer = New Timers.Timer
        connectionTimer.Interval = 1000
        connectionTimer.Start()
        Try
            With RC
                .License = "YOUR_RVIEWER_LICENSE_KEY"
                .Stretch = False
                .Tracked = False
                .AllowDrop = True
                .SupportDropFiles = True
                .Operable = False
                .NeverShowScrollBar = True

                ' Zero size keeps the window out of sight while it connects.
                Me.Width = 0
                Me.Height = 0

                'Connect to computer
                If OptionsString.Contains(ChrW(1)) Then

                    ' At least eight fields separated by ChrW(1) are needed. Fewer fields, or a
                    ' value that is not Boolean or numeric, throws into the empty Catch, and no
                    ' connection is made.
                    Dim OptionsArray() As String = OptionsString.Split(ChrW(1))

                    Dim FirstField As String = OptionsArray(0)
                    Dim SetWindowSize = OptionsArray(1)
                    Dim RespectBlank = CBool(OptionsArray(2))
                    Dim MashUpImage As String = OptionsArray(3)
                    Dim ClipBoardImage As String = OptionsArray(4)
                    Dim securityPort As Integer = CInt(OptionsArray(5))
                    Dim securityMode As String = OptionsArray(6)
                    Dim ResHost As String = OptionsArray(7)

                    ' A True first field means windowed, not full screen.
                    c_FullScreen = Not CBool(FirstField)
                    If RespectBlank = False Then
                        c_AllowClose = False
                    End If

                    ' Tries each non-empty address in order and stops at the first that connects.
                    ' It waits 250 ms after each failure.
                    For i = 0 To myIPList.Length - 1
                        If Not myIPList(i).Length = 0 Then
                            If RC.Connect(myIPList(i), securityPort, securityMode, ResHost, "") Then
                                Exit For
                            End If
                            System.Threading.Thread.Sleep(250)
                        End If
                    Next

                    ' The form closes if no address connected.
                    If Not RC.Connected Then
                        c_connected = False
                        Me.Close()
                        Exit Sub
                    End If
                End If
                Me.Text = "Taltetra - " & modMain.LanguageResources.GetPhrase("Receiving Broadcast", Nothing)
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub connectionTimerElapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles connectionTimer.Elapsed
        ' Checked each second. A lost network ends the session and allows closing.
        If isNetworkAvailble = False Then
            Try
                RC.Break()
            Catch ex As Exception
            End Try
            c_AllowClose = True
            c_connected = False
        End If
    End Sub

    Private Sub rc_OnBreak(sender As Object, e As System.EventArgs) Handles RC.OnBreak
        Try
            c_connected = False
            ' Balances the Cursor.Hide in Shown.
            Cursor.Show()
            Me.Hide()
            tmr.Interval = 1000
            ' After one second, tmr closes the form.
            tmr.Start()
        Catch ex As Exception
        End Try
    End Sub

    Private Delegate Sub UnloadMeDelegate()

    Private Sub UnloadMe()
        If Me.InvokeRequired Then
            ' Timers raise Elapsed on a pool thread, so Close is marshalled to the UI thread.
            Me.BeginInvoke(New UnloadMeDelegate(AddressOf UnloadMe))
        Else
            Me.Close()
        End If
    End Sub

    Private Sub rc_OnConnected(sender As Object, e As System.EventArgs) Handles RC.OnConnected
        c_connected = True
    End Sub

    Private Sub rc_OnResolutionChange(sender As Object, e As System.EventArgs) Handles RC.OnResolutionChange
        Try
            If c_FullScreen = True Then
                If RC.RemoteScreenWidth <> Me.Width Then
                    RC.Stretch = True
                End If
            Else
                ' The form is sized from the remote screen: for example, 1920x1080 gives
                ' 1925x1112.
                Me.Width = RC.RemoteScreenWidth + 5
                Me.Height = RC.RemoteScreenHeight + 32
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FRMRemoteBroadcast_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Me.Left = 0
            Me.Top = 0
            Me.FormBorderStyle = FormBorderStyle.None
            Me.WindowState = FormWindowState.Maximized
            Cursor.Hide()
            Me.TopMost = True
            timer1.Interval = 1000
            timer1.AutoReset = True
            timer1.Start()

            Me.BringToFront()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer1.Elapsed
        ' Elapsed is raised on a pool thread, so TopMost is set on the UI thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(AddressOf Timer1_Tick), sender, e)
            Exit Sub
        End If
        ' Stays top-most only while iAmLocked is False.
        If iAmLocked = False Then
            Me.TopMost = True
        End If
    End Sub

    Private Sub tmr_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles tmr.Elapsed
        Try
            ' Stopped first, so the close is attempted only once.
            tmr.Stop()
            UnloadMe()
        Catch ex As Exception
        End Try
    End Sub

End Class
