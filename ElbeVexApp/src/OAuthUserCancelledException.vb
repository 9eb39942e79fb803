''' <summary>
''' An OperationCanceledException raised when a user cancels sign-in with a provider, so existing
''' cancellation handlers also catch it; its message reads "&lt;providerLabel&gt; sign-in was
''' cancelled."
''' </summary>
Friend NotInheritable Class OAuthUserCancelledException
    Inherits OperationCanceledException

    Public Sub New(providerLabel As String, Optional innerException As Exception = Nothing)
        MyBase.New(String.Format("{0} sign-in was cancelled.", providerLabel), innerException)
    End Sub
End Class
