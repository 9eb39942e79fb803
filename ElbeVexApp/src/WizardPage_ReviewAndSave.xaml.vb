' Final wizard page that shows a read-only summary of the BackupJob handed to its constructor.
' When the page loads, it fills each summary TextBlock from the job and then asks the hosting
' BackupJobWizard to refresh its navigation buttons. IsValid accepts the job only if it has a name
' and keeps backups for at least one day. SyncToJob writes nothing back. For Google Drive and
' OneDrive targets, the linked account's label is looked up through a repository the page creates
' itself.
Imports ElbeVex.Core
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class WizardPage_ReviewAndSave
    Inherits Page
    Implements IWizardPage

    Private ReadOnly _job As BackupJob
    ''' <summary>
    ''' Used only by ResolveCloudAccountLabel, which runs only for Google Drive and OneDrive
    ''' targets.
    ''' </summary>
    Private ReadOnly _cloudAccountRepository As New CloudAccountRepository()

    Public Sub New(job As BackupJob)
        InitializeComponent()
        _job = job
    End Sub

    ' ── IWizardPage: IsValid ──────────────────────────────────────────────────
    Public Function IsValid() As Boolean Implements IWizardPage.IsValid
        ' A missing job, a blank or whitespace name, or a RetentionDays of 0 or less all make the
        ' page invalid.
        Return _job IsNot Nothing _
               AndAlso Not String.IsNullOrWhiteSpace(_job.Name) _
               AndAlso _job.RetentionDays >= 1
    End Function

    ' ── IWizardPage: SyncToJob ────────────────────────────────────────────────
    Public Sub SyncToJob() Implements IWizardPage.SyncToJob
        ' No data entry in Review and Save page.
    End Sub

    Private Sub WizardPage_ReviewAndSave_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The summary is filled before the wizard is notified, so it is already showing by the
        ' time the buttons are re-evaluated.
        PopulateSummary()
        NotifyWizard()
    End Sub

    Private Sub NotifyWizard()
        ' GetWindow gives Nothing when the page is not hosted in a window, and TryCast gives
        ' Nothing for any other window type; in both cases the refresh is skipped.
        Dim wizard = TryCast(Window.GetWindow(Me), BackupJobWizard)
        wizard?.UpdateNavigationButtons()
    End Sub

    Private Sub PopulateSummary()
        ' Without a job, every line shows a placeholder, and the schedule reads the same as a job
        ' with no schedule.
        If _job Is Nothing Then
            JobNameText.Text = "Job name: Not configured"
            RetentionText.Text = "Retention: Not configured"
            CompressionText.Text = "Compression: Not configured"
            EncryptionText.Text = "Encryption: Not configured"
            SourceText.Text = "None selected"
            TargetText.Text = "None selected"
            ScheduleText.Text = "Manual Only"
            Return
        End If

        JobNameText.Text = $"Job name: {(If(String.IsNullOrWhiteSpace(_job.Name), "Not configured", _job.Name))}"
        ' The singular is used only for exactly 1, so 0 prints as "0 days".
        RetentionText.Text = $"Retention: {_job.RetentionDays} {(If(_job.RetentionDays = 1, "day", "days"))}"
        ' Every compression mode other than Zip is shown as Disabled.
        CompressionText.Text = $"Compression: {(If(_job.CompressionMode = BackupCompressionMode.Zip, "Enabled (ZIP)", "Disabled"))}"
        EncryptionText.Text = $"Encryption: {BuildEncryptionSummary()}"
        SourceText.Text = BuildSourceSummaryText()
        TargetText.Text = BuildTargetSummaryText()
        ScheduleText.Text = BuildScheduleSummaryText()
    End Sub

    Private Function BuildEncryptionSummary() As String
        If Not _job.EnableBackupEncryption Then
            Return "Disabled"
        End If

        ' The RecoveryFileExported flag alone decides between "exported" and "pending"; the file
        ' name is appended only when it is not blank.
        If _job.RecoveryFileExported Then
            If Not String.IsNullOrWhiteSpace(_job.RecoveryFileName) Then
                Return $"Enabled (AES-256). Recovery file exported: {_job.RecoveryFileName}"
            End If

            Return "Enabled (AES-256). Recovery file exported."
        End If

        Return "Enabled (AES-256). Recovery file export pending."
    End Function

    Private Function BuildSourceSummaryText() As String
        If _job.SourcePaths Is Nothing OrElse _job.SourcePaths.Count = 0 Then
            Return "None selected"
        End If

        ' A single path is shown bare; two or more are numbered from 1, one per line, such as "1.
        ' C:\A" then "2. D:\B".
        If _job.SourcePaths.Count = 1 Then
            Return _job.SourcePaths(0)
        End If

        Return String.Join(
            vbCrLf,
            _job.SourcePaths.Select(Function(path, index) $"{index + 1}. {path}"))
    End Function

    Private Function BuildTargetSummaryText() As String
        If _job.ProviderType = ProviderType.LocalNetwork Then
            ' With a blank path, IsNetworkPath is ignored and the generic local label is shown.
            If Not String.IsNullOrWhiteSpace(_job.LocalFolderPath) Then
                Dim targetTypeLabel = If(_job.IsNetworkPath, "NAS / Network Path", "Local / External Storage")
                Return $"{targetTypeLabel}{vbCrLf}Path: {_job.LocalFolderPath}"
            End If

            Return "Local / External Storage"
        End If

        If _job.ProviderType = ProviderType.GoogleDrive OrElse _job.ProviderType = ProviderType.OneDrive Then
            Dim providerLabel = GetProviderDisplayName(_job.ProviderType)
            Dim accountLabel = ResolveCloudAccountLabel(_job.CloudAccountId)
            Dim destinationLabel = BuildCloudDestinationDisplayPath(_job.ProviderType, _job.DestinationFolderPath)

            Return $"{providerLabel}{vbCrLf}Account: {accountLabel}{vbCrLf}Cloud path: {destinationLabel}"
        End If

        ' Providers not handled above fall back to their enum name.
        Return _job.ProviderType.ToString()
    End Function

    Private Function BuildScheduleSummaryText() As String
        If _job.Schedule Is Nothing Then Return "Manual Only"

        ' A 12-hour clock with an AM/PM designator, formatted with the current culture.
        Dim runTime = _job.Schedule.RunTime.ToString("hh:mm tt")
        ' Weekly is matched case-insensitively. The day list is preferred, with the single
        ' DayOfWeek as the fallback. Any other frequency is printed exactly as stored.
        If String.Equals(_job.Schedule.Frequency, "Weekly", StringComparison.OrdinalIgnoreCase) Then
            Dim selectedDays = If(_job.Schedule.DaysOfWeekList IsNot Nothing AndAlso _job.Schedule.DaysOfWeekList.Count > 0,
                                 String.Join(", ", _job.Schedule.DaysOfWeekList),
                                 _job.Schedule.DayOfWeek.ToString())
            Return $"Weekly on {selectedDays} at {runTime}"
        End If

        Return $"{_job.Schedule.Frequency} at {runTime}"
    End Function

    Private Function ResolveCloudAccountLabel(accountId As String) As String
        If String.IsNullOrWhiteSpace(accountId) Then Return "No linked account selected"

        ' A failed lookup is logged and falls through to the fallback label, so the summary still
        ' renders.
        Try
            Dim account = _cloudAccountRepository.GetAccountById(accountId)
            If account IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(account.EffectiveDisplayName) Then
                    Return account.EffectiveDisplayName.Trim()
                End If

                If Not String.IsNullOrWhiteSpace(account.Email) Then
                    Return account.Email.Trim()
                End If
            End If
        Catch ex As Exception
            LoggingProvider.LogException(ex, "WizardPage_ReviewAndSave.ResolveCloudAccountLabel")
        End Try

        ' Reached when the account is not found, when both its display name and email are blank,
        ' or when the lookup threw.
        Return $"Linked account unavailable ({GetShortAccountId(accountId)})"
    End Function

    Private Shared Function BuildCloudDestinationDisplayPath(targetProvider As ProviderType, relativePath As String) As String
        ' For example, " /Backups/PC1/ " normalizes to "Backups\PC1", which Google Drive shows as
        ' "ElbeVex\Backups\PC1".
        Dim normalizedPath = NormalizeCloudRelativePath(relativePath)

        If targetProvider = ProviderType.GoogleDrive Then
            If String.IsNullOrWhiteSpace(normalizedPath) Then
                Return "ElbeVex (app root)"
            End If

            Return $"ElbeVex\{normalizedPath}"
        End If

        If targetProvider = ProviderType.OneDrive Then
            If String.IsNullOrWhiteSpace(normalizedPath) Then
                Return "OneDrive root"
            End If

            Return $"OneDrive root\{normalizedPath}"
        End If

        Return If(String.IsNullOrWhiteSpace(normalizedPath), "(root)", normalizedPath)
    End Function

    Private Shared Function NormalizeCloudRelativePath(relativePath As String) As String
        If String.IsNullOrWhiteSpace(relativePath) Then Return String.Empty

        Dim normalized = relativePath.Trim()
        normalized = normalized.Replace("/"c, "\"c)
        ' Only leading and trailing backslashes are removed, so doubled separators inside the path
        ' remain.
        normalized = normalized.Trim("\"c)
        Return normalized
    End Function

    Private Shared Function GetProviderDisplayName(targetProvider As ProviderType) As String
        If targetProvider = ProviderType.GoogleDrive Then Return "Google Drive"
        If targetProvider = ProviderType.OneDrive Then Return "Microsoft OneDrive"

        Return targetProvider.ToString()
    End Function

    Private Shared Function GetShortAccountId(accountId As String) As String
        Dim normalized = If(accountId, String.Empty).Trim()
        ' For example, "abcdef123456" becomes "abcdef12...", while an ID of eight characters or
        ' fewer is shown whole.
        If normalized.Length <= 8 Then Return normalized

        Return normalized.Substring(0, 8) & "..."
    End Function
End Class
