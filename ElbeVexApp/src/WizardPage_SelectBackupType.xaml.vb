Imports ElbeVex.Core
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class WizardPage_SelectBackupType
    Inherits Page
    Implements IWizardPage

    Private ReadOnly _job As BackupJob

    Public Sub New(job As BackupJob)
        InitializeComponent()
        _job = job

        ' Initialise the display to reflect the current value of job.ProviderType.
        ' Any provider other than LocalNetwork is shown as Cloud.
        If _job.ProviderType = ProviderType.LocalNetwork Then
            ' Setting IsChecked raises BackupTypeRadio_Checked, which InitializeComponent has
            ' already wired.
            LocalBackupRadio.IsChecked = True
        Else
            CloudBackupRadio.IsChecked = True
        End If

        NotifyWizardToRefresh()
    End Sub

    ' ── IWizardPage: IsValid ──────────────────────────────────────────────────
    ' Valid when either backup type is selected.
    ' Neither option requires any additional data at this point.
    Public Function IsValid() As Boolean Implements IWizardPage.IsValid
        ' Both radios share one group and the constructor checks one, so this is true from the
        ' start.
        Return CBool(CloudBackupRadio.IsChecked OrElse LocalBackupRadio.IsChecked)
    End Function

    ' ── IWizardPage: SyncToJob ────────────────────────────────────────────────
    Public Sub SyncToJob() Implements IWizardPage.SyncToJob
        ' IsChecked is nullable, hence the explicit comparison with True.
        If LocalBackupRadio.IsChecked = True Then
            ' Store LocalNetwork so the wizard knows which choice needs a destination path.
            _job.ProviderType = ProviderType.LocalNetwork
        Else
            ' Cloud is selected. Reset LocalNetwork to Google Drive as a safe default.
            If _job.ProviderType = ProviderType.LocalNetwork Then
                ' Only LocalNetwork is replaced, so an existing cloud provider such as OneDrive
                ' survives revisiting this page.
                _job.ProviderType = ProviderType.GoogleDrive
            End If
        End If
    End Sub

    ' ── Radio button changed event (wired in XAML) ───────────────────────────
    Private Sub BackupTypeRadio_Checked(sender As Object, e As RoutedEventArgs)
        NotifyWizardToRefresh()
    End Sub

    Private Sub NotifyWizardToRefresh()
        Dim wizard = TryCast(Window.GetWindow(Me), BackupJobWizard)

        If wizard IsNot Nothing Then
            wizard.UpdateNavigationButtons()
        End If
    End Sub
End Class
