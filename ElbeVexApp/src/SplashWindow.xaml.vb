' Splash window that brings itself to the front once first rendered and closes through a fade-out
' storyboard from its resources. SafeClose may be called from any thread. If the fade fails, it
' falls back to an immediate close.
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class SplashWindow

    Protected Overrides Sub OnContentRendered(e As EventArgs)
        MyBase.OnContentRendered(e)
        Activate()
    End Sub

    Public Sub SafeClose()

        Try
            If Dispatcher.CheckAccess() Then
                FadeAndClose()
            Else
                Dispatcher.Invoke(Sub() FadeAndClose())
            End If

        Catch
            Dispatcher.Invoke(Sub() Close())

        End Try

    End Sub

    Private Sub FadeAndClose()

        Dim storyboard = CType(Resources("FadeOutStoryboard"), Storyboard)
        ' Close waits for the animation to finish, so the fade stays visible.
        AddHandler storyboard.Completed, Sub(sender, e)
                                             Me.Close()
                                         End Sub

        storyboard.Begin(Me)
    End Sub

End Class
