Namespace Helpers
    ''' <summary>
    ''' Class that can be used to run an action after given amount of time.
    ''' </summary>
    Public Module SingleShotTimer

        ''' <summary>
        ''' Returns at once. The action runs after the delay, and its exceptions cannot be caught by
        ''' the caller.
        ''' </summary>
        Public Async Sub ExecuteSingleShot(ByVal action As Action, ByVal runInMiliseconds As Integer)
            Await Task.Delay(runInMiliseconds)
            action()
        End Sub
    End Module
End Namespace
