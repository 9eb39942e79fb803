' A WPF dialog that collects a UNC path and required credentials for a network source. It closes
' with DialogResult True only after the input passes format checks and a live read test through
' NetworkShareAccessTester. It also provides the shared ExtractShareRoot and IsValidUncPath
' helpers; the tester uses ExtractShareRoot to find where to connect. Text values are returned
' trimmed; the password is returned as typed.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class NetworkSourcePathDialog
    Inherits Window

    Public Sub New()
        InitializeComponent()

        AddHandler Me.Loaded, AddressOf OnDialogLoaded
        AddHandler btnOK.Click, AddressOf OnOkClicked
        AddHandler btnCancel.Click, AddressOf OnCancelClicked
    End Sub

    Public ReadOnly Property SelectedNetworkPath As String
        Get
            Return txtNetworkPath.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property Username As String
        Get
            Return txtUsername.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return txtPassword.Password
        End Get
    End Property

    Public ReadOnly Property Domain As String
        Get
            Return txtDomain.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string whenever the entered path has no extractable \\server\share.
    ''' </summary>
    Public ReadOnly Property ShareRoot As String
        Get
            Return ExtractShareRoot(SelectedNetworkPath)
        End Get
    End Property

    Private Sub OnDialogLoaded(ByVal sender As Object,
                               ByVal e As RoutedEventArgs)
        txtNetworkPath.Focus()
    End Sub

    Private Sub OnOkClicked(ByVal sender As Object,
                            ByVal e As RoutedEventArgs)
        Dim validationError As String = ValidateInputs()

        If Not String.IsNullOrWhiteSpace(validationError) Then
            MessageBox.Show(validationError,
                            "Invalid Network Source",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Return
        End If

        ' The test runs synchronously inside the click handler, so the dialog waits until the
        ' network call finishes.
        Try
            NetworkShareAccessTester.TestReadAccess(SelectedNetworkPath,
                                                    Username,
                                                    Password,
                                                    Domain)
        Catch ex As Exception
            MessageBox.Show("ElbeVex could not access this shared folder with the supplied credentials." & Environment.NewLine & Environment.NewLine & ex.Message,
                            "Network Source Access Failed",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Return
        End Try

        DialogResult = True
        Close()
    End Sub

    Private Sub OnCancelClicked(ByVal sender As Object,
                                ByVal e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Function ValidateInputs() As String
        If String.IsNullOrWhiteSpace(SelectedNetworkPath) Then
            Return "Please enter the shared network folder path."
        End If

        If Not IsValidUncPath(SelectedNetworkPath) Then
            Return "Please enter a valid UNC path in the format \\Server\Share or \\Server\Share\Folder."
        End If

        ' Unlike NetworkPathDialog, credentials are always required here; there is no option to
        ' skip them or leave the password blank.
        If String.IsNullOrWhiteSpace(Username) Then
            Return "Please enter the username that can read this shared folder."
        End If

        If String.IsNullOrWhiteSpace(Password) Then
            Return "Please enter the password for this shared folder account."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' A path counts as valid exactly when a share root can be extracted from it. Because empty
    ''' entries are dropped, "\\nas\backup\" and "\\nas\\backup" pass here, although
    ''' NetworkPathDialog rejects them.
    ''' </summary>
    Public Shared Function IsValidUncPath(ByVal path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(ExtractShareRoot(path))
    End Function

    ''' <summary>
    ''' Examples: " \\nas\backup\daily " gives "\\nas\backup"; "\\nas" gives ""; "C:\data" gives "";
    ''' blank or Nothing gives "".
    ''' </summary>
    Public Shared Function ExtractShareRoot(ByVal uncPath As String) As String
        If String.IsNullOrWhiteSpace(uncPath) Then
            Return String.Empty
        End If

        Dim normalizedPath As String = uncPath.Trim()

        If Not normalizedPath.StartsWith("\\") Then
            Return String.Empty
        End If

        ' RemoveEmptyEntries collapses doubled or trailing separators, so "\\nas\\backup\" splits
        ' into "nas" and "backup".
        Dim segments As String() = normalizedPath.Substring(2).Split(New Char() {"\"c},
                                                                         StringSplitOptions.RemoveEmptyEntries)

        If segments.Length < 2 Then
            Return String.Empty
        End If

        ' Each name is trimmed, so "\\ nas \ backup" yields "\\nas\backup"; a whitespace-only name
        ' becomes empty and is rejected below.
        Dim serverName As String = segments(0).Trim()
        Dim shareName As String = segments(1).Trim()

        If String.IsNullOrWhiteSpace(serverName) OrElse String.IsNullOrWhiteSpace(shareName) Then
            Return String.Empty
        End If

        Return $"\\{serverName}\{shareName}"
    End Function
End Class
