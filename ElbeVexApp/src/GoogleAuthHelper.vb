Imports System.IO
Imports System.Net
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports ElbeVex.Core
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Auth.OAuth2.Flows
Imports Google.Apis.Auth.OAuth2.Responses
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services
Imports Google.Apis.Util.Store

Partial Public Class GoogleAuthHelper

    ''' <summary>
    ''' Passed to the Drive client initializer in GetEmailAsync, where it names the calling
    ''' application on the request.
    ''' </summary>
    Private Const ApplicationName As String = "ElbeVex"
    ''' <summary>
    ''' Handed to OAuthFlowCoordinator.BeginGoogleLoopbackAttempt, whose attempt token ends the
    ''' loopback wait in GetAuthCodeAsync when it is cancelled.
    ''' </summary>
    Private Shared ReadOnly AuthTimeout As TimeSpan = TimeSpan.FromMinutes(2)

    ''' <summary>
    ''' A new array is built on each read and fed to CreateFlow, so every flow created here asks for
    ''' the same three scopes.
    ''' </summary>
    Private Shared ReadOnly Property Scopes As String()
        Get
            Return New String() {
            DriveService.Scope.DriveFile,
            DriveService.Scope.DriveAppdata,
            "https://www.googleapis.com/auth/userinfo.email"
        }
        End Get
    End Property

    ''' <summary>
    ''' Machine-wide folder under CommonApplicationData rather than a per-user profile, so every
    ''' Windows user shares it; each account keeps its own subfolder named by TokenFolderName.
    ''' </summary>
    Private Shared ReadOnly Property TokenRootPath As String
        Get
            Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "ElbeVex", "GoogleTokens")
        End Get
    End Property

    ''' <summary>
    ''' Creation is idempotent and failures are only written to debug output, so callers carry on
    ''' even when the folder could not be made; a later FileDataStore access is where such a failure
    ''' would surface.
    ''' </summary>
    Public Shared Sub EnsureTokenRootExists()
        Try
            If Not Directory.Exists(TokenRootPath) Then
                Directory.CreateDirectory(TokenRootPath)
            End If

            ' The access rule is applied on every call, not only when the folder is first created.
            EnsureFolderPermissions(TokenRootPath)
        Catch ex As Exception
            Debug.WriteLine($"[GoogleAuthHelper] Token root creation/permission error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Validates the account, makes sure the root exists with its permissions, then creates and
    ''' permissions the account subfolder; the path is returned even if creation or permissioning
    ''' failed, because those errors are swallowed.
    ''' </summary>
    Public Shared Function EnsureAccountTokenFolder(account As CloudAccount) As String
        If account Is Nothing Then Throw New ArgumentNullException(NameOf(account))
        If String.IsNullOrWhiteSpace(account.TokenFolderName) Then
            Throw New InvalidOperationException("Cloud account TokenFolderName is missing.")
        End If

        ' The root is prepared separately so it receives its own access rule; CreateDirectory on
        ' the subfolder alone would create the root without it.
        EnsureTokenRootExists()

        ' RevokeToken, IsTokenValidAsync and GetEmailAsync build this same
        ' root-plus-TokenFolderName path themselves without creating anything.
        Dim tokenPath = Path.Combine(TokenRootPath, account.TokenFolderName)

        Try
            If Not Directory.Exists(tokenPath) Then
                Directory.CreateDirectory(tokenPath)
            End If

            EnsureFolderPermissions(tokenPath)
        Catch ex As Exception
            Debug.WriteLine($"[GoogleAuthHelper] Account token folder creation/permission error: {ex.Message}")
        End Try

        Return tokenPath
    End Function

    ''' <summary>
    ''' Creates and permissions the folder as a side effect; CreateFlow is its only caller, so
    ''' building a flow always touches the file system.
    ''' </summary>
    Private Shared Function GetTokenPath(account As CloudAccount) As String
        Return EnsureAccountTokenFolder(account)
    End Function

    ''' <summary>
    ''' Adds an Allow Modify rule for the built-in Users group; the inheritance flags make the rule
    ''' apply to files and subfolders created later, such as the token files FileDataStore writes.
    ''' </summary>
    Private Shared Sub EnsureFolderPermissions(path As String)
        Try
            Dim dInfo As New DirectoryInfo(path)
            Dim security As DirectorySecurity = dInfo.GetAccessControl()
            Dim usersSid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)

            ' Grant Modify rights to Users so any account can write tokens
            Dim addAccessRule As New FileSystemAccessRule(usersSid,
                                                      FileSystemRights.Modify,
                                                      InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit,
                                                      PropagationFlags.None,
                                                      AccessControlType.Allow)

            ' AddAccessRule only changes the in-memory security object; SetAccessControl is what
            ' writes it back to the directory.
            security.AddAccessRule(addAccessRule)
            dInfo.SetAccessControl(security)
        Catch ex As Exception
            Debug.WriteLine($"[GoogleAuthHelper] Permission Assignment Failed for '{path}': {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Only deletes the account's local token folder and everything in it; no call to Google is
    ''' made, so the grant itself stays on the Google side.
    ''' </summary>
    Public Shared Sub RevokeToken(account As CloudAccount)
        If account Is Nothing Then Throw New ArgumentNullException(NameOf(account))

        Try
            Dim tokenPath = Path.Combine(TokenRootPath, account.TokenFolderName)

            If Directory.Exists(tokenPath) Then
                Directory.Delete(tokenPath, recursive:=True)
            End If
        Catch ex As Exception
            ' Any failure is rethrown as a general exception naming the account; only the original
            ' message is carried over, not the original exception.
            Throw New Exception($"Failed to revoke Google token for account '{account.AccountId}': {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the encrypted client-secret resource embedded in the assembly that holds
    ''' EncryptionHelper and returns the decrypted bytes as a new stream, which the caller must
    ''' dispose.
    ''' </summary>
    Private Shared Function GetDecryptedSecretStream() As Stream
        Dim coreAsm = GetType(EncryptionHelper).Assembly
        Dim resourceName = "ElbeVex.Core.client_secret.bin"

        Using resStream = coreAsm.GetManifestResourceStream(resourceName)
            If resStream Is Nothing Then
                Throw New FileNotFoundException("Resource not found in Core assembly.")
            End If

            ' VB array bounds are upper indices, so Length - 1 gives exactly Length bytes; a
            ' 300-byte resource yields indices 0 through 299.
            Dim encryptedBytes = New Byte(CInt(resStream.Length - 1)) {}
            Dim offset = 0

            ' Read may return fewer bytes than asked for, so it loops until the buffer is full or
            ' the stream reports end with 0.
            While offset < encryptedBytes.Length
                Dim readBytes = resStream.Read(encryptedBytes, offset, encryptedBytes.Length - offset)
                If readBytes = 0 Then Exit While
                offset += readBytes
            End While

            Dim decryptedBytes = EncryptionHelper.Decrypt(encryptedBytes)

            ' The MemoryStream wraps its own byte array, so it stays usable after the Using block
            ' disposes the resource stream.
            Return New MemoryStream(decryptedBytes)
        End Using
    End Function

    ''' <summary>
    ''' The FileDataStore is opened with fullPath True, so the account folder path is used as given;
    ''' tokens in it are keyed by the CredentialKey passed to the flow's load and refresh calls.
    ''' </summary>
    Private Shared Function CreateFlow(account As CloudAccount, secrets As ClientSecrets) As GoogleAuthorizationCodeFlow
        Return New GoogleAuthorizationCodeFlow(New GoogleAuthorizationCodeFlow.Initializer With {
            .ClientSecrets = secrets,
            .Scopes = Scopes,
            .DataStore = New FileDataStore(GetTokenPath(account), True)
        })
    End Function

    ''' <summary>
    ''' Returns the selected account at once if its local token is valid; otherwise it gets a
    ''' sign-in URL from the service over the pipe, captures the browser's code, submits it back,
    ''' and then resolves which account to return.
    ''' </summary>
    Public Shared Async Function EnsureAuthenticatedAccountAsync(
    pipeClient As BackupPipeClient,
    cloudAccountRepository As CloudAccountRepository,
    selectedAccountId As String,
    Optional preferredAccountResolver As Func(Of String) = Nothing
) As Task(Of CloudAccount)

        If pipeClient Is Nothing Then Throw New ArgumentNullException(NameOf(pipeClient))
        If cloudAccountRepository Is Nothing Then Throw New ArgumentNullException(NameOf(cloudAccountRepository))

        Dim selectedAccount As CloudAccount = Nothing
        If Not String.IsNullOrWhiteSpace(selectedAccountId) Then
            selectedAccount = cloudAccountRepository.GetAccountById(selectedAccountId)
        End If

        Dim selectedAccountIsValid As Boolean = False

        If selectedAccount IsNot Nothing Then
            ' A missing or unknown selectedAccountId leaves selectedAccount Nothing, which forces
            ' the sign-in branch.
            selectedAccountIsValid = Await IsTokenValidAsync(selectedAccount)
        End If

        If Not selectedAccountIsValid Then
            Dim authUrl As String = Await pipeClient.GetCloudAuthUrlAsync(ProviderType.GoogleDrive)
            If String.IsNullOrWhiteSpace(authUrl) Then
                Throw New Exception("Could not retrieve Google Auth URL. Please ensure the Elite Backup Service is running.")
            End If

            Dim authCode As String = Await GetAuthCodeAsync(authUrl)
            If String.IsNullOrWhiteSpace(authCode) Then
                Throw New Exception("Google sign-in did not return an authorization code. Please try again.")
            End If

            ' The service exchanges the code and stores the token itself; this side only learns
            ' whether that succeeded.
            Dim isAuthenticated As Boolean = Await pipeClient.SubmitCloudAuthCodeAsync(ProviderType.GoogleDrive, authCode)
            If Not isAuthenticated Then
                Throw New Exception("The service failed to validate the Google token.")
            End If

            ' After sign-in, the resolver's id wins when it finds an account; if it is empty or
            ' unknown, the earlier selected account is kept when there was one.
            Dim preferredAccountId As String = String.Empty

            If preferredAccountResolver IsNot Nothing Then
                preferredAccountId = preferredAccountResolver.Invoke()
            End If

            If Not String.IsNullOrWhiteSpace(preferredAccountId) Then
                selectedAccount = cloudAccountRepository.GetAccountById(preferredAccountId)
            End If

            ' Falls back to the last active Google Drive account in repository order; for accounts
            ' [A, B, C], C is returned.
            If selectedAccount Is Nothing Then
                Dim googleAccounts = cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.GoogleDrive)

                If googleAccounts IsNot Nothing AndAlso googleAccounts.Count > 0 Then
                    selectedAccount = googleAccounts.LastOrDefault()
                End If
            End If
        End If

        ' Reached with Nothing when no account was selected, no preferred id matched and no active
        ' Google Drive account exists.
        If selectedAccount Is Nothing Then
            Throw New Exception("No Google account is selected. Please select a Google account and try again.")
        End If

        Return selectedAccount
    End Function

    ''' <summary>
    ''' Re-runs the same pipe sign-in for one known account and returns it only when it can be tied
    ''' back to that account's AccountId and stored email.
    ''' </summary>
    Public Shared Async Function ReLinkExistingAccountAsync(pipeClient As BackupPipeClient, cloudAccountRepository As CloudAccountRepository, existingAccount As CloudAccount) As Task(Of CloudAccount)
        If pipeClient Is Nothing Then Throw New ArgumentNullException(NameOf(pipeClient))
        If cloudAccountRepository Is Nothing Then Throw New ArgumentNullException(NameOf(cloudAccountRepository))
        If existingAccount Is Nothing Then Throw New ArgumentNullException(NameOf(existingAccount))
        If existingAccount.ProviderType <> ProviderType.GoogleDrive Then Throw New InvalidOperationException("The specified cloud account is not a Google Drive account.")

        Dim existingAccountId = existingAccount.AccountId
        Dim existingEmail = (If(existingAccount.Email, String.Empty)).Trim()

        If String.IsNullOrWhiteSpace(existingAccountId) Then Throw New Exception("This Google account is missing its AccountId and cannot be safely re-linked.")
        If String.IsNullOrWhiteSpace(existingEmail) Then Throw New Exception("This Google account does not have a stored email address, so it cannot be safely re-linked.")

        Dim authUrl = Await pipeClient.GetCloudAuthUrlAsync(ProviderType.GoogleDrive)
        If String.IsNullOrWhiteSpace(authUrl) Then Throw New Exception("Could not retrieve Google Auth URL. Please ensure the Elite Backup Service is running.")

        Dim authCode = Await GetAuthCodeAsync(authUrl)
        If String.IsNullOrWhiteSpace(authCode) Then Throw New Exception("Google sign-in did not return an authorization code. Please try again.")

        Dim isAuthenticated = Await pipeClient.SubmitCloudAuthCodeAsync(ProviderType.GoogleDrive, authCode)
        If Not isAuthenticated Then Throw New Exception("The service failed to validate the Google token.")

        ' First check: the account is reloaded by id after the service finished, and its email is
        ' compared case-insensitively with the one captured before sign-in.
        Dim refreshedAccount = cloudAccountRepository.GetAccountById(existingAccountId)
        If refreshedAccount IsNot Nothing Then
            Dim refreshedEmail = (If(refreshedAccount.Email, String.Empty)).Trim()
            If String.Equals(existingEmail, refreshedEmail, StringComparison.OrdinalIgnoreCase) Then
                Return refreshedAccount
            End If
        End If

        Dim googleAccounts = cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.GoogleDrive)
        ' Second check: the first active Google Drive account whose email matches; entries that
        ' are null or have blank emails are skipped.
        Dim matchingEmailAccount = googleAccounts.FirstOrDefault(Function(account) account IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(account.Email) AndAlso account.Email.Equals(existingEmail, StringComparison.OrdinalIgnoreCase))

        If matchingEmailAccount Is Nothing Then Throw New Exception("Google re-link completed, but the original linked account could not be resolved afterwards.")
        ' An email match under a different AccountId means the sign-in produced a separate account
        ' record, so it is rejected instead of being returned.
        If Not String.Equals(matchingEmailAccount.AccountId, existingAccountId, StringComparison.OrdinalIgnoreCase) Then Throw New Exception($"You signed into a different Google account than the originally linked account ({existingEmail}). Please re-link using the original Google account, or use 'Link Google Drive' to add the new account separately.")

        Return matchingEmailAccount
    End Function

    ''' <summary>
    ''' Never throws for bad input or failures; it answers True only when a stored token loads and
    ''' is either still fresh or refreshes successfully.
    ''' </summary>
    Public Shared Async Function IsTokenValidAsync(account As CloudAccount) As Task(Of Boolean)
        If account Is Nothing Then Return False
        If account.ProviderType <> ProviderType.GoogleDrive Then Return False
        If String.IsNullOrWhiteSpace(account.CredentialKey) Then Return False
        If String.IsNullOrWhiteSpace(account.TokenFolderName) Then Return False

        Try
            Dim tokenDir = Path.Combine(TokenRootPath, account.TokenFolderName)

            ' GetFiles is not recursive; an empty or missing folder answers False before the
            ' client secret is decrypted.
            If Not Directory.Exists(tokenDir) OrElse Directory.GetFiles(tokenDir).Length = 0 Then
                Return False
            End If

            Dim secrets As ClientSecrets
            Using secretStream = GetDecryptedSecretStream()
                secrets = GoogleClientSecrets.FromStream(secretStream).Secrets
            End Using

            Dim flow = CreateFlow(account, secrets)
            ' Returns Nothing when the data store holds no entry under CredentialKey, which ends
            ' in False below.
            Dim token = Await flow.LoadTokenAsync(account.CredentialKey, CancellationToken.None)

            If token IsNot Nothing Then
                ' When the token is stale, the flow's refresh stores the new token back in the
                ' same FileDataStore, so later loads see it.
                If token.IsStale Then
                    Try
                        Await flow.RefreshTokenAsync(account.CredentialKey, token.RefreshToken, CancellationToken.None)
                    Catch
                        ' Any refresh failure, such as a rejected refresh token or a network
                        ' error, is reported as an invalid token rather than thrown.
                        Return False
                    End Try
                End If

                Return True
            End If

            Return False
        Catch ex As Exception
            Debug.WriteLine($"[GoogleAuthHelper] Auth check failed for account '{account.AccountId}': {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same checks as IsTokenValidAsync, then asks Drive's About endpoint for the
    ''' signed-in user's email; an empty string is returned for every failure.
    ''' </summary>
    Public Shared Async Function GetEmailAsync(account As CloudAccount) As Task(Of String)
        If account Is Nothing Then Return String.Empty
        If account.ProviderType <> ProviderType.GoogleDrive Then Return String.Empty
        If String.IsNullOrWhiteSpace(account.CredentialKey) Then Return String.Empty
        If String.IsNullOrWhiteSpace(account.TokenFolderName) Then Return String.Empty

        Try
            Dim tokenDir = Path.Combine(TokenRootPath, account.TokenFolderName)
            If Not Directory.Exists(tokenDir) OrElse Directory.GetFiles(tokenDir).Length = 0 Then
                Return String.Empty
            End If

            Dim secrets As ClientSecrets
            Using secretStream = GetDecryptedSecretStream()
                secrets = GoogleClientSecrets.FromStream(secretStream).Secrets
            End Using

            Dim flow = CreateFlow(account, secrets)
            Dim token = Await flow.LoadTokenAsync(account.CredentialKey, CancellationToken.None)

            If token Is Nothing Then Return String.Empty

            ' Wrapping the flow in a UserCredential lets the client library attach the token to
            ' the request and refresh it if it is stale.
            Dim serviceInit = New BaseClientService.Initializer With {
            .HttpClientInitializer = New UserCredential(flow, account.CredentialKey, token),
            .ApplicationName = ApplicationName
        }

            Using drive As New DriveService(serviceInit)
                Dim aboutReq = drive.About.Get()
                ' The field mask limits the response to the user's email address.
                aboutReq.Fields = "user(emailAddress)"

                Dim about = Await aboutReq.ExecuteAsync()
                ' Returns an empty string when the response lacks the user or the email address.
                Return If(about?.User?.EmailAddress, String.Empty)
            End Using
        Catch ex As Exception
            Debug.WriteLine($"[GoogleAuthHelper] Failed to fetch email for account '{account.AccountId}': {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Opens the sign-in address the Service built in the browser and waits on its loopback
    ''' redirect_uri for the authorization code, which the caller hands back with SUBMIT_AUTH_CODE.
    ''' A refused consent, a timeout or a newer sign-in attempt ends it as a user cancellation.
    ''' </summary>
    Private Shared Async Function GetAuthCodeAsync(authUrl As String) As Task(Of String)
        ' The redirect address the service placed in the sign-in URL is where Google sends the
        ' browser, so the listener must use exactly that address; the query parser also
        ' URL-decodes it.
        Dim redirectUri = System.Web.HttpUtility.ParseQueryString(New Uri(authUrl).Query)("redirect_uri")
        If String.IsNullOrWhiteSpace(redirectUri) Then redirectUri = "http://localhost:8080/"
        If Not redirectUri.EndsWith("/") Then redirectUri &= "/"

        ' The attempt is registered before listening, and its token is what WaitForContextAsync
        ' watches.
        Dim attempt = OAuthFlowCoordinator.BeginGoogleLoopbackAttempt(AuthTimeout)
        Try
            Using listener As New HttpListener()
                ' The listener starts before the browser opens, so the redirect cannot arrive first.
                listener.Prefixes.Add(redirectUri)
                listener.Start()
                ' UseShellExecute lets Windows open the URL in the default browser.
                Process.Start(New ProcessStartInfo(authUrl) With {.UseShellExecute = True})

                Dim context As HttpListenerContext
                Try
                    context = Await WaitForContextAsync(listener, attempt.Token)
                Catch ex As OperationCanceledException
                    Throw OAuthFlowCoordinator.CreateUserCancelledException("Google", ex)
                End Try

                ' A redirect without a code, as when consent is refused and the query carries an
                ' error instead, still gets a page before the cancellation is raised.
                Dim code = context.Request.QueryString("code")
                If String.IsNullOrWhiteSpace(code) Then
                    Await WriteBrowserResponseAsync(context, BuildCancelledHtml())
                    Throw OAuthFlowCoordinator.CreateUserCancelledException("Google")
                End If

                Await WriteBrowserResponseAsync(context, "<html><head><title>Sign-in Complete</title></head><body><h1>Sign-in Complete</h1><p>You can close this browser window and return to ElbeVex.</p></body></html>")
                Return code
            End Using
        Finally
            ' The attempt is released on every path, including cancellation and exceptions.
            OAuthFlowCoordinator.EndGoogleLoopbackAttempt(attempt)
        End Try
    End Function

    ''' <summary>
    ''' Task.Delay with an infinite wait can only finish through cancellation, so WhenAny returns it
    ''' only when the attempt token is cancelled; a still-pending GetContextAsync ends when the
    ''' caller disposes the listener.
    ''' </summary>
    Private Shared Async Function WaitForContextAsync(listener As HttpListener, cancellationToken As CancellationToken) As Task(Of HttpListenerContext)
        Dim contextTask = listener.GetContextAsync()
        Dim timeoutTask = Task.Delay(Timeout.Infinite, cancellationToken)
        Dim completedTask = Await Task.WhenAny(contextTask, timeoutTask)

        If completedTask Is timeoutTask Then
            Throw New OperationCanceledException(cancellationToken)
        End If

        ' Awaiting the finished task unwraps its result and rethrows any listener error unchanged.
        Return Await contextTask
    End Function

    ''' <summary>
    ''' Sets the content length before the first write because the headers are sent with it; Close
    ''' then finishes the response so the browser stops waiting.
    ''' </summary>
    Private Shared Async Function WriteBrowserResponseAsync(context As HttpListenerContext, html As String) As Task
        If context Is Nothing Then Exit Function

        Dim buffer = Text.Encoding.UTF8.GetBytes(html)

        context.Response.ContentType = "text/html"
        context.Response.ContentLength64 = buffer.Length

        Await context.Response.OutputStream.WriteAsync(buffer, 0, buffer.Length)
        context.Response.Close()
    End Function

    ''' <summary>
    ''' A self-contained page with inline styles, since the listener serves nothing but this one
    ''' response.
    ''' </summary>
    Private Shared Function BuildCancelledHtml() As String
        Return "<html><head><title>Sign-in Cancelled</title><style>body { font-family: 'Segoe UI', Tahoma, sans-serif; display: flex; justify-content: center; align-items: center; height: 100vh; margin: 0; background-color: #f8fafc; }.card { text-align: center; background: white; padding: 42px 36px; border-radius: 16px; box-shadow: 0 20px 25px -5px rgba(0,0,0,0.1); max-width: 480px; border-top: 8px solid #F36F21; }h1 { color: #1e293b; font-size: 24px; margin-bottom: 12px; } p { color: #64748b; font-size: 15px; line-height: 1.6; margin: 8px 0; }</style></head><body><div class='card'><h1>Sign-in Cancelled</h1><p>No changes were made to your Google Drive account link.</p><p>You can close this browser window and return to ElbeVex.</p></div></body></html>"
    End Function
End Class
