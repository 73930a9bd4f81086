' Walks the desktop's window tree with FindWindowEx to reach Firefox and Internet Explorer windows
' by their class names and touch each open page. For Firefox it shows and focuses the top-level
' window once per tab document found under it. For Internet Explorer it descends through frame,
' tab and document-view windows to each page host, gets that page's HTML document through a
' registered window message, and assigns its title back. The nested clsWin32Functions holds the
' user32 and oleacc declarations and the DOM lookup, while the outer class keeps its own private
' FindWindowEx, ShowWindow and SetForegroundWindow. Both refresh methods keep no state between
' calls.
Imports System.Text
Imports System.Runtime.InteropServices
Imports MSHTML

Public Class clsRefreshBrowsers
    ''' <summary>
    ''' Each FindWindowEx call passes the previous handle as childAfter, so a loop visits the
    ''' siblings of one class in turn and stops when the call returns zero, either because none is
    ''' left or none existed.
    ''' </summary>
    Public Shared Sub RefreshFirefox()
        Dim hwndffParent As System.IntPtr = IntPtr.Zero
        Dim hwndDoc As System.IntPtr = IntPtr.Zero
        Dim hwndTabDoc As System.IntPtr = IntPtr.Zero
        'iterating through the Firefox windows
        hwndffParent = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "MozillaUIWindowClass", Nothing)
        Do Until hwndffParent = IntPtr.Zero
            'iterating through its document windows
            hwndDoc = FindWindowEx(hwndffParent, IntPtr.Zero, "MozillaWindowClass", Nothing)
            ' Only the children of the first document window are scanned; the tab windows are its
            ' children of the same class.
            hwndTabDoc = FindWindowEx(hwndDoc, IntPtr.Zero, "MozillaWindowClass", Nothing)
            Do Until hwndTabDoc = IntPtr.Zero
                ' These calls resolve to the outer class's IntPtr declarations, not the nested
                ' ones. The parent, not the tab, is shown with command 9 and focused, once for
                ' each tab, so a window with three tabs is raised three times and a window with no
                ' tab is left alone.
                ShowWindow(hwndffParent, 9)
                SetForegroundWindow(hwndffParent)
                hwndTabDoc = FindWindowEx(hwndDoc, hwndTabDoc, "MozillaWindowClass", Nothing)
            Loop
            hwndffParent = FindWindowEx(IntPtr.Zero, hwndffParent, "MozillaUIWindowClass", Nothing)
        Loop

    End Sub

    ''' <summary>
    ''' Any exception not caught by a per-page handler ends the whole walk, and the outer handler
    ''' writes it to the log file.
    ''' </summary>
    Public Shared Sub RefreshIE()
        Try
            Dim hwndIeFrame As IntPtr = IntPtr.Zero ' Internet Explorer_Frame
            Dim hwndShellTabDocObjView As IntPtr = IntPtr.Zero
            Dim hwndTabWndClass As IntPtr = IntPtr.Zero
            Dim hwndShellDObjView As IntPtr = IntPtr.Zero
            Dim hwndIeServer As IntPtr = IntPtr.Zero
            Dim oIE As MSHTML.IHTMLDocument2 = Nothing
            hwndIeFrame = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "IEFrame", Nothing)
            Do Until hwndIeFrame = IntPtr.Zero
                ' A frame with Frame Tab children takes the Else branch; otherwise the page view
                ' sits either directly under the frame or under TabWindowClass children.
                hwndShellTabDocObjView = FindWindowEx(hwndIeFrame, IntPtr.Zero, "Frame Tab", Nothing)
                If hwndShellTabDocObjView = IntPtr.Zero Then
                    hwndShellDObjView = FindWindowEx(hwndIeFrame, IntPtr.Zero, "Shell DocObject View", Nothing)
                    If hwndShellDObjView <> IntPtr.Zero Then
                        hwndIeServer = FindWindowEx(hwndShellDObjView, IntPtr.Zero, "Internet Explorer_Server", Nothing)
                        If hwndIeServer <> IntPtr.Zero Then
                            ' IEDOMFromhWnd returns Nothing when the window does not answer within
                            ' its timeout, so the title step checks for Nothing first.
                            oIE = clsWin32Functions.IEDOMFromhWnd(hwndIeServer)
                            ' A failure reading or writing one page's title is swallowed, so the
                            ' walk goes on to the next tab or frame.
                            Try
                                If oIE IsNot Nothing AndAlso oIE.title.IndexOf("") <= 0 Then oIE.title = oIE.title + ""
                            Catch ex As Exception
                            End Try
                            ' The reference is dropped before the next page, so each document is
                            ' held only while its title is touched.
                            oIE = Nothing
                        End If
                    Else
                        ' Here the tabs are direct children of the frame, and each tab's first
                        ' view and page host are followed.
                        hwndTabWndClass = FindWindowEx(hwndIeFrame, IntPtr.Zero, "TabWindowClass", Nothing)
                        Do Until hwndTabWndClass = IntPtr.Zero
                            hwndShellDObjView = FindWindowEx(hwndTabWndClass, IntPtr.Zero, "Shell DocObject View", Nothing)
                            hwndIeServer = FindWindowEx(hwndShellDObjView, IntPtr.Zero, "Internet Explorer_Server", Nothing)
                            If hwndIeServer <> IntPtr.Zero Then
                                oIE = clsWin32Functions.IEDOMFromhWnd(hwndIeServer)
                                Try
                                    If oIE IsNot Nothing AndAlso oIE.title.IndexOf("") <= 0 Then oIE.title = oIE.title + ""
                                Catch ex As Exception
                                End Try
                                oIE = Nothing
                            End If
                            hwndTabWndClass = FindWindowEx(hwndIeFrame, hwndTabWndClass, "TabWindowClass", Nothing)
                        Loop
                    End If
                Else
                    ' Only the first TabWindowClass under each Frame Tab, and the first view under
                    ' that, are followed.
                    Do Until hwndShellTabDocObjView = IntPtr.Zero
                        hwndTabWndClass = FindWindowEx(hwndShellTabDocObjView, IntPtr.Zero, "TabWindowClass", Nothing)
                        hwndShellDObjView = FindWindowEx(hwndTabWndClass, IntPtr.Zero, "Shell DocObject View", Nothing)
                        hwndIeServer = FindWindowEx(hwndShellDObjView, IntPtr.Zero, "Internet Explorer_Server", Nothing)
                        If hwndIeServer <> IntPtr.Zero Then
                            oIE = clsWin32Functions.IEDOMFromhWnd(hwndIeServer)
                            Try
                                If oIE IsNot Nothing AndAlso oIE.title.IndexOf("") <= 0 Then oIE.title = oIE.title + ""
                            Catch ex As Exception
                            End Try
                            oIE = Nothing
                        End If
                        ' Moves to the next Frame Tab sibling under the same frame.
                        hwndShellTabDocObjView = FindWindowEx(hwndIeFrame, hwndShellTabDocObjView, "Frame Tab", Nothing)
                    Loop
                End If
                hwndIeFrame = FindWindowEx(IntPtr.Zero, hwndIeFrame, "IEFrame", Nothing)
            Loop
        Catch ex As Exception
            ' The full exception text, including its stack trace, goes to a fixed path on drive C.
            clsUtils.LogToFile(ex.ToString, "c:\DorbeRoError.txt")
        End Try
    End Sub
    ''' <summary>
    ''' Groups the Win32 constants and declarations with the helpers built on them; all members are
    ''' Shared, so it is used without an instance.
    ''' </summary>
    Public Class clsWin32Functions
#Region "Constants"
        ''' <summary>
        ''' Flag values for the wFlags argument of SetWindowPos; SMTO_ABORTIFHUNG makes
        ''' SendMessageTimeout return at once when the target thread is hung.
        ''' </summary>
        Public Const SWP_FRAMECHANGED As Integer = &H20
        Public Const SWP_NOACTIVATE As Integer = &H10
        Public Const SWP_NOMOVE As Integer = &H2
        Public Const SWP_NOSIZE As Integer = &H1
        Public Const SWP_NOZORDER As Integer = &H4
        Public Const SWP_SHOWWINDOW As Integer = &H40
        Public Const SWP_NOSENDCHANGING As Integer = &H400
        Public Const SMTO_ABORTIFHUNG As Integer = &H2

#End Region
#Region "Declares"
        ''' <summary>
        ''' The ANSI entry points are named exactly, so strings cross as ANSI, and SetLastError lets
        ''' callers read Marshal.GetLastWin32Error after a failure.
        ''' </summary>
        <DllImport("user32", EntryPoint:="SetForegroundWindow", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function SetForegroundWindow(ByVal hwnd As IntPtr) As Integer
        End Function
        <DllImport("user32", EntryPoint:="SetWindowLongA", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Int32) As Integer
        End Function
        <DllImport("user32", EntryPoint:="GetWindowLongA", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
        End Function
        <DllImport("user32", EntryPoint:="SetParent", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As Integer) As Integer
        End Function
        <DllImport("user32", EntryPoint:="SetWindowPos", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
        End Function
        <DllImport("user32", EntryPoint:="GetClassNameA", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
        End Function
        <DllImport("user32", EntryPoint:="EnumChildWindows", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function EnumChildWindows(ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumChildProc, ByRef lParam As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' The same message name yields the same message number in every process, which lets the
        ''' page host recognise the request sent by IEDOMFromhWnd.
        ''' </summary>
        <DllImport("user32", EntryPoint:="RegisterWindowMessageA", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function RegisterWindowMessage(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String) As Integer
        End Function
        <DllImport("user32", EntryPoint:="SendMessageTimeoutA", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
         Public Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wparam As Integer, ByVal lparam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As Integer) As Integer
        End Function
        ''' <summary>
        ''' Takes the handle as Integer, unlike the outer class's IntPtr overload that
        ''' RefreshFirefox calls.
        ''' </summary>
        <DllImport("user32", EntryPoint:="ShowWindow", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
         Public Shared Function ShowWindow(ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Boolean
        End Function
        <DllImport("oleacc", EntryPoint:="ObjectFromLresult", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
         Public Shared Function ObjectFromLresult(ByVal lResult As Integer, ByRef riid As Guid, ByVal wParam As Integer, ByRef ppvObject As MSHTML.IHTMLDocument) As Integer
        End Function

        ''' <summary>
        ''' Callback shape for EnumChildWindows: it is called once per child window, and returning
        ''' zero stops the enumeration.
        ''' </summary>
        Delegate Function EnumChildProc(ByVal hWnd As IntPtr, ByRef lParam As Integer) As Integer
#End Region

        ''' <summary>
        ''' Reads the window's value at index -16, clears the bits &amp;H40000 and &amp;H400000, and
        ''' writes the result back with all other bits kept. Any exception is swallowed and the
        ''' window is left as it was.
        ''' </summary>
        Public Shared Sub removeTitleBarAndRescale(ByVal p As System.IntPtr)
            Try
                ' The Integer result widens to Long and the masks are Long, so the And keeps the
                ' high bits and CInt narrows back without loss.
                Dim iWindowLong As Long = GetWindowLong(p, -16)
                iWindowLong = iWindowLong And Not &H40000L And Not &H400000L
                SetWindowLong(p, -16, CInt(iWindowLong))
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Sends the registered WM_HTML_GETOBJECT message to a page host window and turns the
        ''' returned LRESULT into a document object with ObjectFromLresult. It returns Nothing when
        ''' the result is zero, when the window gives no answer within 1000 ms, or when any call
        ''' throws.
        ''' </summary>
        Public Shared Function IEDOMFromhWnd(ByVal hWnd As IntPtr) As MSHTML.IHTMLDocument
            Dim iMsg As Integer
            Dim lRes As Integer
            Dim oDoc As MSHTML.HTMLDocument = Nothing
            Dim hr As Integer
            Dim uid As New Guid("626FC520-A41E-11CF-A731-00A0C9082637") 'IID_IHTMLDocument2
            Try
                iMsg = RegisterWindowMessage("WM_HTML_GETOBJECT")
                hr = SendMessageTimeout(hWnd, iMsg, 0, 0, SMTO_ABORTIFHUNG, 1000, lRes)
                ' lRes stays zero when the send times out or the window ignores the message, and
                ' then oDoc is returned still as Nothing.
                If lRes Then
                    hr = ObjectFromLresult(lRes, uid, 0, oDoc)
                End If
                Return oDoc
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class
    ''' <summary>
    ''' A zero parentHandle searches top-level windows, and Nothing as windowTitle matches any
    ''' title, so only the class name filters.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function FindWindowEx(ByVal parentHandle As IntPtr, ByVal childAfter As IntPtr, ByVal lclassName As String, ByVal windowTitle As String) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Shared Function AllowSetForegroundWindow(ByVal dwProcessId As Integer) As Boolean
    End Function
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

End Class
