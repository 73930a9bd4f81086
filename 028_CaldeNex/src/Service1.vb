' Watches the Taltetra client processes and kills any that fail to answer a responsiveness query
' over a named pipe on three checks in a row. A 90-second timer drives each round. A round first
' makes sure the pipe object exists and its listening thread is alive, then queries every matching
' process and counts failures per process ID in a shared dictionary. A process that reaches the
' limit is dumped, logged and killed, and TaltetraClientSVC is then started again if it is
' stopped. The Form entry points let the same start, stop and check paths run outside the service
' host.
Imports System.IO
Imports System.ServiceProcess
Imports System.Timers
Imports System.Threading
Imports TaltetraCommon
Imports System.Diagnostics

Public Class Service1
    ''' <summary>
    ''' With 3 misses at a 90 s interval, a process that stops answering is killed on the third
    ''' round, about 180 s after its first miss.
    ''' </summary>
    Private Const KillProcessAfterAttempts As Integer = 3
    Private Const CheckIntervalSeconds As Integer = 90
    ''' <summary>
    ''' An entry is removed on a TRUE answer or when the process is killed, so only unbroken runs of
    ''' failures count toward the limit.
    ''' </summary>
    Private m_PidToFailedCountMap As New Dictionary(Of Integer, Integer)

    Private WithEvents m_NamedPipe As clsNamedPipes = Nothing
    Private WithEvents m_tmrDoWork As Timers.Timer
    ''' <summary>
    ''' Stays set for a whole round, including its 4-second pause, so a tick that fires meanwhile is
    ''' skipped instead of overlapping it.
    ''' </summary>
    Private m_alreadyWorking As Boolean = False
    Private m_DumpProcess As New clsDumpProcess(5)

    Public Sub FormStart()
        OnStart(Nothing)
    End Sub

    Public Sub FormStop()
        OnStop()
    End Sub

    Public Sub FormCheckProcesses()
        ' The handler reads neither sender nor event arguments, so passing Nothing for both runs
        ' one full round at once.
        m_tmrDoWork_Elapsed(Nothing, Nothing)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        MyBase.OnStart(args)
        ' The interval is in milliseconds, 90 * 1000 = 90000, and the first round runs one
        ' interval after start, not immediately.
        m_tmrDoWork = New Timers.Timer(CheckIntervalSeconds * 1000)
        Me.m_tmrDoWork.Start()
    End Sub

    Protected Overrides Sub OnStop()
        m_tmrDoWork.Stop()
        m_tmrDoWork = Nothing
        StopNamedPipe()
        MyBase.OnStop()
    End Sub

    Friend Sub CheckIfTaltetraApplicationsAreResponsive()
        Try
            Dim taltetraProcesses As List(Of Process) = GetTaltetraProcesses()

            For Each taltetraProcess As Process In taltetraProcesses
                Dim taltetraProcessname As String = taltetraProcess.ProcessName.ToUpper()
                Dim pipeName As String = Nothing

                Select Case taltetraProcessname
                    Case "TALTETRACLIENT"
                        ' Per-session clients use the session ID as a pipe-name suffix, e.g.
                        ' session 2 gives TaltetraNPC2.
                        pipeName = "TaltetraNPC" & taltetraProcess.SessionId
                    Case "TALTETRAWINLOGONAPPLICATION"
                        pipeName = "TaltetraNPW" & taltetraProcess.SessionId
                    ' The service process uses the pipe name without a session suffix, unlike the
                    ' client and winlogon processes.
                    Case "TALTETRACLIENTSVC"
                        pipeName = "TaltetraNPC"
                    Case Else
                        Continue For
                End Select

                If pipeName IsNot Nothing Then
                    ' Any reply other than exactly TRUE counts as a failure. If the send throws
                    ' instead, the outer Catch ends the whole round, including the service restart
                    ' check.
                    Dim answer As String = m_NamedPipe.SendMessageToPipeServer(pipeName, "IMPERODLL" & Chr(1) & "AREYOURESPONSIVE", True)
                    If answer = "TRUE" Then
                        m_PidToFailedCountMap.Remove(taltetraProcess.Id)
                    Else
                        Dim failedCount As Integer = 0

                        ' TryGetValue leaves failedCount at 0 for an unknown ID, so a first
                        ' failure stores 1 and the third consecutive one reaches 3.
                        m_PidToFailedCountMap.TryGetValue(taltetraProcess.Id, failedCount)
                        failedCount += 1

                        If failedCount >= KillProcessAfterAttempts Then
                            ' The entry is removed before dumping, so if the dump or kill throws,
                            ' counting restarts from zero on the next round.
                            m_PidToFailedCountMap.Remove(taltetraProcess.Id)

                            Try
                                ' The dump runs before the kill. If it throws, the kill is skipped
                                ' and the exception is logged under the kill-failure message.
                                m_DumpProcess.DumpProcess(taltetraProcess.Id)

                                LogToFile("Unresponsive program was closed on session " & taltetraProcess.SessionId & ", " & taltetraProcess.ProcessName, "C:\TaltetraUnresponsive.txt")
                                taltetraProcess.Kill()
                            Catch ex As Exception
                                LogToFile("Failed to kill process: " & ex.ToString, "C:\TaltetraUnresponsive.txt")
                            End Try
                        Else
                            m_PidToFailedCountMap(taltetraProcess.Id) = failedCount
                        End If
                    End If
                End If
            Next

            ' The 4-second pause runs on the timer thread before the service status is read,
            ' giving a just-killed service process time to show as Stopped.
            Thread.Sleep(4000)
            Try
                Using svcCtrl As New ServiceController("TaltetraClientSVC")

                If svcCtrl IsNot Nothing Then
                    ' Only a Stopped service is started, and any pending or paused state is left
                    ' alone.
                    If svcCtrl.Status = ServiceControllerStatus.Stopped Then
                        LogToFile("Trying to start TaltetraClientSVC...", "C:\TaltetraUnresponsive.txt")
                        svcCtrl.Start()
                    End If
                End If
                End Using
            Catch ex As Exception
                LogToFile("Failed to start TaltetraClientSVC: " & ex.ToString, "C:\TaltetraUnresponsive.txt")
            End Try

        Catch ex As Exception
            LogToFile("CheckIfTaltetraApplicationsAreResponsive: " & ex.ToString, "C:\TaltetraUnresponsive.txt")
        End Try

    End Sub

    Public Sub StartNamedPipe()
        Thread.Sleep(300)
        Try
            ' The pipe object is created once and reused. A swallowed start failure is retried on
            ' a later tick that finds the pipe thread not alive.
            If m_NamedPipe Is Nothing Then m_NamedPipe = New clsNamedPipes(Nothing, clsNamedPipes.PipesEndPointConnectionRoles.PERVASIVE)
            m_NamedPipe.StartPipe("TaltetraNPG")
        Catch ex As Exception

        End Try

    End Sub

    Public Function StopNamedPipe() As Boolean
        Try
            If m_NamedPipe IsNot Nothing Then m_NamedPipe.StopPipe()
            ' Returns True when there is no pipe or StopPipe completes, and False only if StopPipe
            ' throws.
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Sub m_tmrDoWork_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_tmrDoWork.Elapsed
        If Not m_alreadyWorking Then
            Try
                m_alreadyWorking = True

                ' The check sends through m_NamedPipe, so the pipe is created or restarted first.
                ' If creation failed, the field stays Nothing and the send throws inside the
                ' check's own Catch.
                If m_NamedPipe Is Nothing Then
                    StartNamedPipe()
                Else
                    If Not m_NamedPipe.PipeThreadAlive Then
                        StartNamedPipe()
                    End If
                End If


                CheckIfTaltetraApplicationsAreResponsive()
            Catch ex As Exception

            Finally
                ' Cleared in Finally so an exception in one round cannot block later ticks.
                m_alreadyWorking = False
            End Try
        End If
    End Sub

    Private Sub m_NamedPipe_PipeStoppedListening(bPipeStoppedByApplicationExit As Boolean) Handles m_NamedPipe.PipeStoppedListening
        'Probleem: na sessionswitch in e winlogon-process wordt de 'naam' pipe vrijgegeven, maar check-windows-pipe-thread, ook waarop voor errormessages geluisterd wordt, hangt vast 
        ' in de -pipeReader.ReadLine(); -aanroep

        If Not bPipeStoppedByApplicationExit Then
            'hierom opnieuw starten van namedpipe.
            Dim thread As New Thread(AddressOf StartNamedPipe)
            ' Runs the restart on a new thread so the event handler returns without waiting for
            ' the 300 ms pause and the pipe start.
            thread.Start()
        End If

    End Sub

    Private Function GetTaltetraProcesses() As List(Of Process)
        Dim list As New List(Of String)
        list.Add("TaltetraClientSVC")
        list.Add("TaltetraClient")
        list.Add("TaltetraWinlogonApplication")

        Dim impProcesses As New List(Of Process)
        For Each processName As String In list
            ' GetProcessesByName takes names without the .exe extension and returns an empty array
            ' when none are running, so the list may be empty.
            impProcesses.AddRange(Process.GetProcessesByName(processName))
        Next

        Return impProcesses
    End Function

    Public Shared Sub LogToFile(ByVal pText As String, Optional ByVal pFileName As String = "C:\DebugLog.txt")
        Dim w As StreamWriter = Nothing

        Try
            ' AppendText creates the file if it is absent. Each line is written as a yyyy-MM-dd
            ' HH:mm:ss timestamp, a tab, then the text.
            w = File.AppendText(pFileName)
            w.AutoFlush = True
            w.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pText)
        Catch ex As Exception
            ' foutmelding wordt genegeerd
        Finally
            If Not w Is Nothing Then
                w.Close()
                w.Dispose()
            End If
        End Try
    End Sub
End Class
