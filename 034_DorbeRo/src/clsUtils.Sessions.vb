' Reads facts about the session the program runs in: client name, user, client IPv4 address,
' protocol type and session id. These come from the Remote Desktop API in wtsapi32.dll and from
' the WFAPI declarations in clsUtils.vb. Each private helper queries one information class for the
' current session on the local server, converts the returned buffer, frees it in a Finally and
' swallows any exception, falling back to a default. The public read-only properties just call
' those helpers, so every property read makes a new native call and nothing is cached.
Imports System.Diagnostics.Eventing.Reader
Imports System.Runtime.InteropServices

Partial Public Class clsUtils
#Region "AD/API"
    ''' <summary>
    ''' Plain holder for one session's id, window station name and connection state text.
    ''' </summary>
    Public Class clsSessionInfo
        Public SessionID As Integer
        Public StationName As String
        Public ConnectionState As String
    End Class

#End Region
#Region "Win32 Common"
    <DllImport("kernel32.dll", EntryPoint:="WTSGetActiveConsoleSessionId")>
    Private Shared Function WTSGetActiveConsoleSessionId() As UInteger
    End Function
    ''' <summary>
    ''' Zero and -1 are the API's values for the local server and for the calling process's own
    ''' session. The helpers pass them as IntPtr.Zero and CInt(WTS_CURRENT_SESSION).
    ''' </summary>
    Private Const WTS_CURRENT_SERVER_HANDLE As Integer = 0
    Private Const WTS_CURRENT_SESSION As Integer = -1
    ''' <summary>
    ''' Members are passed by ordinal, so their order must match the native enumeration:
    ''' WTSSessionId is 4, WTSUserName 5, WTSClientName 10, WTSClientAddress 14 and
    ''' WTSClientProtocolType 16.
    ''' </summary>
    Private Enum WTS_INFO_CLASS
        WTSInitialProgram
        WTSApplicationName
        WTSWorkingDirectory
        WTSOEMId
        WTSSessionId
        WTSUserName
        WTSWinStationName
        WTSDomainName
        WTSConnectState
        WTSClientBuildNumber
        WTSClientName
        WTSClientDirectory
        WTSClientProductId
        WTSClientHardwareId
        WTSClientAddress
        WTSClientDisplay
        WTSClientProtocolType
    End Enum
    ''' <summary>
    ''' Mirrors the native client-address record: an address family followed by a fixed 20-byte
    ''' array, which the marshaler copies whole because of SizeConst. For an IPv4 client the four
    ''' address bytes sit at indexes 2 to 5, which is where TSClientAddress and WFClientAddress read
    ''' them.
    ''' </summary>
    Public Structure WtsClientAddress
        Public AddressFamily As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public Address() As Byte '20
    End Structure

#End Region
#Region "Win32 WTSAPI version"
    ''' <summary>
    ''' With CharSet.Auto this binds to the Unicode entry point on current Windows, which is why
    ''' results are read with PtrToStringAuto. It returns nonzero on success and hands back a buffer
    ''' that is released with WTSFreeMemory.
    ''' </summary>
    <DllImport("wtsapi32.dll", EntryPoint:="WTSQuerySessionInformation", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function WTSQuerySessionInformation(ByVal hServer As IntPtr, ByVal SessionId As Integer, ByVal InfoClass As WTS_INFO_CLASS, ByRef ppBuffer As IntPtr, ByRef pCount As UInteger) As Integer
    End Function
    ''' <summary>
    ''' Ordinals match the native connection states, 0 for active through 9 for initializing;
    ''' GetConnectionState turns them into text.
    ''' </summary>
    Private Enum WTS_CONNECTSTATE_CLASS
        WTSActive
        WTSConnected
        WTSConnectQuery
        WTSShadow
        WTSDisconnected
        WTSIdle
        WTSListen
        WTSReset
        WTSDown
        WTSInit
    End Enum

    ''' <summary>
    ''' Sequential layout, so that entries can be read from the buffer WTSEnumerateSessions returns;
    ''' the station name arrives as a string pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure WTS_SESSION_INFO
        Public SessionID As Integer
        Public pWinStationName As String
        Public State As WTS_CONNECTSTATE_CLASS
    End Structure

    <DllImport("wtsapi32.dll", EntryPoint:="WTSEnumerateSessions", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall, BestFitMapping:=True, ThrowOnUnmappableChar:=True)>
    Private Shared Function WTSEnumerateSessions(hServer As IntPtr, <MarshalAs(UnmanagedType.U4)> Reserved As Integer, <MarshalAs(UnmanagedType.U4)> Vesrion As Integer, ByRef ppSessionInfo As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef pCount As Integer) As Integer
    End Function

    <DllImport("wtsapi32.dll", EntryPoint:="WTSFreeMemory")>
    Private Shared Sub WTSFreeMemory(pMemory As IntPtr)
    End Sub

    <DllImport("wtsapi32.dll", EntryPoint:="WTSOpenServer", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function WTSOpenServer(ByVal pServerName As String) As IntPtr
    End Function
    <DllImport("wtsapi32.dll", EntryPoint:="WTSCloseServer", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Sub WTSCloseServer(hServer As IntPtr)
    End Sub

#End Region

    ''' <summary>
    ''' Any value outside the ten listed states yields "Unknown connect state".
    ''' </summary>
    Private Shared Function GetConnectionState(ByVal State As WTS_CONNECTSTATE_CLASS) As String
        Select Case State
            Case WTS_CONNECTSTATE_CLASS.WTSActive : Return "Active"
            Case WTS_CONNECTSTATE_CLASS.WTSConnected : Return "Connected"
            Case WTS_CONNECTSTATE_CLASS.WTSConnectQuery : Return "Query"
            Case WTS_CONNECTSTATE_CLASS.WTSDisconnected : Return "Disconnected"
            Case WTS_CONNECTSTATE_CLASS.WTSDown : Return "Down"
            Case WTS_CONNECTSTATE_CLASS.WTSIdle : Return "Idle"
            Case WTS_CONNECTSTATE_CLASS.WTSInit : Return "Initializing."
            Case WTS_CONNECTSTATE_CLASS.WTSListen : Return "Listen"
            Case WTS_CONNECTSTATE_CLASS.WTSReset : Return "reset"
            Case WTS_CONNECTSTATE_CLASS.WTSShadow : Return "Shadowing"
            Case Else : Return "Unknown connect state"
        End Select
    End Function

    ''' <summary>
    ''' Starts from the local machine name, so outside a remote session, or when the query fails,
    ''' the result is this computer's name rather than "".
    ''' </summary>
    Private Shared Function TSClientHostName() As String
        Dim result = ""
        Try
            result = System.Environment.MachineName

            Dim buffer As IntPtr = IntPtr.Zero
            Dim strLen As UInteger = 0
            Try
                Try
                    If 0 <> WTSQuerySessionInformation(IntPtr.Zero, CInt(WTS_CURRENT_SESSION), WTS_INFO_CLASS.WTSClientName, buffer, strLen) Then
                        result = Marshal.PtrToStringAuto(buffer)
                    End If
                Catch e As Exception
                End Try
            Finally
                ' Runs whether or not the query succeeded; buffer is still IntPtr.Zero when
                ' nothing was returned.
                WTSFreeMemory(buffer)
                buffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the current session's user name, or "" when the query fails or throws.
    ''' </summary>
    Private Shared Function TSClientUserName() As String
        Dim result = ""
        Try
            Try
                Dim buffer As IntPtr = IntPtr.Zero
                Dim strLen As UInteger = 0
                Try
                    Try
                        If 0 <> WTSQuerySessionInformation(IntPtr.Zero, CInt(WTS_CURRENT_SESSION), WTS_INFO_CLASS.WTSUserName, buffer, strLen) Then result = Marshal.PtrToStringAuto(buffer)
                    Catch e As Exception
                    End Try
                Finally
                    WTSFreeMemory(buffer)
                    buffer = IntPtr.Zero
                End Try
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        Return result
    End Function

    Private Shared Function TSClientAddress() As String
        Dim result = ""
        Try
            Dim buffer As IntPtr = IntPtr.Zero
            Dim strLen As UInteger = 0
            Try
                Try
                    If 0 < WTSQuerySessionInformation(IntPtr.Zero, CInt(WTS_CURRENT_SESSION), WTS_INFO_CLASS.WTSClientAddress, buffer, strLen) Then
                        Dim obj As Object = Marshal.PtrToStructure(buffer, GetType(WtsClientAddress))
                        Dim client As WtsClientAddress
                        client = If(obj Is Nothing, New WtsClientAddress, CType(obj, WtsClientAddress))
                        result = client.Address(2) & "." & client.Address(3) & "." & client.Address(4) & "." & client.Address(5)
                    End If
                Catch e As Exception
                End Try
            Finally
                WTSFreeMemory(buffer)
                buffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the 16-bit protocol type, where 0 is the console and 2 a Remote Desktop client. A
    ''' failed query also leaves 0, the same value as the console.
    ''' </summary>
    Private Shared Function TSClientType() As Integer
        Dim result = 0
        Try
            Dim buffer As IntPtr = IntPtr.Zero
            Dim strLen As UInteger = 0
            Try
                Try
                    If 0 < WTSQuerySessionInformation(IntPtr.Zero, CInt(WTS_CURRENT_SESSION), WTS_INFO_CLASS.WTSClientProtocolType, buffer, strLen) Then
                        result = Marshal.ReadInt16(buffer)
                    End If
                Catch e As Exception
                End Try
            Finally
                WTSFreeMemory(buffer)
                buffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Starts at -1, then takes the active console session id, and replaces it with the calling
    ''' session's own id when the query succeeds. When no console session is attached, the console
    ''' call returns &amp;HFFFFFFFF. CInt of that value overflows and throws, so the outer handler
    ''' keeps -1 and the current-session query is skipped.
    ''' </summary>
    Private Shared Function TSClientSessionID() As Integer

        Dim result As Integer = -1
        Try

            ' unless we are actually in a session, these will throw exceptions
            ' which we want to ignore
            result = CInt(WTSGetActiveConsoleSessionId())


            Dim buffer As IntPtr = IntPtr.Zero
            Dim strLen As UInteger = 0
            Try
                Try
                    If 0 < WTSQuerySessionInformation(IntPtr.Zero, CInt(WTS_CURRENT_SESSION), WTS_INFO_CLASS.WTSSessionId, buffer, strLen) Then
                        result = Marshal.ReadInt32(buffer)
                    End If
                Catch e As Exception
                End Try
            Finally
                WTSFreeMemory(buffer)
                buffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return result
    End Function


#Region "Public Methods"

    ''' <summary>
    ''' This and the properties below call their helper again on every read.
    ''' </summary>
    Public Shared ReadOnly Property GetTSClientType As Integer
        Get
            Return TSClientType()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientAddress As String
        Get
            Return TSClientAddress()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientUsername As String
        Get
            Return TSClientUserName()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientHostname As String
        Get
            Return TSClientHostName()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientSessionID As Integer
        Get
            Return TSClientSessionID()
        End Get
    End Property

    ''' <summary>
    ''' Uses the WFAPI query but reads its buffer with the WtsClientAddress layout, which has the
    ''' same shape as WF_CLIENT_ADDRESS, and joins bytes 2 to 5 into the dotted address.
    ''' </summary>
    Private Shared Function WFClientAddress() As String
        Dim bRet = ""
        Try
            Dim pBuffer As IntPtr = IntPtr.Zero
            Dim ByteLen As Integer = 0
            Try
                Try
                    If WFAPI.WFQuerySessionInformationW(WFAPI.WF_CURRENT_SERVER_HANDLE, WFAPI.WF_CURRENT_SESSION, WFAPI.WF_INFO_CLASS.WFClientAddress, pBuffer, ByteLen) Then
                        Dim obj As Object = Marshal.PtrToStructure(pBuffer, GetType(WtsClientAddress))
                        Dim client As WtsClientAddress
                        client = If(obj Is Nothing, New WtsClientAddress, CType(obj, WtsClientAddress))
                        bRet = client.Address(2) & "." & client.Address(3) & "." & client.Address(4) & "." & client.Address(5)
                    End If
                Catch e As Exception
                End Try
            Finally
                WFAPI.WFFreeMemory(pBuffer)
                pBuffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' When wfapi.dll cannot be loaded, the query throws DllNotFoundException and the result
    ''' becomes "&lt;NO_DLL_FOUND&gt;", so callers can tell a missing library from an empty name.
    ''' WFFreeMemory in the Finally then throws as well, but the outer handler catches it and the
    ''' marker is still returned.
    ''' </summary>
    Private Shared Function WFUserName() As String
        Dim sRet = ""
        Try
            Dim pBuffer As IntPtr = IntPtr.Zero
            Dim ByteLen As Integer = 0
            Try
                Try
                    If WFAPI.WFQuerySessionInformationW(WFAPI.WF_CURRENT_SERVER_HANDLE, WFAPI.WF_CURRENT_SESSION, WFAPI.WF_INFO_CLASS.WFUserName, pBuffer, ByteLen) Then
                        sRet = Marshal.PtrToStringAuto(pBuffer)
                    End If
                Catch ex1 As System.DllNotFoundException
                    sRet = "<NO_DLL_FOUND>"
                Catch e As Exception

                End Try
            Finally
                WFAPI.WFFreeMemory(pBuffer)
                pBuffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return sRet
    End Function
    Public Shared ReadOnly Property GetWFUserName As String
        Get
            Return WFUserName()
        End Get
    End Property

    ''' <summary>
    ''' Unlike WFUserName, a missing wfapi.dll gives "" here, because its DllNotFoundException is
    ''' caught along with every other exception.
    ''' </summary>
    Private Shared Function WFClientName() As String
        Dim sRet = ""
        Try
            Dim pBuffer As IntPtr = IntPtr.Zero
            Dim ByteLen As Integer = 0
            Try
                Try
                    If WFAPI.WFQuerySessionInformationW(WFAPI.WF_CURRENT_SERVER_HANDLE, WFAPI.WF_CURRENT_SESSION, WFAPI.WF_INFO_CLASS.WFClientName, pBuffer, ByteLen) Then
                        sRet = Marshal.PtrToStringAuto(pBuffer)
                    End If
                Catch e As Exception
                End Try
            Finally
                WFAPI.WFFreeMemory(pBuffer)
                pBuffer = IntPtr.Zero
            End Try
        Catch ex As Exception
        End Try
        Return sRet
    End Function
    Public Shared ReadOnly Property GetWFClientName As String
        Get
            Return WFClientName()
        End Get
    End Property

    Public Shared ReadOnly Property GetWFClientAddress As String
        Get
            Return WFClientAddress()
        End Get
    End Property
#End Region

End Class
