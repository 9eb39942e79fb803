' Runs the WPF application's startup and shutdown. A machine-wide named mutex picks one primary
' instance; later launches set a named event, and the primary's background listener turns that
' signal into a restore of the main window on the UI dispatcher. Startup wires tray events and
' registers a per-user Run entry with /background, then branches. A background launch starts the
' pipe client and validates the license silently. An interactive launch validates, shows a splash
' for two seconds, and opens either the main window or the trial/activation dialogs. The pipe
' client feeds GetJobsAsync, and OnExit tears everything down with the mutex released last.
Imports ElbeVex.Core
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows

Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Created at most once by EnsurePipeClientStarted, on a background launch, a valid license, a
    ''' started trial or a successful activation; it stays Nothing otherwise, which GetJobsAsync
    ''' treats as no jobs.
    ''' </summary>
    Private _pipeClient As BackupPipeClient
    ''' <summary>
    ''' Guards Application_Startup against running its body twice.
    ''' </summary>
    Private _startupCompleted As Boolean = False
    Private _singleInstanceMutex As Mutex
    ''' <summary>
    ''' Filled by the Mutex constructor's createdNew output; OnExit releases the mutex only when
    ''' this is True.
    ''' </summary>
    Private _isPrimaryInstance As Boolean = False
    ''' <summary>
    ''' Auto-reset named event created by the primary instance; secondary launches set it to ask for
    ''' a restore.
    ''' </summary>
    Private _restoreSignal As EventWaitHandle
    Private _restoreSignalListenerCancellation As CancellationTokenSource

    ''' <summary>
    ''' The Global\ prefix puts the mutex and the event in the machine-wide kernel namespace, so
    ''' launches from different sessions see the same objects.
    ''' </summary>
    Private Const SingleInstanceMutexName As String = "Global\ElbeVex_App_SingleInstance"
    Private Const RestoreSignalEventName As String = "Global\ElbeVex_App_RestoreSignal"
    ''' <summary>
    ''' Per-user Run key; Windows starts each command listed here at sign-in.
    ''' </summary>
    Private Const RunRegistryPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const RunRegistryValueName As String = "ElbeVex"

    ' -------------------------------------------------------------------------
    ' Tray / Visibility Helpers
    ' -------------------------------------------------------------------------

    Private Sub TrayManager_OpenRequested(sender As Object, e As EventArgs)
        Try
            ' Marshals to the UI thread because window objects may only be touched there; Invoke
            ' blocks the raising thread until the window work is done.
            Dispatcher.Invoke(Sub()
                                  ShowOrCreateMainWindow(Nothing)
                              End Sub)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.TrayManager_OpenRequested")
        End Try
    End Sub

    Private Sub TrayManager_ExitRequested(sender As Object, e As EventArgs)
        Try
            Dispatcher.Invoke(Sub()
                                  Dim currentMainWindow As MainWindow = TryCast(Me.MainWindow, MainWindow)

                                  ' When a main window exists, exit goes through that window so it
                                  ' can run its own shutdown; otherwise the tray icon is removed
                                  ' and the application shut down directly.
                                  If currentMainWindow IsNot Nothing Then
                                      currentMainWindow.RequestApplicationExit()
                                  Else
                                      TrayManager.Dispose()
                                      Shutdown()
                                  End If
                              End Sub)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.TrayManager_ExitRequested")
            ' This fallback still ends the application when dispatching or the window's exit
            ' request threw.
            TrayManager.Dispose()
            Shutdown()
        End Try
    End Sub

    Private Sub ShowOrCreateMainWindow(splash As SplashWindow)
        Try
            Dim existingWindow = TryCast(Me.MainWindow, MainWindow)

            ' Reuses the existing window for a tray open or a restore signal, so at most one main
            ' window is created.
            If existingWindow IsNot Nothing Then
                If splash IsNot Nothing Then
                    splash.SafeClose()
                End If

                existingWindow.RestoreFromExternalLaunch()
                Return
            End If

            Dim newMainWindow As New MainWindow()
            ' Assigned before the splash closes, so the application has a main window registered
            ' from that point on.
            Me.MainWindow = newMainWindow

            If splash IsNot Nothing Then
                splash.SafeClose()
            End If

            newMainWindow.Show()
            newMainWindow.RestoreFromExternalLaunch()
            ' With explicit shutdown, closing or hiding the main window does not end the process;
            ' only a Shutdown call does.
            Me.ShutdownMode = ShutdownMode.OnExplicitShutdown

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.ShowOrCreateMainWindow")

            If splash IsNot Nothing Then
                Try
                    splash.SafeClose()
                Catch
                End Try
            End If

            ' Failing to create or show the window is fatal here: the user sees the message and
            ' the application shuts down.
            MessageBox.Show(
                "Failed to launch the main application window." & vbCrLf & vbCrLf & ex.Message,
                "ElbeVex - Startup Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)

            Shutdown()
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    ' Shared Safety Helper
    ' -------------------------------------------------------------------------

    Private Sub EnsurePipeClientStarted()
        Try
            ' Idempotent: once a client exists, later calls from the startup and activation paths
            ' do nothing.
            If _pipeClient IsNot Nothing Then
                Return
            End If

            _pipeClient = New BackupPipeClient()
            _pipeClient.StartEventListener()

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.EnsurePipeClientStarted")
        End Try
    End Sub


    ' -------------------------------------------------------------------------
    ' Windows Startup Registration Helpers
    ' -------------------------------------------------------------------------

    Private Function IsWindowsStartupLaunch() As Boolean
        Try
            ' The first element is the executable path; every element is scanned, so /background
            ' matches in any position and any letter case.
            Dim args As String() = System.Environment.GetCommandLineArgs()

            For Each arg In args
                If String.Equals(arg, "/background", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.IsWindowsStartupLaunch")
        End Try

        Return False
    End Function

    Private Sub EnsureWindowsStartupRegistration()
        Try
            Dim exePath As String = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName
            ' Quotes the path so spaces in it survive; /background is the switch
            ' IsWindowsStartupLaunch looks for when Windows launches the app at sign-in.
            Dim startupCommand As String = $"""{exePath}"" /background"

            Using runKey As RegistryKey =
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunRegistryPath, True)

                ' A missing Run key is left alone rather than created.
                If runKey Is Nothing Then
                    Return
                End If

                Dim existingValue As String =
                    TryCast(runKey.GetValue(RunRegistryValueName), String)

                ' Writes only when the stored command differs, ignoring case, so a stale path (for
                ' example after the executable moved) is repaired while an unchanged value is not
                ' rewritten.
                If Not String.Equals(existingValue, startupCommand, StringComparison.OrdinalIgnoreCase) Then
                    runKey.SetValue(RunRegistryValueName, startupCommand)
                End If
            End Using

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.EnsureWindowsStartupRegistration")
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    ' Restore Signaling Helpers
    ' -------------------------------------------------------------------------

    Private Function EnsureSingleInstance() As Boolean
        Try
            ' Requests initial ownership; createdNew comes back True only for the process that
            ' created the mutex, making it primary. Later processes get False even though the
            ' constructor succeeds.
            _singleInstanceMutex = New Mutex(True, SingleInstanceMutexName, _isPrimaryInstance)
            Return _isPrimaryInstance

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.EnsureSingleInstance")
            ' If the mutex cannot be created, the launch proceeds as primary rather than exiting
            ' with nothing running.
            _isPrimaryInstance = True
            Return True
        End Try
    End Function

    Private Sub SignalExistingInstanceToRestore()
        Try
            ' The primary creates the event only after winning the mutex, so a launch in that gap
            ' gets WaitHandleCannotBeOpenedException; it is logged and this instance still shuts
            ' down without a restore.
            Using restoreSignal As EventWaitHandle =
                EventWaitHandle.OpenExisting(RestoreSignalEventName)
                restoreSignal.Set()
            End Using

        Catch ex As WaitHandleCannotBeOpenedException
            LoggingProvider.LogException(ex, "Application.SignalExistingInstanceToRestore - Signal Not Ready")
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.SignalExistingInstanceToRestore")
        End Try
    End Sub

    Private Sub StartRestoreSignalListener()
        Try
            Dim cancellationToken As CancellationToken
            Dim createdNew As Boolean

            ' Auto-reset: each Set wakes one WaitOne and the event returns to unsignaled. Two
            ' quick launches give two restores, or one if both Sets land before the listener waits
            ' again.
            _restoreSignal = New EventWaitHandle(
                False,
                EventResetMode.AutoReset,
                RestoreSignalEventName,
                createdNew)

            _restoreSignalListenerCancellation = New CancellationTokenSource()
            cancellationToken = _restoreSignalListenerCancellation.Token

            ' The loop blocks on WaitOne, so it runs on a pool thread to keep the UI thread free;
            ' passing the token skips starting it if cancellation already happened.
            Task.Run(
                Sub()
                    RestoreSignalListenerLoop(cancellationToken)
                End Sub,
                cancellationToken)

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.StartRestoreSignalListener")
        End Try
    End Sub

    Private Sub RestoreSignalListenerLoop(cancellationToken As CancellationToken)
        Try
            While Not cancellationToken.IsCancellationRequested
                ' Leaves when OnExit has already cleared the field; an ObjectDisposedException
                ' from the handle disposed during exit ends the loop silently through the outer
                ' handler.
                If _restoreSignal Is Nothing Then Exit While

                ' Waits with no timeout, so cancellation is only noticed after the next wake; the
                ' check below keeps a wake during shutdown from restoring the window.
                Dim signaled As Boolean = _restoreSignal.WaitOne()
                If cancellationToken.IsCancellationRequested Then Exit While
                If Not signaled Then Continue While

                Try
                    ' BeginInvoke queues the restore without waiting, so the listener returns to
                    ' WaitOne at once.
                    Dispatcher.BeginInvoke(
                        Sub()
                            Try
                                ShowOrCreateMainWindow(Nothing)
                            Catch ex As Exception
                                LoggingProvider.LogException(ex, "Application.RestoreSignalListenerLoop - Dispatcher Restore")
                            End Try
                        End Sub)
                Catch ex As Exception
                    LoggingProvider.LogException(ex, "Application.RestoreSignalListenerLoop - BeginInvoke")
                End Try
            End While

        Catch ex As ObjectDisposedException
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.RestoreSignalListenerLoop")
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    ' Startup Interactive License Wizard Flow (ONLY called when needed)
    ' -------------------------------------------------------------------------

    Private Sub HandleActivationFlow(splash As SplashWindow)
        Try
            ' The splash is closed first so it does not sit over the modal dialogs.
            If splash IsNot Nothing Then
                splash.SafeClose()
            End If

            Dim choiceWin As New TrialOrActivateWindow()
            ' ShowDialog returns a nullable Boolean; comparing to True treats both False and
            ' Nothing as a cancel, which shuts the application down.
            If choiceWin.ShowDialog() = True Then
                Dim licSvc As New LicenseService()

                ' Evaluate starts a trial and opens the main window after the confirmation dialog;
                ' Activate opens it only if the activation dialog returns True; any other
                ' selection shuts down.
                If choiceWin.Selection = TrialOrActivateWindow.UserChoice.Evaluate Then

                    licSvc.StartTrial()
                    Dim successWin As New ActivationSuccessWindow()
                    successWin.ShowDialog()
                    ' The pipe client starts here because the interactive startup path skips it
                    ' when validation was not valid.
                    EnsurePipeClientStarted()
                    ShowOrCreateMainWindow(Nothing)

                ElseIf choiceWin.Selection = TrialOrActivateWindow.UserChoice.Activate Then
                    Dim activationWin As New LicenseActivationWindow()
                    Dim result = activationWin.ShowDialog()

                    If result = True Then
                        EnsurePipeClientStarted()
                        ShowOrCreateMainWindow(Nothing)
                    Else
                        TrayManager.Dispose()
                        Shutdown()
                    End If
                Else
                    TrayManager.Dispose()
                    Shutdown()
                End If
            Else
                TrayManager.Dispose()
                Shutdown()
            End If

        Catch ex As Exception
            LoggingProvider.LogException(ex, "HandleActivationFlow")
            MessageBox.Show(
                "A critical error occurred during the activation flow." & vbCrLf & vbCrLf & ex.Message,
                "ElbeVex - Activation Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
            TrayManager.Dispose()
            Shutdown()
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    ' OnExit
    ' -------------------------------------------------------------------------

    Protected Overrides Sub OnExit(e As ExitEventArgs)
        Try
            ' Tray handlers are detached first so no open or exit request arrives while the rest
            ' is torn down.
            RemoveHandler TrayManager.OpenRequested, AddressOf TrayManager_OpenRequested
            RemoveHandler TrayManager.ExitRequested, AddressOf TrayManager_ExitRequested
        Catch
        End Try

        Try
            If _pipeClient IsNot Nothing Then
                _pipeClient.StopEventListener()
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.OnExit - Pipe Client")
        End Try

        ' Cancelling before the event is disposed lets the listener see cancellation after its
        ' wait ends instead of restoring the window.
        Try
            If _restoreSignalListenerCancellation IsNot Nothing Then
                _restoreSignalListenerCancellation.Cancel()
                _restoreSignalListenerCancellation.Dispose()
                _restoreSignalListenerCancellation = Nothing
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.OnExit - Restore Listener Cancellation")
        End Try

        Try
            If _restoreSignal IsNot Nothing Then
                _restoreSignal.Dispose()
                _restoreSignal = Nothing
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.OnExit - Restore Signal")
        End Try

        Try
            TrayManager.Dispose()
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.OnExit - TrayManager")
        End Try

        ' Released last, so a launch during teardown still finds the mutex held and signals
        ' instead of becoming primary. ReleaseMutex throws ApplicationException when the calling
        ' thread does not own the mutex; that case is ignored.
        Try
            If _singleInstanceMutex IsNot Nothing Then
                If _isPrimaryInstance Then
                    _singleInstanceMutex.ReleaseMutex()
                End If

                _singleInstanceMutex.Dispose()
                _singleInstanceMutex = Nothing
            End If
        Catch ex As ApplicationException
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.OnExit - Single Instance Mutex")
        End Try

        MyBase.OnExit(e)
    End Sub

    ' -------------------------------------------------------------------------
    ' Main Entry Point with Startup Logic
    ' -------------------------------------------------------------------------

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs)
        Try
            If _startupCompleted Then
                Return
            End If
            _startupCompleted = True


            ' Set before any window appears: the splash and dialogs close before the main window
            ' exists, and under the default last-window-close mode that would end the application.
            Me.ShutdownMode = ShutdownMode.OnExplicitShutdown

            ' A second launch only nudges the primary and exits; none of the setup below runs for
            ' it.
            If Not EnsureSingleInstance() Then
                SignalExistingInstanceToRestore()
                Shutdown()
                Return
            End If

            StartRestoreSignalListener()

            AddHandler TrayManager.OpenRequested, AddressOf TrayManager_OpenRequested
            AddHandler TrayManager.ExitRequested, AddressOf TrayManager_ExitRequested
            TrayManager.Initialize()
            ' Runs on every primary launch, background or interactive.
            EnsureWindowsStartupRegistration()
            ' PERFORM SILENT vs INTERACTIVE STARTUP CHECK
            Dim isWindowsStartup As Boolean = IsWindowsStartupLaunch()

            ' Background launch: no splash and no window, the app stays in the tray. The pipe
            ' client starts whatever the license state; validation only decides whether an expiry
            ' reminder is shown.
            If isWindowsStartup Then
                ' ==============================================================
                ' 1. SILENT BACKGROUND STARTUP PATH
                ' ==============================================================
                EnsurePipeClientStarted()
                TrayManager.ShowStartupHintOnce()

                ' Validation failures are caught here so a background launch still stays resident
                ' in the tray.
                Try
                    Dim silentLicenseService As New LicenseService()
                    Dim silentValidationResponse As ValidateResponse = Await silentLicenseService.Validate()

                    If silentValidationResponse IsNot Nothing AndAlso
                            silentValidationResponse.validation_status = "valid" Then

                        LicenseExpiryReminderService.ShowReminderIfNeeded(silentValidationResponse)

                    Else
                        LoggingProvider.LogInfo("Silent startup completed without interactive license activation. App remains resident in tray.")
                    End If

                Catch ex As Exception
                    LoggingProvider.LogException(ex, "Application_Startup - Silent License Validation")
                End Try

            Else
                ' ==============================================================
                ' 2. INTERACTIVE USER DESKTOP ICON PATH
                ' ==============================================================
                Dim primeLicenseService As New LicenseService()
                ' The response may be Nothing, which counts as not valid, like any status other
                ' than "valid".
                Dim validationResponse As ValidateResponse = Await primeLicenseService.Validate()

                If validationResponse IsNot Nothing AndAlso
                   validationResponse.validation_status = "valid" Then
                    EnsurePipeClientStarted()
                End If

                ' Receives the same response, so the window-or-activation choice matches the pipe
                ' decision just made.
                Await ShowInteractiveStartupFlowAsync(validationResponse)
            End If

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application_Startup - Outer Initialization")

            MessageBox.Show(
                "A critical error occurred while initializing the application." & vbCrLf & vbCrLf & ex.Message,
                "ElbeVex - Initialization Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)

            Shutdown()
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    ' Interactive Startup Launch Flow (Desktop Shortcut / Taskbar Icon Launch)
    ' -------------------------------------------------------------------------

    Private Async Function ShowInteractiveStartupFlowAsync(
            validationResponse As ValidateResponse) As Task

        Dim splash As New SplashWindow()

        Try
            splash.Show()

            ' Keeps the splash up for two seconds; validation has already finished before the
            ' splash appears.
            Await Task.Delay(2000)

            If validationResponse IsNot Nothing AndAlso
               validationResponse.validation_status = "valid" Then
                ShowOrCreateMainWindow(splash)
            Else
                ' Anything but a valid response, including Nothing, goes to the trial/activation
                ' dialogs.
                HandleActivationFlow(splash)
            End If

        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.ShowInteractiveStartupFlowAsync")

            Try
                splash.SafeClose()
            Catch
            End Try

            MessageBox.Show(
                "A critical error occurred during application startup:" & vbCrLf & vbCrLf & ex.ToString,
                "ElbeVex - Startup Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)

            Shutdown()
        End Try
    End Function

    Public Async Function GetJobsAsync() As Task(Of List(Of BackupJob))
        Try
            ' No pipe client yields an empty list rather than Nothing; failures also yield an
            ' empty list, so callers see the same result for no jobs and no connection.
            If _pipeClient Is Nothing Then Return New List(Of BackupJob)
            Return Await _pipeClient.GetJobsAsync()
        Catch ex As Exception
            LoggingProvider.LogException(ex, "Application.GetJobsAsync")
            Return New List(Of BackupJob)()
        End Try
    End Function

End Class
