' Manages OneDrive sign-in through MSAL public client applications whose token caches are kept as
' files under the common application data folder. There are two parallel sets of public methods.
' The parameterless ones share a single root cache file, while the CloudAccount overloads each use
' a cache file in a per-account folder named by TokenFolderName. Every operation builds a fresh
' client through CreatePublicClientApplication, and WireTokenCache hooks it so that the cache file
' is read before and written after each MSAL cache access, under a lock keyed on the interned
' path. Linking creates a repository record first, signs in, reads the email from the cache, and
' then finalizes and saves the record. Re-linking also checks the signed-in user against the
' stored email, and GetAuthCodeAsync is a separate browser-plus-HttpListener flow that returns an
' authorization code.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Microsoft.Identity.Client
Imports ElbeVex.Core

''' <summary>
''' All members are Shared and the class holds no instance state, so each call re-derives its paths
''' and creates its own client and repository.
''' </summary>
Public Class OneDriveOAuthHelper

    Private Shared ReadOnly Property ClientId As String = "YOUR_CLIENT_ID"
    ''' <summary>
    ''' This value serves both as the MSAL redirect URI and as the HttpListener prefix in
    ''' GetAuthCodeAsync, so it must keep the trailing slash that HttpListener prefixes require.
    ''' </summary>
    Private Shared ReadOnly Property RedirectUri As String = "http://localhost:8080/authorize/"

    ''' <summary>
    ''' A new array is returned on every read, so no caller can alter the shared scope list. The
    ''' offline_access scope requests a refresh token in addition to the Graph file scope.
    ''' </summary>
    Private Shared ReadOnly Property Scopes As String()
        Get
            Return New String() {
                "https://graph.microsoft.com/Files.ReadWrite.All",
                "offline_access"
            }
        End Get
    End Property

    ''' <summary>
    ''' Reading this property creates the folder as a side effect, so every path derived from it
    ''' (the repository file, the token root and the root cache file) can be used without a separate
    ''' existence check.
    ''' </summary>
    Private Shared ReadOnly Property AppDataPath As String
        Get
            Dim root = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex")
            If Not System.IO.Directory.Exists(root) Then System.IO.Directory.CreateDirectory(root)
            Return root
        End Get
    End Property

    ' Root directory for individual account token caches
    Private Shared ReadOnly Property OneDriveTokenRootPath As String
        Get
            Dim root = System.IO.Path.Combine(AppDataPath, "OneDriveTokens")
            If Not System.IO.Directory.Exists(root) Then System.IO.Directory.CreateDirectory(root)
            Return root
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other path properties, this one creates nothing itself; its folder exists because
    ''' reading AppDataPath creates it.
    ''' </summary>
    Private Shared ReadOnly Property CachePath As String
        Get
            ' Legacy root cache file shared by the account-independent methods.
            Return System.IO.Path.Combine(AppDataPath, "msal.cache")
        End Get
    End Property

    ''' <summary>
    ''' Wraps DeleteAccountCache in a second catch-and-log layer, so a call never throws to its
    ''' caller.
    ''' </summary>
    Private Shared Sub SignOutAccountCacheOnly(account As CloudAccount)
        Try
            DeleteAccountCache(account)
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Failed to cleanup account cache folder: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Only active OneDrive records with a non-blank Email are returned. They are sorted by
    ''' LinkedOn ascending, so the earliest-linked account comes first.
    ''' </summary>
    Public Shared Function GetLinkedAccounts() As List(Of CloudAccount)
        Dim repo = CreateCloudAccountRepository()
        Return repo.GetAccountsByProvider(ProviderType.OneDrive) _
                   .Where(Function(a) a IsNot Nothing AndAlso a.IsActive AndAlso Not String.IsNullOrWhiteSpace(a.Email)) _
                   .OrderBy(Function(a) a.LinkedOn) _
                   .ToList()
    End Function

    ''' <summary>
    ''' Each public method builds its own repository over the same JSON file in the app data folder,
    ''' so no repository instance is kept between calls.
    ''' </summary>
    Private Shared Function CreateCloudAccountRepository() As CloudAccountRepository
        Dim path = System.IO.Path.Combine(AppDataPath, "cloud_accounts.json")
        Return New CloudAccountRepository(path)
    End Function

    ''' <summary>
    ''' Throws on a null account or a blank TokenFolderName. It also creates the folder, so even
    ''' read-only callers such as IsTokenValidAsync(account) leave an empty folder behind. For a
    ''' TokenFolderName of "abc" the cache file is
    ''' CommonApplicationData\ElbeVex\OneDriveTokens\abc\msal.cache.
    ''' </summary>
    Private Shared Function GetTokenFolderPathForAccount(account As CloudAccount) As String
        If account Is Nothing Then
            Throw New ArgumentNullException(NameOf(account))
        End If

        If String.IsNullOrWhiteSpace(account.TokenFolderName) Then
            Throw New InvalidOperationException("Cloud account is missing TokenFolderName.")
        End If

        ' TokenFolderName is combined as given, so it alone determines where the account's cache
        ' lives and must stay stable for the account's tokens to be found again.
        Dim folderPath = System.IO.Path.Combine(OneDriveTokenRootPath, account.TokenFolderName)

        If Not System.IO.Directory.Exists(folderPath) Then
            System.IO.Directory.CreateDirectory(folderPath)
        End If

        Return folderPath
    End Function

    ''' <summary>
    ''' This is the per-account counterpart of CachePath. The file name is the same and only the
    ''' folder differs, so two accounts never share a cache file as long as their TokenFolderName
    ''' values differ.
    ''' </summary>
    Private Shared Function GetCachePathForAccount(account As CloudAccount) As String
        Return System.IO.Path.Combine(GetTokenFolderPathForAccount(account), "msal.cache")
    End Function

    ''' <summary>
    ''' Removes the whole account folder recursively, not just msal.cache, and logs rather than
    ''' throws. The Exists check passes right after GetTokenFolderPathForAccount has created the
    ''' folder.
    ''' </summary>
    Private Shared Sub DeleteAccountCache(account As CloudAccount)
        Try
            Dim folderPath = GetTokenFolderPathForAccount(account)
            If System.IO.Directory.Exists(folderPath) Then
                System.IO.Directory.Delete(folderPath, True)
            End If
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Failed to delete account cache folder: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Blank paths are ignored. The file is checked once outside the lock to skip locking when
    ''' there is nothing to delete, and again inside it because another thread holding the same lock
    ''' may have changed the file in between.
    ''' </summary>
    Private Shared Sub DeleteCacheFile(cacheFilePath As String)
        If String.IsNullOrWhiteSpace(cacheFilePath) Then
            Return
        End If

        Try
            If System.IO.File.Exists(cacheFilePath) Then
                ' String.Intern maps equal path strings to one instance. This lock is therefore
                ' the same object that OnBeforeAccess and OnAfterAccess lock for that path, so
                ' deletion cannot interleave with a cache read or write in this process.
                SyncLock String.Intern(cacheFilePath)
                    If System.IO.File.Exists(cacheFilePath) Then
                        System.IO.File.Delete(cacheFilePath)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Failed to delete cache file: {ex.Message}")
        End Try
    End Sub

    Private Shared Function CreatePublicClientApplication(cacheFilePath As String) As IPublicClientApplication
        ' The authority is the multi-tenant common endpoint of the public Azure cloud, and the
        ' True argument turns on authority validation. Each call builds a separate client, so
        ' nothing is held in memory between calls and the cache file is the only shared state.
        Dim pca = PublicClientApplicationBuilder.Create(ClientId).WithAuthority(AzureCloudInstance.AzurePublic, "common", True).WithRedirectUri(RedirectUri).Build()
        WireTokenCache(pca, cacheFilePath)
        Return pca
    End Function

    ''' <summary>
    ''' Both arguments are checked up front, so a blank path fails here rather than later inside a
    ''' cache callback. Each lambda captures cacheFilePath, which binds this client to one file for
    ''' its whole lifetime.
    ''' </summary>
    Private Shared Sub WireTokenCache(pca As IPublicClientApplication, cacheFilePath As String)
        If pca Is Nothing Then
            Throw New ArgumentNullException(NameOf(pca))
        End If

        If String.IsNullOrWhiteSpace(cacheFilePath) Then
            Throw New ArgumentNullException(NameOf(cacheFilePath))
        End If

        pca.UserTokenCache.SetBeforeAccess(Sub(args)
                                               OnBeforeAccess(args, cacheFilePath)
                                           End Sub)

        pca.UserTokenCache.SetAfterAccess(Sub(args)
                                              OnAfterAccess(args, cacheFilePath)
                                          End Sub)
    End Sub

    ''' <summary>
    ''' Runs before MSAL reads or changes the in-memory cache and loads the file into it. A missing
    ''' or empty file leaves a fresh client's cache empty, so GetAccountsAsync then returns no
    ''' accounts.
    ''' </summary>
    Private Shared Sub OnBeforeAccess(args As TokenCacheNotificationArgs, cacheFilePath As String)
        SyncLock String.Intern(cacheFilePath)
            If System.IO.File.Exists(cacheFilePath) Then
                Dim data = System.IO.File.ReadAllBytes(cacheFilePath)
                If data IsNot Nothing AndAlso data.Length > 0 Then
                    args.TokenCache.DeserializeMsalV3(data)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes only when MSAL reports a change, so read-only calls such as GetAccountsAsync leave
    ''' the file untouched. The directory is recreated if it was removed, for example by
    ''' DeleteAccountCache, so the write does not fail on a missing folder.
    ''' </summary>
    Private Shared Sub OnAfterAccess(args As TokenCacheNotificationArgs, cacheFilePath As String)
        If args Is Nothing OrElse Not args.HasStateChanged Then Return

        SyncLock String.Intern(cacheFilePath)
            Dim dir = System.IO.Path.GetDirectoryName(cacheFilePath)
            If Not String.IsNullOrWhiteSpace(dir) AndAlso Not System.IO.Directory.Exists(dir) Then
                System.IO.Directory.CreateDirectory(dir)
            End If

            ' The full serialized cache replaces the file each time, so its contents are exactly
            ' what OnBeforeAccess loaded plus this client's changes.
            System.IO.File.WriteAllBytes(cacheFilePath, args.TokenCache.SerializeMsalV3())
        End SyncLock
    End Sub

    ' --- Local Interactive Login ---
    Public Shared Async Function LoginLocallyAsync() As Task(Of Boolean)
        ' Uses the shared root cache, so a successful sign-in is stored where the parameterless
        ' IsTokenValidAsync, GetEmailAsync and SignOutAsync look. Success means MSAL returned a
        ' non-empty access token, and every exception, including cancellation, is logged and
        ' turned into False.
        Try
            Dim pca As IPublicClientApplication = CreatePublicClientApplication(CachePath)
            ' AcquireTokenInteractive will automatically open the default browser,
            ' prompt the user to sign in/select account, and capture the token!
            Dim result As AuthenticationResult = Await pca.AcquireTokenInteractive(Scopes).ExecuteAsync()
            Return result IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.AccessToken)
        Catch ex As MsalServiceException
            Debug.WriteLine($"[OneDriveOAuthHelper] Login failed: {ex.Message}")
            Return False
        Catch ex As MsalClientException
            Debug.WriteLine($"[OneDriveOAuthHelper] Login failed: {ex.Message}")
            Return False
        Catch ex As OperationCanceledException
            Debug.WriteLine($"[OneDriveOAuthHelper] Login failed: {ex.Message}")
            Return False
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Login failed: {ex.Message}")
            Return False
        End Try
    End Function
    ' ------------------------------------------------------

    Public Shared Async Function IsTokenValidAsync() As Task(Of Boolean)
        ' Here, valid only means that the root cache holds at least one account; token expiry is
        ' not checked. A missing file returns False before any client is built.
        Try
            If Not System.IO.File.Exists(CachePath) Then Return False
            Dim pca As IPublicClientApplication = CreatePublicClientApplication(CachePath)
            Dim accounts = Await pca.GetAccountsAsync()
            Return (accounts IsNot Nothing AndAlso accounts.Any())
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Auth check failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Username of the first cached account, or an empty string when there is no file
    ''' or no account. On an exception it returns the literal text Linked Account instead, so a
    ''' blank check on the result does not detect a failed lookup.
    ''' </summary>
    Public Shared Async Function GetEmailAsync() As Task(Of String)
        Try
            If Not System.IO.File.Exists(CachePath) Then Return String.Empty
            Dim pca As IPublicClientApplication = CreatePublicClientApplication(CachePath)
            Dim accounts = Await pca.GetAccountsAsync()
            Return If(accounts IsNot Nothing AndAlso accounts.Any(), accounts.First().Username, String.Empty)
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Failed to retrieve linked account email: {ex.Message}")
            Return "Linked Account"
        End Try
    End Function

    ''' <summary>
    ''' Removes every cached account through MSAL, which makes OnAfterAccess rewrite the file, and
    ''' then deletes the file. Any failure is rethrown as a plain Exception that carries only the
    ''' original message.
    ''' </summary>
    Public Shared Async Function SignOutAsync() As Task
        Try
            Dim pca As IPublicClientApplication = CreatePublicClientApplication(CachePath)
            ' ToList snapshots the accounts before the loop, so removals cannot change the
            ' sequence being iterated.
            Dim accounts = (Await pca.GetAccountsAsync()).ToList()

            For Each account In accounts
                Await pca.RemoveAsync(account)
            Next

            DeleteCacheFile(CachePath)
        Catch ex As Exception
            Throw New Exception($"Failed to sign out of OneDrive: {ex.Message}")
        End Try
    End Function

    ' --- Per-account login / re-link flow ---

    Public Shared Async Function LoginLocallyAsync(account As CloudAccount) As Task(Of Boolean)
        ' Follows the same rules as the parameterless overload, but binds the client to this
        ' account's own cache file. A null account or blank TokenFolderName throws inside
        ' GetCachePathForAccount and is caught by the last handler, so it also yields False.
        Try
            Dim accountCachePath As String = GetCachePathForAccount(account)
            Dim pca As IPublicClientApplication = CreatePublicClientApplication(accountCachePath)

            Dim result As AuthenticationResult = Await pca.AcquireTokenInteractive(Scopes).ExecuteAsync()
            Return result IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.AccessToken)
        Catch ex As MsalServiceException
            Debug.WriteLine($"[OneDriveOAuthHelper] Account-specific login failed: {ex.Message}")
            Return False
        Catch ex As MsalClientException
            Debug.WriteLine($"[OneDriveOAuthHelper] Account-specific login failed: {ex.Message}")
            Return False
        Catch ex As OperationCanceledException
            Debug.WriteLine($"[OneDriveOAuthHelper] Account-specific login canceled: {ex.Message}")
            Return False
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Account-specific login failed: {ex.Message}")
            Return False
        End Try
    End Function

    Public Shared Async Function LinkNewAccountAsync() As Task(Of CloudAccount)
        Dim repo As CloudAccountRepository = CreateCloudAccountRepository()

        ' Create the placeholder FIRST so the cache folder can be derived from the stable token folder name.
        Dim account As CloudAccount = repo.CreateNewAccount(ProviderType.OneDrive)
        ' Computing the path also creates the account's token folder before sign-in. If either
        ' later check fails, the placeholder record is deleted again by TokenFolderName before the
        ' exception is thrown, so a failed link leaves no repository entry.
        Dim accountCachePath As String = GetCachePathForAccount(account)

        Dim signInOk As Boolean = Await LoginLocallyAsync(account)
        If Not signInOk Then
            repo.DeleteAccountByTokenFolderName(account.TokenFolderName)
            Throw New Exception("Microsoft sign-in did not complete.")
        End If

        ' Blank when the cache file or the cached account is missing, or the lookup fails.
        Dim email As String = Await GetEmailAsync(account)
        If String.IsNullOrWhiteSpace(email) Then
            repo.DeleteAccountByTokenFolderName(account.TokenFolderName)
            Throw New Exception("Unable to determine the authenticated Microsoft account email.")
        End If

        ' The record is finalized with the email, marked active and saved only after both checks
        ' pass. Those are the conditions GetLinkedAccounts filters on.
        account.FinalizeLink(email)
        account.IsActive = True
        repo.AddOrUpdateAccount(account)

        Return account
    End Function

    ''' <summary>
    ''' Requires a OneDrive account with a stored email, because that email is the reference the new
    ''' sign-in is compared against. The interactive sign-in writes into the account's existing
    ''' cache file rather than a fresh one.
    ''' </summary>
    Public Shared Async Function ReLinkExistingAccountAsync(account As CloudAccount) As Task(Of CloudAccount)
        If account Is Nothing Then
            Throw New ArgumentNullException(NameOf(account))
        End If

        If account.ProviderType <> ProviderType.OneDrive Then
            Throw New InvalidOperationException("The specified cloud account is not a OneDrive account.")
        End If

        Dim repo As CloudAccountRepository = CreateCloudAccountRepository()
        ' A null Email becomes empty and surrounding spaces are trimmed, so a stored value padded
        ' with spaces still matches the signed-in username below.
        Dim existingEmail As String = If(account.Email, String.Empty).Trim()

        ' Unlike a first-time sign-in, re-link must enforce that the user signs back into THE SAME Microsoft account.
        If String.IsNullOrWhiteSpace(existingEmail) Then
            Throw New Exception("This OneDrive account does not have a stored email address, so it cannot be safely re-linked.")
        End If

        ' A failed sign-in here throws without touching the repository record, unlike
        ' LinkNewAccountAsync, because the record already existed before this call.
        Dim signInOk As Boolean = Await LoginLocallyAsync(account)
        If Not signInOk Then
            Throw New Exception("Microsoft sign-in did not complete.")
        End If

        ' GetEmailAsync reports the first cached account, which may be the previously stored user
        ' rather than the one just signed in. The loop below recomputes signedInEmail for that
        ' reason.
        Dim signedInEmail As String = Await GetEmailAsync(account)
        If String.IsNullOrWhiteSpace(signedInEmail) Then
            Throw New Exception("Unable to determine the authenticated Microsoft account email.")
        End If

        ' The old sign-in may still be cached beside the new one: any other account is the one
        ' just signed in, and its tokens are removed.
        Dim pca As IPublicClientApplication = CreatePublicClientApplication(GetCachePathForAccount(account))
        ' Each cached account whose Username differs from the stored email, ignoring case,
        ' overwrites signedInEmail and is removed. With the stored user and another user cached,
        ' signedInEmail ends as the other user's name and the check below throws. With only the
        ' stored user cached, signedInEmail keeps the value from GetEmailAsync and the check
        ' passes.
        For Each cachedAccount In (Await pca.GetAccountsAsync()).ToList()
            If Not String.Equals(existingEmail, cachedAccount.Username, StringComparison.OrdinalIgnoreCase) Then
                signedInEmail = cachedAccount.Username
                Await pca.RemoveAsync(cachedAccount)
            End If
        Next

        ' A mismatch throws before anything is saved, so the repository record keeps its previous
        ' state.
        If Not String.Equals(existingEmail, signedInEmail, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception(
            $"You signed into a different Microsoft account ({signedInEmail}). " &
            $"Please re-link using the originally linked account ({existingEmail}), or use 'Link OneDrive' to add the new account separately.")
        End If

        ' signedInEmail comes from the cached Username and matched the trimmed stored email
        ' ignoring case. The saved value can therefore differ from the old Email only in letter
        ' case or surrounding spaces.
        account.FinalizeLink(signedInEmail)
        account.IsActive = True

        repo.AddOrUpdateAccount(account)
        Return account
    End Function

    ''' <summary>
    ''' Returns False instead of throwing for a null or non-OneDrive account. A blank
    ''' TokenFolderName throws inside GetCachePathForAccount and is caught, so it also yields False,
    ''' and valid again only means that at least one account is cached.
    ''' </summary>
    Public Shared Async Function IsTokenValidAsync(account As CloudAccount) As Task(Of Boolean)
        Try
            If account Is Nothing Then Return False
            If account.ProviderType <> ProviderType.OneDrive Then Return False

            Dim accountCachePath As String = GetCachePathForAccount(account)
            If Not System.IO.File.Exists(accountCachePath) Then Return False

            Dim pca As IPublicClientApplication = CreatePublicClientApplication(accountCachePath)
            Dim accounts = Await pca.GetAccountsAsync()
            Return (accounts IsNot Nothing AndAlso accounts.Any())
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Account-specific auth check failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the parameterless overload, every failure yields an empty string. LinkNewAccountAsync
    ''' and ReLinkExistingAccountAsync treat that as no email found.
    ''' </summary>
    Public Shared Async Function GetEmailAsync(account As CloudAccount) As Task(Of String)
        Try
            If account Is Nothing Then Return String.Empty
            If account.ProviderType <> ProviderType.OneDrive Then Return String.Empty

            Dim accountCachePath As String = GetCachePathForAccount(account)
            If Not System.IO.File.Exists(accountCachePath) Then Return String.Empty

            Dim pca As IPublicClientApplication = CreatePublicClientApplication(accountCachePath)
            Dim accounts = Await pca.GetAccountsAsync()
            Return If(accounts IsNot Nothing AndAlso accounts.Any(), accounts.First().Username, String.Empty)
        Catch ex As Exception
            Debug.WriteLine($"[OneDriveOAuthHelper] Failed to retrieve account-specific OneDrive email: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Argument problems throw before the Try and surface as ArgumentNullException or
    ''' InvalidOperationException. Anything later is wrapped in a plain Exception that names the
    ''' account by EffectiveDisplayName.
    ''' </summary>
    Public Shared Async Function SignOutAsync(account As CloudAccount) As Task
        If account Is Nothing Then
            Throw New ArgumentNullException(NameOf(account))
        End If

        If account.ProviderType <> ProviderType.OneDrive Then
            Throw New InvalidOperationException("The specified cloud account is not a OneDrive account.")
        End If

        Try
            Dim accountCachePath As String = GetCachePathForAccount(account)
            Dim pca As IPublicClientApplication = CreatePublicClientApplication(accountCachePath)

            Dim accounts = (Await pca.GetAccountsAsync()).ToList()
            For Each cachedAccount In accounts
                Await pca.RemoveAsync(cachedAccount)
            Next

            ' DeleteAccountCache removes the whole folder after MSAL has rewritten the cache file.
            ' It logs rather than throws if deletion fails, so a failed deletion does not make the
            ' sign-out fail.
            DeleteAccountCache(account)
        Catch ex As Exception
            Throw New Exception($"Failed to sign out of OneDrive account '{account.EffectiveDisplayName}': {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Opens authUrl in the default browser and waits on the redirect URI for one request,
    ''' returning that request's code query value. The result is empty when the two-minute timeout
    ''' fires or the request has no code. If writing the response fails after the code was read, the
    ''' code is still returned.
    ''' </summary>
    Public Shared Async Function GetAuthCodeAsync(authUrl As String, Optional expectedPath As String = "/") As Task(Of String)
        Dim authCode As String = String.Empty

        ' 1. Listen on the local redirect URI
        Using listener As New HttpListener()

            Try
                ' Starting fails with HttpListenerException when the prefix is in use or not
                ' permitted. That error is rethrown with the port in the message, and no browser
                ' is opened.
                listener.Prefixes.Add(RedirectUri)
                listener.Start()
            Catch ex As HttpListenerException
                Throw New Exception($"Could not start local listener on port 8080: {ex.Message}")
            End Try

            ' 2. Launch the user's default browser to the Microsoft Login Page
            Dim psi As New ProcessStartInfo(authUrl) With {.UseShellExecute = True}
            ' UseShellExecute is needed so the URL is passed to the shell's default browser
            ' instead of being treated as an executable path.
            Process.Start(psi)

            ' The two-minute limit starts only after the browser launch. When it fires, the
            ' registered callback stops the listener, which makes the pending GetContextAsync fail
            ' and lands in the Catch below.
            Dim cts As New CancellationTokenSource(TimeSpan.FromMinutes(2))

            Try
                Using reg = cts.Token.Register(Sub() listener.Stop())
                    ' 3. Wait for the user to log in and Microsoft to redirect back to localhost
                    Dim context As HttpListenerContext = Await listener.GetContextAsync()

                    ' 4. Extract the Authorization Code from the URL Query Parameters
                    authCode = context.Request.QueryString("code")

                    ' 5. Send a success message to the browser
                    Dim responseString As String = "<html><head><title>Authentication Successful</title><style>body { font-family: 'Segoe UI', sans-serif; display: flex; justify-content: center; align-items: center; height: 100vh; margin: 0; background-color: #f8fafc; }.card { text-align: center; background: white; padding: 50px; border-radius: 16px; box-shadow: 0 10px 25px rgba(0,0,0,0.1); max-width: 450px; border-top: 8px solid #F36F21; border-bottom: 8px solid #0B7A39; }h1 { color: #1e293b; margin-bottom: 10px; } p { color: #64748b; line-height: 1.6; }.brand { color: #0B7A39; font-weight: bold; }</style></head><body><div class='card'><h1>Success!</h1><p>Your <span class='brand'>OneDrive</span> has been safely linked to <span class='brand'>ElbeVex</span>.</p><p>You may now close this browser tab.</p></div></body></html>"
                    ' ContentLength64 is set from the UTF-8 byte count rather than the string
                    ' length, so it matches exactly what is written to the stream.
                    Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(responseString)
                    context.Response.ContentType = "text/html"
                    context.Response.ContentLength64 = buffer.Length
                    context.Response.OutputStream.Write(buffer, 0, buffer.Length)
                    ' Closing the response sends it to the browser. Only the first request that
                    ' reaches the listener is handled, whatever its path or query.
                    context.Response.Close()
                End Using
            Catch ex As Exception
                Debug.WriteLine($"[OneDriveOAuthHelper] GetAuthCodeAsync listener interrupted or timed out: {ex.Message}")
            Finally
                ' The timeout callback may already have stopped the listener, so Stop runs only if
                ' it is still listening. Disposing the token source releases its timer.
                If listener.IsListening Then listener.Stop()
                cts.Dispose()
            End Try
        End Using

        Return authCode
    End Function

End Class
