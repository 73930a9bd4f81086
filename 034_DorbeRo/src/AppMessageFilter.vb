''' <summary>
''' Lets the utilities end with the user's session: a WM_QUERYENDSESSION or WM_ENDSESSION that
''' reaches any window of the program allows the hidden parent to close and closes it.
''' </summary>
Public Class AppMessageFilter
    Implements IMessageFilter

    Private Const WM_QUERYENDSESSION As Integer = &H11
    Private Const WM_ENDSESSION As Integer = &H16

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If m.Msg = WM_QUERYENDSESSION OrElse m.Msg = WM_ENDSESSION Then
            If thisParent IsNot Nothing Then
                thisParent.allowAppToClose = True
                thisParent.BeginInvoke(New MethodInvoker(AddressOf thisParent.Close))
            End If
        End If
        Return False
    End Function
End Class
