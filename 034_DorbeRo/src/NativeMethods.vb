Imports System.Runtime.InteropServices

''' <summary>
''' Draws an ActiveX control (the web browser's document) into a bitmap through its IViewObject.
''' </summary>
Friend NotInheritable Class NativeMethods

    <ComImport(), Guid("0000010D-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IViewObject
        <PreserveSig()>
        Function Draw(<MarshalAs(UnmanagedType.U4)> dwDrawAspect As Integer, lindex As Integer, pvAspect As IntPtr, ptd As IntPtr, hdcTargetDev As IntPtr, hdcDraw As IntPtr, ByRef lprcBounds As RECT, lprcWBounds As IntPtr, pfnContinue As IntPtr, dwContinue As Integer) As Integer
    End Interface

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Private Const DVASPECT_CONTENT As Integer = 1

    ''' <summary>
    ''' Fills pBitmap with pBackground and draws pObject's content over it. An object without
    ''' IViewObject (no ActiveX document) leaves the background only.
    ''' </summary>
    Public Shared Sub GetImage(ByVal pObject As Object, ByVal pBitmap As Bitmap, ByVal pBackground As Color)
        Using g As Graphics = Graphics.FromImage(pBitmap)
            g.Clear(pBackground)
            Dim lView As IViewObject = TryCast(pObject, IViewObject)
            If lView Is Nothing Then Exit Sub
            Dim lBounds As New RECT With {.Right = pBitmap.Width, .Bottom = pBitmap.Height}
            Dim hdc As IntPtr = g.GetHdc()
            Try
                lView.Draw(DVASPECT_CONTENT, -1, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, hdc, lBounds, IntPtr.Zero, IntPtr.Zero, 0)
            Finally
                g.ReleaseHdc(hdc)
            End Try
        End Using
    End Sub
End Class
