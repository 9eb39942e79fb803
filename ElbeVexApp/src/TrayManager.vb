Imports ElbeVex.Core
Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
''' <summary>
''' Manages the tray icon lifecycle and forwards tray actions to the WPF shell.
''' </summary>
Public NotInheritable Class TrayManager
    ''' <summary>
    ''' One tray icon per process. Nothing means the icon has not been initialized yet or has
    ''' already been disposed.
    ''' </summary>
    Private Shared _notifyIcon As NotifyIcon
    ''' <summary>
    ''' Dispose does not reset this flag, so the hint shows at most once per process even if the
    ''' icon is recreated.
    ''' </summary>
    Private Shared _hasShownStartupHint As Boolean = False

    ''' <summary>
    ''' Raised when the user requests to open the dashboard from the tray.
    ''' </summary>
    Public Shared Event OpenRequested As EventHandler

    ''' <summary>
    ''' Raised when the user requests to exit the whole application from the tray.
    ''' </summary>
    Public Shared Event ExitRequested As EventHandler

    ''' <summary>
    ''' Every member is shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates and initializes the tray icon if it is not already available.
    ''' </summary>
    Public Shared Sub Initialize()
        Try
            ' Repeated calls do nothing, so only one icon ever appears in the tray.
            If _notifyIcon IsNot Nothing Then
                Return
            End If

            Dim contextMenu As New ContextMenuStrip()
            contextMenu.Items.Add("Open ElbeVex", Nothing, AddressOf TrayOpen_Click)
            contextMenu.Items.Add("Exit", Nothing, AddressOf TrayExit_Click)

            ' Falls back to the stock application icon, so the tray entry always has an image.
            Dim trayIcon As Icon = GetTrayIconSafe()

            _notifyIcon = New NotifyIcon()
            _notifyIcon.Text = "ElbeVex"
            _notifyIcon.ContextMenuStrip = contextMenu
            _notifyIcon.Icon = trayIcon
            AddHandler _notifyIcon.DoubleClick, AddressOf TrayIcon_DoubleClick
            ' Visible is set last so the icon only appears once its menu, image and handler are
            ' attached.
            _notifyIcon.Visible = True
        Catch ex As Exception
            LoggingProvider.LogException(ex, "TrayManager.Initialize")
        End Try
    End Sub

    ''' <summary>
    ''' Shows a startup hint only once per application session.
    ''' </summary>
    Public Shared Sub ShowStartupHintOnce()
        Try
            If _hasShownStartupHint Then
                Return
            End If

            ' The flag is set before showing, so a failed notification is not retried on later
            ' calls.
            _hasShownStartupHint = True
            ShowNotification("ElbeVex", "ElbeVex is running in the background.", ToolTipIcon.Info)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "TrayManager.ShowStartupHintOnce")
        End Try
    End Sub

    ''' <summary>
    ''' Displays a tray balloon notification when the tray icon is available.
    ''' </summary>
    ''' <param name="title">Notification title.</param>
    ''' <param name="message">Notification message.</param>
    ''' <param name="icon">Notification icon style.</param>
    Public Shared Sub ShowNotification(title As String, message As String, Optional icon As ToolTipIcon = ToolTipIcon.Info)
        Try
            ' Calls made before Initialize or after Dispose are silently ignored.
            If _notifyIcon Is Nothing Then
                Return
            End If

            ' A blank title falls back to the product name, and a blank message becomes an empty
            ' string rather than Nothing.
            _notifyIcon.BalloonTipTitle = If(String.IsNullOrWhiteSpace(title), "ElbeVex", title)
            _notifyIcon.BalloonTipText = If(String.IsNullOrWhiteSpace(message), String.Empty, message)
            _notifyIcon.BalloonTipIcon = icon
            ' The timeout is in milliseconds, here five seconds.
            _notifyIcon.ShowBalloonTip(5000)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "TrayManager.ShowNotification")
        End Try
    End Sub

    ''' <summary>
    ''' Hides the tray icon and releases its UI resources on shutdown.
    ''' </summary>
    Public Shared Sub Dispose()
        Try
            If _notifyIcon Is Nothing Then
                Return
            End If

            ' Hiding before disposing removes the icon from the tray at once instead of leaving a
            ' stale image behind.
            _notifyIcon.Visible = False
            RemoveHandler _notifyIcon.DoubleClick, AddressOf TrayIcon_DoubleClick

            If _notifyIcon.ContextMenuStrip IsNot Nothing Then
                _notifyIcon.ContextMenuStrip.Dispose()
                _notifyIcon.ContextMenuStrip = Nothing
            End If

            _notifyIcon.Dispose()
            ' Resetting to Nothing lets Initialize create a fresh icon later and turns
            ' ShowNotification into a no-op.
            _notifyIcon = Nothing
        Catch ex As Exception
            LoggingProvider.LogException(ex, "TrayManager.Dispose")
        End Try
    End Sub

    Private Shared Sub TrayIcon_DoubleClick(sender As Object, e As EventArgs)
        ' The sender is always Nothing because the class is shared, so handlers must not rely on
        ' it.
        RaiseEvent OpenRequested(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Sub TrayOpen_Click(sender As Object, e As EventArgs)
        RaiseEvent OpenRequested(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Sub TrayExit_Click(sender As Object, e As EventArgs)
        RaiseEvent ExitRequested(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Never throws. An extraction failure is logged and the stock application icon is returned.
    ''' </summary>
    Private Shared Function GetTrayIconSafe() As Icon
        Try
            Dim executablePath As String = Process.GetCurrentProcess().MainModule.FileName
            If Not String.IsNullOrWhiteSpace(executablePath) AndAlso File.Exists(executablePath) Then
                Dim extractedIcon As Icon = Icon.ExtractAssociatedIcon(executablePath)
                If extractedIcon IsNot Nothing Then
                    Return extractedIcon
                End If
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "TrayManager.GetTrayIconSafe - ExtractAssociatedIcon")
        End Try

        Return SystemIcons.Application
    End Function
End Class
