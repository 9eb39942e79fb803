' Shows the result screen after a license is activated or a trial starts. When the window loads,
' it refreshes the license held in MainWindow.CurrentLicense from the license service, unless that
' license is already "Full". It then fills in the title, colour, message and an optional expiry
' line for either the full-license case or the trial case. The Continue button closes the window
' with a positive dialog result.
Imports System.Windows
Imports ElbeVex.Core

''' <summary>
''' Activation success window shown after registration/trial start.
''' Handles both license activation and trial start display.
''' </summary>
Partial Public Class ActivationSuccessWindow
    Inherits Window

    ''' <summary>
    ''' Used only by the Loaded handler to re-validate the license.
    ''' </summary>
    Private ReadOnly _licenseService As LicenseService = New LicenseService()

    Public Sub New()
        InitializeComponent()
        ' The content is filled in on Loaded rather than in the constructor, because filling it in
        ' needs an awaited server call.
        AddHandler Me.Loaded, AddressOf ActivationSuccessWindow_Loaded
    End Sub

    Private Async Sub ActivationSuccessWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Fetch the latest license information from server to get correct valid till date
        If MainWindow.CurrentLicense Is Nothing OrElse MainWindow.CurrentLicense.LicenseType <> "Full" Then
            ' The result replaces the shared license even when it is Nothing, and anything that is
            ' not "Full" falls through to the trial text below.
            Dim licenseInfo = Await _licenseService.Validate()
            MainWindow.CurrentLicense = licenseInfo
        End If

        ' Check if this is actual activation or just trial start
        If MainWindow.CurrentLicense IsNot Nothing AndAlso MainWindow.CurrentLicense.LicenseType = "Full" Then
            txtSuccessTitle.Text = "Activation Successful!"
            ' BrushConverter turns the hex colour text into a Brush, and CType narrows its Object
            ' result.
            txtSuccessTitle.Foreground = CType(New System.Windows.Media.BrushConverter().ConvertFrom("#0B7A39"), System.Windows.Media.Brush)
            txtSuccessMessage.Text = "Thank you for choosing ElbeVex. Your pro features are now fully unlocked."
            ShowLicenseValidity(MainWindow.CurrentLicense)
        Else
            txtSuccessTitle.Text = "Trial Started!"
            txtSuccessTitle.Foreground = CType(New System.Windows.Media.BrushConverter().ConvertFrom("#F36F21"), System.Windows.Media.Brush)
            txtSuccessMessage.Text = "Your 7-day evaluation has begun. You have full access to all features during this period."
            ShowLicenseValidity(MainWindow.CurrentLicense)
        End If
    End Sub

    ''' <summary>
    ''' Collapsing the line when no date can be derived keeps an empty label from taking up space in
    ''' the layout.
    ''' </summary>
    Private Sub ShowLicenseValidity(licenseInfo As ValidateResponse)
        Dim validTill = FormatValidTillDate(licenseInfo)
        If String.IsNullOrWhiteSpace(validTill) Then
            txtLicenseValidTill.Visibility = Visibility.Collapsed
            txtLicenseValidTill.Text = String.Empty
        Else
            txtLicenseValidTill.Text = $"License valid till: {validTill}"
            txtLicenseValidTill.Visibility = Visibility.Visible
        End If
    End Sub

    Private Function FormatValidTillDate(licenseInfo As ValidateResponse) As String
        If licenseInfo Is Nothing Then
            Return String.Empty
        End If

        ' An explicit expires_at always wins over DaysLeft. Text that DateTime parses is shown as
        ' day-month-year, and text it cannot parse is shown trimmed but otherwise as it came.
        If Not String.IsNullOrWhiteSpace(licenseInfo.expires_at) Then
            Dim expiresAt As DateTime
            If DateTime.TryParse(licenseInfo.expires_at, expiresAt) Then
                Return expiresAt.ToString("dd-MM-yyyy")
            End If

            Return licenseInfo.expires_at.Trim()
        End If

        ' The fallback applies only to trials with zero or more days left. For example, DaysLeft 5
        ' gives today's date plus five days, 0 gives today, and a negative value gives no line.
        If String.Equals(licenseInfo.LicenseType, "Trial", StringComparison.OrdinalIgnoreCase) AndAlso licenseInfo.DaysLeft >= 0 Then
            Dim expiryDate = DateTime.Now.Date.AddDays(CDbl(licenseInfo.DaysLeft))
            Return expiryDate.ToString("dd-MM-yyyy")
        End If

        Return String.Empty
    End Function

    Private Sub Continue_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult lets the caller of ShowDialog see True. In WPF this only works for
        ' a window opened with ShowDialog.
        DialogResult = True
        Close()
    End Sub

End Class
