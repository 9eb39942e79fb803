' Makes sure a OneDrive or Google Drive account is ready, then lists or creates destination
' folders through the backup pipe client. Methods that take a current account id run the provider
' readiness checks first. Methods that take a prepared account id assume that step has already run
' and only validate their arguments. Readiness returns the account id to use from then on; for
' Google it can differ from the id passed in. Folder lists are cleaned and sorted by name, and a
' create call that returns no folder id becomes an exception.
Imports ElbeVex.Core

Public Class CloudDestinationWorkflowService

    ''' <summary>
    ''' Does all remote work: listing, creating, and refreshing the service-side OneDrive token.
    ''' </summary>
    Private ReadOnly _pipeClient As BackupPipeClient
    ''' <summary>
    ''' Used only by the readiness checks to look up and validate stored account records.
    ''' </summary>
    Private ReadOnly _cloudAccountRepository As CloudAccountRepository

    ''' <summary>
    ''' Both dependencies are required, so every later method can use the fields without null
    ''' checks.
    ''' </summary>
    Public Sub New(pipeClient As BackupPipeClient, cloudAccountRepository As CloudAccountRepository)
        If pipeClient Is Nothing Then Throw New ArgumentNullException(NameOf(pipeClient))
        If cloudAccountRepository Is Nothing Then Throw New ArgumentNullException(NameOf(cloudAccountRepository))

        _pipeClient = pipeClient
        _cloudAccountRepository = cloudAccountRepository
    End Sub

    ''' <summary>
    ''' Runs no readiness check, so the caller must pass an id already returned by a readiness step.
    ''' A blank parent is rejected here; root listing goes through GetGoogleRootFoldersAsync
    ''' instead.
    ''' </summary>
    Public Async Function GetGoogleChildFoldersAsync(preparedCloudAccountId As String, parentFolderId As String) As Task(Of List(Of CloudFolder))
        If String.IsNullOrWhiteSpace(preparedCloudAccountId) Then
            Throw New ArgumentException("Prepared cloud account id is required.", NameOf(preparedCloudAccountId))
        End If

        If String.IsNullOrWhiteSpace(parentFolderId) Then
            Throw New ArgumentException("Parent folder id is required.", NameOf(parentFolderId))
        End If

        ' ConfigureAwait(True) resumes on the captured context, such as the UI thread, so callers
        ' can touch UI state after awaiting.
        Dim folders As List(Of CloudFolder) = Await _pipeClient.ListGoogleFoldersAsync(preparedCloudAccountId, parentFolderId).ConfigureAwait(True)

        ' A null list becomes empty, and entries that are null or have a blank Id are dropped. The
        ' rest are ordered by Name. For example, [Zeta/a, Nothing, Alpha/"", Beta/b] gives [Beta,
        ' Zeta], and null names sort first.
        Return If(folders, New List(Of CloudFolder)()).
        Where(Function(f) f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.Id)).
        OrderBy(Function(f) f.Name).
        ToList()
    End Function

    ''' <summary>
    ''' Unlike the child listing, parentFolderId is not validated and is forwarded as given,
    ''' including null or blank.
    ''' </summary>
    Public Async Function CreateGoogleFolderInParentAsync(preparedCloudAccountId As String, parentFolderId As String, folderName As String) As Task(Of CloudFolder)
        If String.IsNullOrWhiteSpace(preparedCloudAccountId) Then
            Throw New ArgumentException("Prepared cloud account id is required.", NameOf(preparedCloudAccountId))
        End If

        If String.IsNullOrWhiteSpace(folderName) Then
            Throw New ArgumentException("Folder name is required.", NameOf(folderName))
        End If

        Dim folder As CloudFolder = Await _pipeClient.CreateGoogleFolderInParentAsync(
        preparedCloudAccountId,
        parentFolderId,
        folderName).ConfigureAwait(True)

        ' A null result and a folder without an id are both treated as failure.
        If folder Is Nothing OrElse String.IsNullOrWhiteSpace(folder.Id) Then
            Throw New Exception("The folder could not be created. Please check your Google Drive permissions.")
        End If

        Return folder
    End Function

    ''' <summary>
    ''' Checks run in this order: id present, record exists, provider is OneDrive, account active.
    ''' The first failure throws a user-facing message.
    ''' </summary>
    Private Async Function EnsureOneDriveReadyAsync(currentCloudAccountId As String) As Task(Of String)
        If String.IsNullOrWhiteSpace(currentCloudAccountId) Then
            Throw New Exception("Please select a OneDrive account or link a new one.")
        End If

        Dim account As CloudAccount = _cloudAccountRepository.GetAccountById(currentCloudAccountId)
        If account Is Nothing Then
            Throw New Exception("The selected OneDrive account could not be found.")
        End If

        If account.ProviderType <> ProviderType.OneDrive Then
            Throw New Exception("The selected cloud account is not a OneDrive account.")
        End If

        If Not account.IsActive Then
            Throw New Exception("The selected OneDrive account is inactive.")
        End If

        ' The interactive local sign-in runs only when the locally held token is judged invalid.
        Dim isValid As Boolean = Await OneDriveOAuthHelper.IsTokenValidAsync(account).ConfigureAwait(True)
        If Not isValid Then
            Dim loginSuccess As Boolean = Await OneDriveOAuthHelper.LoginLocallyAsync(account).ConfigureAwait(True)
            If Not loginSuccess Then
                Throw New Exception("Unable to complete the Microsoft OneDrive sign-in flow. Please try again.")
            End If
        End If

        ' The service-side refresh runs even when the local token was already valid, so the
        ' service holds a usable session before any pipe call.
        Dim refreshSuccess As Boolean = Await _pipeClient.RefreshOneDriveTokenAsync(currentCloudAccountId).ConfigureAwait(True)
        If Not refreshSuccess Then
            Throw New Exception("Unable to refresh the OneDrive session in the service.")
        End If

        ' The id is returned unchanged; OneDrive readiness never substitutes a different account.
        Return currentCloudAccountId
    End Function

    ''' <summary>
    ''' Authentication is delegated to GoogleAuthHelper. The callback lets it ask the caller for a
    ''' possibly different account id after the linked accounts change.
    ''' </summary>
    Private Async Function EnsureGoogleReadyAsync(currentCloudAccountId As String, onGoogleAccountsMayHaveChanged As Func(Of String)) As Task(Of String)
        If String.IsNullOrWhiteSpace(currentCloudAccountId) Then
            Throw New Exception("Please select a Google account or link a new one.")
        End If

        Dim account As CloudAccount = Await GoogleAuthHelper.EnsureAuthenticatedAccountAsync(
        _pipeClient,
        _cloudAccountRepository,
        currentCloudAccountId,
        Function()
            ' With no caller callback, the helper is always given the original id.
            If onGoogleAccountsMayHaveChanged Is Nothing Then
                Return currentCloudAccountId
            End If

            Dim updatedId As String = onGoogleAccountsMayHaveChanged()
            ' A blank id from the caller also falls back to the original, so the helper never
            ' receives an empty id from this lambda.
            If String.IsNullOrWhiteSpace(updatedId) Then
                Return currentCloudAccountId
            End If

            Return updatedId
        End Function).ConfigureAwait(True)

        ' The helper's account is the source of truth, so its AccountId is returned even if it
        ' differs from currentCloudAccountId.
        If account Is Nothing OrElse String.IsNullOrWhiteSpace(account.AccountId) Then
            Throw New Exception("The selected Google account could not be verified.")
        End If

        Return account.AccountId
    End Function


    ''' <summary>
    ''' Selects the provider's readiness path and wraps the resulting account id. The returned id is
    ''' what the "prepared" methods expect.
    ''' </summary>
    Public Async Function EnsureProviderReadyAsync(provider As ProviderType, currentCloudAccountId As String, onGoogleAccountsMayHaveChanged As Func(Of String)) As Task(Of CloudProviderPreparationResult)
        Select Case provider
            Case ProviderType.OneDrive
                Dim readyAccountId As String = Await EnsureOneDriveReadyAsync(currentCloudAccountId).ConfigureAwait(True)
                Return New CloudProviderPreparationResult() With {
                .Provider = ProviderType.OneDrive,
                .CloudAccountId = readyAccountId
            }

            Case ProviderType.GoogleDrive
                Dim readyAccountId As String = Await EnsureGoogleReadyAsync(currentCloudAccountId, onGoogleAccountsMayHaveChanged).ConfigureAwait(True)
                Return New CloudProviderPreparationResult() With {
                .Provider = ProviderType.GoogleDrive,
                .CloudAccountId = readyAccountId
            }

            ' Any provider other than OneDrive or Google Drive is rejected before any account work
            ' is done.
            Case Else
                Throw New InvalidOperationException("CloudDestinationWorkflowService only supports cloud providers.")
        End Select
    End Function

    ''' <summary>
    ''' The provider is checked before the arguments, so a non-cloud provider gets
    ''' InvalidOperationException even when the other arguments are blank.
    ''' </summary>
    Public Async Function CreateDestinationFolderForPreparedProviderAsync(provider As ProviderType, folderName As String, preparedCloudAccountId As String) As Task(Of CloudDestinationWorkflowResult)
        If provider <> ProviderType.OneDrive AndAlso provider <> ProviderType.GoogleDrive Then
            Throw New InvalidOperationException("CloudDestinationWorkflowService only supports cloud providers.")
        End If

        If String.IsNullOrWhiteSpace(folderName) Then
            Throw New ArgumentException("Folder name is required.", NameOf(folderName))
        End If

        If String.IsNullOrWhiteSpace(preparedCloudAccountId) Then
            Throw New ArgumentException("Prepared cloud account id is required.", NameOf(preparedCloudAccountId))
        End If

        ' No parent is passed, unlike the *InParent methods; where the folder is placed is left to
        ' the pipe client's generic create.
        Dim folder As CloudFolder = Await _pipeClient.CreateCloudFolderAsync(
        provider,
        folderName,
        preparedCloudAccountId
    ).ConfigureAwait(True)

        If folder Is Nothing OrElse String.IsNullOrWhiteSpace(folder.Id) Then
            Throw New Exception("The folder could not be created. Please check your cloud permissions.")
        End If

        ' The result pairs the folder with the account id it was created under, so later steps use
        ' the same account.
        Return New CloudDestinationWorkflowResult() With {
        .Provider = provider,
        .CloudAccountId = preparedCloudAccountId,
        .Folder = folder
    }
    End Function

    ''' <summary>
    ''' Combines readiness and creation in one call. A readiness failure throws before any folder is
    ''' created.
    ''' </summary>
    Public Async Function CreateDestinationFolderAsync(provider As ProviderType, folderName As String, currentCloudAccountId As String, onGoogleAccountsMayHaveChanged As Func(Of String)) As Task(Of CloudDestinationWorkflowResult)
        Dim prepared As CloudProviderPreparationResult = Await EnsureProviderReadyAsync(
        provider,
        currentCloudAccountId,
        onGoogleAccountsMayHaveChanged).ConfigureAwait(True)

        ' Uses prepared.CloudAccountId rather than currentCloudAccountId, so a Google account id
        ' replaced during authentication carries through to creation.
        Return Await CreateDestinationFolderForPreparedProviderAsync(
        provider,
        folderName,
        prepared.CloudAccountId).ConfigureAwait(True)
    End Function

    ''' <summary>
    ''' Runs the full OneDrive readiness check first, so this method can trigger an interactive
    ''' sign-in.
    ''' </summary>
    Public Async Function GetOneDriveRootFoldersAsync(currentCloudAccountId As String) As Task(Of List(Of CloudFolder))
        Dim preparedCloudAccountId As String = Await EnsureOneDriveReadyAsync(currentCloudAccountId).ConfigureAwait(True)

        ' Passing Nothing as the parent asks for the top level. The child listing rejects a blank
        ' parent so the two cases stay separate.
        Dim folders As List(Of CloudFolder) = Await _pipeClient.ListOneDriveFoldersAsync(
        preparedCloudAccountId,
        Nothing).ConfigureAwait(True)

        Return If(folders, New List(Of CloudFolder)()).
        Where(Function(f) f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.Id)).
        OrderBy(Function(f) f.Name).
        ToList()
    End Function


    ''' <summary>
    ''' The OneDrive counterpart of the Google child listing: no readiness check, and the same
    ''' validation, filtering and name ordering.
    ''' </summary>
    Public Async Function GetOneDriveChildFoldersAsync(preparedCloudAccountId As String, parentFolderId As String) As Task(Of List(Of CloudFolder))
        If String.IsNullOrWhiteSpace(preparedCloudAccountId) Then
            Throw New ArgumentException("Prepared cloud account id is required.", NameOf(preparedCloudAccountId))
        End If

        If String.IsNullOrWhiteSpace(parentFolderId) Then
            Throw New ArgumentException("Parent folder id is required.", NameOf(parentFolderId))
        End If

        Dim folders As List(Of CloudFolder) = Await _pipeClient.ListOneDriveFoldersAsync(preparedCloudAccountId, parentFolderId).ConfigureAwait(True)

        Return If(folders, New List(Of CloudFolder)()).
        Where(Function(f) f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.Id)).
        OrderBy(Function(f) f.Name).
        ToList()
    End Function

    ''' <summary>
    ''' As with the Google version, parentFolderId is not validated and is passed through as given.
    ''' </summary>
    Public Async Function CreateOneDriveFolderInParentAsync(preparedCloudAccountId As String, parentFolderId As String, folderName As String) As Task(Of CloudFolder)
        If String.IsNullOrWhiteSpace(preparedCloudAccountId) Then
            Throw New ArgumentException("Prepared cloud account id is required.", NameOf(preparedCloudAccountId))
        End If

        If String.IsNullOrWhiteSpace(folderName) Then
            Throw New ArgumentException("Folder name is required.", NameOf(folderName))
        End If

        Dim folder As CloudFolder = Await _pipeClient.CreateOneDriveFolderInParentAsync(preparedCloudAccountId, parentFolderId, folderName).ConfigureAwait(True)

        ' The failure message names OneDrive permissions, while the generic create names cloud
        ' permissions.
        If folder Is Nothing OrElse String.IsNullOrWhiteSpace(folder.Id) Then
            Throw New Exception("The folder could not be created. Please check your OneDrive permissions.")
        End If

        Return folder
    End Function


    ''' <summary>
    ''' Passes Nothing as the callback, so if the helper asks for an updated id it gets
    ''' currentCloudAccountId back.
    ''' </summary>
    Public Async Function GetGoogleRootFoldersAsync(currentCloudAccountId As String) As Task(Of List(Of CloudFolder))
        Dim preparedCloudAccountId As String = Await EnsureGoogleReadyAsync(currentCloudAccountId, Nothing).ConfigureAwait(True)

        Dim folders As List(Of CloudFolder) = Await _pipeClient.ListGoogleFoldersAsync(
        preparedCloudAccountId,
        Nothing).ConfigureAwait(True)

        ' The same cleanup as the other listings: a null list becomes empty, id-less entries are
        ' dropped, and the rest are ordered by Name.
        Return If(folders, New List(Of CloudFolder)()).
        Where(Function(f) f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.Id)).
        OrderBy(Function(f) f.Name).
        ToList()
    End Function


End Class
