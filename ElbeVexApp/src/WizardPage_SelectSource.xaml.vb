' Lets the user build the list of backup sources (local folders, individual files or shared
' network folders) and writes that list back into the shared BackupJob. On load the list box is
' rebuilt from the job's SourcePaths. Every add or remove goes through NormalizeAndAddSourcePath
' or RemoveSelectedItems and then NotifyWizard. NotifyWizard copies the list into the job, prunes
' network credentials no longer referenced, refreshes labels and validation, and asks the owning
' wizard window to refresh its navigation buttons. The list box items are the working state, and
' the job is overwritten from them on every sync. A Folder/File toggle decides which picker opens
' and how new entries are classified.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports System.Windows.Media.Animation
Imports ElbeVex.Core
Imports Microsoft.Win32

Partial Public Class WizardPage_SelectSource
    Inherits System.Windows.Controls.Page
    Implements IWizardPage

    ''' <summary>
    ''' Chosen through the mode radio buttons; also passed into NormalizeAndAddSourcePath so entries
    ''' from a picker are classified by how they were picked rather than by inspecting the disk.
    ''' </summary>
    Private Enum SourceSelectionMode
        Folder
        File
    End Enum

    ''' <summary>
    ''' Shared with the rest of the wizard; this page replaces its SourcePaths and prunes or extends
    ''' its SourceNetworkCredentials. It may be Nothing, which SyncToJob and AddNetworkSourceFolder
    ''' guard against.
    ''' </summary>
    Private ReadOnly _job As BackupJob

    ''' <summary>
    ''' The list is not filled here; Page_Loaded reloads it from the job each time the page is
    ''' loaded, so returning to this page re-reads whatever the job holds.
    ''' </summary>
    Public Sub New(job As BackupJob)

        ' Essential: This call is mandatory for WPF controls defined in XAML.
        InitializeComponent()

        ' Save the reference to the BackupJob.
        _job = job

        ' Recalculate validation whenever the page is loaded.
        AddHandler Me.Loaded, AddressOf Page_Loaded

    End Sub

    ''' <summary>
    ''' Judged from the list box, not the job, so it is correct even before SyncToJob has run.
    ''' </summary>
    Public Function IsValid() As Boolean Implements IWizardPage.IsValid
        Return SourceListBox IsNot Nothing AndAlso SourceListBox.Items.Count > 0
    End Function

    ''' <summary>
    ''' The job's SourcePaths is cleared and refilled, so it mirrors the list order exactly and
    ''' keeps nothing the list no longer holds.
    ''' </summary>
    Public Sub SyncToJob() Implements IWizardPage.SyncToJob

        If _job Is Nothing OrElse SourceListBox Is Nothing Then Return
        _job.SourcePaths.Clear()
        For Each item As SourceSelectionItem In SourceListBox.Items.Cast(Of SourceSelectionItem)()
            _job.SourcePaths.Add(item.SourcePath)
        Next

        ' Runs after the paths are copied and compares credentials against the same list items, so
        ' removing the last folder on a share also drops that share's stored credential.
        RemoveUnusedNetworkSourceCredentials()

    End Sub

    ' -----------------------------------------------------------------------
    ' Private helpers
    ' -----------------------------------------------------------------------
    Private Sub NotifyWizard()
        ' Nothing is synced while the list box is absent, which keeps an empty list from being
        ' written over the job's paths.
        If SourceListBox Is Nothing Then Return
        SyncToJob()
        UpdateAddSourceButtonLabel()

        ' Validation
        If ValidationWarning IsNot Nothing Then
            ' The warning is visible exactly when the list is empty, matching IsValid.
            ValidationWarning.Visibility = If(IsValid(), Visibility.Collapsed, Visibility.Visible)
        End If
        UpdateRemoveButtonState()

        ' Trigger navigation button refresh
        Dim wizard As BackupJobWizard = TryCast(Window.GetWindow(Me), BackupJobWizard)
        ' When the page is not hosted inside a BackupJobWizard window, the navigation refresh is
        ' skipped and the rest of the update still applies.
        If wizard IsNot Nothing Then
            wizard.UpdateNavigationButtons()
        End If

    End Sub

    Private Sub UpdateRemoveButtonState()
        If RemoveButton Is Nothing OrElse SourceListBox Is Nothing Then Return
        RemoveButton.IsEnabled = (SourceListBox.SelectedItems.Count > 0)
    End Sub

    Private Sub UpdateAddSourceButtonLabel()
        If AddSourceButton Is Nothing Then Return
        ' GetSelectedMode falls back to Folder, so the labels read as folder mode until the File
        ' radio button is checked.
        Dim isFolderMode As Boolean = (GetSelectedMode() = SourceSelectionMode.Folder)
        AddSourceButton.Content = If(isFolderMode, "Add Folder...", "Add Files...")

        If AddLocalSourceMenuTitle IsNot Nothing Then
            AddLocalSourceMenuTitle.Text = If(isFolderMode, "Browse local folders", "Browse local files")
        End If
        If AddLocalSourceMenuSubtitle IsNot Nothing Then
            AddLocalSourceMenuSubtitle.Text = If(isFolderMode, "Use this PC, external, or removable drives", "Select individual files from this PC")
        End If

    End Sub

    ''' <summary>
    ''' Stored paths go back through normalization and de-duplication with no explicit mode, so each
    ''' one is classified from the disk. NotifyWizard then syncs back, which can shorten the job's
    ''' list if stored entries overlap.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)

        SourceListBox.Items.Clear()

        If _job IsNot Nothing AndAlso _job.SourcePaths IsNot Nothing Then
            For Each sourcePath As String In _job.SourcePaths
                NormalizeAndAddSourcePath(sourcePath)
            Next
        End If

        NotifyWizard()
        UpdateSourceModeVisualState(animate:=False)

    End Sub

    Public Sub AddSourceButton_Click(sender As Object, e As RoutedEventArgs)

        ' Folder mode offers a menu with local and network choices; File mode opens the file
        ' dialog directly because network sources are only added as folders.
        If GetSelectedMode() = SourceSelectionMode.Folder Then
            ' Open the source menu below the button
            If AddSourceButton.ContextMenu IsNot Nothing Then
                ' Anchoring the menu to the button makes it open beside the button instead of at
                ' the mouse position.
                AddSourceButton.ContextMenu.PlacementTarget = AddSourceButton
                AddSourceButton.ContextMenu.IsOpen = True
            Else
                ' Fallback if menu missing
                AddFolders()
            End If
        Else
            AddFiles()
        End If

    End Sub

    Private Sub AddLocalSourceMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If GetSelectedMode() = SourceSelectionMode.Folder Then
            AddFolders()
        Else
            AddFiles()
        End If
    End Sub

    Private Sub AddNetworkSourceMenuItem_Click(sender As Object, e As RoutedEventArgs)
        AddNetworkSourceFolder()
    End Sub

    Private Sub RemoveButton_Click(sender As Object, e As RoutedEventArgs)
        RemoveSelectedItems()
    End Sub

    ''' <summary>
    ''' Switching mode leaves existing entries untouched; it only changes labels, the pill
    ''' animation, and how future additions are made.
    ''' </summary>
    Private Sub SelectionModeRadioButton_Checked(sender As Object, e As RoutedEventArgs)
        UpdateAddSourceButtonLabel()
        UpdateSourceModeVisualState(animate:=True)
    End Sub

    Private Sub SourceListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        UpdateRemoveButtonState()

    End Sub

    Private Sub SourceListBox_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)

        ' Delete only acts when something is selected; marking the event handled stops the list
        ' box from processing the key further.
        If e.Key = Input.Key.Delete AndAlso SourceListBox.SelectedItems.Count > 0 Then
            RemoveSelectedItems()
            e.Handled = True
        End If

    End Sub

    Private Sub RemoveSelectedItems()
        If SourceListBox.SelectedItems.Count = 0 Then Return
        ' Cache selected items to avoid collection-modified exceptions while iterating.
        Dim selectedItems As List(Of Object) = SourceListBox.SelectedItems.Cast(Of Object).ToList()
        For Each selectedItem As Object In selectedItems
            SourceListBox.Items.Remove(selectedItem)
        Next

        NotifyWizard()

    End Sub

    ''' <summary>
    ''' Opens <see cref="MultiFolderPickerWindow"/> to add one or more source folders.
    ''' Filters out duplicates and folders that are subordinate to an already-listed folder.
    ''' </summary>
    Private Sub AddFolders()

        ' The picker's Owner is set so it opens as a modal child of this page's window.
        Dim picker As New MultiFolderPickerWindow(MultiFolderPickerWindow.FolderPickerMode.Source)
        picker.Owner = Window.GetWindow(Me)

        ' ShowDialog returns a nullable Boolean; only an explicit True is treated as confirmation,
        ' so cancel and Nothing both add nothing.
        If picker.ShowDialog() = True Then
            For Each folder As String In picker.SelectedFolders
                ' Forcing Folder mode marks the entry as a directory even if the path cannot be
                ' found on disk, so it can absorb nested entries.
                NormalizeAndAddSourcePath(folder, SourceSelectionMode.Folder)
            Next
            NotifyWizard()
        End If

    End Sub

    Private Sub AddFiles()

        ' DereferenceLinks makes picked shortcuts resolve to their targets, so the target path is
        ' what gets listed.
        Dim dialog As New OpenFileDialog With {
            .Title = "Select Files to Back Up",
            .Filter = "All Files (*.*)|*.*",
            .Multiselect = True,
            .CheckFileExists = True,
            .CheckPathExists = True,
            .DereferenceLinks = True
        }

        If dialog.ShowDialog() = True Then
            For Each selectedFile As String In dialog.FileNames
                ' Forcing File mode keeps a picked file without an extension from being mistaken
                ' for a folder by InferDirectoryState.
                NormalizeAndAddSourcePath(selectedFile, SourceSelectionMode.File)
            Next
            NotifyWizard()
        End If

    End Sub

    Private Sub AddNetworkSourceFolder()

        ' Credentials are stored on the job, so without a job there is nowhere to put them.
        If _job Is Nothing Then Return

        Dim dialog As New NetworkSourcePathDialog()
        dialog.Owner = Window.GetWindow(Me)
        If dialog.ShowDialog() <> True Then Return

        ' The share root, not the full folder path, is the key for the stored credential; both
        ' must be present or nothing is added.
        Dim selectedNetworkPath As String = NormalizePath(dialog.SelectedNetworkPath)
        Dim shareRoot As String = NetworkSourcePathDialog.ExtractShareRoot(selectedNetworkPath)
        If String.IsNullOrWhiteSpace(selectedNetworkPath) OrElse String.IsNullOrWhiteSpace(shareRoot) Then
            MessageBox.Show("The selected shared network folder path is invalid.", "Invalid Network Source", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        NormalizeAndAddSourcePath(selectedNetworkPath, SourceSelectionMode.Folder)
        ' Only the protected Base64 form of the password is kept on the job. The credential is
        ' stored even if the path was skipped as already covered, and credentials are keyed by
        ' share root, so adding another folder on the same share replaces that share's credential.
        AddOrUpdateNetworkSourceCredential(shareRoot, dialog.Username, MachineSecretProtector.ProtectToBase64(dialog.Password), dialog.Domain)
        NotifyWizard()

    End Sub

    Private Sub AddOrUpdateNetworkSourceCredential(shareRoot As String, username As String, encryptedPassword As String, domain As String)

        ' The list is created lazily, so a job that never had network sources keeps a Nothing list
        ' until one is added.
        If _job.SourceNetworkCredentials Is Nothing Then
            _job.SourceNetworkCredentials = New List(Of NetworkSourceCredential)()
        End If

        ' Share roots are matched case-insensitively, so entries differing only in letter case
        ' update one credential instead of adding a second.
        Dim existingItem As NetworkSourceCredential = _job.SourceNetworkCredentials.FirstOrDefault(Function(c) String.Equals(c.ShareRoot, shareRoot, StringComparison.OrdinalIgnoreCase))
        If existingItem Is Nothing Then
            _job.SourceNetworkCredentials.Add(New NetworkSourceCredential() With {
                .ShareRoot = shareRoot,
                .Username = username.Trim(),
                .PasswordEncrypted = encryptedPassword,
                .Domain = If(domain, String.Empty).Trim()
            })
        Else
            existingItem.Username = username.Trim()
            existingItem.PasswordEncrypted = encryptedPassword
            existingItem.Domain = If(domain, String.Empty).Trim()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the credential list, keeping only credentials whose share root equals or contains
    ''' at least one listed path; an empty source list removes every credential.
    ''' </summary>
    Private Sub RemoveUnusedNetworkSourceCredentials()

        If _job Is Nothing OrElse _job.SourceNetworkCredentials Is Nothing Then Return

        Dim currentSourcePaths As List(Of String) = SourceListBox.Items.Cast(Of SourceSelectionItem)().Select(Function(item) item.SourcePath).ToList()
        _job.SourceNetworkCredentials = _job.SourceNetworkCredentials.
            Where(Function(credential) currentSourcePaths.Any(Function(sourcePath) IsSourceUnderShareRoot(sourcePath, credential.ShareRoot))).
            ToList()

    End Sub

    ''' <summary>
    ''' Example: share root "\\srv\data\" and source "\\srv\data\docs" trim to "\\srv\data" and
    ''' "\\srv\data\docs", which starts with "\\srv\data\", so True. "\\srv\database" fails because
    ''' the prefix includes the backslash.
    ''' </summary>
    Private Shared Function IsSourceUnderShareRoot(sourcePath As String, shareRoot As String) As Boolean

        If String.IsNullOrWhiteSpace(sourcePath) OrElse String.IsNullOrWhiteSpace(shareRoot) Then Return False

        Dim trimmedSourcePath As String = sourcePath.Trim().TrimEnd("\"c)
        Dim trimmedShareRoot As String = shareRoot.Trim().TrimEnd("\"c)
        Return trimmedSourcePath.Equals(trimmedShareRoot, StringComparison.OrdinalIgnoreCase) OrElse trimmedSourcePath.StartsWith(trimmedShareRoot & "\", StringComparison.OrdinalIgnoreCase)

    End Function

    Private Function GetSelectedMode() As SourceSelectionMode

        ' IsChecked is a nullable Boolean; only an explicit True selects File, so a missing or
        ' indeterminate radio button means Folder.
        Return If(FileModeRadioButton IsNot Nothing AndAlso FileModeRadioButton.IsChecked = True, SourceSelectionMode.File, SourceSelectionMode.Folder)

    End Function

    ''' <summary>
    ''' Normalizes a source path before adding it, skipping paths that already exist or are 
    ''' children of an existing root entry.
    ''' </summary>
    ''' <param name="newPath">The source path candidate.</param>
    Private Sub NormalizeAndAddSourcePath(newPath As String, Optional explicitMode As SourceSelectionMode? = Nothing)

        ' Entries equivalent to an existing one, or inside a listed directory, are skipped. A new
        ' directory removes listed entries inside it. Example: with "C:\Data\a.txt" and
        ' "C:\Data\Sub" listed, adding "C:\Data" removes both and adds itself; adding
        ' "C:\Data\Sub\x" afterwards is skipped.
        Dim normalizedPath As String = NormalizePath(newPath)
        If String.IsNullOrWhiteSpace(normalizedPath) Then Return

        Dim sourceItem As SourceSelectionItem = CreateSourceItem(normalizedPath, explicitMode)

        ' A snapshot is taken because the loop below may remove items from the list box.
        Dim existingItems As List(Of SourceSelectionItem) = SourceListBox.Items.Cast(Of SourceSelectionItem)().ToList()
        For Each existingItem As SourceSelectionItem In existingItems
            If AreEquivalentPaths(existingItem.SourcePath, sourceItem.SourcePath) Then Return
            ' Only directory entries can contain other paths, so a listed file never blocks a new
            ' entry that merely starts with its name.
            If existingItem.IsDirectory AndAlso IsPathContainedWithin(existingItem.SourcePath, sourceItem.SourcePath) Then Return
        Next

        If sourceItem.IsDirectory Then
            Dim redundantChildren As List(Of SourceSelectionItem) = existingItems.
                Where(Function(existingItem) IsPathContainedWithin(sourceItem.SourcePath, existingItem.SourcePath)).
                ToList()
            For Each redundantChild As SourceSelectionItem In redundantChildren
                SourceListBox.Items.Remove(redundantChild)
            Next
        End If

        SourceListBox.Items.Add(sourceItem)

    End Sub

    Private Function CreateSourceItem(sourcePath As String, explicitMode As SourceSelectionMode?) As SourceSelectionItem

        ' An explicit mode from the pickers wins; otherwise, as on page load, the classification
        ' comes from the disk.
        Dim isDirectory As Boolean = If(explicitMode.HasValue,
            explicitMode.Value = SourceSelectionMode.Folder,
            InferDirectoryState(sourcePath))
        Return New SourceSelectionItem(sourcePath, isDirectory)

    End Function

    Private Function InferDirectoryState(sourcePath As String) As Boolean

        ' Checks the disk first, then guesses by extension: a missing "D:\Backups" counts as a
        ' directory and a missing "D:\report.pdf" as a file, so a missing folder whose name
        ' contains a dot counts as a file.
        If Directory.Exists(sourcePath) Then Return True
        If File.Exists(sourcePath) Then Return False
        Return Not Path.HasExtension(sourcePath)

    End Function

    ''' <summary>
    ''' Standardizes a folder path into a stable comparable format.
    ''' </summary>
    ''' <param name="sourcePath">The folder path to normalize.</param>
    ''' <returns>A fully resolved normalized path string.</returns>
    Private Function NormalizePath(sourcePath As String) As String

        ' Blank input yields an empty string, which NormalizeAndAddSourcePath treats as nothing to
        ' add.
        If String.IsNullOrWhiteSpace(sourcePath) Then Return String.Empty

        Try
            ' GetFullPath resolves relative segments such as ".." and a relative path against the
            ' current directory, so different spellings of one location compare equal.
            Dim normalizedPath As String = Path.GetFullPath(sourcePath.Trim())
            ' Existing directories keep the separator of a bare root such as "C:\"; any other path
            ' has trailing separators stripped.
            If Directory.Exists(normalizedPath) Then Return TrimTrailingDirectorySeparators(normalizedPath)
            Return normalizedPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Catch
            ' If the path cannot be resolved (for example, invalid characters), the trimmed input
            ' is returned unchanged so the entry can still be listed.
            Return sourcePath.Trim()
        End Try

    End Function

    Private Function TrimTrailingDirectorySeparators(sourcePath As String) As String

        Dim rootPath As String = Path.GetPathRoot(sourcePath)
        If String.IsNullOrWhiteSpace(rootPath) Then Return sourcePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' Example: "C:\" equals its own root and is returned as-is, while "C:\Data\" becomes
        ' "C:\Data".
        If sourcePath.Equals(rootPath, StringComparison.OrdinalIgnoreCase) Then Return sourcePath
        Return sourcePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)

    End Function

    Private Function AreEquivalentPaths(firstPath As String, secondPath As String) As Boolean
        Return String.Equals(NormalizeComparablePath(firstPath), NormalizeComparablePath(secondPath), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Directories get a trailing separator so "C:\Data" and "C:\Data\" compare equal, and prefix
    ''' checks cannot match a sibling such as "C:\Data2".
    ''' </summary>
    Private Function NormalizeComparablePath(sourcePath As String) As String

        Dim normalizedPath As String = NormalizePath(sourcePath)
        If String.IsNullOrWhiteSpace(normalizedPath) Then Return String.Empty
        If InferDirectoryState(normalizedPath) Then Return EnsureTrailingDirectorySeparator(normalizedPath)
        Return normalizedPath

    End Function

    ''' <summary>
    ''' Determines if a candidate path is a child path nested inside a parent directory path.
    ''' </summary>
    ''' <param name="parentDirectory">The parent directory path.</param>
    ''' <param name="candidatePath">The path to test for nesting inside parent.</param>
    ''' <returns>True if candidatePath is nested within parentDirectory; otherwise False.</returns>
    Private Function IsPathContainedWithin(parentDirectory As String, candidatePath As String) As Boolean

        Try
            ' Example: parent "C:\Data" becomes "C:\Data\"; "C:\Data\x" starts with it and is
            ' contained, "C:\Data2\x" does not. The equality check keeps a folder from counting as
            ' its own child.
            Dim parentPrefix As String = EnsureTrailingDirectorySeparator(NormalizePath(parentDirectory))
            Dim comparablePath As String = NormalizeComparablePath(candidatePath)
            Return Not String.IsNullOrWhiteSpace(parentPrefix) AndAlso
                Not String.IsNullOrWhiteSpace(comparablePath) AndAlso
                Not String.Equals(parentPrefix, comparablePath, StringComparison.OrdinalIgnoreCase) AndAlso
                comparablePath.StartsWith(parentPrefix, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try

    End Function

    Private Function EnsureTrailingDirectorySeparator(sourcePath As String) As String

        If String.IsNullOrWhiteSpace(sourcePath) Then Return String.Empty
        If sourcePath.EndsWith(Path.DirectorySeparatorChar) OrElse sourcePath.EndsWith(Path.AltDirectorySeparatorChar) Then Return sourcePath
        Return sourcePath & Path.DirectorySeparatorChar

    End Function

    Private Sub UpdateSourceModeVisualState(animate As Boolean)

        If SourceModeActivePillTransform Is Nothing Then Return

        Dim mode As SourceSelectionMode = GetSelectedMode()
        Dim targetOffset As Double = If(mode = SourceSelectionMode.File, 131, 0)
        ' FindResource searches up the resource tree and throws if the key is missing; TryCast
        ' yields Nothing for a resource that is not a Brush.
        Dim selectedTextBrush As Media.Brush = TryCast(FindResource("SourceModeSelectedTextBrush"), Media.Brush)
        Dim idleTextBrush As Media.Brush = TryCast(FindResource("SourceModeIdleTextBrush"), Media.Brush)
        ' Text and icon brushes switch immediately whatever the animate value is; only the pill's
        ' X position is animated.
        If FolderModeText IsNot Nothing Then
            FolderModeText.Foreground = If(mode = SourceSelectionMode.Folder, selectedTextBrush, idleTextBrush)
        End If
        If FolderModeIcon IsNot Nothing Then
            FolderModeIcon.Foreground = If(mode = SourceSelectionMode.Folder, selectedTextBrush, idleTextBrush)
        End If
        If FileModeText IsNot Nothing Then
            FileModeText.Foreground = If(mode = SourceSelectionMode.File, selectedTextBrush, idleTextBrush)
        End If
        If FileModeIcon IsNot Nothing Then
            FileModeIcon.Foreground = If(mode = SourceSelectionMode.File, selectedTextBrush, idleTextBrush)
        End If

        If Not animate Then
            ' Clearing the animation on X first lets the local value take effect; otherwise a
            ' finished animation would keep holding its last value over X.
            SourceModeActivePillTransform.BeginAnimation(Media.TranslateTransform.XProperty, Nothing)
            SourceModeActivePillTransform.X = targetOffset
            Return
        End If

        ' No From is set, so the slide starts from the pill's current position, and a toggle made
        ' mid-animation continues smoothly.
        Dim animation As New DoubleAnimation() With {
            .To = targetOffset,
            .Duration = TimeSpan.FromMilliseconds(220),
            .EasingFunction = New CubicEase() With {.EasingMode = EasingMode.EaseOut}
        }
        SourceModeActivePillTransform.BeginAnimation(Media.TranslateTransform.XProperty, animation)

    End Sub

    ''' <summary>
    ''' Immutable list entry. IsDirectory is fixed when the item is created and decides whether the
    ''' entry can absorb nested entries in NormalizeAndAddSourcePath.
    ''' </summary>
    Private NotInheritable Class SourceSelectionItem
        Public Sub New(sourcePath As String, isDirectory As Boolean)
            Me.SourcePath = sourcePath
            Me.IsDirectory = isDirectory
        End Sub

        Public ReadOnly Property SourcePath As String
        Public ReadOnly Property IsDirectory As Boolean
    End Class

End Class
