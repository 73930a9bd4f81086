' Reads space figures for a drive or a folder path through the Win32 GetDiskFreeSpaceEx call and
' caches them in fields that the read-only properties return. The figures stay zero until
' GetFreeSpace is called, and they only change when it is called again. ToReadableString is
' separate from this state and formats any byte count for display.
Imports System.Runtime.InteropServices

Namespace Helpers
    ''' <summary>
    ''' A Class that can be used to check a drives free space usage. Path can be a drive or directory of a given drive
    ''' </summary>
    Public Class DriveSpace

        Private m_path As String
        Private m_freeSpaceBytes As ULong = 0

        Private m_totalNumberOfBtyes As ULong = 0
        Private m_totalNumberOfFreeBtyes As ULong = 0

        <DllImport("Kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Private Shared Function GetDiskFreeSpaceEx(ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailable As ULong, ByRef lpTotalNumberOfBytes As ULong, ByRef lpTotalNumberOfFreeBytes As ULong) As Boolean
        End Function


        Public ReadOnly Property Path As String
            Get
                Return m_path
            End Get
        End Property

        Public ReadOnly Property FreeSpaceBytes As ULong
            Get
                Return m_freeSpaceBytes
            End Get
        End Property

        Public ReadOnly Property TotalNumberOfBtyes As ULong
            Get
                Return m_totalNumberOfBtyes
            End Get
        End Property

        Public ReadOnly Property TotalNumberOfFreeBtyes As ULong
            Get
                Return m_totalNumberOfFreeBtyes
            End Get
        End Property

        Sub New(ByVal folderPath As String)
            m_path = folderPath
        End Sub

        ''' <summary>
        ''' Updates the free space available on Path
        ''' </summary>
        Public Function GetFreeSpace() As Boolean

            ' The three fields are passed ByRef, so the native call writes straight into them.
            ' m_freeSpaceBytes gets the bytes free to the calling user, which honours quotas,
            ' while the last argument gets all free bytes on the volume.
            If GetDiskFreeSpaceEx(m_path, m_freeSpaceBytes, m_totalNumberOfBtyes, m_totalNumberOfFreeBtyes) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Shared Function ToReadableString(ByVal bytevalue As ULong) As String

            Dim suffix() As String = {"B", "KB", "MB", "GB"}
            Dim i As Integer = 0
            Dim value As Double = bytevalue

            ' Divides by 1024 while the value is at least 1024 and a larger suffix remains, so GB
            ' is the top unit. For example, 1,572,864 bytes becomes 1536 KB and then 1.5 MB.
            While ((value >= 1024 And (i + 1) < suffix.Length))
                value = value / 1024
                i = i + 1
            End While

            ' The 0.## format keeps up to two decimals and drops trailing zeros, so 1024 bytes
            ' prints as "1 KB".
            Return String.Format("{0:0.##} {1}", value, suffix(i))

        End Function

    End Class
End Namespace
