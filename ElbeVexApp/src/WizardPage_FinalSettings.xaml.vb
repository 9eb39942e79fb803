' Final wizard page that collects a job name, a retention period of 1 to 30 days and the
' compression and encryption choices, and writes them into the BackupJob passed to the
' constructor. On Loaded it fills the controls from the job, then sets the ready flag and calls
' NotifyWizard. The change handlers feed back through NotifyWizard, which syncs the controls into
' the job, refreshes the warning and recovery status, and asks the hosting BackupJobWizard to
' refresh its buttons. Encryption depends on Zip compression: turning compression off wipes all
' encryption state. Turning encryption on creates an archive password if none is stored and
' requires a new recovery file export.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ElbeVex.Core
Imports Microsoft.Win32

Partial Public Class WizardPage_FinalSettings
    Implements IWizardPage

    ''' <summary>
    ''' All settings on this page are written into this job, and IsValid reads its encryption state
    ''' from it.
    ''' </summary>
    Private _job As BackupJob
    ''' <summary>
    ''' False until Loaded has filled the controls; while False, SyncToJob and NotifyWizard do
    ''' nothing, so events raised while the controls are filled cannot write half-set values into
    ''' the job.
    ''' </summary>
    Private _isUiInitialized As Boolean = False

    ''' <summary>
    ''' Seeds the name box on each Loaded; Input_Changed keeps it current, so reloading the page
    ''' shows the last typed name.
    ''' </summary>
    Public Property ExistingJobName As String = String.Empty
    ''' <summary>
    ''' The default of 15 matches the fallback in RetentionDays and index 14 in Loaded.
    ''' </summary>
    Public Property ExistingRetention As Integer = 15

    Public Sub New(job As BackupJob)
        InitializeComponent()
        _job = job

        If _job IsNot Nothing Then
            ExistingJobName = If(Not String.IsNullOrEmpty(_job.Name), _job.Name, String.Empty)
            ' Retention outside the combo box range, such as 0 or 45, falls back to 15.
            ExistingRetention = If(_job.RetentionDays >= 1 AndAlso _job.RetentionDays <= 30, _job.RetentionDays, 15)
        End If
    End Sub

    Public ReadOnly Property JobName As String
        Get
            ' If the text box does not exist yet, the whole chain is Nothing and the result is "".
            Return If(JobNameTextBox?.Text.Trim(), "")
        End Get
    End Property

    Public ReadOnly Property RetentionDays As Integer
        Get
            If RetentionComboBox?.SelectedItem IsNot Nothing Then
                Dim item As ComboBoxItem = TryCast(RetentionComboBox.SelectedItem, ComboBoxItem)
                Dim value As Integer

                ' Items hold the day count as text, so the seventh item gives "7" and returns 7;
                ' anything unparsable falls through to 15.
                If item IsNot Nothing AndAlso Integer.TryParse(item.Content.ToString(), value) Then
                    Return value
                End If
            End If

            Return 15
        End Get
    End Property

    Public Function IsValid() As Boolean Implements IWizardPage.IsValid
        If JobNameTextBox Is Nothing Then Return False

        ' Whitespace-only names fail, and "ab " fails because it trims to 2 characters.
        Dim hasName = Not String.IsNullOrWhiteSpace(JobNameTextBox.Text) AndAlso JobNameTextBox.Text.Trim().Length >= 3
        If Not hasName Then Return False

        ' IsChecked is nullable; "= True" holds only for a definite check, not for the
        ' indeterminate state.
        If EnableEncryptionCheckBox IsNot Nothing AndAlso EnableEncryptionCheckBox.IsChecked = True Then
            If _job Is Nothing Then Return False

            ' This checks the job's stored state, not only the checkbox. The page is valid
            ' only with Aes256Zip mode, a stored password and an exported recovery file.
            Return _job.EnableBackupEncryption AndAlso
                   _job.ArchiveEncryptionMode = BackupEncryptionMode.Aes256Zip AndAlso
                   Not String.IsNullOrWhiteSpace(_job.ArchivePasswordEncrypted) AndAlso
                   _job.RecoveryFileExported
        End If

        Return True
    End Function

    Public Sub SyncToJob() Implements IWizardPage.SyncToJob
        ' Skipping before Loaded keeps a call from the wizard from writing empty control values,
        ' such as a blank name, over the job.
        If _job Is Nothing OrElse Not _isUiInitialized Then Return

        _job.Name = JobName
        _job.RetentionDays = RetentionDays

        If EnableCompressionCheckBox IsNot Nothing Then
            ' The indeterminate state counts as compressed.
            _job.CompressionMode = If(EnableCompressionCheckBox.IsChecked.GetValueOrDefault(True), BackupCompressionMode.Zip, BackupCompressionMode.None)
        End If

        If EnableEncryptionCheckBox IsNot Nothing Then
            _job.EnableBackupEncryption = EnableEncryptionCheckBox.IsChecked.GetValueOrDefault(False)

            ' Clearing the password, version and recovery data means re-enabling encryption later
            ' generates a new password and needs a new export.
            If Not _job.EnableBackupEncryption Then
                _job.ArchiveEncryptionMode = BackupEncryptionMode.None
                _job.ArchivePasswordEncrypted = String.Empty
                _job.RecoveryFileExported = False
                _job.RecoveryFileExportedAtUtc = Nothing
                _job.ArchivePasswordVersion = 0
                _job.RecoveryFileName = String.Empty
            End If
        End If

        ' Only a new job, with an empty id, is switched on; existing jobs keep their IsEnabled
        ' value.
        If _job.JobId = Guid.Empty Then _job.IsEnabled = True
    End Sub

    Private Sub NotifyWizard()
        If Not _isUiInitialized Then Return

        ' Syncing first lets the warning and recovery text read the job state that matches the
        ' current input.
        SyncToJob()
        UpdateValidationWarning()
        UpdateRecoveryUiState()

        Dim wizard = TryCast(Window.GetWindow(Me), BackupJobWizard)
        If wizard IsNot Nothing Then wizard.UpdateNavigationButtons()
    End Sub

    Private Sub UpdateValidationWarning()
        If ValidationWarning Is Nothing OrElse ValidationWarningText Is Nothing Then Return

        ' Same name rule as IsValid; the name message wins over the recovery message.
        Dim hasName = JobNameTextBox IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(JobNameTextBox.Text)
        Dim jobNameIsValid = hasName AndAlso JobNameTextBox.Text.Trim().Length >= 3

        If Not jobNameIsValid Then
            ValidationWarningText.Text = "⚠ Please provide a descriptive Job Name to finish."
            ValidationWarning.Visibility = Visibility.Visible
            Return
        End If

        ' Checks only the export flag, not the mode or password that IsValid also needs.
        If EnableEncryptionCheckBox IsNot Nothing AndAlso EnableEncryptionCheckBox.IsChecked = True Then
            If _job Is Nothing OrElse Not _job.RecoveryFileExported Then
                ValidationWarningText.Text = "⚠ Recovery File export is required before you can finish."
                ValidationWarning.Visibility = Visibility.Visible
                Return
            End If
        End If

        ValidationWarning.Visibility = Visibility.Collapsed
    End Sub

    Private Sub UpdateRecoveryUiState()
        If EnableEncryptionCheckBox Is Nothing OrElse ExportRecoveryFileButton Is Nothing OrElse RecoveryFileStatusText Is Nothing Then
            Return
        End If

        ' The indeterminate state is treated as unchecked, hiding the recovery controls.
        Dim encryptionEnabled = EnableEncryptionCheckBox.IsChecked.GetValueOrDefault(False)

        ExportRecoveryFileButton.IsEnabled = encryptionEnabled
        RecoveryFileStatusText.Visibility = If(encryptionEnabled, Visibility.Visible, Visibility.Collapsed)
        EncryptionInfoText.Visibility = If(encryptionEnabled, Visibility.Visible, Visibility.Collapsed)

        If Not encryptionEnabled Then
            RecoveryFileStatusText.Text = String.Empty
            Return
        End If

        If _job IsNot Nothing AndAlso _job.RecoveryFileExported Then
            RecoveryFileStatusText.Text = "Recovery File exported successfully."
            ' The brush differs between the exported and the required state.
            RecoveryFileStatusText.Foreground = New SolidColorBrush(Color.FromRgb(&HB, &H7A, &H39))
        Else
            RecoveryFileStatusText.Text = "Recovery File export required before saving."
            RecoveryFileStatusText.Foreground = New SolidColorBrush(Color.FromRgb(&HB5, &H47, &H8))
        End If
    End Sub

    ''' <summary>
    ''' Forces Aes256Zip and creates an encrypted archive password only when none is stored, so an
    ''' existing password, and any recovery file built from it, stays valid. A new password starts
    ''' at version 1.
    ''' </summary>
    Private Sub EnsureArchivePasswordInitialized()
        If _job Is Nothing Then Return
        If Not _job.EnableBackupEncryption Then Return

        If _job.ArchiveEncryptionMode <> BackupEncryptionMode.Aes256Zip Then
            _job.ArchiveEncryptionMode = BackupEncryptionMode.Aes256Zip
        End If

        If String.IsNullOrWhiteSpace(_job.ArchivePasswordEncrypted) Then
            Dim generatedPassword = EncryptionHelper.GenerateSecureArchivePassword(32)
            _job.ArchivePasswordEncrypted = EncryptionHelper.EncryptToBase64(generatedPassword)
            _job.ArchivePasswordVersion = 1
        End If
    End Sub

    ''' <summary>
    ''' Marks the recovery export as not done without touching the password; used whenever an
    ''' earlier export may no longer match the job.
    ''' </summary>
    Private Sub InvalidateRecoveryExport()
        If _job Is Nothing Then Return

        _job.RecoveryFileExported = False
        _job.RecoveryFileExportedAtUtc = Nothing
        _job.RecoveryFileName = String.Empty
    End Sub

    Private Sub WizardPage_FinalSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Reset because Loaded can run again when the page is shown again, and the control changes
        ' below raise handlers that must not sync yet.
        _isUiInitialized = False

        ' Clearing first stops a reload from adding a second set of 30 items.
        RetentionComboBox.Items.Clear()

        For i = 1 To 30
            RetentionComboBox.Items.Add(New ComboBoxItem With {.Content = i.ToString()})
        Next

        JobNameTextBox.Text = ExistingJobName

        If ExistingRetention > 0 AndAlso ExistingRetention <= RetentionComboBox.Items.Count Then
            ' The index is days minus one, so 7 days selects index 6.
            RetentionComboBox.SelectedIndex = ExistingRetention - 1
        Else
            ' Index 14 is the item for 15 days.
            RetentionComboBox.SelectedIndex = 14
        End If

        If _job IsNot Nothing Then
            If EnableCompressionCheckBox IsNot Nothing Then
                EnableCompressionCheckBox.IsChecked = (_job.CompressionMode = BackupCompressionMode.Zip)
            End If

            EnableEncryptionCheckBox.IsChecked = _job.EnableBackupEncryption
            ' As after turning compression off: encryption needs the ZIP archive.
            EnableEncryptionCheckBox.IsEnabled = (_job.CompressionMode = BackupCompressionMode.Zip)

            If _job.EnableBackupEncryption Then
                ' A job saved with encryption but no password gets one here.
                EnsureArchivePasswordInitialized()
            End If
        End If

        _isUiInitialized = True
        ' A single refresh once every control holds its loaded value.
        NotifyWizard()
    End Sub

    Private Sub Input_Changed(sender As Object, e As TextChangedEventArgs)
        ' Stored only after loading, so the next Loaded restores what the user typed.
        If _isUiInitialized Then ExistingJobName = JobNameTextBox.Text
        NotifyWizard()
    End Sub

    Private Sub RetentionComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles RetentionComboBox.SelectionChanged
        If _isUiInitialized Then ExistingRetention = RetentionDays
        NotifyWizard()
    End Sub

    Private Sub EnableCompressionCheckBox_Changed(sender As Object, e As RoutedEventArgs)
        If Not _isUiInitialized OrElse _job Is Nothing Then Return

        _job.CompressionMode = If(EnableCompressionCheckBox.IsChecked.GetValueOrDefault(True), BackupCompressionMode.Zip, BackupCompressionMode.None)

        ' With no ZIP archive there is nothing to encrypt, so every encryption field is cleared
        ' and the encryption box is unchecked and locked.
        If _job.CompressionMode = BackupCompressionMode.None Then
            _job.EnableBackupEncryption = False
            _job.ArchiveEncryptionMode = BackupEncryptionMode.None
            _job.ArchivePasswordEncrypted = String.Empty
            _job.RecoveryFileExported = False
            _job.RecoveryFileExportedAtUtc = Nothing
            _job.ArchivePasswordVersion = 0
            _job.RecoveryFileName = String.Empty

            If EnableEncryptionCheckBox IsNot Nothing Then
                EnableEncryptionCheckBox.IsChecked = False
                EnableEncryptionCheckBox.IsEnabled = False
            End If
        Else
            If EnableEncryptionCheckBox IsNot Nothing Then EnableEncryptionCheckBox.IsEnabled = True
        End If

        NotifyWizard()
    End Sub

    Private Sub EnableEncryptionCheckBox_Changed(sender As Object, e As RoutedEventArgs)
        If Not _isUiInitialized OrElse _job Is Nothing Then Return

        Dim encryptionEnabled = EnableEncryptionCheckBox.IsChecked.GetValueOrDefault(False)
        _job.EnableBackupEncryption = encryptionEnabled

        ' The password is kept or created first, then the export flag is cleared, because an
        ' earlier export is treated as stale once encryption is switched on again.
        If encryptionEnabled Then
            EnsureArchivePasswordInitialized()
            InvalidateRecoveryExport()
        Else
            _job.ArchiveEncryptionMode = BackupEncryptionMode.None
            _job.ArchivePasswordEncrypted = String.Empty
            _job.RecoveryFileExported = False
            _job.RecoveryFileExportedAtUtc = Nothing
            _job.ArchivePasswordVersion = 0
            _job.RecoveryFileName = String.Empty
        End If

        NotifyWizard()
    End Sub

    Private Sub ExportRecoveryFileButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _job Is Nothing Then
                MessageBox.Show("Backup job context is not available.", "Export Recovery File", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Current page values are written to the job first so the exported file and its
            ' default name match what the user sees. Compression is forced to Zip
            ' because encryption is only allowed with a ZIP archive.
            _job.Name = JobName
            ' Compression is forced to Zip because encryption is only allowed with a ZIP archive.
            _job.RetentionDays = RetentionDays
            _job.EnableBackupEncryption = True
            _job.CompressionMode = BackupCompressionMode.Zip
            ' Clearing the export flag before the dialog means a cancel or a failed export leaves
            ' the job marked as not exported.
            EnsureArchivePasswordInitialized()
            InvalidateRecoveryExport()

            Dim saveDialog As New SaveFileDialog With {
                .Title = "Export Recovery File",
                .Filter = "ElbeVex Recovery File (*.edbrecovery)|*.edbrecovery",
                .FileName = RecoveryFileService.BuildDefaultRecoveryFileName(_job.Name),
                .AddExtension = True,
                .DefaultExt = ".edbrecovery",
                .OverwritePrompt = True
            }

            ' A cancelled dialog still refreshes the page, since the job was changed above.
            If Not saveDialog.ShowDialog() Then
                NotifyWizard()
                Return
            End If

            RecoveryFileService.ExportRecoveryFile(_job, saveDialog.FileName)
            ' These are set only after ExportRecoveryFile returns without throwing; just the file
            ' name is kept, not the folder.
            _job.RecoveryFileExported = True
            _job.RecoveryFileExportedAtUtc = DateTime.UtcNow
            _job.RecoveryFileName = Path.GetFileName(saveDialog.FileName)
            NotifyWizard()
        Catch ex As Exception
            MessageBox.Show($"Could not export Recovery File: {ex.Message}", "Recovery File Error", MessageBoxButton.OK, MessageBoxImage.Error)
            ' The refresh shows the export as still required, because the flag was cleared before
            ' the attempt.
            NotifyWizard()
        End Try
    End Sub

End Class
