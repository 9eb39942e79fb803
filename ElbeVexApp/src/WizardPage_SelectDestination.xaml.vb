Imports Forms = System.Windows.Forms

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports ElbeVex.Core


Partial Public Class WizardPage_SelectDestination
    Inherits Page
    Implements IWizardPage

    ''' <summary>
    ''' ToString supplies the text the ComboBox shows. SelectedValuePath in the XAML matches on
    ''' AccountId.
    ''' </summary>
    Private Class GoogleAccountComboItem
        Public Property AccountId As String = String.Empty
        Public Property DisplayName As String = String.Empty

        Public Overrides Function ToString() As String
            Return If(DisplayName, String.Empty)
        End Function
    End Class

    Private Class OneDriveAccountComboItem
        Public Property AccountId As String = String.Empty
        Public Property DisplayName As String = String.Empty

        Public Overrides Function ToString() As String
            Return If(DisplayName, String.Empty)
        End Function
    End Class

    Private ReadOnly _pipeClient As New BackupPipeClient()
    Private ReadOnly _cloudAccountRepository As New CloudAccountRepository()
    Private _selectedProvider As ProviderType = ProviderType.GoogleDrive
    Private _selectedFolder As CloudFolder
    Private _job As BackupJob
    Private ReadOnly _cloudDestinationWorkflowService As CloudDestinationWorkflowService
    Private _isUiInitialized As Boolean = False

    ''' <summary>
    ''' This is the constructor for the destination wizard page.
    ''' It loads the page into memory and sets up initial values before any handler reads them.
    ''' </summary>
    Public Sub New(job As BackupJob)
        InitializeComponent()
        _job = job
        _cloudDestinationWorkflowService = New CloudDestinationWorkflowService(_pipeClient, _cloudAccountRepository)

        ' If we are in edit mode, remember what they picked before
        If _job IsNot Nothing Then
            ExistingProvider = _job.ProviderType
            ExistingDestinationId = _job.DestinationFolderId
        End If
    End Sub

    ''' <summary>
    ''' Checks if the user has actually picked a valid destination before letting them move to the next page.
    ''' </summary>
    Public Function IsValid() As Boolean Implements IWizardPage.IsValid
        ' A local destination needs only the path stored on the job. _selectedFolder is not
        ' checked here.
        If _selectedProvider = ProviderType.LocalNetwork Then
            Return _job IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_job.LocalFolderPath)
        End If

        ' Both a folder Id and an account Id are required. Either one alone is not enough for
        ' uploads.
        If _selectedProvider = ProviderType.GoogleDrive Then
            ' For Google Drive, we still keep one folder selection as the backup root.
            ' We also need an account that can be used for uploads.
            Return _selectedFolder IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(_selectedFolder.Id) AndAlso
                   _job IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(_job.CloudAccountId)
        End If

        If _selectedProvider = ProviderType.OneDrive Then
            ' OneDrive uses the same linked-account-first flow as Google Drive.
            ' We must have an account selected before a cloud folder can be chosen.
            Return _selectedFolder IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(_selectedFolder.Id) AndAlso
                   _job IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(_job.CloudAccountId)
        End If

        ' Any other provider needs only a folder Id.
        Return _selectedFolder IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(_selectedFolder.Id)
    End Function

    ''' <summary>
    ''' Locks the user's cloud destination choice into the job settings so it can be saved.
    ''' </summary>
    Public Sub SyncToJob() Implements IWizardPage.SyncToJob
        If _job Is Nothing Then Return

        _job.ProviderType = _selectedProvider

        ' Local mode blanks every cloud field. Cloud mode writes only the folder fields, because
        ' the account Id is kept current by the dropdown handlers.
        If _selectedProvider = ProviderType.LocalNetwork Then
            _job.DestinationFolderId = String.Empty
            _job.DestinationFolderPath = String.Empty
            _job.CloudAccountId = String.Empty
        Else
            ' With no folder selected, the job's folder Id and path are blanked, so IsValid fails.
            _job.DestinationFolderId = If(_selectedFolder IsNot Nothing, _selectedFolder.Id, String.Empty)
            _job.DestinationFolderPath = If(_selectedFolder IsNot Nothing, NormalizeCloudRelativePath(_selectedFolder.RelativePath), String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Tells the main wizard window to re-check if the 'Next' button should be turned on or off.
    ''' </summary>
    Private Sub NotifyWizard()
        ' Every handler that calls this also writes _selectedFolder and the provider to the job.
        ' That happens even when the page is not hosted in a BackupJobWizard and no buttons are
        ' updated.
        SyncToJob() ' Keep the job updated in the background
        Dim wizardWin = TryCast(Window.GetWindow(Me), BackupJobWizard)
        If wizardWin IsNot Nothing Then
            wizardWin.UpdateNavigationButtons()
        End If
    End Sub

    Public Property ExistingDestinationId As String = String.Empty
    Public Property ExistingProvider As ProviderType = ProviderType.GoogleDrive

    ''' <summary>
    ''' Fires up when the user actually sees the page on their screen. It sets up the correct cloud choice buttons and remembers what the user picked before if they are editing an existing plan.
    ''' </summary>
    Private Sub WizardPage_SelectDestination_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Handlers check this flag and return early while it is False. Setting IsChecked on the
        ' provider radio buttons and filling the account dropdowns below raises Provider_Checked
        ' and SelectionChanged. Without the flag, Provider_Checked would wipe the job's local path
        ' and folder while an existing plan is still being loaded.
        _isUiInitialized = False

        ' The mode comes from ExistingProvider, which the constructor copies from the job. With no
        ' job it stays GoogleDrive. LocalNetwork is only ever entered here, because
        ' Provider_Checked maps every tag to a cloud provider.
        _selectedProvider = ExistingProvider
        If _selectedProvider = ProviderType.LocalNetwork Then
            InitializeLocalMode()
        Else
            InitializeCloudMode()
        End If

        _isUiInitialized = True

        ' Re-check navigation buttons after loading
        NotifyWizard()
    End Sub

    ''' <summary>
    ''' Prepares the page for cloud uploads by hiding the computer folder section and showing the cloud provider list.
    ''' </summary>
    Private Sub InitializeCloudMode()
        StepTitleTextBlock.Text = "Step 3: Choose Destination"
        StepSubtitleTextBlock.Text = "Select your linked cloud account and browse to a secure backup folder."

        CloudProviderSection.Visibility = Visibility.Visible
        CloudSelectionGrid.Visibility = Visibility.Visible
        LocalDestinationPanel.Visibility = Visibility.Collapsed
        NasCredentialSummaryPanel.Visibility = Visibility.Collapsed

        ' Hide both account dropdowns initially
        GoogleAccountComboBox.Visibility = Visibility.Collapsed
        OneDriveAccountComboBox.Visibility = Visibility.Collapsed

        ' The loaders below fall back to another account when the saved one is gone.
        Dim savedAccountId = If(_job IsNot Nothing, _job.CloudAccountId, Nothing)

        If _selectedProvider = ProviderType.GoogleDrive Then
            GoogleDriveRadioButton.IsChecked = True
            AccountSelectionLabel.Text = "Select Google Account"
            GoogleAccountComboBox.Visibility = Visibility.Visible
            LoadGoogleAccountsIntoDropdown()

        Else
            OneDriveRadioButton.IsChecked = True
            AccountSelectionLabel.Text = "Select OneDrive Account"
            OneDriveAccountComboBox.Visibility = Visibility.Visible
            LoadOneDriveAccountsIntoDropdown()
        End If

        CreateFolderButton.Content = "Browse..."
        CreateFolderButton.Width = 120
        SuccessBannerTextBlock.Text = "Destination verified and linked."

        ' If we have an existing ID from edit mode and its account is still selected, show the
        ' success banner right away; a folder of another account must be browsed again.
        If Not String.IsNullOrWhiteSpace(ExistingDestinationId) AndAlso
           String.Equals(savedAccountId, If(_job IsNot Nothing, _job.CloudAccountId, Nothing), StringComparison.OrdinalIgnoreCase) Then
            ' Placeholder folder for edit mode. It carries only the saved Id and path, so IsValid
            ' passes without browsing again. Name is display text only and does not come from the
            ' cloud.
            _selectedFolder = New CloudFolder With
            {
                .Id = ExistingDestinationId,
                .Name = "Verified Folder Linked",
                .RelativePath = If(_job IsNot Nothing, NormalizeCloudRelativePath(_job.DestinationFolderPath), String.Empty)
            }
            SuccessBanner.Visibility = Visibility.Visible
        Else
            _selectedFolder = Nothing
            SuccessBanner.Visibility = Visibility.Collapsed
            UpdateCreateFolderAvailability()
        End If
    End Sub

    ''' <summary>
    ''' Prepares the page for computer folder backups by hiding the cloud-only options and selecting the right radio buttons.
    ''' </summary>
    Private Sub InitializeLocalMode()
        StepTitleTextBlock.Text = "Step 3: Choose Destination"
        StepSubtitleTextBlock.Text = "Select the local drive, external drive, or NAS folder where backup files will be saved."

        CloudProviderSection.Visibility = Visibility.Collapsed
        CloudSelectionGrid.Visibility = Visibility.Collapsed
        LocalDestinationPanel.Visibility = Visibility.Visible

        ' Hide account combo when local mode is active
        GoogleAccountComboBox.Visibility = Visibility.Collapsed
        OneDriveAccountComboBox.Visibility = Visibility.Collapsed

        AccountSelectionLabel.Text = "Select Destination Folder"
        CreateFolderButton.Content = "Browse..."
        CreateFolderButton.Width = 120
        SuccessBannerTextBlock.Text = "Destination verified and ready."


        _selectedFolder = Nothing
        SuccessBanner.Visibility = Visibility.Collapsed

        If _job IsNot Nothing Then
            ' A Nothing path is shown as "" in the TextBox.
            LocalDestinationPathTextBox.Text = If(_job.LocalFolderPath, String.Empty)
            If Not String.IsNullOrWhiteSpace(_job.LocalFolderPath) Then
                SuccessBanner.Visibility = Visibility.Visible
            End If
            UpdateNasCredentialSummary()
        Else
            LocalDestinationPathTextBox.Text = String.Empty
            NasCredentialSummaryPanel.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Pulls all connected Google accounts and puts them in the dropdown. If a preferred ID is given, like in edit mode, it selects that one automatically.
    ''' </summary>
    Private Sub LoadGoogleAccountsIntoDropdown(Optional preferredAccountId As String = Nothing)
        Dim accounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.GoogleDrive)

        ' With no linked accounts, the job loses its account and folder. Browsing is then disabled
        ' and IsValid stays False.
        If accounts Is Nothing OrElse accounts.Count = 0 Then
            GoogleAccountComboBox.ItemsSource = Nothing
            GoogleAccountComboBox.SelectedIndex = -1

            If _job IsNot Nothing Then
                _job.CloudAccountId = String.Empty
            End If

            ResetSelectedCloudFolder()
            UpdateCreateFolderAvailability()
            Return
        End If

        Dim items = accounts _
            .Select(Function(a) New GoogleAccountComboItem With
            {
                .AccountId = a.AccountId,
                .DisplayName = If(String.IsNullOrWhiteSpace(a.Email), "(Google account email unavailable)", a.Email)
            }).ToList()

        GoogleAccountComboBox.ItemsSource = items

        If Not String.IsNullOrWhiteSpace(preferredAccountId) Then
            Dim preferred = items.FirstOrDefault(Function(i) i.AccountId.Equals(preferredAccountId, StringComparison.OrdinalIgnoreCase))
            If preferred IsNot Nothing Then
                GoogleAccountComboBox.SelectedValue = preferred.AccountId
            Else
                ' A preferred Id that is no longer among the active accounts falls back to the
                ' last item. A stale job account further down falls back to the first item
                ' instead.
                GoogleAccountComboBox.SelectedIndex = items.Count - 1
            End If
        ElseIf _job IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_job.CloudAccountId) Then
            Dim existing = items.FirstOrDefault(Function(i) i.AccountId.Equals(_job.CloudAccountId, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                GoogleAccountComboBox.SelectedValue = existing.AccountId
            Else
                GoogleAccountComboBox.SelectedIndex = 0
            End If
        Else
            GoogleAccountComboBox.SelectedIndex = 0
        End If

        ' Keep the job in sync for the currently selected dropdown item.
        Dim selectedItem = TryCast(GoogleAccountComboBox.SelectedItem, GoogleAccountComboItem)
        ' This sync is needed during Loaded. The SelectionChanged handler ignores the selection
        ' made above while _isUiInitialized is False, so it would never write the account to the
        ' job.
        If selectedItem IsNot Nothing AndAlso _job IsNot Nothing Then
            _job.CloudAccountId = selectedItem.AccountId
        End If

        UpdateCreateFolderAvailability()
    End Sub

    ''' <summary>
    ''' Pulls all connected OneDrive accounts into the dropdown. It selects the best matching account for the current setup.
    ''' </summary>
    Private Sub LoadOneDriveAccountsIntoDropdown(Optional preferredAccountId As String = Nothing)
        Dim accounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.OneDrive)

        ' With no linked accounts, the job loses its account and folder. Browsing is then disabled
        ' and IsValid stays False.
        If accounts Is Nothing OrElse accounts.Count = 0 Then
            OneDriveAccountComboBox.ItemsSource = Nothing
            OneDriveAccountComboBox.SelectedIndex = -1

            If _job IsNot Nothing Then
                _job.CloudAccountId = String.Empty
            End If

            ResetSelectedCloudFolder()
            UpdateCreateFolderAvailability()
            Return
        End If

        Dim items = accounts _
            .Select(Function(a) New OneDriveAccountComboItem With
            {
                .AccountId = a.AccountId,
                .DisplayName = If(String.IsNullOrWhiteSpace(a.Email), "(OneDrive account email unavailable)", a.Email)
            }).ToList()

        OneDriveAccountComboBox.ItemsSource = items

        If Not String.IsNullOrWhiteSpace(preferredAccountId) Then
            Dim preferred = items.FirstOrDefault(Function(i) i.AccountId.Equals(preferredAccountId, StringComparison.OrdinalIgnoreCase))
            If preferred IsNot Nothing Then
                OneDriveAccountComboBox.SelectedValue = preferred.AccountId
            Else
                ' A preferred Id that is no longer among the active accounts falls back to the
                ' last item. A stale job account further down falls back to the first item
                ' instead.
                OneDriveAccountComboBox.SelectedIndex = items.Count - 1
            End If
        ElseIf _job IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_job.CloudAccountId) Then
            Dim existing = items.FirstOrDefault(Function(i) i.AccountId.Equals(_job.CloudAccountId, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                OneDriveAccountComboBox.SelectedValue = existing.AccountId
            Else
                OneDriveAccountComboBox.SelectedIndex = 0
            End If
        Else
            OneDriveAccountComboBox.SelectedIndex = 0
        End If

        Dim selectedItem = TryCast(OneDriveAccountComboBox.SelectedItem, OneDriveAccountComboItem)
        ' This sync is needed during Loaded. The SelectionChanged handler ignores the selection
        ' made above while _isUiInitialized is False.
        If selectedItem IsNot Nothing AndAlso _job IsNot Nothing Then
            _job.CloudAccountId = selectedItem.AccountId
        End If

        UpdateCreateFolderAvailability()
    End Sub

    ''' <summary>
    ''' Turns the browse button on or off. Computer folders can always be picked, but cloud folders need an account first.
    ''' </summary>
    Private Sub UpdateCreateFolderAvailability()
        ' Local backup can always browse for a local folder
        If _selectedProvider = ProviderType.LocalNetwork Then
            CreateFolderButton.IsEnabled = True
            Return
        End If

        ' Cloud browsing is allowed only once the job has an account Id. The folder picker calls
        ' are made with that Id.
        Dim hasCloudAccount = (_job IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_job.CloudAccountId))

        ' Cloud providers require a selected linked account before navigating folders
        CreateFolderButton.IsEnabled = hasCloudAccount
    End Sub

    ''' <summary>
    ''' Clears out the saved cloud folder choice and hides the success message when the user picks a different cloud account.
    ''' </summary>
    Private Sub ResetSelectedCloudFolder()
        ' The job's folder fields are cleared as well as the field, so a later SyncToJob cannot
        ' restore the old folder.
        _selectedFolder = Nothing

        If _job IsNot Nothing Then
            _job.DestinationFolderId = String.Empty
            _job.DestinationFolderPath = String.Empty
        End If

        SuccessBanner.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Opens a window where the user can browse their hard drives and pick exactly one computer folder for local backups.
    ''' </summary>
    Private Sub SelectLocalDestinationFolder()
        Try
            Dim picker As New MultiFolderPickerWindow(MultiFolderPickerWindow.FolderPickerMode.Destination) With {
                .Owner = Window.GetWindow(Me)
            }

            ' ShowDialog returns Boolean?, so both False and Nothing count as cancel.
            If picker.ShowDialog() <> True Then Return

            If picker.SelectedFolders Is Nothing OrElse picker.SelectedFolders.Count = 0 Then
                MessageBox.Show(
                    "Please select one destination folder for Local / External / NAS Backup.",
                    "No Folder Selected",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                Return
            End If

            ' The Destination picker can return several folders, but a plan writes to exactly one.
            If picker.SelectedFolders.Count > 1 Then
                MessageBox.Show(
                    "Please select only one destination folder for Local / External / NAS Backup.",
                    "Single Destination Required",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                Return
            End If

            Dim selectedPath = picker.SelectedFolders(0)

            If String.IsNullOrWhiteSpace(selectedPath) Then
                MessageBox.Show(
                    "The selected folder path is invalid.",
                    "Invalid Folder",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                Return
            End If

            ApplyLocalDestination(selectedPath)

        Catch ex As Exception
            ' An error before ApplyLocalDestination leaves the job unchanged.
            MessageBox.Show(ex.Message, "Local Destination Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a setup window where the user types a NAS/network share path and optional credentials the Windows Service should use later.
    ''' </summary>
    Private Sub UseNetworkPathButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _job Is Nothing Then
                Return
            End If

            ' The dialog is prefilled only from a UNC path. A drive-letter path starts it empty.
            Dim defaultPath As String = If(IsUncPath(_job.LocalFolderPath), _job.LocalFolderPath, String.Empty)
            Dim defaultUseCredentials As Boolean = _job.UseNetworkCredentials
            Dim defaultUsername As String = _job.NetworkUsername
            Dim defaultDomain As String = _job.NetworkDomain
            Dim defaultEncryptedPassword As String = _job.NetworkPasswordEncrypted
            ' A secret counts as stored only while credentials are switched on. The encrypted
            ' value itself is still kept below, even when this is False.
            Dim hasStoredSecret As Boolean = defaultUseCredentials AndAlso Not String.IsNullOrWhiteSpace(defaultEncryptedPassword)

            Dim dialog As New NetworkPathDialog(
                defaultPath,
                defaultUseCredentials,
                defaultUsername,
                defaultDomain,
                hasStoredSecret) With {
                .Owner = Window.GetWindow(Me)
            }

            If dialog.ShowDialog() <> True Then Return

            Dim selectedPath = dialog.SelectedNetworkPath.Trim()
            If String.IsNullOrWhiteSpace(selectedPath) Then
                MessageBox.Show(
                    "The selected NAS / network path is invalid.",
                    "Invalid NAS Path",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                Return
            End If

            ' The path is applied before the credentials are written. For a non-UNC path,
            ' ApplyLocalDestination clears the credentials. For a UNC path the old values stay
            ' until the branch below overwrites them.
            ApplyLocalDestination(selectedPath)

            If dialog.UseCredentials Then
                _job.UseNetworkCredentials = True
                _job.NetworkUsername = dialog.Username.Trim()
                _job.NetworkDomain = dialog.Domain.Trim()

                ' A blank password with a saved secret keeps the old encrypted value, so editing
                ' the path or username does not force the user to type the password again. A
                ' non-blank password is always encrypted again and replaces the old value.
                If String.IsNullOrWhiteSpace(dialog.Password) AndAlso Not String.IsNullOrWhiteSpace(defaultEncryptedPassword) Then
                    ' User edited NAS settings but left password blank, so keep the saved secret.
                    _job.NetworkPasswordEncrypted = defaultEncryptedPassword
                Else
                    _job.NetworkPasswordEncrypted = MachineSecretProtector.ProtectToBase64(dialog.Password)
                End If
            Else
                ClearNetworkCredentialFields()
            End If

            ' Refreshed again because the summary drawn inside ApplyLocalDestination used the
            ' credentials from before this dialog.
            UpdateNasCredentialSummary()
            NotifyWizard()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "NAS / Network Path Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the picked computer folder, saves its details into the job plan, and turns on the green success checkmark.
    ''' </summary>
    Private Sub ApplyLocalDestination(selectedPath As String)
        ' With no job, nothing is stored and the UI is not updated.
        If _job Is Nothing Then Return

        _job.LocalFolderPath = selectedPath
        _job.CloudAccountId = String.Empty
        _job.DestinationFolderId = String.Empty
        _job.DestinationFolderPath = String.Empty
        LocalDestinationMetadataHelper.Populate(_job, selectedPath)
        ' Only a UNC path keeps NAS credentials, so a local or external drive never stores a
        ' network secret. A mapped drive letter such as Z:\ counts as non-UNC here.
        If Not IsUncPath(selectedPath) Then
            ClearNetworkCredentialFields()
        End If

        LocalDestinationPathTextBox.Text = selectedPath
        SuccessBanner.Visibility = Visibility.Visible

        UpdateNasCredentialSummary()
        NotifyWizard()
    End Sub

    Private Sub UpdateNasCredentialSummary()
        If _job Is Nothing Then
            NasCredentialSummaryPanel.Visibility = Visibility.Collapsed
            Return
        End If

        ' The summary appears only for a UNC path with credentials switched on.
        If Not IsUncPath(_job.LocalFolderPath) OrElse Not _job.UseNetworkCredentials Then
            NasCredentialSummaryPanel.Visibility = Visibility.Collapsed
            Return
        End If

        NasCredentialSummaryTextBlock.Text = "Stored credentials will be used by the Windows Service for this NAS path."
        NasUsernameSummaryTextBlock.Text = $"Username: {If(String.IsNullOrWhiteSpace(_job.NetworkUsername), "-", _job.NetworkUsername)}"
        NasDomainSummaryTextBlock.Text = $"Domain / Workgroup: {If(String.IsNullOrWhiteSpace(_job.NetworkDomain), "-", _job.NetworkDomain)}"
        NasCredentialSummaryPanel.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearNetworkCredentialFields()
        If _job Is Nothing Then Return

        _job.UseNetworkCredentials = False
        _job.NetworkUsername = String.Empty
        _job.NetworkPasswordEncrypted = String.Empty
        _job.NetworkDomain = String.Empty
    End Sub

    Private Shared Function IsUncPath(path As String) As Boolean
        ' Example: "  \\nas\backups" is true after trimming, and "C:\Backups" or "Z:\share" is
        ' false.
        Return Not String.IsNullOrWhiteSpace(path) AndAlso path.Trim().StartsWith("\\")
    End Function

    ''' <summary>
    ''' Handles what happens when you pick a different Google account in the dropdown.
    ''' </summary>
    Private Sub GoogleAccountComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _isUiInitialized Then Return
        If _selectedProvider <> ProviderType.GoogleDrive Then Return
        If _job Is Nothing Then Return

        Dim selectedItem = TryCast(GoogleAccountComboBox.SelectedItem, GoogleAccountComboItem)

        ' The selection is Nothing when ItemsSource was cleared or no accounts exist. The job then
        ' loses its account, and browsing is disabled.
        If selectedItem Is Nothing Then
            _job.CloudAccountId = String.Empty
            ResetSelectedCloudFolder()
            UpdateCreateFolderAvailability()
            NotifyWizard()
            Return
        End If

        ' Picking the same account again, compared case-insensitively, keeps the chosen folder.
        ' Only a real account change discards it.
        If Not String.Equals(_job.CloudAccountId, selectedItem.AccountId, StringComparison.OrdinalIgnoreCase) Then
            _job.CloudAccountId = selectedItem.AccountId

            ' A different account can have a completely different folder tree.
            ResetSelectedCloudFolder()
        End If

        UpdateCreateFolderAvailability()
        NotifyWizard()
    End Sub

    ''' <summary>
    ''' Handles what happens when you pick a different OneDrive account in the dropdown.
    ''' </summary>
    Private Sub OneDriveAccountComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _isUiInitialized Then Return
        If _selectedProvider <> ProviderType.OneDrive Then Return
        If _job Is Nothing Then Return

        Dim selectedItem = TryCast(OneDriveAccountComboBox.SelectedItem, OneDriveAccountComboItem)

        ' The selection is Nothing when ItemsSource was cleared or no accounts exist. The job then
        ' loses its account, and browsing is disabled.
        If selectedItem Is Nothing Then
            _job.CloudAccountId = String.Empty
            ResetSelectedCloudFolder()
            UpdateCreateFolderAvailability()
            NotifyWizard()
            Return
        End If

        ' Picking the same account again, compared case-insensitively, keeps the chosen folder.
        ' Only a real account change discards it.
        If Not String.Equals(_job.CloudAccountId, selectedItem.AccountId, StringComparison.OrdinalIgnoreCase) Then
            _job.CloudAccountId = selectedItem.AccountId

            ' A different account can have a completely different folder tree.
            ResetSelectedCloudFolder()
        End If

        UpdateCreateFolderAvailability()
        NotifyWizard()
    End Sub

    ''' <summary>
    ''' Takes the result of a successful browse action, saves the chosen cloud folder, and shows a big green success message.
    ''' </summary>
    Private Sub ApplyCloudDestinationResult(result As CloudDestinationWorkflowResult)
        ' This throws before the job null check. Thrown inside HandleCloudFolderFlowAsync, it
        ' reaches that method's catch and is shown as a cloud error.
        If result Is Nothing OrElse result.Folder Is Nothing OrElse String.IsNullOrWhiteSpace(result.Folder.Id) Then
            Throw New Exception("The folder could not be created. Please check your cloud permissions.")
        End If

        If _job Is Nothing Then Return

        ' A cloud destination clears every local and NAS field, so the job never holds both kinds
        ' of destination.
        _job.CloudAccountId = result.CloudAccountId
        _selectedFolder = result.Folder

        _job.DestinationFolderId = _selectedFolder.Id
        _job.DestinationFolderPath = NormalizeCloudRelativePath(_selectedFolder.RelativePath)
        _job.LocalFolderPath = String.Empty
        _job.IsRemovableDestination = False
        _job.LocalOriginalDriveRoot = String.Empty
        _job.LocalRelativePath = String.Empty
        _job.LocalDeviceHardwareId = String.Empty
        _job.LocalVolumeSerial = String.Empty
        _job.LocalVolumeLabel = String.Empty
        ClearNetworkCredentialFields()

        LocalDestinationPathTextBox.Text = String.Empty
        NasCredentialSummaryPanel.Visibility = Visibility.Collapsed
        SuccessBanner.Visibility = Visibility.Visible
        NotifyWizard()
    End Sub

    ''' <summary>
    ''' Switches between the computer folder setup and the cloud provider setup depending on which radio button the user clicks.
    ''' </summary>
    Private Sub Provider_Checked(sender As Object, e As RoutedEventArgs)
        Dim rb = TryCast(sender, RadioButton)
        ' Checked also fires when IsChecked is set during Loaded. That case is skipped here, and
        ' InitializeCloudMode sets up the UI itself.
        If rb Is Nothing OrElse Not _isUiInitialized Then Return
        If _job Is Nothing Then Return

        ' Any tag other than "GoogleDrive", including a missing tag, selects OneDrive.
        _selectedProvider =
            If((rb.Tag)?.ToString() = "GoogleDrive", ProviderType.GoogleDrive, ProviderType.OneDrive)

        GoogleAccountComboBox.Visibility = Visibility.Collapsed
        OneDriveAccountComboBox.Visibility = Visibility.Collapsed
        CloudSelectionGrid.Visibility = Visibility.Visible
        LocalDestinationPanel.Visibility = Visibility.Collapsed
        NasCredentialSummaryPanel.Visibility = Visibility.Collapsed

        If _selectedProvider = ProviderType.GoogleDrive Then
            AccountSelectionLabel.Text = "Select Google Account"
            GoogleAccountComboBox.Visibility = Visibility.Visible
            ' The other dropdown is emptied so no stale account can be read from it. Its
            ' SelectionChanged still fires, but returns early because _selectedProvider was
            ' already switched above.
            OneDriveAccountComboBox.ItemsSource = Nothing
            OneDriveAccountComboBox.SelectedIndex = -1
            LoadGoogleAccountsIntoDropdown()
        Else
            AccountSelectionLabel.Text = "Select OneDrive Account"
            OneDriveAccountComboBox.Visibility = Visibility.Visible
            GoogleAccountComboBox.ItemsSource = Nothing
            GoogleAccountComboBox.SelectedIndex = -1
            LoadOneDriveAccountsIntoDropdown()
        End If

        CreateFolderButton.Content = "Browse..."
        CreateFolderButton.Width = 120

        ' This runs after the accounts load, so the folder is discarded even when the same account
        ' stays selected. A folder Id from one provider cannot be used with the other.
        ResetSelectedCloudFolder()

        ' Clear out local folder stuff since we hit cloud mode!
        _job.LocalFolderPath = String.Empty
        _job.IsRemovableDestination = False
        _job.LocalOriginalDriveRoot = String.Empty
        _job.LocalRelativePath = String.Empty
        _job.LocalDeviceHardwareId = String.Empty
        _job.LocalVolumeSerial = String.Empty
        _job.LocalVolumeLabel = String.Empty
        ClearNetworkCredentialFields()

        LocalDestinationPathTextBox.Text = String.Empty

        UpdateCreateFolderAvailability()
        NotifyWizard()
    End Sub

    ''' <summary>
    ''' Cleans up a cloud folder path into a standard format so it looks consistent. It fixes slashes and trims leftovers.
    ''' </summary>
    Private Shared Function NormalizeCloudRelativePath(relativePath As String) As String
        If String.IsNullOrWhiteSpace(relativePath) Then
            Return String.Empty
        End If

        Dim value = relativePath.Trim()
        ' Slashes are converted before the trim, so leading and trailing forward slashes are
        ' stripped too. Example: " /Backups/Daily/ " becomes "Backups\Daily". Empty or whitespace
        ' input becomes "".
        value = value.Replace("/"c, "\"c)
        value = value.Trim("\"c)

        Return value
    End Function

    ''' <summary>
    ''' Runs when a browse button is clicked. Local backups open the computer folder picker, cloud backups open the cloud folder browser.
    ''' </summary>
    Private Async Sub CreateFolderButton_Click(sender As Object, e As RoutedEventArgs)
        ' BrowseLocalButton shares this handler with CreateFolderButton, so the mode decides which
        ' picker opens. Both branches catch their own exceptions, so none escapes this Async Sub.
        If _selectedProvider = ProviderType.LocalNetwork Then
            SelectLocalDestinationFolder()
            Return
        End If

        Await HandleCloudFolderFlowAsync()
    End Sub

    ''' <summary>
    ''' Opens the cloud folder browser for the selected linked account and applies the folder the user picks.
    ''' </summary>
    Private Async Function HandleCloudFolderFlowAsync() As Task
        Try
            SuccessBanner.Visibility = Visibility.Collapsed
            ' The button stays disabled while the flow runs. The Finally block re-enables it only
            ' if an account is still selected.
            CreateFolderButton.IsEnabled = False

            If _selectedProvider = ProviderType.OneDrive Then
                If _job Is Nothing OrElse String.IsNullOrWhiteSpace(_job.CloudAccountId) Then
                    Throw New Exception("No OneDrive accounts are linked. Please link one from Accounts Center first.")
                End If

                Dim picker As New CloudFolderPickerWindow(
                    ProviderType.OneDrive,
                    _job.CloudAccountId,
                    Async Function() Await _cloudDestinationWorkflowService.GetOneDriveRootFoldersAsync(_job.CloudAccountId),
                    Async Function(parentFolderId As String) Await _cloudDestinationWorkflowService.GetOneDriveChildFoldersAsync(_job.CloudAccountId, parentFolderId),
                    Async Function(parentFolderId As String, folderName As String) Await _cloudDestinationWorkflowService.CreateOneDriveFolderInParentAsync(_job.CloudAccountId, parentFolderId, folderName)) With {
                    .Owner = Window.GetWindow(Me)
                }

                ' Cancelling or returning a folder with no Id leaves _selectedFolder as it was.
                ' Only the button state and navigation are refreshed.
                If picker.ShowDialog() <> True OrElse picker.SelectedFolder Is Nothing OrElse String.IsNullOrWhiteSpace(picker.SelectedFolder.Id) Then
                    UpdateCreateFolderAvailability()
                    NotifyWizard()
                    Return
                End If

                ApplyCloudDestinationResult(New CloudDestinationWorkflowResult With {
                    .Provider = ProviderType.OneDrive,
                    .CloudAccountId = _job.CloudAccountId,
                    .Folder = picker.SelectedFolder
                })
                Return
            End If

            If _selectedProvider = ProviderType.GoogleDrive Then
                If _job Is Nothing OrElse String.IsNullOrWhiteSpace(_job.CloudAccountId) Then
                    Throw New Exception("No Google accounts are linked. Please link one from Accounts Center first.")
                End If

                Dim picker As New CloudFolderPickerWindow(
                    ProviderType.GoogleDrive,
                    _job.CloudAccountId,
                    Async Function() Await _cloudDestinationWorkflowService.GetGoogleRootFoldersAsync(_job.CloudAccountId),
                    Async Function(parentFolderId As String) Await _cloudDestinationWorkflowService.GetGoogleChildFoldersAsync(_job.CloudAccountId, parentFolderId),
                    Async Function(parentFolderId As String, folderName As String) Await _cloudDestinationWorkflowService.CreateGoogleFolderInParentAsync(_job.CloudAccountId, parentFolderId, folderName)) With {
                    .Owner = Window.GetWindow(Me)
                }

                If picker.ShowDialog() <> True OrElse picker.SelectedFolder Is Nothing OrElse String.IsNullOrWhiteSpace(picker.SelectedFolder.Id) Then
                    UpdateCreateFolderAvailability()
                    NotifyWizard()
                    Return
                End If

                ApplyCloudDestinationResult(New CloudDestinationWorkflowResult With {
                    .Provider = ProviderType.GoogleDrive,
                    .CloudAccountId = _job.CloudAccountId,
                    .Folder = picker.SelectedFolder
                })
                Return
            End If
        Catch ex As Exception
            ' A cancelled sign-in shows no error. The Finally block still restores the button.
            If OAuthFlowCoordinator.IsUserCancellation(ex) Then
                Return
            End If

            Dim providerName = If(_selectedProvider = ProviderType.GoogleDrive, "Google Drive", "Microsoft OneDrive")
            MessageBox.Show(
                OAuthFlowCoordinator.GetUserFriendlyFailureMessage(providerName, "cloud operation", ex),
                "Cloud Integration Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        Finally
            ' In local mode the button is always re-enabled. In cloud mode it depends on whether
            ' an account is selected.
            If _selectedProvider = ProviderType.LocalNetwork Then
                CreateFolderButton.IsEnabled = True
            Else
                UpdateCreateFolderAvailability()
            End If
        End Try
    End Function

End Class
