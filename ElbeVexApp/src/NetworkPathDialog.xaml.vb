' A WPF dialog that collects a UNC path and, optionally, a username, password and domain,
' pre-filled from values the caller passes in. The constructor fills the controls, wires the
' handlers and sets which credential fields are enabled; the Loaded handler focuses the path and
' re-syncs those fields. OK runs ValidateInputs, which calls IsValidUncPath: on any error a
' warning box is shown and the dialog stays open, otherwise DialogResult becomes True. After that,
' callers read the trimmed results through the read-only properties.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class NetworkPathDialog
    Inherits Window

    ''' <summary>
    ''' When True, a blank password passes validation even with credentials on, so an edit can keep
    ''' a previously stored password; the password box is never pre-filled.
    ''' </summary>
    Private ReadOnly _allowBlankPasswordToPreserveExisting As Boolean

    Public Sub New()
        ' Defaults: empty path, credentials off, and a blank password is not allowed.
        Me.New(String.Empty, False, String.Empty, String.Empty, False)
    End Sub

    Public Sub New(ByVal existingNetworkPath As String,
                   ByVal existingUseCredentials As Boolean,
                   ByVal existingUsername As String,
                   ByVal existingDomain As String,
                   ByVal allowBlankPasswordToPreserveExisting As Boolean)
        InitializeComponent()

        _allowBlankPasswordToPreserveExisting = allowBlankPasswordToPreserveExisting

        ' Null inputs become empty strings before Trim, so passing Nothing cannot throw here.
        txtNetworkPath.Text = If(existingNetworkPath, String.Empty).Trim()
        chkUseCredentials.IsChecked = existingUseCredentials
        txtUsername.Text = If(existingUsername, String.Empty).Trim()
        txtDomain.Text = If(existingDomain, String.Empty).Trim()
        ' Existing passwords are never shown, so edits depend on
        ' _allowBlankPasswordToPreserveExisting to accept a blank box.
        txtPassword.Password = String.Empty

        AddHandler Me.Loaded, AddressOf OnDialogLoaded
        AddHandler chkUseCredentials.Checked, AddressOf OnUseCredentialsChanged
        AddHandler chkUseCredentials.Unchecked, AddressOf OnUseCredentialsChanged
        AddHandler btnOK.Click, AddressOf OnOkClicked
        AddHandler btnCancel.Click, AddressOf OnCancelClicked

        ' IsChecked was set before the Checked/Unchecked handlers were attached, so the enabled
        ' state has to be applied explicitly here.
        UpdateCredentialFields()
    End Sub

    Public ReadOnly Property SelectedNetworkPath As String
        Get
            Return txtNetworkPath.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property UseCredentials As Boolean
        Get
            ' IsChecked is a nullable Boolean; an indeterminate state (Nothing) counts as no
            ' credentials.
            Return chkUseCredentials.IsChecked.GetValueOrDefault(False)
        End Get
    End Property

    Public ReadOnly Property Username As String
        Get
            Return txtUsername.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            ' Unlike the other values the password is not trimmed, so leading and trailing spaces
            ' are kept.
            Return txtPassword.Password
        End Get
    End Property

    Public ReadOnly Property Domain As String
        Get
            Return txtDomain.Text.Trim()
        End Get
    End Property

    Private Sub OnDialogLoaded(ByVal sender As Object,
                               ByVal e As RoutedEventArgs)
        txtNetworkPath.Focus()
        txtNetworkPath.SelectAll()
        UpdateCredentialFields()
    End Sub

    Private Sub OnUseCredentialsChanged(ByVal sender As Object,
                                        ByVal e As RoutedEventArgs)
        UpdateCredentialFields()
    End Sub

    Private Sub UpdateCredentialFields()
        Dim credentialsEnabled As Boolean = UseCredentials

        txtUsername.IsEnabled = credentialsEnabled
        txtPassword.IsEnabled = credentialsEnabled
        txtDomain.IsEnabled = credentialsEnabled
    End Sub

    Private Sub OnOkClicked(ByVal sender As Object,
                            ByVal e As RoutedEventArgs)
        Dim validationError As String = ValidateInputs()

        ' ValidateInputs returns an empty string for valid input, so any text here means the check
        ' failed.
        If Not String.IsNullOrWhiteSpace(validationError) Then
            MessageBox.Show(validationError,
                            "Invalid NAS / Network Path",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Return
        End If

        DialogResult = True
        Close()
    End Sub

    Private Sub OnCancelClicked(ByVal sender As Object,
                                ByVal e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Checks run in order and only the first failure message is returned; an empty string means
    ''' every check passed.
    ''' </summary>
    Private Function ValidateInputs() As String
        Dim networkPath As String = SelectedNetworkPath

        If String.IsNullOrWhiteSpace(networkPath) Then
            Return "Please enter a NAS / network path."
        End If

        If Not IsValidUncPath(networkPath) Then
            Return "Please enter a valid UNC path in the format \\Server\Share or \\Server\Share\Folder."
        End If

        ' Username and password are checked only while the checkbox is ticked, so text left in
        ' disabled fields never blocks OK.
        If UseCredentials AndAlso String.IsNullOrWhiteSpace(Username) Then
            Return "Please enter the NAS username."
        End If

        ' Example: credentials on, username "admin", password blank: with the flag False this
        ' returns the password message; with it True validation passes.
        If UseCredentials AndAlso String.IsNullOrWhiteSpace(Password) AndAlso Not _allowBlankPasswordToPreserveExisting Then
            Return "Please enter the NAS password."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Requires a leading "\\", then a server and share, and no empty segment anywhere.
    ''' "\\nas\backup" passes; "\\nas" (one segment), "\\nas\backup\" (trailing empty segment) and
    ''' "\\nas\\backup" (empty middle segment) all fail. This is stricter than
    ''' NetworkSourcePathDialog.ExtractShareRoot, which drops empty entries.
    ''' </summary>
    Private Shared Function IsValidUncPath(ByVal path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then
            Return False
        End If

        Dim normalizedPath As String = path.Trim()

        If Not normalizedPath.StartsWith("\\") Then
            Return False
        End If

        Dim withoutLeadingSlashes As String = normalizedPath.Substring(2)

        If String.IsNullOrWhiteSpace(withoutLeadingSlashes) Then
            Return False
        End If

        Dim segments As String() = withoutLeadingSlashes.Split("\"c)

        If segments.Length < 2 Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(segments(0)) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(segments(1)) Then
            Return False
        End If

        ' Also covers deeper folder segments, so a trailing backslash or a doubled separator
        ' anywhere after the share is rejected.
        For Each segment As String In segments
            If String.IsNullOrWhiteSpace(segment) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
