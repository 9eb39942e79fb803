' Runs a two-step license activation dialog. First a product key is checked with the license
' service, and the status string it returns decides what happens next: the window reactivates
' right away, asks for registration details, or shows an error and lets the user retry. The
' details step fills cascading state, district and city dropdowns from an address catalog that is
' loaded once in the constructor, so each selection narrows the next list and clears the lists
' below it. On either successful path the license is validated again, the result is stored in
' MainWindow.CurrentLicense, and a success dialog is shown modally before this window closes with
' DialogResult set to True. The status text, spinner visibility and button enabled states are
' shared UI state, and every handler resets them on its exit paths.
Imports System.Net.NetworkInformation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Threading.Tasks
Imports ElbeVex.Core

Public Class LicenseActivationWindow
    ''' <summary>
    ''' One service instance handles every status check, activation and validation call this window
    ''' makes.
    ''' </summary>
    Private ReadOnly _licenseService As New LicenseService()
    ''' <summary>
    ''' The catalog is filled in the constructor and only read afterwards. Each entry holds a state
    ''' name with its districts, and each district holds its cities, which the dropdown handlers
    ''' look up by name.
    ''' </summary>
    Private ReadOnly _addressCatalog As List(Of AddressState)

    Public Sub New()
        InitializeComponent()
        ' The catalog must be loaded before InitializeAddressDropdowns runs, because that method
        ' reads it to fill the state list.
        _addressCatalog = AddressCatalogService.LoadIndiaLocations()
        InitializeAddressDropdowns()
    End Sub

    Private Sub InitializeAddressDropdowns()
        Try
            ' Only the state names go into the list, so SelectedItem is a plain string that the
            ' handlers match back against the catalog. Any failure here is logged and leaves the
            ' dropdowns as they are.
            StateComboBox.ItemsSource = _addressCatalog.Select(Function(s) s.state).ToList()
            StateComboBox.SelectedIndex = -1

            ' District and city start empty and disabled until a state is picked, which keeps the
            ' selection order top-down.
            DistrictComboBox.ItemsSource = Nothing
            DistrictComboBox.IsEnabled = False

            CityComboBox.ItemsSource = Nothing
            CityComboBox.IsEnabled = False
        Catch ex As Exception
            LoggingProvider.LogException(ex, "LicenseActivationWindow.InitializeAddressDropdowns")
        End Try
    End Sub

    Private Sub StateComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim selectedState = GetSelectedComboText(StateComboBox)
            ' Matching ignores case. An empty or unmatched selection yields Nothing.
            Dim state = _addressCatalog.FirstOrDefault(Function(s) String.Equals(s.state, selectedState, StringComparison.OrdinalIgnoreCase))

            ' With no matching state the district box gets an empty list and is disabled. For
            ' example, a state with three districts shows those three names with none selected.
            DistrictComboBox.ItemsSource = If(state Is Nothing, New List(Of String)(), state.districts.Select(Function(d) d.district).ToList())
            DistrictComboBox.SelectedIndex = -1
            DistrictComboBox.IsEnabled = (state IsNot Nothing)

            ' Changing the state always empties and disables the city box, because any earlier
            ' city belonged to a district of the previous state.
            CityComboBox.ItemsSource = Nothing
            CityComboBox.SelectedIndex = -1
            CityComboBox.IsEnabled = False
        Catch ex As Exception
            LoggingProvider.LogException(ex, "LicenseActivationWindow.StateComboBox_SelectionChanged")
        End Try
    End Sub

    Private Sub DistrictComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim selectedState = GetSelectedComboText(StateComboBox)
            Dim selectedDistrict = GetSelectedComboText(DistrictComboBox)

            ' The state is looked up again because the dropdowns hold only names. If either the
            ' state or the district has no match, district stays Nothing and the city box is
            ' emptied and disabled.
            Dim state = _addressCatalog.FirstOrDefault(Function(s) String.Equals(s.state, selectedState, StringComparison.OrdinalIgnoreCase))
            Dim district = If(state Is Nothing, Nothing, state.districts.FirstOrDefault(Function(d) String.Equals(d.district, selectedDistrict, StringComparison.OrdinalIgnoreCase)))

            CityComboBox.ItemsSource = If(district Is Nothing, New List(Of String)(), district.cities.ToList())
            CityComboBox.SelectedIndex = -1
            CityComboBox.IsEnabled = (district IsNot Nothing)
        Catch ex As Exception
            LoggingProvider.LogException(ex, "LicenseActivationWindow.DistrictComboBox_SelectionChanged")
        End Try
    End Sub

    Private Shared Function GetSelectedComboText(comboBox As ComboBox) As String
        ' A missing box or no selection both give an empty string, so callers can test for
        ' "nothing chosen" with one IsNullOrWhiteSpace check.
        If comboBox Is Nothing OrElse comboBox.SelectedItem Is Nothing Then
            Return String.Empty
        End If

        Return comboBox.SelectedItem.ToString().Trim()
    End Function

    ' ---------------------------------------------------------------------------
    '  Set the status text to the error style color (muted orange)
    ' ---------------------------------------------------------------------------
    Private Sub SetStatusToErrorStyle()
        Try
            ' If the hex color cannot be converted, the catch falls back to a built-in orange
            ' brush so the error message still gets a warning color.
            StatusTextBlock.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F36F21"), Color))
        Catch
            StatusTextBlock.Foreground = Brushes.OrangeRed
        End Try
    End Sub

    ' ===========================================================================
    '  Step 1: Check Activation Status
    ' ===========================================================================
    Private Async Sub ContinueButton_Click(sender As Object, e As RoutedEventArgs)
        Dim licenseKey = LicenseKeyTextBox.Text.Trim()
        ' Resetting to gray first keeps a previous error color from carrying over to the next
        ' message.
        StatusTextBlock.Foreground = Brushes.Gray

        If String.IsNullOrWhiteSpace(licenseKey) Then
            StatusTextBlock.Text = "Please enter your product key."
            SetStatusToErrorStyle()
            Return
        End If

        StatusTextBlock.Text = "Checking..."
        ' The button is disabled while a check is in flight so repeated clicks cannot start
        ' overlapping requests. Each non-success branch below enables it again.
        ContinueButton.IsEnabled = False
        ActivationSpinner.Visibility = Visibility.Visible

        ' This reports only whether any network interface is up, not whether the activation server
        ' can be reached.
        If Not NetworkInterface.GetIsNetworkAvailable() Then
            StatusTextBlock.Text = "No internet connection. Activation requires an active connection."
            SetStatusToErrorStyle()
            ActivationSpinner.Visibility = Visibility.Collapsed
            ContinueButton.IsEnabled = True
            Return
        End If

        ' Any value other than the four named cases falls through to Case Else and is shown as a
        ' network error.
        Dim status = Await _licenseService.CheckActivationStatus(licenseKey)

        Select Case status
            Case "first_activation"
                ' Switches the window from the key step to the details step. Activate becomes the
                ' default button, so Enter triggers it, and focus moves to the name field.
                KeyPanel.Visibility = Visibility.Collapsed
                ActivationSpinner.Visibility = Visibility.Collapsed
                StatusTextBlock.Text = "Enter your details to activate."
                DetailsPanel.Visibility = Visibility.Visible
                ContinueButton.Visibility = Visibility.Collapsed
                ActivateButton.Visibility = Visibility.Visible
                ActivateButton.IsDefault = True
                NameTextBox.Focus()

            Case "reactivation"
                StatusTextBlock.Text = "Reactivating on this device..."
                ' The spinner and the disabled Continue button are left as they are here.
                ' DoReactivate either restores them or closes the window.
                Await DoReactivate(licenseKey)

            Case "expired"
                StatusTextBlock.Text = "This license has expired. Please contact ElbeVex Support."
                SetStatusToErrorStyle()
                ActivationSpinner.Visibility = Visibility.Collapsed
                ContinueButton.IsEnabled = True

            Case "invalid"
                StatusTextBlock.Text = "Invalid product key. Please check the key and try again."
                SetStatusToErrorStyle()
                ActivationSpinner.Visibility = Visibility.Collapsed
                ContinueButton.IsEnabled = True

            Case Else
                StatusTextBlock.Text = "Network error: Unable to reach the activation server."
                SetStatusToErrorStyle()
                ActivationSpinner.Visibility = Visibility.Collapsed
                ContinueButton.IsEnabled = True
        End Select
    End Sub

    ' ===========================================================================
    '  Step 2: Reactivation
    ' ===========================================================================
    Private Async Function DoReactivate(key As String) As Task
        ' Item1 reports success, and Item2 holds the message shown to the user on failure.
        Dim activateResult = Await _licenseService.Reactivate(key)

        If activateResult.Item1 Then
            ' Re-validate to populate MainWindow.CurrentLicense with full data
            Dim validated = Await _licenseService.Validate()
            MainWindow.CurrentLicense = validated

            ActivationSpinner.Visibility = Visibility.Collapsed
            Dim successWindow As New ActivationSuccessWindow() With {.Owner = Me}
            ' ShowDialog blocks until the success window closes, and only then is this dialog
            ' ended with a True result.
            successWindow.ShowDialog()
            DialogResult = True
            Close()
        Else
            StatusTextBlock.Text = activateResult.Item2
            SetStatusToErrorStyle()
            ActivationSpinner.Visibility = Visibility.Collapsed
            ContinueButton.IsEnabled = True
        End If
    End Function


    ' ===========================================================================
    '  Step 3: First Activation
    ' ===========================================================================
    Private Async Sub ActivateButton_Click(sender As Object, e As RoutedEventArgs)
        ' The key is read again from its text box, which was hidden after the first step but not
        ' cleared, so it still holds the key that was checked.
        Dim licenseKey = LicenseKeyTextBox.Text.Trim()
        Dim fullName = NameTextBox.Text.Trim()
        Dim phoneNumber = PhoneNumberTextBox.Text.Trim()
        Dim email = EmailTextBox.Text.Trim()
        Dim city = GetSelectedComboText(CityComboBox)
        Dim district = GetSelectedComboText(DistrictComboBox)
        Dim state = GetSelectedComboText(StateComboBox)
        ' The dealer code is the only optional input and is passed on even when it is empty.
        Dim dealerCode = DealerCodeTextBox.Text.Trim()

        StatusTextBlock.Foreground = Brushes.Gray

        ' Every field except the dealer code must be non-blank. The address values come from the
        ' dropdowns, so a skipped district or city stops activation here.
        If String.IsNullOrWhiteSpace(licenseKey) OrElse
           String.IsNullOrWhiteSpace(fullName) OrElse
           String.IsNullOrWhiteSpace(phoneNumber) OrElse
           String.IsNullOrWhiteSpace(email) OrElse
           String.IsNullOrWhiteSpace(city) OrElse
           String.IsNullOrWhiteSpace(district) OrElse
           String.IsNullOrWhiteSpace(state) Then
            StatusTextBlock.Text = "Please fill in all required fields."
            SetStatusToErrorStyle()
            ActivationSpinner.Visibility = Visibility.Collapsed
            Return
        End If

        StatusTextBlock.Text = "Activating..."
        ActivateButton.IsEnabled = False
        ActivationSpinner.Visibility = Visibility.Visible

        ' The connectivity check is repeated because time may have passed since the key was
        ' checked.
        If Not NetworkInterface.GetIsNetworkAvailable() Then
            StatusTextBlock.Text = "No internet connection. Activation requires an active connection."
            SetStatusToErrorStyle()
            ActivationSpinner.Visibility = Visibility.Collapsed
            ActivateButton.IsEnabled = True
            Return
        End If

        Dim activateResult = Await _licenseService.Activate(
            licenseKey, fullName, phoneNumber, email, city, district, state, dealerCode)

        If activateResult.Item1 Then
            ' Call validate to populate MainWindow.CurrentLicense with full data
            Dim validated = Await _licenseService.Validate()
            MainWindow.CurrentLicense = validated

            ActivationSpinner.Visibility = Visibility.Collapsed
            Dim successWindow As New ActivationSuccessWindow() With {.Owner = Me}
            successWindow.ShowDialog()
            DialogResult = True
            Close()
        Else
            ' On failure the service message is shown and only Activate is enabled again, so the
            ' user can correct the details and resend them.
            StatusTextBlock.Text = activateResult.Item2
            SetStatusToErrorStyle()
            ActivationSpinner.Visibility = Visibility.Collapsed
            ActivateButton.IsEnabled = True
        End If
    End Sub


End Class
