' Declares the COM IObjectWithSite contract under its fixed IID; PreserveSig makes both methods
' return the raw HRESULT instead of throwing.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
<Guid("FC4801A3-2BA9-11CF-A229-00AA003D7352")>
Public Interface IObjectWithSite
    <PreserveSig>
    Function SetSite(<MarshalAs(UnmanagedType.IUnknown)> site As Object) As Integer
    <PreserveSig>
    Function GetSite(ByRef guid As Guid, ByRef ppvSite As IntPtr) As Integer
End Interface
