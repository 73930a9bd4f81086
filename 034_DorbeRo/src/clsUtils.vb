' Declares the WFAPI session-management entry points in wfapi.dll, together with the constants,
' enumerations and structures that their arguments and buffers use, nested inside clsUtils as
' WFAPI. Many functions come as pairs: an A form, whose strings VB's Declare marshals as ANSI, and
' a W form, of which only some are marked Unicode. Most handles and buffer addresses are typed
' Integer. WFQuerySessionInformationW and WFFreeMemory use IntPtr, and they are the functions
' clsUtils.Sessions.vb calls, along with WF_CURRENT_SERVER_HANDLE, WF_CURRENT_SESSION and
' WF_INFO_CLASS.
Partial Public Class clsUtils

    ''' <summary>
    ''' Holds only Declare statements, which are implicitly Shared, plus constants and types, so it
    ''' keeps no state and needs no instance.
    ''' </summary>
    Public Class WFAPI
        Public Declare Sub WFCloseServer Lib "wfapi.dll" (ByVal hServer As Integer)
        Public Declare Function WFTerminateProcess Lib "wfapi.dll" (ByVal hServer As Integer, ByVal ProcessId As Integer, ByVal exitCode As Integer) As Boolean

        Public Declare Function WFDisconnectSession Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByVal bWait As Boolean) As Boolean
        Public Declare Function WFDisconnectSessionEx Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByVal Flags As Integer, ByVal pBuffer As Integer, ByVal BufferLength As Integer) As Boolean

        Public Declare Function WFLogoffSession Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByVal bWait As Boolean) As Boolean
        Public Declare Function WFShutdownSystem Lib "wfapi.dll" (ByVal hServer As Integer, ByVal ShutdownFlag As Integer) As Boolean
        Public Declare Function WFWaitSystemEvent Lib "wfapi.dll" (ByVal hServer As Integer, ByVal EventMask As Integer, ByRef pEventFlags As Integer) As Boolean
        ''' <summary>
        ''' Releases a buffer returned by a WF query; clsUtils.Sessions.vb calls it in a Finally
        ''' after every WFQuerySessionInformationW.
        ''' </summary>
        Public Declare Sub WFFreeMemory Lib "wfapi.dll" (ByVal pMemory As IntPtr)
        Public Declare Function WFVirtualChannelOpen Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByRef pVirtualName As String) As Integer
        Public Declare Function WFVirtualChannelClose Lib "wfapi.dll" (ByVal hChannelHandle As Integer) As Boolean
        Public Declare Function WFVirtualChannelRead Lib "wfapi.dll" (ByVal hChannelHandle As Integer, ByVal timeOut As Integer, ByRef Buffer As String, ByVal BufferSize As Integer, ByRef pBytesRead As Integer) As Boolean
        Public Declare Function WFVirtualChannelWrite Lib "wfapi.dll" (ByVal hChannelHandle As Integer, ByRef Buffer As String, ByVal Length As Integer, ByRef pBytesWritten As Integer) As Boolean

        Public Declare Function WFVirtualChannelPurgeInput Lib "wfapi.dll" (ByVal hChannelHandle As Integer) As Boolean
        Public Declare Function WFVirtualChannelPurgeOutput Lib "wfapi.dll" (ByVal hChannelHandle As Integer) As Boolean

        ''' <summary>
        ''' VirtualClass chooses what is queried; WF_VIRTUAL_CLASS has a single member, with ordinal
        ''' 0.
        ''' </summary>
        Public Declare Function WFVirtualChannelQuery Lib "wfapi.dll" (ByVal hChannelHandle As Integer, ByVal VirtualClass As WF_VIRTUAL_CLASS, ByRef ppBuffer As Integer, ByRef pBytesReturned As Integer) As Boolean

        Public Declare Function WFEnumerateServersA Lib "wfapi.dll" (ByRef pDomainName As String, ByVal Reserved As Integer, ByVal Version As Integer, ByRef pServerName As Integer, ByRef pCount As Integer) As Boolean

        Public Declare Function WFEnumerateServersW Lib "wfapi.dll" (ByRef pDomainName As String, ByVal Reserved As Integer, ByVal Version As Integer, ByRef pServerName As Integer, ByRef pCount As Integer) As Boolean

        Public Declare Function WFOpenServerA Lib "wfapi.dll" (ByRef pServerName As String) As Integer
        ''' <summary>
        ''' Declare Unicode marshals its string parameters as UTF-16, whereas WFOpenServerA, like
        ''' every Declare without a charset keyword, uses ANSI.
        ''' </summary>
        Public Declare Unicode Function WFOpenServerW Lib "wfapi.dll" (ByRef pServerName As String) As Integer

        Public Declare Function WFEnumerateSessionsA Lib "wfapi.dll" (ByVal hServer As Integer, ByVal Reserved As Integer, ByVal Version As Integer, ByRef pSessionInfo As Integer, ByRef pCount As Integer) As Boolean
        Public Declare Function WFEnumerateSessionsW Lib "wfapi.dll" (ByVal hServer As Integer, ByVal Reserved As Integer, ByVal Version As Integer, ByRef pSessionInfo As Integer, ByRef pCount As Integer) As Boolean

        Public Declare Function WFEnumerateProcessesA Lib "wfapi.dll" (ByVal hServer As Integer, ByVal Reserved As Integer, ByVal Version As Integer, ByRef ppProcessInfo As Integer, ByRef pCount As Integer) As Boolean
        Public Declare Function WFEnumerateProcessesW Lib "wfapi.dll" (ByVal hServer As Integer, ByVal Reserved As Integer, ByVal Version As Integer, ByRef ppProcessInfo As Integer, ByRef pCount As Integer) As Boolean

        ''' <summary>
        ''' The A form returns the buffer address as an Integer, not an IntPtr.
        ''' </summary>
        Public Declare Function WFQuerySessionInformationA Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByVal WFInfoClass As WF_INFO_CLASS, ByRef ppBuffer As Integer, ByRef pBytesReturned As Integer) As Boolean

        ''' <summary>
        ''' The only query declared with an IntPtr buffer, so the caller gets the native pointer
        ''' back and reads it through Marshal; True means success. None of its parameters is a
        ''' string, so the default ANSI charset has no effect here.
        ''' </summary>
        Public Declare Function WFQuerySessionInformationW Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByVal WFInfoClass As WF_INFO_CLASS, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As Integer) As Boolean


        Public Declare Function WFQueryUserConfigA Lib "wfapi.dll" (ByRef pServerName As String, ByRef pUserName As String, ByVal WFConfigClass As WF_CONFIG_CLASS, ByRef ppBuffer As Integer, ByRef pBytesReturned As Integer) As Boolean
        Public Declare Unicode Function WFQueryUserConfigW Lib "wfapi.dll" (ByRef pServerName As String, ByRef pUserName As String, ByVal WFConfigClass As WF_CONFIG_CLASS, ByRef ppBuffer As Integer, ByRef pBytesReturned As Integer) As Boolean

        Public Declare Function WFSetUserConfigA Lib "wfapi.dll" (ByRef pServerName As String, ByRef pUserName As String, ByVal WFConfigClass As WF_CONFIG_CLASS, ByRef pBuffer As String, ByVal DataLength As Integer) As Boolean
        Public Declare Unicode Function WFSetUserConfigW Lib "wfapi.dll" (ByRef pServerName As String, ByRef pUserName As String, ByVal WFConfigClass As WF_CONFIG_CLASS, ByRef pBuffer As String, ByVal DataLength As Integer) As Boolean

        Public Declare Function WFSendMessageA Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByRef pTitle As String, ByVal TitleLength As Integer, ByRef pMessage As String, ByVal MessageLength As Integer, ByVal Style As Integer, ByVal timeOut As Integer, ByRef pResponse As Integer, ByVal bWait As Boolean) As Boolean
        Public Declare Unicode Function WFSendMessageW Lib "wfapi.dll" (ByVal hServer As Integer, ByVal SessionId As Integer, ByRef pTitle As String, ByVal TitleLength As Integer, ByRef pMessage As String, ByVal MessageLength As Integer, ByVal Style As Integer, ByVal timeOut As Integer, ByRef pResponse As Integer, ByVal bWait As Boolean) As Boolean

        Public Declare Function WFShadowSessionA Lib "wfapi.dll" (ByRef ServerName As String, ByVal SessionId As Integer, ByVal Hotkey As Integer, ByVal HKModifier As Integer) As Integer
        Public Declare Function WFShadowSessionW Lib "wfapi.dll" (ByRef ServerName As String, ByVal SessionId As Integer, ByVal Hotkey As Integer, ByVal HKModifier As Integer) As Integer
        ''' <summary>
        ''' Copies byteLen bytes between the storage behind two Byte arguments passed ByRef, such as
        ''' the first elements of two byte arrays.
        ''' </summary>
        Public Declare Sub RtlMoveMemory Lib "kernel32" (ByRef dest As Byte, ByRef src As Byte, ByVal byteLen As Integer)
        Public Declare Function GetLastError Lib "kernel32" () As Integer


        ''' <summary>
        ''' 0 names the local server and -1 the session of the calling process; the Sessions helpers
        ''' pass WF_CURRENT_SERVER_HANDLE and WF_CURRENT_SESSION.
        ''' </summary>
        Public Const WF_CURRENT_SERVER As Integer = 0
        Public Const WF_CURRENT_SERVER_HANDLE As Integer = 0
        Public Const WF_CURRENT_SERVER_NAME As Integer = 0
        Public Const WF_CURRENT_SESSION As Integer = -1
        ''' <summary>
        ''' Values that WFSendMessage can place in pResponse when no answer arrived before timeOut
        ''' or when bWait was False.
        ''' </summary>
        Public Const IDTIMEOUT As Integer = 32000
        Public Const IDASYNC As Integer = 32001

        Public Structure WF_APP_INFO
            Dim pInitialProgram As String
            Dim pWorkingDirectory As String
            Dim pApplicationName As String
        End Structure

        ''' <summary>
        ''' Selects which user setting WFQueryUserConfig and WFSetUserConfig read or write; the
        ''' members have ordinals 0 to 2.
        ''' </summary>
        Public Enum WF_CONFIG_CLASS
            WFUserConfigInitialProgram
            WFUserConfigWorkingDirectory
            WFUserConfigfInheritInitialProgram
        End Enum

        ''' <summary>
        ''' Single-bit flags for WFShutdownSystem's ShutdownFlag, combinable with Or; for example,
        ''' WF_WSD_SHUTDOWN Or WF_WSD_POWEROFF is &amp;HA.
        ''' </summary>
        Public Const WF_WSD_LOGOFF As Integer = &H1
        Public Const WF_WSD_SHUTDOWN As Integer = &H2
        Public Const WF_WSD_REBOOT As Integer = &H4
        Public Const WF_WSD_POWEROFF As Integer = &H8
        Public Const WF_WSD_FASTREBOOT As Integer = &H10

        ''' <summary>
        ''' Identifiers to compare with the client product id returned for WFClientProductID.
        ''' </summary>
        Public Const CLIENTID_CITRIX_DOS As Integer = 1
        Public Const CLIENTID_CITRIX_TEXT_TERM As Integer = 4
        Public Const CLIENTID_CITRIX_DIRECTICA As Integer = 7

        ''' <summary>
        ''' Address-family values for WF_CLIENT_ADDRESS.AddressFamily. 2 is IPv4, the case in which
        ''' bytes 2 to 5 of the address array hold the dotted address.
        ''' </summary>
        Public Const AF_INET As Integer = 2
        Public Const AF_IPX As Integer = 6
        Public Const AF_NETBIOS As Integer = 17
        Public Const AF_UNKNOWN1 As Integer = 20

        ''' <summary>
        ''' Same order as WTS_CONNECTSTATE_CLASS in clsUtils.Sessions.vb, so the two enumerations
        ''' share ordinals 0 to 9.
        ''' </summary>
        Public Enum WF_CONNECTSTATE_CLASS
            WFActive
            WFConnected
            WFConnectQuery
            WFShadow
            WFDisconnected
            WFIdle
            WFListen
            WFReset
            WFDown
            WFInit
        End Enum

        ''' <summary>
        ''' Entry layout of the array WFEnumerateSessions returns, one entry per session.
        ''' </summary>
        Public Structure WF_SESSION_INFO
            Dim SessionId As Integer
            Dim pWinStationName As String
            Dim State As WF_CONNECTSTATE_CLASS
        End Structure

        ''' <summary>
        ''' Entry layout for WFEnumerateProcesses. When pointers are four bytes, its four fields
        ''' total the 16 bytes of WF_PROCESS_INFO_SIZE, the stride for walking the returned array.
        ''' </summary>
        Public Structure WF_PROCESS_INFO
            Dim SessionId As Integer
            Dim ProcessId As Integer
            Dim pProcessName As String
            Dim pUserSid As Integer
        End Structure

        Public Structure WF_SERVER_INFO
            Dim pServerName As Integer
        End Structure

        ''' <summary>
        ''' Members are passed by ordinal and must keep native order: WFUserName is 5, WFClientName
        ''' 10 and WFClientAddress 14. These are the same positions as in WTS_INFO_CLASS, which is
        ''' why WFClientAddress can reuse the WtsClientAddress layout. RESERVED2 occupies position
        ''' 20 so that later members keep their values, for example WFApplicationName at 21.
        ''' </summary>
        Public Enum WF_INFO_CLASS
            WFVersion
            WFInitialProgram
            WFWorkingDirectory
            WFOEMId
            WFSessionId
            WFUserName
            WFWinstationName
            WFDomainName
            WFConnectState
            WFClientBuildNumber
            WFClientName
            WFClientDirectory
            WFClientProductID
            WFClientHardwareId
            WFClientAddress
            WFClientDisplay
            WFClientCache
            WFClientDrives
            WFICABufferLength
            WFLicenseEnabler
            RESERVED2
            WFApplicationName
            WFVersionEx
            WFClientInfo
            WFUserInfo
            WFAppInfo
            WFClientLatency
            WFSessionTime
        End Enum

        Public Structure OSVERSIONINFO
            Dim OSVersionInfoSize As Integer
            Dim MajorVersion As Integer
            Dim MinorVersion As Integer
            Dim BuildNumber As Integer
            Dim PlatformId As Integer
            Dim pCSDVersion As String
        End Structure

        ''' <summary>
        ''' Same shape as WtsClientAddress: an address family, then 20 bytes marshaled inline
        ''' because of SizeConst.
        ''' </summary>
        Public Structure WF_CLIENT_ADDRESS
            Dim AddressFamily As Integer

            '    BYTE   Address[ WF_CLIENTADDRESS_LENGTH ];
            <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=20)>
            Public Address() As Byte
        End Structure

        Public Structure WF_CLIENT_CACHE
            Dim CacheTiny As Integer
            Dim CacheLowMem As Integer
            Dim CacheXms As Integer
            Dim CacheDisk As Integer
            Dim DimCacheSize As Integer
            Dim DimBitmapMin As Integer
            Dim DimSignatureLevel As Integer
            Dim DimFilesysOverhead As Integer
        End Structure

        Public Structure WF_CLIENT_DISPLAY
            Dim HorizontalResolution As Integer
            Dim VerticalResolution As Integer
            Dim ColorDepth As Integer
        End Structure

        Public Structure WF_DRIVES
            Dim DriveLetter As Integer
            Dim Flags As Integer
        End Structure

        ''' <summary>
        ''' Count gives how many Drives entries are in use, and each entry's Flags combines the
        ''' WF_DRIVE_ bits declared below.
        ''' </summary>
        Public Structure WF_CLIENT_DRIVES
            Dim fAutoClientDrives As Integer
            Dim Count As Integer

            '    WF_DRIVES Drives[ WF_MAX_CLIENT_DRIVES ];
            Dim Drives() As WF_DRIVES
        End Structure

        ''' <summary>
        ''' Bit flags for WF_DRIVES.Flags; for example, a value of 6 means the fixed and remote bits
        ''' are both set.
        ''' </summary>
        Public Const WF_DRIVE_REMOVEABLE As Integer = 1
        Public Const WF_DRIVE_FIXED As Integer = 2
        Public Const WF_DRIVE_REMOTE As Integer = 4
        Public Const WF_DRIVE_CDROM As Integer = 8

        Public Structure WF_CLIENT_INFO
            Dim Name As String
            Dim Directory As String
            Dim BuildNumber As Integer
            Dim ProductID As Integer
            Dim HardwareID As Integer
            Dim Address As WF_CLIENT_ADDRESS
        End Structure

        Public Structure WF_CLIENT_LATENCY
            Dim Average As Integer
            Dim Last As Integer
            Dim Deviation As Integer
        End Structure

        Public Structure WF_SESSION_TIME
            Dim ConnectTime As Double     '  WTS_Time_t
            Dim DisconnectTime As Double  '  WTS_Time_t
            Dim LastInputTime As Double   '  WTS_Time_t
            Dim LogonTime As Double       '  WTS_Time_t
            Dim CurrentTime As Double     '  WTS_Time_t
        End Structure

        Public Structure WF_USER_INFO
            Dim pUserName As String
            Dim pDomainName As String
            Dim pConnectionName As String
        End Structure

        ''' <summary>
        ''' Argument for WFVirtualChannelQuery; its only member has ordinal 0.
        ''' </summary>
        Public Enum WF_VIRTUAL_CLASS
            WFVirtualClientData
        End Enum

        ''' <summary>
        ''' Bit-mask values for WFWaitSystemEvent's EventMask and pEventFlags, combined with Or; for
        ''' example, WF_EVENT_LOGON Or WF_EVENT_LOGOFF is &amp;H60. WF_EVENT_ALL sets the 31 low
        ''' bits, and WF_EVENT_FLUSH is the top bit, which as a signed Integer is -2147483648.
        ''' </summary>
        Public Const WF_EVENT_NONE As Integer = &H0
        Public Const WF_EVENT_CREATE As Integer = &H1
        Public Const WF_EVENT_DELETE As Integer = &H2
        Public Const WF_EVENT_RENAME As Integer = &H4
        Public Const WF_EVENT_CONNECT As Integer = &H8
        Public Const WF_EVENT_DISCONNECT As Integer = &H10
        Public Const WF_EVENT_LOGON As Integer = &H20
        Public Const WF_EVENT_LOGOFF As Integer = &H40
        Public Const WF_EVENT_STATECHANGE As Integer = &H80
        Public Const WF_EVENT_LICENSE As Integer = &H100
        Public Const WF_EVENT_ALL As Integer = &H7FFFFFFF
        Public Const WF_EVENT_FLUSH As Integer = CInt(&H80000000)
        ''' <summary>
        ''' Byte size of one WF_PROCESS_INFO entry when pointers are four bytes wide.
        ''' </summary>
        Public Const WF_PROCESS_INFO_SIZE As Integer = 16
    End Class
End Class
