' Decides whether a validated license is close enough to expiry to warrant a reminder and, if so,
' shows it at most once per day for the same key. ShowReminderIfNeeded works out days left and an
' expiry date, builds a key from them and today's date, and compares that key with the single key
' last stored in a state file. The marker is written only after the notification call returns, and
' both file accesses lock on ReminderLock.
Imports System.Globalization
Imports System.IO
Imports ElbeVex.Core

Public NotInheritable Class LicenseExpiryReminderService
    ''' <summary>
    ''' Inclusive upper bound: reminders fire when 0 to 7 days remain, so 8 days left is skipped.
    ''' </summary>
    Private Const ReminderWindowDays As Integer = 7
    Private Const ReminderStateFileName As String = "license.reminder.state"
    ''' <summary>
    ''' Serializes the state-file read and write across threads in this process.
    ''' </summary>
    Private Shared ReadOnly ReminderLock As New Object()

    Private Sub New()
    End Sub

    Public Shared Sub ShowReminderIfNeeded(ByVal licenseInfo As ValidateResponse)
        Try
            If licenseInfo Is Nothing Then Exit Sub

            If Not String.Equals(licenseInfo.validation_status, "valid", StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If

            ' A missing LicenseType becomes empty here and exits on the next check, so "None" and
            ' blank types never get reminders.
            Dim licenseType As String = If(licenseInfo.LicenseType, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(licenseType) OrElse String.Equals(licenseType, "None", StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If

            Dim resolvedDaysLeft As Integer?
            Dim resolvedExpiryDate As Date?

            ' Trial licenses trust the reported DaysLeft and derive a date from it only if
            ' expires_at is missing or unparseable.
            If String.Equals(licenseType, "Trial", StringComparison.OrdinalIgnoreCase) Then
                resolvedDaysLeft = licenseInfo.DaysLeft
                resolvedExpiryDate = ResolveExpiryDate(licenseInfo, resolvedDaysLeft)
            Else
                resolvedExpiryDate = ResolveExpiryDate(licenseInfo, Nothing)
                If resolvedExpiryDate.HasValue Then
                    ' Both dates are midnight values, so TotalDays is whole; an expiry three days
                    ' after today gives 3.
                    resolvedDaysLeft = CInt((resolvedExpiryDate.Value.Date - Date.Now.Date).TotalDays)
                ElseIf licenseInfo.DaysLeft > 0 Then
                    resolvedDaysLeft = licenseInfo.DaysLeft
                End If
            End If

            If Not resolvedDaysLeft.HasValue Then Exit Sub
            ' A negative value means the license has already expired.
            If resolvedDaysLeft.Value < 0 OrElse resolvedDaysLeft.Value > ReminderWindowDays Then Exit Sub

            Dim expiryDateText As String = If(resolvedExpiryDate.HasValue, resolvedExpiryDate.Value.ToString("dd-MM-yyyy"), String.Empty)
            ' The key changes when days left changes or the day rolls over, so each new day gives
            ' one new reminder.
            Dim reminderKey As String = BuildReminderKey(licenseType, resolvedExpiryDate, resolvedDaysLeft.Value)
            If HasReminderAlreadyShownToday(reminderKey) Then Exit Sub

            NotificationHelper.ShowLicenseExpiryReminder(licenseType, resolvedDaysLeft.Value, expiryDateText)
            ' Written after showing, so a failure in the notification skips the marker and the
            ' reminder can reappear.
            SaveReminderMarker(reminderKey)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "LicenseExpiryReminderService.ShowReminderIfNeeded")
        End Try
    End Sub

    Private Shared Function ResolveExpiryDate(ByVal licenseInfo As ValidateResponse, ByVal fallbackDaysLeft As Integer?) As Date?
        If licenseInfo Is Nothing Then Return Nothing

        Dim expiryDate As Date
        ' Date.TryParse uses the current culture, and any time part is dropped.
        If Not String.IsNullOrWhiteSpace(licenseInfo.expires_at) AndAlso Date.TryParse(licenseInfo.expires_at, expiryDate) Then
            Return expiryDate.Date
        End If

        If fallbackDaysLeft.HasValue AndAlso fallbackDaysLeft.Value >= 0 Then
            ' A trial with 2 days left resolves to today plus two days.
            Return Date.Now.Date.AddDays(fallbackDaysLeft.Value)
        End If

        Return Nothing
    End Function

    Private Shared Function BuildReminderKey(ByVal licenseType As String, ByVal expiryDate As Date?, ByVal daysLeft As Integer) As String
        ' "unknown" keeps keys distinct when no expiry date could be resolved.
        Dim expiryPart As String = If(expiryDate.HasValue, expiryDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), "unknown")
        Dim todayPart As String = Date.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return $"{licenseType.ToLowerInvariant()}|{expiryPart}|{daysLeft}|{todayPart}"
    End Function

    Private Shared Function HasReminderAlreadyShownToday(ByVal reminderKey As String) As Boolean
        SyncLock ReminderLock
            Try
                Dim reminderStatePath As String = GetReminderStatePath()
                If Not File.Exists(reminderStatePath) Then Return False

                ' The file holds only the last key, so any key stored on an earlier day never
                ' matches today's.
                Dim lastReminderKey As String = File.ReadAllText(reminderStatePath).Trim()
                Return String.Equals(lastReminderKey, reminderKey, StringComparison.Ordinal)
            Catch ex As Exception
                LoggingProvider.LogException(ex, "LicenseExpiryReminderService.HasReminderAlreadyShownToday")
                ' Read errors count as not shown, so the reminder is shown rather than suppressed.
                Return False
            End Try
        End SyncLock
    End Function

    Private Shared Sub SaveReminderMarker(ByVal reminderKey As String)
        SyncLock ReminderLock
            Try
                Dim reminderStatePath As String = GetReminderStatePath()
                Dim directoryPath As String = Path.GetDirectoryName(reminderStatePath)
                If Not String.IsNullOrWhiteSpace(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If

                ' Overwrites the previous key instead of appending.
                File.WriteAllText(reminderStatePath, reminderKey)
            Catch ex As Exception
                LoggingProvider.LogException(ex, "LicenseExpiryReminderService.SaveReminderMarker")
            End Try
        End SyncLock
    End Sub

    Private Shared Function GetReminderStatePath() As String
        ' CommonApplicationData is machine-wide, so the marker is shared by all users on the
        ' machine.
        Dim appDataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex")
        Return Path.Combine(appDataPath, ReminderStateFileName)
    End Function
End Class
