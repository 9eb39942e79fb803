' Builds a new backup job, or edits a copy of an existing one, through six pages hosted in a
' Frame, then sends it to the backup service through a pipe client. Every page receives the same
' NewJob object and writes its inputs into it through SyncToJob before the wizard moves on or
' finishes. After each navigation, the button states and the step label are refreshed at Loaded
' priority so they reflect the page actually shown. A successful save inserts or replaces the job
' in MainWindow.Jobs and closes the dialog with DialogResult True.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ElbeVex.Core
Imports Newtonsoft.Json

Partial Public Class BackupJobWizard
    ' This property will hold the data as we build it.
    Public Property NewJob As BackupJob
    Private ReadOnly _pipeClient As New BackupPipeClient()

    Public Sub New()
        InitializeComponent()

        ' A fresh JobId means UpdateLocalDashboard will find no match and append the job rather
        ' than replace one.
        NewJob = New BackupJob With {
        .JobId = Guid.NewGuid,
        .Name = String.Empty, ' Start with an empty name
        .ProviderType = ProviderType.LocalNetwork,
        .Status = "Idle",
        .IsEnabled = True,
        .SourcePaths = New List(Of String),
        .RetentionDays = 30
    }
        ' The default schedule is daily at 08:00 today.
        NewJob.Schedule = New BackupSchedule With {
        .Frequency = "Daily",
        .RunTime = DateTime.Today.AddHours(8)
    }

        NavigateToPage(New WizardPage_SelectBackupType(NewJob))
    End Sub

    Public Sub New(existingJob As BackupJob)
        InitializeComponent()
        'duplicate the object to avoid unwanted changes to the real one
        Dim jobJson = JsonConvert.SerializeObject(existingJob)
        ' The JSON round trip yields a separate object, so cancelling leaves the caller's job
        ' untouched. The JobId is kept, so a save replaces the matching dashboard entry.
        NewJob = JsonConvert.DeserializeObject(Of BackupJob)(jobJson)
        NavigateToPage(New WizardPage_SelectBackupType(NewJob))
    End Sub

    Public Sub UpdateNavigationButtons()
        Dim currentPage = TryCast(WizardFrame.Content, IWizardPage)

        ' Content that is not an IWizardPage is treated as valid, so navigation is not blocked.
        Dim isPageValid As Boolean = If(currentPage IsNot Nothing, currentPage.IsValid(), True)

        ' Only whichever of Next or Finish is visible gets toggled. Finish is visible only on the
        ' review page.
        If NextButton.Visibility = Visibility.Visible Then
            NextButton.IsEnabled = isPageValid
        Else
            FinishButton.IsEnabled = isPageValid
        End If
    End Sub

    Private Sub UpdateStepIndicator()
        Dim content = WizardFrame.Content
        ' Stays at 1 if the Frame content matches none of the known page types.
        Dim currentPageNumber As Integer = 1

        ' This logic maps the page type to the current step number.
        If TypeOf content Is WizardPage_SelectBackupType Then
            currentPageNumber = 1
        ElseIf TypeOf content Is WizardPage_SelectSource Then
            currentPageNumber = 2
        ElseIf TypeOf content Is WizardPage_SelectDestination Then
            currentPageNumber = 3
        ElseIf TypeOf content Is WizardPage_SetSchedule Then
            currentPageNumber = 4
        ElseIf TypeOf content Is WizardPage_FinalSettings Then
            currentPageNumber = 5
        ElseIf TypeOf content Is WizardPage_ReviewAndSave Then
            currentPageNumber = 6
        End If

        StepIndicatorText.Text = $"STEP {currentPageNumber} OF 6"
    End Sub

    Private Sub NavigateToPage(page As Page)
        WizardFrame.Navigate(page)
        ' Frame navigation completes asynchronously, so Content still holds the old page right
        ' after Navigate. Deferring to Loaded priority lets both updates read the new page.
        Me.Dispatcher.BeginInvoke(
            Sub()
                UpdateNavigationButtons()
                UpdateStepIndicator()
            End Sub,
            DispatcherPriority.Loaded)

    End Sub

    Public Sub NextButton_Click(sender As Object, e As RoutedEventArgs)
        Dim content = WizardFrame.Content
        Dim currentPage = TryCast(content, IWizardPage)
        If currentPage IsNot Nothing Then
            ' Saves the current page's inputs into NewJob before the next page is built from that
            ' same object.
            currentPage.SyncToJob()
        End If
        If TypeOf content Is WizardPage_SelectBackupType Then
            NavigateToPage(New WizardPage_SelectSource(NewJob))
        ElseIf TypeOf content Is WizardPage_SelectSource Then
            NavigateToPage(New WizardPage_SelectDestination(NewJob))
        ElseIf TypeOf content Is WizardPage_SelectDestination Then
            NavigateToPage(New WizardPage_SetSchedule(NewJob))
        ElseIf TypeOf content Is WizardPage_SetSchedule Then
            NavigateToPage(New WizardPage_FinalSettings(NewJob))
        ElseIf TypeOf content Is WizardPage_FinalSettings Then
            NavigateToPage(New WizardPage_ReviewAndSave(NewJob))
            ' On the last page, Finish replaces Next.
            NextButton.Visibility = Visibility.Collapsed
            FinishButton.Visibility = Visibility.Visible
        End If
    End Sub

    Public Sub PreviousButton_Click(sender As Object, e As RoutedEventArgs)
        If WizardFrame.CanGoBack Then
            ' Going back always leaves the review page if it was showing, so Next is restored
            ' before navigating.
            NextButton.Visibility = Visibility.Visible
            FinishButton.Visibility = Visibility.Collapsed

            WizardFrame.GoBack()

            ' GoBack is also asynchronous, so the refresh waits for Loaded priority, as in
            ' NavigateToPage.
            Me.Dispatcher.BeginInvoke(
            Sub()
                ' Now that the UI has refreshed, we can safely update the UI elements.
                UpdateNavigationButtons()
                UpdateStepIndicator()
            End Sub,
            DispatcherPriority.Loaded)
        End If
    End Sub
    Private Sub UpdateLocalDashboard(savedJob As BackupJob)
        ' Runs synchronously on the application dispatcher so the shared Jobs collection is
        ' changed on the UI thread.
        System.Windows.Application.Current.Dispatcher.Invoke(
            Sub()
                Dim existingJob = MainWindow.Jobs.FirstOrDefault(Function(j) j.JobId = savedJob.JobId)

                If existingJob IsNot Nothing Then
                    ' If the job already exists, find it by its JobId and replace it with the updated version.
                    ' This preserves its position in the list.
                    Dim index = MainWindow.Jobs.IndexOf(existingJob)
                    ' Assigning by index keeps the job's position. For example, a job at index 2
                    ' is replaced at index 2.
                    MainWindow.Jobs(index) = savedJob
                Else
                    ' If the job doesn't exist, it's a new job. Add it to the dashboard.
                    MainWindow.Jobs.Add(savedJob)
                End If
            End Sub)
    End Sub
    Public Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Public Async Sub FinishButton_Click(sender As Object, e As RoutedEventArgs)
        Dim content = TryCast(WizardFrame.Content, IWizardPage)
        If content IsNot Nothing Then content.SyncToJob()
        ' Disables Finish and Previous while the save is awaited, preventing a second submission
        ' or navigation mid-save.
        FinishButton.IsEnabled = False
        FinishButton.Content = "Saving..."
        PreviousButton.IsEnabled = False
        Try
            'await the result from the service via the pipe
            Dim success = Await _pipeClient.SaveJobAsync(NewJob)
            If success Then
                UpdateLocalDashboard(NewJob)
                Me.DialogResult = True
                Me.Close()
            Else
                ' A rejected save is turned into an exception so it shares the same error path as
                ' a pipe failure.
                Throw New Exception("The backup service rejected the save request.")
            End If
        Catch ex As Exception
            'If Pipe failed show error
            MessageBox.Show($"Could not save backup job: {ex.Message}", "Service Communication Error", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Restores the buttons so the user can retry or go back.
            FinishButton.IsEnabled = True
            FinishButton.Content = "Finish"
            PreviousButton.IsEnabled = True
        End Try
    End Sub
End Class
