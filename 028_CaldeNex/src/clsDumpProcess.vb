' Writes a minidump of another process to the temp folder and keeps only a bounded number of
' recent dump files on disk. DumpProcess builds the file name, creates the file, opens the target
' process, calls MiniDumpWriteDump, and releases both handles. On success it records the path in a
' first-in, first-out list of save slots. On any failure it logs through Service1.LogToFile,
' deletes the partial file and returns Nothing. The slot list lives in the instance, so trimming
' only works across calls on the same object.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class clsDumpProcess

    <DllImport("dbghelp.dll", EntryPoint:="MiniDumpWriteDump", SetLastError:=True)> _
    Private Shared Function MiniDumpWriteDump(ByVal hProcess As IntPtr,
                                       ByVal ProcessId As Integer,
                                       ByVal hFile As IntPtr,
                                       ByVal DumpType As Integer,
                                       ByVal ExceptionParam As IntPtr,
                                       ByVal UserStreamParam As IntPtr,
                                       ByRef CallbackParam As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="OpenProcess", SetLastError:=True)> _
    Private Shared Function OpenProcess(ByVal dwDesiredAccess As UInteger,
                                    ByVal bInheritHandle As Integer,
                                    ByVal dwProcessId As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)> _
    Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Integer
    End Function

    Private Const MiniDumpNormal As Integer = &H0
    Private Const MiniDumpWithProcessThreadData As Integer = &H100
    Private Const MiniDumpWithThreadInfo As Integer = &H1000
    Private Const MiniDumpWithUnloadedModules As Integer = &H20
    Private Const MiniDumpWithPrivateReadWriteMemory As Integer = &H200
    Private Const MiniDumpWithDataSegs As Integer = &H1
    Private Const MiniDumpWithHandleData As Integer = &H4
    Private Const MiniDumpWithFullMemoryInfo As Integer = &H800

    ''' <summary>
    ''' Combined value is &amp;H20 Or &amp;H100 Or &amp;H1000 = &amp;H1120. It records unloaded
    ''' modules plus thread and process data but no heap memory, which keeps the file small.
    ''' </summary>
    Private Const FlagsForDotNetApps As Integer = MiniDumpWithUnloadedModules Or MiniDumpWithProcessThreadData Or MiniDumpWithThreadInfo

    Private Const PROCESS_ALL_ACCESS As UInteger = &H1FFFFF

    ''' <summary>
    ''' Paths of successful dumps, oldest at index 0.
    ''' </summary>
    Private m_saveSlots As New List(Of String)
    Private m_maxSavedDumps As Integer

    Friend Sub New(Optional ByVal numberOfSaveSlots As Integer = 5)
        m_maxSavedDumps = numberOfSaveSlots
    End Sub

    Friend Function DumpProcess(ByVal pid As Integer) As String
        Dim dumpfile As String = Nothing
        Dim tempDir As String = IO.Path.GetTempPath()

        Dim unresProcess As Process = Process.GetProcessById(pid)
        If unresProcess IsNot Nothing Then
            ' The name has the form ProcessName_SessionId_ddMMyy_HHmmss.dmp, so two dumps of the
            ' same process within one second share a name.
            dumpfile = tempDir & unresProcess.ProcessName & "_" & unresProcess.SessionId & "_" & DateTime.Now.ToString("ddMMyy_HHmmss") & ".dmp"
            Service1.LogToFile("Dumping PID " & pid & " to: " & dumpfile, "C:\TaltetraUnresponsive.txt")
            Dim fs As SafeHandle = Nothing
            Try
                ' If creation fails, fs stays Nothing and the dump call below throws. That
                ' exception is caught there and leaves dmpResult at 0, so the failure branch runs.
                fs = File.Create(dumpfile).SafeFileHandle
            Catch ex As Exception
                Service1.LogToFile("Create File " & pid & " in: " & dumpfile & " failed: Exception:" & vbCrLf & ex.ToString(), "C:\TaltetraUnresponsive.txt")
            End Try

            Dim hProcess As IntPtr = OpenProcess(PROCESS_ALL_ACCESS, 0, pid)
            If hProcess <> IntPtr.Zero Then
                Dim dmpResult As Integer = 0
                Dim dmpError As Integer = 0
                Try
                    dmpResult = MiniDumpWriteDump(hProcess, pid, fs.DangerousGetHandle, FlagsForDotNetApps, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
                    ' Read immediately because SetLastError is set, and the later CloseHandle call
                    ' would overwrite the stored error.
                    dmpError = Marshal.GetLastWin32Error()
                Catch ex As Exception
                    Service1.LogToFile("MiniDumpWriteDump() for PID " & pid & " failed. Exception:" & vbCrLf & ex.ToString(), "C:\TaltetraUnresponsive.txt")
                End Try
                ' Both handles are released before the result is checked, so every path through
                ' this branch closes them.
                CloseHandle(hProcess)
                If fs IsNot Nothing Then fs.Dispose()
                If (dmpResult <> 0) Then
                    ' With the default of 5 slots, the sixth successful dump deletes the file at
                    ' index 0 and drops it from the list. Only the five newest files remain.
                    If m_saveSlots.Count >= m_maxSavedDumps Then
                        Try
                            File.Delete(m_saveSlots(0))
                        Catch ex As Exception
                            Service1.LogToFile("Delete File: " & dumpfile & " failed: Exception:" & vbCrLf & ex.ToString(), "C:\TaltetraUnresponsive.txt")
                        End Try
                        ' Runs even if the delete failed, so a file that could not be removed is
                        ' no longer tracked.
                        m_saveSlots.RemoveAt(0)
                    End If
                    m_saveSlots.Add(dumpfile)
                    Return dumpfile
                Else
                    Service1.LogToFile("MiniDumpWriteDump() for PID " & pid & " failed with HRESULT " & dmpError, "C:\TaltetraUnresponsive.txt")
                    Try
                        ' A failed dump can leave an empty or partial file, which is removed here.
                        File.Delete(dumpfile)
                    Catch ex As Exception
                        Service1.LogToFile("Delete File: " & dumpfile & " failed: Exception:" & vbCrLf & ex.ToString(), "C:\TaltetraUnresponsive.txt")
                    End Try
                End If
            Else
                Service1.LogToFile("OpenProcess() for PID " & pid & " failed with error " & Marshal.GetLastWin32Error(), "C:\TaltetraUnresponsive.txt")
                ' The file handle must be closed before the delete, or the open handle can make
                ' File.Delete fail.
                If fs IsNot Nothing Then fs.Dispose()
                Try
                    File.Delete(dumpfile)
                Catch ex As Exception
                    Service1.LogToFile("Delete File: " & dumpfile & " failed: Exception:" & vbCrLf & ex.ToString(), "C:\TaltetraUnresponsive.txt")
                End Try
            End If
        End If

        ' Reached on every failure path. Callers get a path only when the dump succeeded.
        Return Nothing
    End Function

End Class
