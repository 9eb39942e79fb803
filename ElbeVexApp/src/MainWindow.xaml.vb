' Hosts the main shell window: it checks the license once loaded, fills the shared job list, and
' swaps pages in a content frame as the side tabs are clicked. If the license check fails, the
' user is told and the app exits; otherwise jobs load and the dashboard page opens. Minimizing or
' closing the window hides it to the tray rather than ending the process. Only
' RequestApplicationExit sets the flag that lets a close go through, and RestoreFromExternalLaunch
' brings a hidden window back into view.
Imports System.Collections.ObjectModel
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports ElbeVex.Core
Imports TrayToolTipIcon = System.Windows.Forms.ToolTipIcon

Partial Public Class MainWindow

    ''' <summary>
    ''' Shared across the app, so pages can bind to the same job list; LoadJobsAsync replaces its
    ''' contents in place rather than swapping the collection, which keeps existing bindings live.
    ''' </summary>
    Public Shared Property Jobs As New ObservableCollection(Of BackupJob)
    Private ReadOnly _licenseService As New LicenseService()

    ''' <summary>
    ''' Set only when validation returns "valid"; if validation fails it keeps whatever value it had
    ''' before.
    ''' </summary>
    Public Shared Property CurrentLicense As ValidateResponse
    ''' <summary>
    ''' Checked in OnClosing: while False, every close attempt is cancelled and turned into a hide
    ''' to the tray.
    ''' </summary>
    Private _isExitRequested As Boolean = False
    ''' <summary>
    ''' Per-window flag, so the "still running" balloon appears at most once for each MainWindow
    ''' instance, however often the window is hidden.
    ''' </summary>
    Private _hasShownTrayHint As Boolean = False

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Loaded, AddressOf MainWindow_Loaded
        AddHandler Me.StateChanged, AddressOf MainWindow_StateChanged
    End Sub

    Public Sub VerticalTab_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedTab = TryCast(sender, RadioButton)
        ' Tabs without a Tag are ignored; the Tag must hold the page file name, such as
        ' "DashboardPage.xaml", which NavigateToPage turns into a pack URI.
        If clickedTab IsNot Nothing AndAlso clickedTab.Tag IsNot Nothing Then

            Dim pageTitle As String = "Dashboard"
            Dim contentGrid = TryCast(clickedTab.Content, Grid)

            If contentGrid IsNot Nothing Then
                ' The header text comes from the first TextBlock inside the tab's Grid; if the
                ' content is not a Grid or has no TextBlock, the title falls back to "Dashboard".
                Dim titleBlock = contentGrid.Children.OfType(Of TextBlock).FirstOrDefault()
                If titleBlock IsNot Nothing Then
                    pageTitle = titleBlock.Text
                End If
            End If
            NavigateToPage(clickedTab.Tag.ToString(), pageTitle)
        End If
    End Sub

    Private Sub NavigateToPage(pageName As String, title As String)
        Try
            Dim newTitle As String = If(title = "License", "License Information", title)

            ' A relative pack URI into this assembly, so each page file must be compiled into
            ' ElbeVex.App.
            Dim navigationUri As New Uri($"/ElbeVex.App;component/{pageName}", UriKind.Relative)
            ' If Navigate throws, the catch runs before the title is set, so the header keeps
            ' showing the previous page's name.
            MainContentFrame.Navigate(navigationUri)

            CurrentPageTitle.Text = newTitle

        Catch ex As Exception
            MessageBox.Show($"Navigation Error: Could not load {pageName}." & vbCrLf & "Details: " & ex.Message,
                            "ElbeVex - UI Error",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            LoggingProvider.LogException(ex, "MainWindow.NavigateToPage")
        End Try
    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs)
        Try
            ' Any minimize, from the title bar or the taskbar, becomes a hide to the tray.
            If WindowState = WindowState.Minimized Then
                HideToTray(True)
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.StateChanged")
        End Try
    End Sub

    Private Sub HideToTray(Optional showHint As Boolean = False)
        Try
            Me.Hide()
            ' The flag is set before the notification is shown, so a failing notification is still
            ' never retried.
            If showHint AndAlso Not _hasShownTrayHint Then
                _hasShownTrayHint = True
                TrayManager.ShowNotification(
                    "ElbeVex",
                    "ElbeVex is still running in the background.",
                    TrayToolTipIcon.Info)
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.HideToTray")
        End Try
    End Sub

    Private Sub RestoreFromTray()
        Try
            If Me.WindowState = WindowState.Minimized Then
                Me.WindowState = WindowState.Normal
            End If

            If Not Me.IsVisible Then
                Me.Show()
            End If

            ' Restoring hides nothing from the taskbar here; ShowInTaskbar is forced back on in
            ' case it was turned off elsewhere while hidden.
            Me.ShowInTaskbar = True
            Me.Activate()
            ' Setting Topmost and clearing it at once lifts the window above other applications,
            ' then lets it take part in normal stacking again.
            Me.Topmost = True
            Me.Topmost = False
            Me.Focus()
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.RestoreFromTray")
        End Try
    End Sub

    Public Sub RestoreFromExternalLaunch()
        Try
            RestoreFromTray()
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.RestoreFromExternalLaunch")
        End Try
    End Sub

    Public Sub RequestApplicationExit()
        Try
            ' Must be set before Shutdown, because OnClosing reads it to tell a real exit from a
            ' close that should only hide the window.
            _isExitRequested = True
            System.Windows.Application.Current.Shutdown()
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.RequestApplicationExit")
            System.Windows.Application.Current.Shutdown()
        End Try
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        Try
            ' Runs on every close attempt, including those that end up only hiding the window.
            VssBackup.CleanupSnapshots()
            ' If anything above throws, the catch logs it and execution falls through to the base
            ' handler with the close left uncancelled.
            If Not _isExitRequested Then
                e.Cancel = True
                HideToTray(True)
                Return
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.OnClosing")
        End Try

        MyBase.OnClosing(e)
    End Sub

    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Try

            Dim response = Await _licenseService.Validate()

            ' Only an exact "valid" status counts; a Nothing response or any other status shows
            ' the message and exits before jobs are loaded.
            If response IsNot Nothing AndAlso response.validation_status = "valid" Then
                CurrentLicense = response

                LicenseExpiryReminderService.ShowReminderIfNeeded(response)
            Else

                MessageBox.Show("Your session has expired or the license is no longer valid.", "License Required")

                RequestApplicationExit()
                Return
            End If

            ' Jobs are loaded before the dashboard opens, so the first page sees a filled
            ' collection.
            Await LoadJobsAsync()
            NavigateToPage("DashboardPage.xaml", "Dashboard")
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow_Loaded")
        End Try
    End Sub
    Public Async Function LoadJobsAsync() As Task
        Try
            ' TryCast gives Nothing when the running application object is not the Application
            ' type that provides GetJobsAsync; that case is logged and Jobs is left untouched.
            Dim app = TryCast(System.Windows.Application.Current, Application)
            If app Is Nothing Then
                LoggingProvider.LogException(New InvalidOperationException("Application instance unavailable."), "MainWindow.LoadJobsAsync")
                Return
            End If

            Dim loadedJobs = Await app.GetJobsAsync()

            ' Clearing and refilling go through the UI dispatcher because a collection bound to
            ' WPF controls must change on their thread; a Nothing result leaves Jobs empty.
            System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                     Jobs.Clear()
                                                                     If loadedJobs IsNot Nothing Then
                                                                         For Each job In loadedJobs
                                                                             Jobs.Add(job)
                                                                         Next
                                                                     End If
                                                                 End Sub)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "MainWindow.LoadJobsAsync")
        End Try
    End Function


End Class
