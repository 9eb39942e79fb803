' Tracks at most one pending Google loopback sign-in attempt through a lock-guarded
' CancellationTokenSource, and sorts OAuth failures into user cancellations or readable messages.
' BeginGoogleLoopbackAttempt swaps in a new attempt, then cancels and disposes the one it
' replaced. EndGoogleLoopbackAttempt clears the slot only if it still holds the given attempt.
' CancelPendingGoogleLoopbackAttempt removes and cancels whatever attempt is pending.
' GetUserFriendlyFailureMessage checks IsUserCancellation first, which walks the whole
' inner-exception chain, and then maps message substrings to fixed texts.
Imports System.Threading

Friend Module OAuthFlowCoordinator
    ''' <summary>
    ''' The lock covers only reading and swapping the field, while Cancel and Dispose run after it
    ''' is released.
    ''' </summary>
    Private ReadOnly GoogleLoopbackSyncRoot As New Object()
    ''' <summary>
    ''' Holds the newest attempt, or Nothing when no attempt is pending.
    ''' </summary>
    Private _activeGoogleLoopbackAttempt As CancellationTokenSource

    ''' <summary>
    ''' The returned source cancels itself once the timeout elapses. The caller owns it and should
    ''' hand it to EndGoogleLoopbackAttempt when done.
    ''' </summary>
    Public Function BeginGoogleLoopbackAttempt(timeout As TimeSpan) As CancellationTokenSource
        Dim previousAttempt As CancellationTokenSource = Nothing
        Dim attempt = New CancellationTokenSource(timeout)

        SyncLock GoogleLoopbackSyncRoot
            previousAttempt = _activeGoogleLoopbackAttempt
            _activeGoogleLoopbackAttempt = attempt
        End SyncLock

        ' Cancelling the replaced attempt stops work still waiting on its token. Any exception
        ' from Cancel, such as one thrown by a registered callback, is swallowed so that Dispose
        ' still runs.
        If previousAttempt IsNot Nothing Then
            Try
                previousAttempt.Cancel()
            Catch
            End Try

            previousAttempt.Dispose()
        End If

        Return attempt
    End Function

    Public Sub EndGoogleLoopbackAttempt(attempt As CancellationTokenSource)
        If attempt Is Nothing Then
            Return
        End If

        SyncLock GoogleLoopbackSyncRoot
            ' The reference check keeps an older attempt that ends late from clearing a newer one
            ' that Begin has already installed.
            If ReferenceEquals(_activeGoogleLoopbackAttempt, attempt) Then
                _activeGoogleLoopbackAttempt = Nothing
            End If
        End SyncLock

        ' The attempt is disposed even when it is no longer the active one.
        attempt.Dispose()
    End Sub

    Public Sub CancelPendingGoogleLoopbackAttempt()
        Dim attempt As CancellationTokenSource = Nothing

        ' Taking and clearing the field under one lock means two concurrent callers cannot both
        ' get the same attempt.
        SyncLock GoogleLoopbackSyncRoot
            attempt = _activeGoogleLoopbackAttempt
            _activeGoogleLoopbackAttempt = Nothing
        End SyncLock

        If attempt Is Nothing Then
            Return
        End If

        Try
            attempt.Cancel()
        Catch
        End Try

        attempt.Dispose()
    End Sub

    Public Function CreateUserCancelledException(providerLabel As String, Optional innerException As Exception = Nothing) As OAuthUserCancelledException
        Return New OAuthUserCancelledException(providerLabel, innerException)
    End Function

    ''' <summary>
    ''' Any match anywhere in the chain counts as a cancellation. For example, an AggregateException
    ''' whose inner exception is a TaskCanceledException returns True on the second pass of the
    ''' loop.
    ''' </summary>
    Public Function IsUserCancellation(ex As Exception) As Boolean
        Dim current = ex
        While current IsNot Nothing
            If TypeOf current Is OAuthUserCancelledException OrElse
               TypeOf current Is OperationCanceledException OrElse
               TypeOf current Is Tasks.TaskCanceledException Then
                Return True
            End If

            If TypeOf current Is Microsoft.Identity.Client.MsalClientException Then
                If IsUserCancelledMsal(DirectCast(current, Microsoft.Identity.Client.MsalClientException)) Then
                    Return True
                End If
            ElseIf TypeOf current Is Microsoft.Identity.Client.MsalServiceException Then
                If IsUserCancelledMsal(DirectCast(current, Microsoft.Identity.Client.MsalServiceException)) Then
                    Return True
                End If
            ElseIf TypeOf current Is Net.HttpListenerException Then
                If current.Message.IndexOf("operation has been aborted", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            End If

            ' This message test runs for every exception type, so any message containing
            ' "canceled" or "cancelled" counts, even on unrelated exceptions.
            Dim message = If(current.Message, String.Empty).Trim()
            If IsCancellationMessage(message) Then
                Return True
            End If

            current = current.InnerException
        End While

        Return False
    End Function

    Public Function GetUserFriendlyFailureMessage(providerLabel As String, actionLabel As String, ex As Exception) As String
        If IsUserCancellation(ex) Then
            Return $"{providerLabel} sign-in was cancelled."
        End If

        ' A null exception gives an empty message and therefore the generic could-not-be-completed
        ' text.
        Dim message = If(ex Is Nothing, String.Empty, ex.Message).Trim()
        If String.IsNullOrWhiteSpace(message) Then
            Return $"{providerLabel} {actionLabel} could not be completed. Please try again."
        End If

        Dim lower = message.ToLowerInvariant()
        If lower.Contains("failed to listen on prefix") OrElse
           lower.Contains("localhost:8080") OrElse
           lower.Contains("existing registration") Then
            Return $"{providerLabel} sign-in could not start because another sign-in session is still being cleaned up. Please wait a moment and try again."
        End If

        If lower.Contains("auth url") Then
            Return $"{providerLabel} sign-in could not be started. Please make sure the Elite Backup Service is running and try again."
        End If

        If lower.Contains("validate the google token") OrElse
           lower.Contains("validate the token") OrElse
           lower.Contains("refresh the onedrive session") Then
            Return $"{providerLabel} sign-in finished, but the app could not finish linking the account. Please try again."
        End If

        If lower.Contains("different google account") OrElse
           lower.Contains("different microsoft account") Then
            ' The account-mismatch message is passed through unchanged rather than replaced with a
            ' generic text.
            Return message
        End If

        If lower.Contains("could not be verified") OrElse
           lower.Contains("unable to determine the authenticated") OrElse
           lower.Contains("could not be resolved afterwards") Then
            Return $"{providerLabel} sign-in completed, but the linked account could not be verified. Please try again."
        End If

        Return $"{providerLabel} {actionLabel} failed. Please try again."
    End Function

    Private Function IsUserCancelledMsal(ex As Microsoft.Identity.Client.MsalException) As Boolean
        If ex Is Nothing Then Return False

        ' A null ErrorCode becomes an empty string, which matches no code, so the check falls back
        ' to the message test.
        Dim errorCode = If(ex.ErrorCode, String.Empty).Trim().ToLowerInvariant()
        If errorCode = "authentication_canceled" OrElse
           errorCode = "authentication_cancelled" OrElse
           errorCode = "user_canceled" OrElse
           errorCode = "user_cancelled" OrElse
           errorCode = "access_denied" Then
            Return True
        End If

        Return IsCancellationMessage(ex.Message)
    End Function

    Private Function IsCancellationMessage(message As String) As Boolean
        If String.IsNullOrWhiteSpace(message) Then Return False

        ' Matching is by case-insensitive substring, so any text containing "canceled" or
        ' "cancelled" counts, wherever it appears.
        Dim lower = message.Trim().ToLowerInvariant()
        Return lower.Contains("cancelled") OrElse
               lower.Contains("canceled") OrElse
               lower.Contains("access_denied") OrElse
               lower.Contains("authentication_canceled") OrElse
               lower.Contains("authentication_cancelled") OrElse
               lower.Contains("user_canceled") OrElse
               lower.Contains("user_cancelled") OrElse
               lower.Contains("sign-in was cancelled")
    End Function
End Module
