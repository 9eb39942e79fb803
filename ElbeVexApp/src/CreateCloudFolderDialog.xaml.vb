' Modal dialog that asks for a new cloud folder name. Callers may overwrite the three caption
' properties after construction. The Loaded handler copies them into the window title and text
' blocks, so any change must happen before the dialog is shown. Create closes with DialogResult
' True only for non-blank input, and FolderName returns the trimmed text.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CreateCloudFolderDialog

    Public Sub New()
        WindowCaption = "New Cloud Folder"
        DialogTitleText = "Create Backup Destination"
        DialogSubtitleText = "Enter a name for your new cloud folder."

        InitializeComponent()
    End Sub

    Public Property WindowCaption As String
    Public Property DialogTitleText As String
    Public Property DialogSubtitleText As String

    Public ReadOnly Property FolderName As String
        Get
            Return FolderNameTextBox.Text.Trim()
        End Get
    End Property

    Private Sub CreateCloudFolderDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = WindowCaption
        DialogTitleTextBlock.Text = DialogTitleText
        DialogSubtitleTextBlock.Text = DialogSubtitleText

        FolderNameTextBox.Focus()
        ' Selecting all text means typing replaces any prefilled value.
        FolderNameTextBox.SelectAll()
    End Sub

    Private Sub CreateButton_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(FolderNameTextBox.Text) Then
            MessageBox.Show("Please enter a folder name.", "Folder Name Required", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        DialogResult = True
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

End Class
