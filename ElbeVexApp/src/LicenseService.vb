Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Net.NetworkInformation
Imports System.Diagnostics
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.Win32
Imports ElbeVex.Core

''' <summary>
''' Manages this machine's license state. There are two kinds: a seven-day trial and a full license.
''' The trial's start date is kept both in a file under the machine-wide application-data folder and
''' in an encrypted per-user registry value. The full license ties a key to this machine's MAC
''' address through JSON POSTs to a licensing server. Validate is the central entry point: with no
''' saved key it runs the local trial check, otherwise it asks the server and caches the reply,
''' using that cache only when the request throws. Activation, reactivation and an expired trial all
''' set a registry burn flag, which from then on blocks starting or passing a trial.
''' </summary>
Public Class LicenseService
    Private Shared ReadOnly ApiBaseUrl As String = "https://licensing.example"
    ''' <summary>
    ''' The files live in the machine-wide CommonApplicationData folder, while the trial date and
    ''' burn flag are written under HKEY_CURRENT_USER, so file state and registry state have
    ''' different scopes.
    ''' </summary>
    Private Shared ReadOnly AppDataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex")
    Private Shared ReadOnly LicenseKeyPath As String = Path.Combine(AppDataFolder, "license.key")
    Private Shared ReadOnly LicenseDetailsPath As String = Path.Combine(AppDataFolder, "license.details")
    Private Shared ReadOnly TrialDetailsPath As String = Path.Combine(AppDataFolder, "trial.details")
    ''' <summary>
    ''' One registry key holds two values: RegValueName keeps the encrypted trial start date and
    ''' BurnFlagValueName keeps the encrypted "SPENT" marker.
    ''' </summary>
    Private Shared ReadOnly RegPath As String = "Software\Classes\CLSID\{B54F3A21-4E81-4C1E-815F-2A676E784112}"
    Private Shared ReadOnly RegValueName As String = "SystemData"
    Private Shared ReadOnly BurnFlagValueName As String = "SystemConfig"
    ''' <summary>
    ''' A single shared HttpClient serves every request from every instance.
    ''' </summary>
    Private Shared ReadOnly HttpClient As New HttpClient()

    Public Sub New()
        ' Creating the folder up front lets the later File.WriteAllText calls for the key, details
        ' and trial files succeed without checking for it.
        If Not Directory.Exists(AppDataFolder) Then Directory.CreateDirectory(AppDataFolder)
    End Sub

    ''' <summary>
    ''' Returns an empty string if the file is missing or any step fails, such as bad Base64 or a
    ''' failed decryption. Validate treats empty as "no key", so a corrupt key file sends it down
    ''' the trial path.
    ''' </summary>
    Public Function GetSavedLicenseKey() As String
        If File.Exists(LicenseKeyPath) Then
            Try
                Dim encryptedBase64 = File.ReadAllText(LicenseKeyPath).Trim()
                Dim encryptedBytes = Convert.FromBase64String(encryptedBase64)
                Dim decryptedBytes = EncryptionHelper.Decrypt(encryptedBytes)
                Return Encoding.UTF8.GetString(decryptedBytes)
            Catch ex As Exception
                Debug.WriteLine("Key Decryption Error: " & ex.Message)
                Return String.Empty
            End Try
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only the local files are removed. The registry trial date and burn flag remain, so
    ''' CheckTrialStatus can still restore the trial date or report the trial as used.
    ''' </summary>
    Public Sub DeleteLicenseKey()
        If File.Exists(LicenseKeyPath) Then File.Delete(LicenseKeyPath)
        If File.Exists(LicenseDetailsPath) Then File.Delete(LicenseDetailsPath)
        If File.Exists(TrialDetailsPath) Then File.Delete(TrialDetailsPath)
    End Sub

    Public Sub StartTrial()
        ' Once the burn flag is set, no new trial start is recorded.
        If IsMachineBurned() Then Return
        Dim nowStr = DateTime.Now.ToString("yyyy-MM-dd")
        Directory.CreateDirectory(AppDataFolder)
        ' The plain file is written before the registry copy, so if the registry write fails
        ' (which is only logged), the trial still runs from the file date alone.
        File.WriteAllText(TrialDetailsPath, nowStr)
        Try
            Dim dateBytes = Encoding.UTF8.GetBytes(nowStr)
            Dim encryptedDate = EncryptionHelper.Encrypt(dateBytes)
            ' The registry copy lets CheckTrialStatus recover the start date if the trial file is
            ' deleted.
            Using key = Registry.CurrentUser.CreateSubKey(RegPath)
                key.SetValue(RegValueName, Convert.ToBase64String(encryptedDate))
            End Using
        Catch ex As Exception
            Debug.WriteLine("Registry Anchor Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Offline fallback used only by Validate's exception path. It accepts the cached response only
    ''' if its status is "valid", its type is blank or "Full", and it has not expired.
    ''' </summary>
    Private Function GetCachedValidFullLicense() As ValidateResponse
        Try
            If Not File.Exists(LicenseDetailsPath) Then Return Nothing
            Dim json = File.ReadAllText(LicenseDetailsPath)
            Dim cachedLicense = JsonConvert.DeserializeObject(Of ValidateResponse)(json)
            If cachedLicense Is Nothing Then Return Nothing
            If Not String.Equals(cachedLicense.validation_status, "valid", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            ' The cache holds the raw server JSON, and Validate sets LicenseType only on the
            ' in-memory object, so a blank type here is read as a full license.
            If String.IsNullOrWhiteSpace(cachedLicense.LicenseType) Then
                cachedLicense.LicenseType = "Full"
            ElseIf Not String.Equals(cachedLicense.LicenseType, "Full", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            Dim expiryDate As DateTime
            ' A missing or unparsable expires_at is treated as no expiry. The check compares dates
            ' only, so the license still passes on the expiry day itself.
            If DateTime.TryParse(cachedLicense.expires_at, expiryDate) AndAlso DateTime.Now.Date > expiryDate.Date Then
                Return Nothing
            End If

            Return cachedLicense
        Catch
            ' Any read or JSON error yields Nothing, which makes Validate fall through to its
            ' "unable to contact" result.
            Return Nothing
        End Try
    End Function

    Private Function CheckTrialStatus() As ValidateResponse
        ' A burned machine is refused before any trial date is read, so restoring dates cannot
        ' revive the trial.
        If IsMachineBurned() Then Return New ValidateResponse With {.validation_status = "invalid", .LicenseType = "None", .message = "Trial no longer available."}
        Dim fileDate As DateTime? = Nothing
        Dim regDate As DateTime? = Nothing
        If File.Exists(TrialDetailsPath) Then
            Dim fileDateStr = File.ReadAllText(TrialDetailsPath)
            Dim parsed As DateTime
            If DateTime.TryParse(fileDateStr, parsed) Then fileDate = parsed
        End If
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegPath)
                If key IsNot Nothing Then
                    Dim regDateStr = TryCast(key.GetValue(RegValueName), String)
                    If Not String.IsNullOrEmpty(regDateStr) Then
                        Dim encryptedDate = Convert.FromBase64String(regDateStr)
                        Dim decryptedDate = EncryptionHelper.Decrypt(encryptedDate)
                        Dim decryptedDateStr = Encoding.UTF8.GetString(decryptedDate)
                        Dim parsed As DateTime
                        If DateTime.TryParse(decryptedDateStr, parsed) Then regDate = parsed
                    End If
                End If
            End Using
        Catch
        End Try
        ' If only the registry date survives, it is written back to the trial file, undoing
        ' deletion of the file.
        If regDate.HasValue AndAlso Not fileDate.HasValue Then
            fileDate = regDate
            File.WriteAllText(TrialDetailsPath, fileDate.Value.ToString("yyyy-MM-dd"))
        End If
        Dim trialStart As DateTime? = Nothing
        ' When both dates exist the earlier one wins, so moving the file date later does not
        ' lengthen the trial.
        If fileDate.HasValue AndAlso regDate.HasValue Then
            trialStart = If(fileDate.Value < regDate.Value, fileDate, regDate)
        ElseIf fileDate.HasValue Then
            trialStart = fileDate
        End If
        If trialStart.HasValue Then
            ' Worked case: a start three days ago gives daysActive 3 and daysLeft 4. On day 7
            ' daysLeft is 0 and the trial is still valid; on day 8 it is -1, which takes the else
            ' branch.
            Dim daysActive = (DateTime.Now.Date - trialStart.Value.Date).Days
            Dim daysLeft = 7 - daysActive
            If daysLeft >= 0 Then
                ' The reported expiry is the start date plus seven days, in yyyy-MM-dd format, the
                ' same format StartTrial writes.
                Dim expiryDate = trialStart.Value.Date.AddDays(7).ToString("yyyy-MM-dd")
                Return New ValidateResponse With {.validation_status = "valid", .LicenseType = "Trial", .DaysLeft = daysLeft, .expires_at = expiryDate, .name = "Evaluation User", .message = $"Evaluation period: {daysLeft} days remaining."}
            Else
                ' Burning makes the expiry permanent even if both stored dates are later removed.
                MarkMachineAsBurned()
                Return New ValidateResponse With {.validation_status = "invalid", .LicenseType = "None"}
            End If
        End If
        ' Neither source gave a parsable date, meaning no trial was ever started.
        Return New ValidateResponse With {.validation_status = "invalid", .LicenseType = "None"}
    End Function

    Private Sub MarkMachineAsBurned()
        ' Errors are swallowed, so the burn flag can silently fail to be written.
        Try
            Dim bytes = Encoding.UTF8.GetBytes("SPENT")
            Dim encrypted = EncryptionHelper.Encrypt(bytes)
            Using key = Registry.CurrentUser.CreateSubKey(RegPath)
                key.SetValue(BurnFlagValueName, Convert.ToBase64String(encrypted))
            End Using
        Catch
        End Try
    End Sub

    Private Function IsMachineBurned() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegPath)
                If key IsNot Nothing Then
                    ' Only a value that decrypts to exactly "SPENT" counts. A missing key or
                    ' value, or any decoding error, returns False.
                    Dim val = TryCast(key.GetValue(BurnFlagValueName), String)
                    If Not String.IsNullOrEmpty(val) Then
                        Dim decrypted = EncryptionHelper.Decrypt(Convert.FromBase64String(val))
                        Dim text = Encoding.UTF8.GetString(decrypted)
                        Return text = "SPENT"
                    End If
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    Public Function GetMacAddress() As String
        Try
            Dim nics = NetworkInterface.GetAllNetworkInterfaces()
            For Each adapter In nics
                ' The first adapter, in GetAllNetworkInterfaces order, that is up, has no
                ' "virtual" in its description (case-insensitive) and has a non-empty address is
                ' used.
                If adapter.OperationalStatus = OperationalStatus.Up AndAlso Not adapter.Description.ToLower().Contains("virtual") Then
                    Dim addr = adapter.GetPhysicalAddress()
                    ' Bytes 00 1A 2B 3C 4D 5E become "00-1A-2B-3C-4D-5E" from BitConverter and
                    ' then "00:1A:2B:3C:4D:5E".
                    If addr.ToString() <> "" Then Return BitConverter.ToString(addr.GetAddressBytes()).Replace("-", ":")
                End If
            Next
        Catch
        End Try
        ' When no adapter qualifies, this all-zero string is what the server receives as the
        ' machine identity.
        Return "00:00:00:00:00:00"
    End Function

    Public Async Function Activate(licenseKey As String, name As String, phone As String, email As String, city As String, district As String, state As String, Optional dealerCode As String = Nothing) As Task(Of (Boolean, String))
        Try
            Dim macAddress As String = GetMacAddress()
            Dim payload = New With {
                .key = licenseKey,
                .mac_address = macAddress,
                .name = name,
                .phone = phone,
                .email = email,
                .city = city,
                .district = district,
                .state = state,
                .dealer_code = If(String.IsNullOrWhiteSpace(dealerCode), Nothing, dealerCode.Trim())
            }
            Dim json = JsonConvert.SerializeObject(payload)
            Dim content = New StringContent(json, Encoding.UTF8, "application/json")
            Dim response = Await HttpClient.PostAsync($"{ApiBaseUrl}/activate", content)
            Dim responseBody = Await response.Content.ReadAsStringAsync()

            Debug.WriteLine("RAW SERVER RESPONSE: " & responseBody)

            ' On success the key is saved encrypted, the raw reply is cached and the machine is
            ' burned. This happens before Validate runs, so Validate finds the new key and takes
            ' the server path.
            If response.IsSuccessStatusCode Then
                Dim rawBytes = Encoding.UTF8.GetBytes(licenseKey)
                Dim encryptedBytes = EncryptionHelper.Encrypt(rawBytes)
                File.WriteAllText(LicenseKeyPath, Convert.ToBase64String(encryptedBytes))
                File.WriteAllText(LicenseDetailsPath, responseBody)
                MarkMachineAsBurned()

                ' Errors while validating or sending the email are only logged; activation still
                ' reports success.
                Try
                    Dim validation = Await Me.Validate()

                    Dim expiryFormatted As String = "Not Available"
                    If validation IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validation.expires_at) Then
                        Dim expiryDate As DateTime
                        If DateTime.TryParse(validation.expires_at, expiryDate) Then
                            ' The email shows the expiry as dd-MM-yyyy, or "Not Available" if it
                            ' is missing or unparsable.
                            expiryFormatted = expiryDate.ToString("dd-MM-yyyy")
                        End If
                    End If

                    Await EmailProvider.SendActivationEmailAsync(
                        email,
                        name,
                        licenseKey,
                        expiryFormatted)

                Catch ex As Exception
                    Debug.WriteLine("Activation email error: " & ex.Message)
                End Try

                Return (True, "Activation successful!")
            Else
                Try
                    Dim json_res As JObject = JsonConvert.DeserializeObject(Of JObject)(responseBody)
                    ' The "error" field is preferred over "message".
                    Dim serverError As String = If(json_res?("error")?.ToString(), json_res?("message")?.ToString())
                    ' Two exact server texts are mapped to friendlier wording; any other non-empty
                    ' server text is passed through unchanged.
                    If serverError = "License key is already activated." Then
                        Return (False, "Product key is already activated, kindly contact ElbeVex Support for reactivation")
                    ElseIf serverError = "License key not found." Then
                        Return (False, "Incorrect product key, enter a valid product key and try again")
                    ElseIf Not String.IsNullOrEmpty(serverError) Then
                        Return (False, serverError)
                    End If
                Catch
                    ' If the body is not JSON, it is shown as-is only when it is non-empty and
                    ' shorter than 100 characters.
                    If Not String.IsNullOrEmpty(responseBody) AndAlso responseBody.Length < 100 Then
                        Return (False, responseBody)
                    End If
                End Try
                Return (False, "Activation rejected. Verify your key or device binding.")
            End If
        Catch ex As Exception
            ' Any exception reaching this point, including file-write failures after a successful
            ' reply, is reported to the caller as a network error.
            Debug.WriteLine("Activation Error: " & ex.Message)
            Return (False, "Network error: Unable to reach the activation server.")
        End Try
    End Function

    ''' <summary>
    ''' Only queries the server and leaves local state unchanged. It returns the reply's "status"
    ''' text, "invalid" for a non-success reply or a missing status, and "error" when an exception
    ''' occurs.
    ''' </summary>
    Public Async Function CheckActivationStatus(licenseKey As String) As Task(Of String)
        Try
            Dim payload = New With {.key = licenseKey}
            Dim content As New StringContent(JsonConvert.SerializeObject(payload), Encoding.UTF8, "application/json")
            Dim response = Await HttpClient.PostAsync($"{ApiBaseUrl}/activation-status", content)
            Dim json As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Dim obj As JObject = JsonConvert.DeserializeObject(Of JObject)(json)
                Dim status As String = obj?("status")?.ToString()
                If Not String.IsNullOrWhiteSpace(status) Then Return status
            End If
            Return "invalid"
        Catch ex As Exception
            Debug.WriteLine("CheckActivationStatus Error: " & ex.Message)
            Return "error"
        End Try
    End Function

    ''' <summary>
    ''' Stores the key and reply and sets the burn flag just as Activate does, but it sends no
    ''' email, skips Validate and passes server errors through without remapping.
    ''' </summary>
    Public Async Function Reactivate(licenseKey As String) As Task(Of (Boolean, String))
        Try
            Dim macAddress As String = GetMacAddress()
            Dim payload = New With {.key = licenseKey, .mac_address = macAddress}
            Dim content As New StringContent(JsonConvert.SerializeObject(payload), Encoding.UTF8, "application/json")
            Dim response = Await HttpClient.PostAsync($"{ApiBaseUrl}/reactivate", content)
            Dim json As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Dim rawBytes = Encoding.UTF8.GetBytes(licenseKey)
                Dim encryptedBytes = EncryptionHelper.Encrypt(rawBytes)
                File.WriteAllText(LicenseKeyPath, Convert.ToBase64String(encryptedBytes))
                File.WriteAllText(LicenseDetailsPath, json)
                MarkMachineAsBurned()
                Return (True, "Reactivation successful!")
            Else
                Try
                    Dim json_res As JObject = JsonConvert.DeserializeObject(Of JObject)(json)
                    Dim serverError As String = If(json_res?("error")?.ToString(), json_res?("message")?.ToString())
                    If Not String.IsNullOrEmpty(serverError) Then Return (False, serverError)
                Catch
                End Try
                Return (False, "Reactivation failed. Please contact ElbeVex Support.")
            End If
        Catch ex As Exception
            Debug.WriteLine("Reactivation Error: " & ex.Message)
            Return (False, "Network error: Unable to reach the activation server.")
        End Try
    End Function

    ''' <summary>
    ''' With no saved key there is nothing to release, so this returns True. Otherwise it only
    ''' notifies the server and leaves the local key and details files in place.
    ''' </summary>
    Public Async Function Deactivate() As Task(Of Boolean)
        Try
            Dim savedKey As String = GetSavedLicenseKey()
            If String.IsNullOrEmpty(savedKey) Then Return True
            Dim macAddress As String = GetMacAddress()
            Dim deactivateRequest = New With {.key = savedKey, .mac_address = macAddress}
            Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(deactivateRequest), Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = Await HttpClient.PostAsync($"{ApiBaseUrl}/deactivate", content)
            Return response.IsSuccessStatusCode
        Catch
            Return False
        End Try
    End Function

    Public Async Function Validate() As Task(Of ValidateResponse)
        Dim savedKey As String = GetSavedLicenseKey()
        ' Without a saved key the result comes entirely from local trial data; the server is not
        ' contacted.
        If String.IsNullOrEmpty(savedKey) Then Return CheckTrialStatus()

        Try
            Dim macAddress As String = GetMacAddress()
            Dim validateRequest = New With {.key = savedKey, .mac_address = macAddress}
            Dim json = JsonConvert.SerializeObject(validateRequest)
            Dim content = New StringContent(json, Encoding.UTF8, "application/json")
            Dim response = Await HttpClient.PostAsync($"{ApiBaseUrl}/validate", content)

            Dim responseJson = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Dim validatedLicense As ValidateResponse = JsonConvert.DeserializeObject(Of ValidateResponse)(responseJson)
                ' LicenseType is set only on the returned object, while the file gets the raw
                ' JSON. That is why GetCachedValidFullLicense treats a blank type as full.
                validatedLicense.LicenseType = "Full"
                File.WriteAllText(LicenseDetailsPath, responseJson)
                Return validatedLicense
            End If

            Try
                ' Any non-success reply deletes the cache, so a license the server rejected cannot
                ' later pass through the offline fallback.
                If File.Exists(LicenseDetailsPath) Then
                    File.Delete(LicenseDetailsPath)
                End If
            Catch
            End Try

            Dim validationError As String = "License validation was rejected by the server."
            Try
                Dim json_res As JObject = JsonConvert.DeserializeObject(Of JObject)(responseJson)
                ' Uses "error", then "message", and falls back to the default text when both are
                ' absent or the body is not JSON.
                validationError = If(json_res?("error")?.ToString(), json_res?("message")?.ToString())
                If String.IsNullOrWhiteSpace(validationError) Then
                    validationError = "License validation was rejected by the server."
                End If
            Catch
            End Try

            Return New ValidateResponse With {
                .validation_status = "invalid",
                .LicenseType = "None",
                .message = validationError
            }
        Catch ex As Exception
            Debug.WriteLine("License Validation Error: " & ex.Message)
            ' Only exceptions, such as a failed request, reach the cached fallback; a server
            ' rejection returned earlier never does.
            Dim cachedLicense As ValidateResponse = GetCachedValidFullLicense()
            If cachedLicense IsNot Nothing Then Return cachedLicense
        End Try
        ' Reached only when an exception occurred and no valid cached full license was found.
        Return New ValidateResponse With {
            .validation_status = "invalid",
            .LicenseType = "None",
            .message = "Unable to contact the license server. Connect to the internet and try again."
        }
    End Function
End Class
