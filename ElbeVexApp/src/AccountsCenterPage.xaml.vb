' Lists the linked Google Drive and OneDrive accounts and lets the user link new ones, re-link
' expired ones and remove them. Each status refresh reads the active accounts for one provider
' from the shared repository, checks each token, builds one row object per account and assigns the
' list to that provider's ItemsControl. Each click handler runs an authentication helper, waits
' 150 ms, reloads that provider's list and then reports the outcome in a message box. The row
' buttons must carry the account ID string in Tag, because every re-link and remove handler looks
' the account up by that value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ElbeVex.Core

Partial Public Class AccountsCenterPage
    Inherits Page

    ''' <summary>
    ''' Row data for one active Google account, built only by UpdateGoogleStatus. IsExpired is
    ''' always the inverse of the token check, and StatusText and StatusBrush are chosen from the
    ''' same flag.
    ''' </summary>
    Private Class GoogleAccountViewModel
        Public Property AccountId As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property StatusText As String = String.Empty
        Public Property StatusBrush As Brush
        Public Property IsExpired As Boolean
    End Class

    ''' <summary>
    ''' Row data for one active OneDrive account, filled the same way by UpdateOneDriveStatus.
    ''' </summary>
    Private Class OneDriveAccountViewModel
        Public Property AccountId As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property StatusText As String = String.Empty
        Public Property StatusBrush As Brush
        Public Property IsExpired As Boolean
    End Class

    ''' <summary>
    ''' This one repository instance serves every lookup, delete and status refresh on the page, so
    ''' handlers and lists read the same account store.
    ''' </summary>
    Private ReadOnly _cloudAccountRepository As New CloudAccountRepository()
    ''' <summary>
    ''' Passed only to the Google helper calls; the OneDrive helpers are called without it.
    ''' </summary>
    Private ReadOnly _pipeClient As New BackupPipeClient()

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent because the status methods write to named controls that
        ' exist only once the XAML is loaded.
        UpdateAllStatuses()
    End Sub

    ''' <summary>
    ''' Both calls are Async Sub, so neither is awaited. Each returns at its first awaited token
    ''' check, and the Google and OneDrive loads then interleave on the UI thread.
    ''' </summary>
    Private Sub UpdateAllStatuses()
        UpdateGoogleStatus()
        UpdateOneDriveStatus()
    End Sub

    ''' <summary>
    ''' Renews the credentials of an existing Google account in place. The account keeps its ID, so
    ''' backup jobs that reference it keep working.
    ''' </summary>
    Private Async Sub GoogleAccountRelinkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button Is Nothing Then Return

        ' A missing or non-string Tag yields Nothing here, which the whitespace check below
        ' rejects.
        Dim accountId As String = TryCast(button.Tag, String)

        If String.IsNullOrWhiteSpace(accountId) Then
            MessageBox.Show("Could not determine which Google account to re-link.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim account = _cloudAccountRepository.GetAccountById(accountId)
        If account Is Nothing Then
            MessageBox.Show("The selected Google account could not be found.", "Account Missing", MessageBoxButton.OK, MessageBoxImage.Warning)
            ' The account may have been removed since the list was drawn, so the list is reloaded
            ' to drop the stale row.
            Await RefreshGoogleUiAfterDelay()
            Return
        End If

        ' Disabled for the whole OAuth flow to block a second click, and re-enabled in Finally on
        ' every exit path from the Try.
        button.IsEnabled = False
        Dim isUserCancellation As Boolean = False

        Try
            ' A returned account that is Nothing, or has a blank email, still counts as success
            ' and is shown as "Google Drive account" below.
            Dim relinkedAccount = Await GoogleAuthHelper.ReLinkExistingAccountAsync(_pipeClient, _cloudAccountRepository, account)

            Await RefreshGoogleUiAfterDelay()

            Dim displayedEmail As String = If(relinkedAccount IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(relinkedAccount.Email),
                                              relinkedAccount.Email,
                                              "Google Drive account")

            MessageBox.Show(
                $"Google account re-linked successfully: {displayedEmail}{Environment.NewLine}{Environment.NewLine}Existing backup jobs using this account will continue automatically.",
                "Account Re-linked",
                MessageBoxButton.OK,
                MessageBoxImage.Information)

        Catch ex As Exception
            ' A cancelled sign-in shows no message. It only sets the flag, so the list is reloaded
            ' after Finally has re-enabled the button.
            If OAuthFlowCoordinator.IsUserCancellation(ex) Then
                isUserCancellation = True
            Else
                MessageBox.Show(
                    OAuthFlowCoordinator.GetUserFriendlyFailureMessage("Google Drive", "account re-linking", ex),
                    "Re-link Failed",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
            End If
        Finally
            button.IsEnabled = True
        End Try

        ' Only cancellation reloads here. A failed re-link shows its error and leaves the list as
        ' it was.
        If isUserCancellation Then
            Await RefreshGoogleUiAfterDelay()
            Return
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the Google re-link handler, but the OneDrive helper takes only the account and no
    ''' pipe client.
    ''' </summary>
    Private Async Sub OneDriveAccountRelinkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button Is Nothing Then Return

        ' A missing or non-string Tag becomes Nothing and is rejected by the whitespace check.
        Dim accountId As String = TryCast(button.Tag, String)

        If String.IsNullOrWhiteSpace(accountId) Then
            MessageBox.Show("Could not determine which OneDrive account to re-link.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim account = _cloudAccountRepository.GetAccountById(accountId)
        If account Is Nothing Then
            MessageBox.Show("The selected OneDrive account could not be found.", "Account Missing", MessageBoxButton.OK, MessageBoxImage.Warning)
            ' Reloads the list so a row for an account that no longer exists disappears.
            Await RefreshOneDriveUiAfterDelay()
            Return
        End If

        button.IsEnabled = False
        Dim isUserCancellation As Boolean = False

        Try
            ' On success, the email falls back to "Microsoft OneDrive account" when the result is
            ' Nothing or has no email.
            Dim relinkedAccount = Await OneDriveOAuthHelper.ReLinkExistingAccountAsync(account)

            Await RefreshOneDriveUiAfterDelay()

            Dim displayedEmail As String = If(relinkedAccount IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(relinkedAccount.Email),
                                              relinkedAccount.Email,
                                              "Microsoft OneDrive account")

            MessageBox.Show(
                $"OneDrive account re-linked successfully: {displayedEmail}{Environment.NewLine}{Environment.NewLine}Existing backup jobs using this account will continue automatically.",
                "Account Re-linked",
                MessageBoxButton.OK,
                MessageBoxImage.Information)

        Catch ex As Exception
            If OAuthFlowCoordinator.IsUserCancellation(ex) Then
                isUserCancellation = True
            Else
                MessageBox.Show(
                    OAuthFlowCoordinator.GetUserFriendlyFailureMessage("Microsoft OneDrive", "account re-linking", ex),
                    "Re-link Failed",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
            End If
        Finally
            button.IsEnabled = True
        End Try

        ' A cancelled OneDrive sign-in triggers a silent list reload. Other failures only show the
        ' error.
        If isUserCancellation Then
            Await RefreshOneDriveUiAfterDelay()
            Return
        End If

    End Sub

    ''' <summary>
    ''' Removes a Google account only after the user confirms. The token is revoked before the
    ''' repository entry is deleted.
    ''' </summary>
    Private Async Sub GoogleAccountUnlinkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button Is Nothing Then Return

        ' Get the account ID from the Tag
        Dim accountId As String = TryCast(button.Tag, String)

        If String.IsNullOrWhiteSpace(accountId) Then
            MessageBox.Show("Could not determine which Google account to remove.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim account = _cloudAccountRepository.GetAccountById(accountId)
        If account Is Nothing Then
            MessageBox.Show("The selected Google account could not be found.", "Account Missing", MessageBoxButton.OK, MessageBoxImage.Warning)
            Await RefreshGoogleUiAfterDelay()
            Return
        End If

        Dim accountDisplayName As String = "Google Drive"
        If Not String.IsNullOrWhiteSpace(account.Email) Then
            accountDisplayName = $"Google Drive ({account.Email})"
        End If

        If ConfirmUnlink(accountDisplayName) = MessageBoxResult.Yes Then
            Try
                ' RevokeToken runs synchronously. If it throws, DeleteAccount is skipped and the
                ' account stays in the repository and on screen.
                GoogleAuthHelper.RevokeToken(account)
                _cloudAccountRepository.DeleteAccount(account.AccountId)
                Await RefreshGoogleUiAfterDelay()
                MessageBox.Show("Google account has been removed successfully.", "Account Removed", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                ' No list reload on error, so the row stays as it was before the attempt.
                MessageBox.Show("Error removing Google account: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Google removal, but sign-out is awaited and this button is never disabled, so
    ''' repeat clicks during sign-out are not blocked.
    ''' </summary>
    Private Async Sub OneDriveAccountUnlinkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button Is Nothing Then Return

        ' Get the account ID from the Tag
        Dim accountId As String = TryCast(button.Tag, String)

        If String.IsNullOrWhiteSpace(accountId) Then
            MessageBox.Show("Could not determine which OneDrive account to remove.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim account = _cloudAccountRepository.GetAccountById(accountId)
        If account Is Nothing Then
            MessageBox.Show("The selected OneDrive account could not be found.", "Account Missing", MessageBoxButton.OK, MessageBoxImage.Warning)
            Await RefreshOneDriveUiAfterDelay()
            Return
        End If

        Dim accountDisplayName As String = "Microsoft OneDrive"
        If Not String.IsNullOrWhiteSpace(account.Email) Then
            accountDisplayName = $"Microsoft OneDrive ({account.Email})"
        End If

        If ConfirmUnlink(accountDisplayName) = MessageBoxResult.Yes Then
            Try
                ' The repository entry is deleted only after SignOutAsync completes without
                ' throwing.
                Await OneDriveOAuthHelper.SignOutAsync(account)
                _cloudAccountRepository.DeleteAccount(account.AccountId)
                Await RefreshOneDriveUiAfterDelay()
                MessageBox.Show("OneDrive account has been removed successfully.", "Account Removed", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Error removing OneDrive account: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw Yes/No result, and callers proceed only on Yes. The text steers the user
    ''' toward re-linking, because removal breaks the jobs assigned to the account.
    ''' </summary>
    Private Function ConfirmUnlink(accountDisplayName As String) As MessageBoxResult
        Dim message = $"Are you sure you want to remove your {accountDisplayName} account?" & Environment.NewLine &
                      Environment.NewLine &
                      "Removing this account will break existing backup jobs assigned to this account." & Environment.NewLine &
                      "To keep existing backup jobs working, use 'Re-link Account' instead of removing the account."

        Return MessageBox.Show(
            message,
            "Remove Account",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning)
    End Function

    ''' <summary>
    ''' The wait runs before the reload. UpdateGoogleStatus is Async Sub, so this Task completes
    ''' once that method reaches its first await, and the list may still be loading when the
    ''' caller's message box opens.
    ''' </summary>
    Private Async Function RefreshGoogleUiAfterDelay() As Task
        Await Task.Delay(150)
        UpdateGoogleStatus()
    End Function

    ''' <summary>
    ''' Same delayed reload for the OneDrive list, with the same early completion.
    ''' </summary>
    Private Async Function RefreshOneDriveUiAfterDelay() As Task
        Await Task.Delay(150)
        UpdateOneDriveStatus()
    End Function

    ''' <summary>
    ''' Links an additional Google account without touching any that are already linked.
    ''' </summary>
    Private Async Sub BtnLinkGoogleAccount_Click(sender As Object, e As RoutedEventArgs)
        BtnLinkGoogleAccount.IsEnabled = False

        Dim isUserCancellation As Boolean = False

        Try
            ' Do NOT unlink existing account — just link a new one
            Dim linkedAccount = Await GoogleAuthHelper.EnsureAuthenticatedAccountAsync(
                _pipeClient,
                _cloudAccountRepository,
                String.Empty,
                Nothing)

            ' A missing result or a blank AccountId is turned into an exception, so it takes the
            ' same catch path as an OAuth failure.
            If linkedAccount Is Nothing OrElse String.IsNullOrWhiteSpace(linkedAccount.AccountId) Then
                Throw New Exception("The selected Google account could not be verified.")
            End If

            Await RefreshGoogleUiAfterDelay()

            ' The email is read back from the repository entry rather than the returned object. It
            ' falls back to "Google Drive account" if the entry or its email is missing.
            Dim persistedAccount = _cloudAccountRepository.GetAccountById(linkedAccount.AccountId)
            Dim displayedEmail As String = If(persistedAccount IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(persistedAccount.Email),
                                              persistedAccount.Email,
                                              "Google Drive account")

            MessageBox.Show(
                $"Successfully linked Google account: {displayedEmail}",
                "Account Linked",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        Catch ex As Exception
            ' Cancellation is silent apart from a list reload after Finally. Any other error shows
            ' the friendly failure text for "account linking".
            If OAuthFlowCoordinator.IsUserCancellation(ex) Then
                isUserCancellation = True
            Else
                MessageBox.Show(
                    OAuthFlowCoordinator.GetUserFriendlyFailureMessage("Google Drive", "account linking", ex),
                    "Link Failed",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
            End If
        Finally
            BtnLinkGoogleAccount.IsEnabled = True
        End Try

        If isUserCancellation Then
            Await RefreshGoogleUiAfterDelay()
            Return
        End If

    End Sub

    ''' <summary>
    ''' Links an additional OneDrive account, leaving existing sign-ins in place.
    ''' </summary>
    Private Async Sub BtnLinkOneDriveAccount_Click(sender As Object, e As RoutedEventArgs)
        BtnLinkOneDriveAccount.IsEnabled = False

        Dim isUserCancellation As Boolean = False

        Try
            ' Do NOT sign out existing account — just link a new one
            Dim linkedAccount = Await OneDriveOAuthHelper.LinkNewAccountAsync()

            Await RefreshOneDriveUiAfterDelay()

            Dim displayedEmail As String = If(linkedAccount IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(linkedAccount.Email),
                                          linkedAccount.Email,
                                          "Microsoft OneDrive account")

            MessageBox.Show(
                $"Successfully linked OneDrive account: {displayedEmail}",
                "Account Linked",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        Catch ex As Exception
            If OAuthFlowCoordinator.IsUserCancellation(ex) Then
                isUserCancellation = True
            Else
                MessageBox.Show(
                    OAuthFlowCoordinator.GetUserFriendlyFailureMessage("Microsoft OneDrive", "account linking", ex),
                    "Link Failed",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
            End If
        Finally
            ' Re-enabled on every exit from the Try, before any cancellation reload.
            BtnLinkOneDriveAccount.IsEnabled = True
        End Try

        If isUserCancellation Then
            Await RefreshOneDriveUiAfterDelay()
            Return
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the Google list from the repository. Accounts are checked one at a time, so the
    ''' list appears only after every token check and email fetch has finished.
    ''' </summary>
    Private Async Sub UpdateGoogleStatus()
        Try
            Dim activeAccounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.GoogleDrive)
            ' A Nothing result counts as zero, so the badge reads "0 linked" and the empty state
            ' is shown.
            Dim linkedAccountCount = If(activeAccounts Is Nothing, 0, activeAccounts.Count)

            txtGoogleCountBadge.Text = $"{linkedAccountCount} linked"

            If activeAccounts Is Nothing OrElse activeAccounts.Count = 0 Then
                GoogleAccountsItemsControl.ItemsSource = Nothing
                GoogleEmptyStatePanel.Visibility = Visibility.Visible
                txtGoogleSummary.Text = "No Google Drive accounts linked yet."
                Return
            End If

            GoogleEmptyStatePanel.Visibility = Visibility.Collapsed
            txtGoogleSummary.Text = $"{activeAccounts.Count} Google account(s) ready for backup jobs."

            Dim viewModels As New List(Of GoogleAccountViewModel)()

            ' Each account costs up to two awaited calls: a token check, plus an email fetch only
            ' when the token is valid.
            For Each account In activeAccounts
                Dim isConnected As Boolean
                Try
                    ' A throwing token check is treated as expired, so one failing account still
                    ' gets a row instead of aborting the whole list.
                    isConnected = Await GoogleAuthHelper.IsTokenValidAsync(account)
                Catch
                    isConnected = False
                End Try

                ' The displayed email is chosen in this order: the fetched email, then the stored
                ' email, then a generic label. For example, an expired account with a stored email
                ' shows that email with the expired status, and a connected account with both
                ' emails blank shows "Google Drive Account".
                Dim displayedEmail As String = account.Email

                ' Try to fetch email on-demand
                If isConnected Then
                    Try
                        Dim fetchedEmail As String = Await GoogleAuthHelper.GetEmailAsync(account)
                        If Not String.IsNullOrWhiteSpace(fetchedEmail) Then
                            displayedEmail = fetchedEmail
                        End If
                    Catch
                        ' Silently ignore
                    End Try
                End If

                If String.IsNullOrWhiteSpace(displayedEmail) Then
                    displayedEmail = "Google Drive Account"
                End If

                viewModels.Add(New GoogleAccountViewModel With {
                    .AccountId = account.AccountId,
                    .Email = displayedEmail,
                    .IsExpired = Not isConnected,
                    .StatusText = If(isConnected, "Connected", "Expired - Re-link Required"),
                    .StatusBrush = If(isConnected, CType(FindResource("BrandGreenBrush"), Brush), New SolidColorBrush(Color.FromRgb(85, 85, 85)))
                })
            Next

            ' Assigned once after the loop, so the ItemsControl never shows a partial list.
            GoogleAccountsItemsControl.ItemsSource = viewModels
        Catch ex As Exception
            ' Any failure outside the per-account catches hides all rows and sets the badge to "0
            ' linked", even when accounts exist.
            GoogleAccountsItemsControl.ItemsSource = Nothing
            GoogleEmptyStatePanel.Visibility = Visibility.Visible
            txtGoogleSummary.Text = "Google account status unavailable."
            txtGoogleCountBadge.Text = "0 linked"
        End Try
    End Sub

    ''' <summary>
    ''' Same rebuild for OneDrive accounts, using the OneDrive helper for token checks and email
    ''' lookups.
    ''' </summary>
    Private Async Sub UpdateOneDriveStatus()
        Try
            Dim activeAccounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.OneDrive)
            ' A Nothing result from the repository is counted as zero linked accounts.
            Dim linkedAccountCount = If(activeAccounts Is Nothing, 0, activeAccounts.Count)

            txtOneDriveCountBadge.Text = $"{linkedAccountCount} linked"

            If activeAccounts Is Nothing OrElse activeAccounts.Count = 0 Then
                OneDriveAccountsItemsControl.ItemsSource = Nothing
                OneDriveEmptyStatePanel.Visibility = Visibility.Visible
                txtOneDriveSummary.Text = "No OneDrive accounts linked yet."
                Return
            End If

            OneDriveEmptyStatePanel.Visibility = Visibility.Collapsed
            txtOneDriveSummary.Text = $"{activeAccounts.Count} OneDrive account(s) ready for backup jobs."

            Dim viewModels As New List(Of OneDriveAccountViewModel)()

            For Each account In activeAccounts
                Dim isConnected As Boolean
                Try
                    ' A token check that throws marks the account as expired rather than stopping
                    ' the loop.
                    isConnected = Await OneDriveOAuthHelper.IsTokenValidAsync(account)
                Catch
                    isConnected = False
                End Try

                ' The fallback order is the fetched email, then the stored email, then "Microsoft
                ' OneDrive Account".
                Dim displayedEmail As String = account.Email

                ' Try to fetch email on-demand
                If isConnected Then
                    Try
                        Dim fetchedEmail As String = Await OneDriveOAuthHelper.GetEmailAsync(account)
                        If Not String.IsNullOrWhiteSpace(fetchedEmail) Then
                            displayedEmail = fetchedEmail
                        End If
                    Catch
                        ' Silently ignore
                    End Try
                End If

                If String.IsNullOrWhiteSpace(displayedEmail) Then
                    displayedEmail = "Microsoft OneDrive Account"
                End If

                viewModels.Add(New OneDriveAccountViewModel With {
                    .AccountId = account.AccountId,
                    .Email = displayedEmail,
                    .IsExpired = Not isConnected,
                    .StatusText = If(isConnected, "Connected", "Expired - Re-link Required"),
                    .StatusBrush = If(isConnected, CType(FindResource("BrandGreenBrush"), Brush), New SolidColorBrush(Color.FromRgb(85, 85, 85)))
                })
            Next

            OneDriveAccountsItemsControl.ItemsSource = viewModels
        Catch ex As Exception
            ' Falls back to the empty state with a "0 linked" badge whenever the rebuild throws
            ' outside the per-account catches.
            OneDriveAccountsItemsControl.ItemsSource = Nothing
            OneDriveEmptyStatePanel.Visibility = Visibility.Visible
            txtOneDriveSummary.Text = "OneDrive account status unavailable."
            txtOneDriveCountBadge.Text = "0 linked"
        End Try
    End Sub

End Class
