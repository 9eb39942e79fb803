' Turns backup-job and license events into tray balloon messages through
' TrayManager.ShowNotification, and logs each notification shown through LoggingProvider. Each
' public method makes its inputs null-safe, trimmed and length-capped before building the text.
' Each also wraps its whole body in Try/Catch, so a notification failure is logged and never
' reaches the caller. Failure text goes through BackupFailureClassifier, so the balloon shows the
' classifier's notification message rather than the raw error.
Imports System.Windows.Forms
Imports ElbeVex.Core

Public NotInheritable Class NotificationHelper
    Private Sub New()
    End Sub

    Public Shared Sub ShowJobSuccess(ByVal jobName As String,
                                     Optional ByVal sizeSummary As String = "")
        ' Exceptions from sanitizing, showing or logging are caught and logged, never rethrown.
        Try
            Dim safeJobName As String = SanitizeJobName(jobName)
            Dim safeSizeSummary As String = SanitizeSuccessSummary(sizeSummary)

            Dim message As String = $"Backup Completed Successfully{vbCrLf}Job: {safeJobName}"

            ' The size line is left out entirely when the summary is blank.
            If Not String.IsNullOrWhiteSpace(safeSizeSummary) Then
                message &= $"{vbCrLf}{safeSizeSummary}"
            End If

            TrayManager.ShowNotification("ElbeVex",
                                         message,
                                         ToolTipIcon.Info)

            ' The info entry is written only if ShowNotification returned without throwing.
            LoggingProvider.LogInfo($"Tray notification shown (Success) | Job: {safeJobName}")
        Catch ex As Exception
            LoggingProvider.LogException(ex, "NotificationHelper.ShowJobSuccess")
        End Try
    End Sub

    Public Shared Sub ShowJobFailure(ByVal jobName As String,
                                     ByVal errorMessage As String)
        Try
            Dim safeJobName As String = SanitizeJobName(jobName)
            Dim safeError As String = SanitizeFailureMessage(errorMessage)

            ' The raw errorMessage never appears in the balloon; only the classified text from
            ' SanitizeFailureMessage does.
            Dim message As String = $"Backup Failed: {safeJobName}{vbCrLf}{safeError}"

            TrayManager.ShowNotification("ElbeVex - Attention Required",
                                         message,
                                         ToolTipIcon.Warning)

            LoggingProvider.LogInfo($"Tray notification shown (Failure) | Job: {safeJobName}")
        Catch ex As Exception
            LoggingProvider.LogException(ex, "NotificationHelper.ShowJobFailure")
        End Try
    End Sub

    Public Shared Sub ShowJobCancelled(ByVal jobName As String)
        Try
            Dim safeJobName As String = SanitizeJobName(jobName)
            Dim message As String = $"Backup Cancelled{vbCrLf}Job: {safeJobName}"

            TrayManager.ShowNotification("ElbeVex",
                                         message,
                                         ToolTipIcon.Info)

            LoggingProvider.LogInfo($"Tray notification shown (Cancelled) | Job: {safeJobName}")
        Catch ex As Exception
            LoggingProvider.LogException(ex, "NotificationHelper.ShowJobCancelled")
        End Try
    End Sub

    Public Shared Sub ShowLicenseExpiryReminder(ByVal licenseType As String,
                                                ByVal daysLeft As Integer,
                                                Optional ByVal validTillText As String = "")
        Try
            Dim safeLicenseType As String = If(licenseType, String.Empty).Trim()
            ' Only exactly 1 uses the singular; 0 gives "expires in 0 days", and negative values
            ' are not treated specially.
            Dim dayWord As String = If(daysLeft = 1, "day", "days")
            Dim message As String

            ' The licence type is compared trimmed and without regard to case. Any other value,
            ' including blank, gets the product-licence wording.
            If String.Equals(safeLicenseType, "Trial", StringComparison.OrdinalIgnoreCase) Then
                message = $"Trial license expires in {daysLeft} {dayWord}.{vbCrLf}Activate the product with a valid product key to keep backups running."
            Else
                message = $"Product license expires in {daysLeft} {dayWord}."

                ' validTillText is inserted exactly as given, with no trimming or length cap.
                If Not String.IsNullOrWhiteSpace(validTillText) Then
                    message &= $"{vbCrLf}Valid till: {validTillText}"
                End If

                message &= $"{vbCrLf}Renew or reactivate before expiry to keep backups running."
            End If

            TrayManager.ShowNotification("ElbeVex - License Reminder",
                                         message,
                                         ToolTipIcon.Warning)

            LoggingProvider.LogInfo($"Tray notification shown (License Reminder) | Type: {safeLicenseType} | DaysLeft: {daysLeft}")
        Catch ex As Exception
            LoggingProvider.LogException(ex, "NotificationHelper.ShowLicenseExpiryReminder")
        End Try
    End Sub

    ''' <summary>
    ''' Blank or Nothing becomes "Unnamed Job". Names over 50 characters are cut to 47 plus "...",
    ''' so a 60-character name becomes exactly 50. Line breaks inside the name are left as they are.
    ''' </summary>
    Private Shared Function SanitizeJobName(ByVal jobName As String) As String
        Dim safeValue As String = If(jobName, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(safeValue) Then
            Return "Unnamed Job"
        End If

        If safeValue.Length > 50 Then
            safeValue = safeValue.Substring(0, 47) & "..."
        End If

        Return safeValue
    End Function

    Private Shared Function SanitizeSuccessSummary(ByVal sizeSummary As String) As String
        Dim safeValue As String = If(sizeSummary, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(safeValue) Then
            Return String.Empty
        End If

        ' CR and LF are each replaced with a space so the summary stays on one line; "a\r\nb"
        ' becomes "a  b" with two spaces.
        safeValue = safeValue.Replace(vbCr, " ").Replace(vbLf, " ").Trim()

        ' Capped at 80 characters: 77 plus "...".
        If safeValue.Length > 80 Then
            safeValue = safeValue.Substring(0, 77) & "..."
        End If

        Return safeValue
    End Function

    Private Shared Function SanitizeFailureMessage(ByVal errorMessage As String) As String
        Dim safeValue As String = If(errorMessage, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(safeValue) Then
            Return "A backup error occurred. Open Logs for details."
        End If

        ' The text is flattened to one line before classification, so the classifier sees the same
        ' single-line text.
        safeValue = safeValue.Replace(vbCr, " ").Replace(vbLf, " ").Trim()

        ' Only the message is supplied; the other two arguments are Nothing. A Nothing result is
        ' handled by the ?. below.
        Dim failureInfo As BackupFailureInfo = BackupFailureClassifier.ClassifyMessage(safeValue, Nothing, Nothing)
        Dim simpleMessage As String = If(failureInfo?.NotificationMessage, String.Empty).Trim()

        ' This fallback covers text the classifier could not turn into a message, while the
        ' earlier one covers blank input.
        If String.IsNullOrWhiteSpace(simpleMessage) Then
            simpleMessage = "Backup failed. Open Logs for details."
        End If

        ' Capped at 140 characters: 137 plus "...".
        If simpleMessage.Length > 140 Then
            simpleMessage = simpleMessage.Substring(0, 137) & "..."
        End If

        Return simpleMessage
    End Function
End Class
