''' <summary>
''' Hidden parent window of the utilities. It runs the pipe server of the session and opens the
''' screens that DoAction is asked for: the broadcast viewer, the acceptable use policy and the
''' lock screen. It closes only through KillParent or when allowAppToClose is set.
''' </summary>
Public Class frmUtilsParent
    Inherits System.Windows.Forms.Form

    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public allowAppToClose As Boolean = False
    Public m_aup As New clsAUP
    Public m_broadcast As FRMRemoteBroadcast
    Public m_lock As frmLock
    ''' <summary>
    ''' True when the utilities were started to wait for pipe commands (no action before Run):
    ''' the client then owns the process and is told UTILSDONE instead of the parent closing.
    ''' </summary>
    Private m_waitingForPipe As Boolean = True
    Private m_actionDone As Boolean = False
    ''' <summary>
    ''' A listener thread of the pipe ends when it cannot open another instance (all instances
    ''' busy); every second the pipe is started again, which refills only the ended slots.
    ''' </summary>
    Private WithEvents m_PipeWatch As New Timers.Timer(1000)

    Private Delegate Sub DoActionDelegate(ByVal pCommand As String, ByVal pData As String)

    Public Sub New()
        Me.ShowInTaskbar = False
        Me.FormBorderStyle = FormBorderStyle.None
        Me.Size = New Size(1, 1)
        Me.Opacity = 0
        ' Creates the handle, so DoAction can be marshalled to this thread from the pipe threads.
        Dim lHandle As IntPtr = Me.Handle
    End Sub

    ' Application.Run never shows this window; the first call starts the session's pipe server.
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(False)
        If value AndAlso Not m_started Then
            m_started = True
            m_waitingForPipe = Not m_actionDone
            Dim lThread As New Threading.Thread(AddressOf StartNamedPipe)
            lThread.IsBackground = True
            lThread.Start()
            m_PipeWatch.Start()
        End If
    End Sub
    Private m_started As Boolean = False

    Private Sub m_PipeWatch_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles m_PipeWatch.Elapsed
        If myNamedPipe IsNot Nothing AndAlso myNamedPipe.Running Then
            myNamedPipe.StartPipe("TaltetraNPU" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication)
        End If
    End Sub

    Private Sub frmUtilsParent_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not allowAppToClose AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmUtilsParent_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        m_PipeWatch.Stop()
        Try
            myNamedPipe.StopPipe()
        Catch ex As Exception
        End Try
        Application.ExitThread()
    End Sub

    ''' <summary>
    ''' pData holds the command's fields separated by Chr(1). BEGINBROADCAST: the eight viewer
    ''' options (see FRMRemoteBroadcast) followed by the addresses of the broadcasting console.
    ''' SHOWAUP: the policy as RTF. LOCK: the reason shown. PRINTVIOLATIONS / PRINTLOGS: the XML
    ''' to print. RUNASUSER: the fields of clsFileRunner.RunApp after the command.
    ''' </summary>
    Public Sub DoAction(ByVal pCommand As String, ByVal pData As String)
        If Me.InvokeRequired Then
            Me.Invoke(New DoActionDelegate(AddressOf DoAction), pCommand, pData)
            Exit Sub
        End If
        Log.Debug("DoAction: " & pCommand)
        m_actionDone = True
        If LanguageResources Is Nothing Then LanguageResources = New LanguageResources.clsLanguageResources("")
        Dim lFields() As String = If(pData, "").Split(Chr(1))

        Select Case pCommand
            Case "BEGINBROADCAST"
                amInBroadcast = True
                If m_broadcast IsNot Nothing Then m_broadcast.Close()
                myIPList = lFields.Skip(8).ToArray()
                m_broadcast = New FRMRemoteBroadcast
                m_broadcast.OptionsString = pData
                m_broadcast.Show()

            Case "SHOWAUP"
                m_aup.ShowAUP(pData)

            Case "LOCK"
                iAmLocked = True
                If m_lock Is Nothing OrElse m_lock.IsDisposed Then m_lock = New frmLock
                If lFields(0).Length > 0 Then m_lock.ReasonLocked = lFields(0)
                m_lock.Show()

            Case "UNLOCK"
                If m_lock IsNot Nothing AndAlso Not m_lock.IsDisposed Then
                    m_lock.AllowedToClose = True
                    m_lock.Close()
                End If
                m_lock = Nothing
                iAmLocked = False
                If CheckIfCanKillUtils("LOCK") Then
                    myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, "UTILSDONE", False)
                Else
                    KillParent("LOCK")
                End If

            Case "PRINTVIOLATIONS"
                Dim lPrint As New PrintOperations
                lPrint.PrintViolations(pData)

            Case "PRINTLOGS"
                Dim lPrint As New PrintOperations
                lPrint.PrintLogs(pData)

            Case "RUNASUSER", "RECEIVEANDRUNASUSER"
                Dim lArgs As New List(Of String)
                lArgs.Add(pCommand)
                lArgs.AddRange(lFields)
                If pCommand = "RUNASUSER" Then
                    clsFileRunner.RunApp(lArgs.ToArray())
                Else
                    Dim lRunner As New clsFileRunner
                    lRunner.CollectFileFromConsoleWithDelimitedString(lArgs.ToArray())
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Called when the screen named by pReason has gone. True when no other screen is open and
    ''' the client owns this process (it waits for pipe commands), so the client is told instead.
    ''' </summary>
    Public Function CheckIfCanKillUtils(ByVal pReason As String) As Boolean
        Select Case pReason
            Case "BROADCAST" : amInBroadcast = False : m_broadcast = Nothing
            Case "LOCK" : iAmLocked = False
            Case "AUP" : m_aup.m_form = Nothing
        End Select
        Return m_waitingForPipe AndAlso Not AnyScreenOpen()
    End Function

    ''' <summary>
    ''' Closes the utilities once no screen is open any more.
    ''' </summary>
    Public Sub KillParent(ByVal pReason As String)
        Log.Debug("KillParent: " & pReason)
        If AnyScreenOpen() Then Exit Sub
        allowAppToClose = True
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
        Else
            Me.Close()
        End If
    End Sub

    Private Function AnyScreenOpen() As Boolean
        Return amInBroadcast OrElse iAmLocked OrElse m_aup.m_form IsNot Nothing
    End Function

    ''' <summary>
    ''' The acceptable use policy screen and the answer given on it.
    ''' </summary>
    Public Class clsAUP
        Public m_form As frmAUP

        Public Sub ShowAUP(ByVal pRtf As String)
            If m_form IsNot Nothing Then m_form.Close()
            m_form = New frmAUP
            m_form.SetAUPText(pRtf)
            m_form.Show()
        End Sub

        ''' <summary>
        ''' Reports the user's answer to the client: "SHOWAUP" Chr(2) True or False.
        ''' </summary>
        Public Sub RemoveAUP(ByVal pAccepted As Boolean)
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, "SHOWAUP" & Chr(2) & pAccepted.ToString, False)
        End Sub
    End Class
End Class
