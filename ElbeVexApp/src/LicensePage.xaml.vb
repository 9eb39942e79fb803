Imports ElbeVex.Core
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class LicensePage
    Inherits Page

    Private ReadOnly licenseService As New LicenseService()
    Private isLicenseKeyVisible As Boolean = False
    Private fullLicenseKey As String = String.Empty
    Private currentLicenseInfo As ValidateResponse = Nothing

    Public Sub New()
        InitializeComponent()
        ' Loaded can fire again when the page is shown again, and each time the details are
        ' reloaded.
        AddHandler Me.Loaded, AddressOf LicensePage_Loaded
    End Sub

    Private Sub ClearLicenseDetails()
        NameTextBlock.Text = ""
        EmailTextBlock.Text = ""
        PhoneTextBlock.Text = ""
        ValidityTextBlock.Text = "N/A"
    End Sub

    Private Sub ToggleLicenseKeyViewButton_Click(sender As Object, e As RoutedEventArgs)
        If Not ToggleLicenseKeyViewButton.IsEnabled Then Return
        isLicenseKeyVisible = Not isLicenseKeyVisible
        UpdateLicenseKeyView()
    End Sub

    Private Sub UpdateLicenseKeyView()
        ' With no saved key, the mask stays on whatever isLicenseKeyVisible holds.
        If String.IsNullOrEmpty(fullLicenseKey) Then
            LicenseKeyTextBlock.Text = "********"
            ToggleLicenseKeyViewButton.Content = "View"
            Return
        End If

        If isLicenseKeyVisible Then
            LicenseKeyTextBlock.Text = fullLicenseKey
            ToggleLicenseKeyViewButton.Content = "Hide"
        Else
            ' Only the last five characters are shown. A 20-character key displays as eight
            ' asterisks plus characters 16 to 20. Keys of five or fewer characters stay fully
            ' masked.
            If fullLicenseKey.Length > 5 Then
                LicenseKeyTextBlock.Text = "********" & fullLicenseKey.Substring(fullLicenseKey.Length - 5)
            Else
                LicenseKeyTextBlock.Text = "********"
            End If
            ToggleLicenseKeyViewButton.Content = "View"
        End If
    End Sub

    Private Async Sub DeactivateButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' ### 1. ENTER KEY FOR TRIAL OR UNLICENSED ###
            If currentLicenseInfo Is Nothing Then
                ' Validate may return Nothing. Both flags are then False and the key-entry path
                ' runs.
                currentLicenseInfo = Await licenseService.Validate()
            End If

            ' Unlike LoadLicenseInfo, this ignores validation_status. An expired trial reaches the
            ' same branch either way.
            Dim isTrial = (currentLicenseInfo IsNot Nothing AndAlso currentLicenseInfo.LicenseType = "Trial")
            Dim isLicensed = (currentLicenseInfo IsNot Nothing AndAlso currentLicenseInfo.validation_status = "valid")

            ' A trial that still validates goes to key entry, not surrender. A missing or
            ' non-valid result also goes there, so surrender is offered only for a valid non-trial
            ' licence.
            If isTrial OrElse Not isLicensed Then

                ' Show the License Activation Window
                Dim activationWindow As New LicenseActivationWindow() With {
                        .Owner = Application.Current.MainWindow
                    }

                ' Show the window and check the result
                Dim result = activationWindow.ShowDialog()

                If result = True Then
                    ' LoadLicenseInfo reassigns this from MainWindow.CurrentLicense or a fresh
                    ' Validate call.
                    currentLicenseInfo = Nothing ' Ensure info is refreshed
                    ' Reload the TextBlocks
                    Await LoadLicenseInfo()
                End If

                Return ' Finished handling the Trial/Unlicensed case
            End If

            ' ### 2. DEACTIVATION FOR VALID LICENSE ###

            ' Ask the user for confirmation to deactivate their full license
            Dim messageBoxResult As MessageBoxResult = MessageBox.Show(
                "Are you sure you want to surrender this license on this machine? The application will close after successful deactivation.",
                "Confirm Deactivation",
                MessageBoxButton.YesNo,
                MessageBoxImage.Warning
            )

            If messageBoxResult = MessageBoxResult.Yes Then

                Dim surrenderSuccess As Boolean = Await licenseService.Deactivate()

                If surrenderSuccess Then
                    ' Remove the saved key and clear the MainWindow state
                    licenseService.DeleteLicenseKey()
                    ' LoadLicenseInfo trusts this cache before calling Validate, so it must be
                    ' cleared along with the saved key.
                    MainWindow.CurrentLicense = Nothing
                    currentLicenseInfo = Nothing ' Clear cached license info

                    ' MessageBox.Show blocks, so the user sees this before Shutdown runs.
                    MessageBox.Show("License deactivated successfully.", "Success", MessageBoxButton.OK, MessageBoxImage.Information)

                    ' Shut down the application
                    Application.Current.Shutdown()
                Else
                    ' On failure the saved key and cached info are kept, so the user can retry.
                    MessageBox.Show("Deactivation failed. Please check your internet connection.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If
        Catch ex As Exception
            ' An Async Sub has no caller to observe exceptions, so everything is caught here.
            MessageBox.Show("An error occurred: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub LicensePage_Loaded(sender As Object, e As RoutedEventArgs)
        Await LoadLicenseInfo()
    End Sub

    Private Async Function LoadLicenseInfo() As Task
        Try
            ' 1. Read the saved license key from file
            fullLicenseKey = licenseService.GetSavedLicenseKey()

            ' 2. API CONFIRMATION for latest details and caching the result
            Dim info = MainWindow.CurrentLicense
            ' A licence cached on MainWindow is used as-is. Validate runs only when none is
            ' cached.
            If info Is Nothing Then
                info = Await licenseService.Validate()
            End If
            currentLicenseInfo = info

            ' --- Set the UI state (Only Text, Color, and Button interaction) ---

            ' 1. TRIAL EVALUATION STATE
            If info IsNot Nothing AndAlso info.validation_status = "valid" AndAlso
               info.LicenseType = "Trial" Then

                LicenseStatusTextBlock.Text = "Trial Evaluation"
                LicenseStatusTextBlock.Foreground = New System.Windows.Media.BrushConverter().ConvertFrom("#F36F21")
                LicenseKeyTextBlock.Text = "NOT APPLICABLE"
                ' Disabled so a click cannot run UpdateLicenseKeyView and overwrite "NOT
                ' APPLICABLE".
                ToggleLicenseKeyViewButton.IsEnabled = False
                ToggleLicenseKeyViewButton.Content = "View"

                NameTextBlock.Text = "Evaluation User"
                EmailTextBlock.Text = "N/A"
                PhoneTextBlock.Text = "N/A"
                ValidityTextBlock.Text = $"{info.DaysLeft} Days Remaining"

                ' Only change button text, KEEP IT ENABLED for "Enter Key" flow
                DeactivateButton.Content = "Enter Product Key"

            ElseIf info IsNot Nothing AndAlso info.validation_status = "valid" Then
                ' 2. LICENSED ACTIVE STATE
                LicenseStatusTextBlock.Text = "Active"
                LicenseStatusTextBlock.Foreground = New System.Windows.Media.BrushConverter().ConvertFrom("#0B7A39")

                ' Key Display Logic (based on saved file state)
                If Not String.IsNullOrEmpty(fullLicenseKey) Then
                    ToggleLicenseKeyViewButton.IsEnabled = True
                    ' Every reload starts masked, so returning to the page never leaves the key
                    ' revealed.
                    isLicenseKeyVisible = False
                    UpdateLicenseKeyView()
                Else
                    LicenseKeyTextBlock.Text = "No License Found"
                    ToggleLicenseKeyViewButton.IsEnabled = False
                    ToggleLicenseKeyViewButton.Content = "View"
                End If

                ' Name/Email/Phone from the API response object
                NameTextBlock.Text = info.name
                EmailTextBlock.Text = info.email
                PhoneTextBlock.Text = info.phone
                ' An empty or missing expiry shows "N/A".
                ValidityTextBlock.Text = If(String.IsNullOrEmpty(info.expires_at), "N/A", info.expires_at)

                ' Only change button text, KEEP IT ENABLED for "Surrender" flow
                DeactivateButton.Content = "Surrender License"

            Else
                ' 3. INACTIVE / EXPIRED STATE
                LicenseStatusTextBlock.Text = "Inactive / Expired"
                LicenseStatusTextBlock.Foreground = System.Windows.Media.Brushes.Red

                ' Display whatever key we found locally
                LicenseKeyTextBlock.Text = If(String.IsNullOrEmpty(fullLicenseKey), "No License Found", "Invalid Key")
                ' When enabled here, a click replaces "Invalid Key" with the masked or full saved
                ' key.
                ToggleLicenseKeyViewButton.IsEnabled = Not String.IsNullOrEmpty(fullLicenseKey)
                ToggleLicenseKeyViewButton.Content = "View"

                ClearLicenseDetails()
                ' Only change button text, KEEP IT ENABLED for "Enter Key" flow
                DeactivateButton.Content = "Enter Product Key"
            End If

        Catch ex As Exception
            ' The labels keep their previous values. Only the cache is cleared, so the next button
            ' click validates again.
            currentLicenseInfo = Nothing
            Debug.WriteLine("Error in LoadLicenseInfo: " & ex.Message)
        End Try
    End Function

End Class
