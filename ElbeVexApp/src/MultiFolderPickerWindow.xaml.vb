Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' A folder picker window that supports checkbox-based selection of one or more source folders.
''' </summary>
Partial Public Class MultiFolderPickerWindow
    Inherits Window

    ''' <summary>
    ''' Determines whether the picker is being used for a source (multi-select) or a 
    ''' destination (single-select) folder.
    ''' </summary>
    Public Enum FolderPickerMode
        ''' <summary>Multi-select: checkboxes for selecting one or more source folders.</summary>
        Source
        ''' <summary>Single-select: pick one destination folder.</summary>
        Destination
    End Enum

    Private ReadOnly _mode As FolderPickerMode
    Private _rootNodes As New ObservableCollection(Of FolderTreeNode)()

    ''' <summary>
    ''' After the user clicks OK, holds the selected folder paths. For source mode, one or
    ''' more paths; for destination mode, exactly one path.
    ''' </summary>
    Public ReadOnly Property SelectedFolders As New List(Of String)

    ''' <summary>
    ''' Main constructor for drive-root browsing with checkbox support (if Source mode).
    ''' </summary>
    Public Sub New(mode As FolderPickerMode)
        InitializeComponent()
        ' _mode must be set before LoadDrives, which reads it to decide whether to subscribe
        ' to selection changes.
        _mode = mode
        ConfigureForMode()
        LoadDrives()

        FolderTree.ItemsSource = _rootNodes

        ' Handle lazy-loading
        Me.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf OnFolderExpanded))

        ' For Source mode, intercept the spacebar to toggle the checkbox instead of expanding/collapsing
        If _mode = FolderPickerMode.Source Then
            ' PreviewKeyDown runs before the TreeView's own key handling. The checkboxes are
            ' not focusable, so this handler is the only keyboard path to tick one.
            AddHandler FolderTree.PreviewKeyDown, AddressOf FolderTree_PreviewKeyDown
        Else
            ' For Destination mode, listen for selection changes to allow "Create Folder"
            AddHandler FolderTree.SelectedItemChanged, AddressOf FolderTree_SelectedItemChanged
        End If

        ' Sets the initial state: OK disabled until something is picked, and "(None)" in
        ' Destination mode.
        UpdateSelectionState()
        UpdateCurrentPathLabel()
    End Sub

    ''' <summary>
    ''' Shows the parts the XAML marks "Source only" or "Destination only" for the current mode.
    ''' </summary>
    Private Sub ConfigureForMode()
        Dim isDestination = (_mode = FolderPickerMode.Destination)
        If isDestination Then
            Title = "Select Destination Folder"
            txtHeading.Text = "Select Destination Folder"
            txtInstruction.Text = "Highlight the folder the backups are saved to, or create a new folder in it."
        End If
        SelectionInfoBar.Visibility = If(isDestination, Visibility.Visible, Visibility.Collapsed)
        btnCreateFolder.Visibility = If(isDestination, Visibility.Visible, Visibility.Collapsed)
        SelectionCountPanel.Visibility = If(isDestination, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Enumerates all system drives, adding each as a root node with lazy-loading children.
    ''' Source‐mode roots will subscribe to each node's FolderSelectionChanged so that
    ''' the count/OK button both update immediately.
    ''' </summary>
    Private Sub LoadDrives()
        ' An exception stops enumeration, and the drives added before it stay in the tree.
        Try
            _rootNodes.Clear()
            For Each driveInfo In System.IO.DriveInfo.GetDrives()
                ' VolumeLabel throws for a drive that is not ready, so IsReady must be tested
                ' before reading it.
                If driveInfo.IsReady AndAlso
               (driveInfo.DriveType = DriveType.Fixed OrElse
                driveInfo.DriveType = DriveType.Removable) Then

                    Dim volLabel = driveInfo.VolumeLabel
                    Dim drivePath = driveInfo.Name
                    Dim displayName As String

                    ' Example: "D:\" with label "Backup" shows as "D:\ (Backup)". A blank
                    ' label shows just "D:\".
                    displayName =
                      If(Not String.IsNullOrWhiteSpace(volLabel),
                         $"{drivePath} ({volLabel})",
                         drivePath)

                    Dim node As New FolderTreeNode(drivePath, isDrive:=True) With {
                    .DisplayName = displayName
                }

                    ' In Source mode, re-evaluate UpdateSelectionState whenever any node
                    ' anywhere in the tree flips its IsChecked.
                    If _mode = FolderPickerMode.Source Then
                        AddHandler node.FolderSelectionChanged,
                               AddressOf OnFolderSelectionChanged
                    End If

                    _rootNodes.Add(node)
                End If
            Next

        Catch
            ' Swallow any exceptions
        End Try
    End Sub
    Private Sub OnFolderSelectionChanged(sender As Object, e As EventArgs)
        If _mode = FolderPickerMode.Source Then
            UpdateSelectionState()
        End If
    End Sub


    ''' <summary>
    ''' In Destination mode, fired when the user clicks a different node in the TreeView.
    ''' </summary>
    Private Sub FolderTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If _mode = FolderPickerMode.Destination Then
            UpdateSelectionState()
            UpdateCurrentPathLabel()
        End If
    End Sub


    ''' <summary>
    ''' Updates the selection‐state UI depending on picker mode.
    ''' </summary>
    Private Sub UpdateSelectionState()
        Select Case _mode

            Case FolderPickerMode.Source
                Dim selectedList As New List(Of String)
                GetCheckedPaths(_rootNodes, selectedList)

                Dim normalized = NormalizePaths(selectedList)
                Dim selectedCount As Integer = normalized.Count

                If selectedCount = 0 Then
                    lblSelectedCount.Text = "No folders selected"
                ElseIf selectedCount = 1 Then
                    lblSelectedCount.Text = "1 folder selected"
                Else
                    lblSelectedCount.Text = $"{selectedCount} folders selected"
                End If
                ' The count is taken after merging. Ticking "D:\Data" and "D:\Data\Photos"
                ' shows "1 folder selected".
                btnOK.IsEnabled = (selectedCount > 0)

            Case FolderPickerMode.Destination
                Dim selected = TryCast(FolderTree.SelectedItem, FolderTreeNode)
                btnOK.IsEnabled = (selected IsNot Nothing)

        End Select
    End Sub

    ''' <summary>
    ''' In Destination mode, ensure txtCurrentPath shows either "(None)" or the selected folder name.
    ''' </summary>
    Private Sub UpdateCurrentPathLabel()
        ' Source mode leaves the label untouched.
        If _mode <> FolderPickerMode.Destination Then Exit Sub

        Dim node = TryCast(FolderTree.SelectedItem, FolderTreeNode)
        If node Is Nothing Then
            txtCurrentPath.Text = "(None)"
        Else
            txtCurrentPath.Text = node.DisplayName
        End If
    End Sub

    ''' <summary>
    ''' Lazy-loads children the first time a node is expanded.
    ''' </summary>
    Private Sub OnFolderExpanded(sender As Object, e As RoutedEventArgs)
        Dim tvi = TryCast(e.OriginalSource, TreeViewItem)
        If tvi IsNot Nothing Then
            Dim node = TryCast(tvi.DataContext, FolderTreeNode)
            If node IsNot Nothing Then
                node.LoadChildren()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles clicks on the “Create Folder” button. 
    ''' </summary>
    Private Sub btnCreateFolder_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Click is wired in XAML for every mode, so the mode is checked here.
            If _mode <> FolderPickerMode.Destination Then
                Exit Sub
            End If

            Dim selected = TryCast(FolderTree.SelectedItem, FolderTreeNode)
            If selected Is Nothing Then

                MessageBox.Show("Please highlight a parent folder first.",
                            "Select Parent Folder",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)

                Exit Sub
            End If

            Dim dlg As New CreateCloudFolderDialog() With {
            .Owner = Me,
            .WindowCaption = "Create New Folder",
            .DialogTitleText = "Create Backup Destination Folder",
            .DialogSubtitleText = "Enter a name for the new local folder."
        }

            If dlg.ShowDialog() <> True Then
                Exit Sub
            End If

            Dim folderName = dlg.FolderName
            If String.IsNullOrWhiteSpace(folderName) Then
                Exit Sub
            End If

            ' The invalid-name set includes the directory separators and ':'. The name
            ' therefore cannot be a nested or rooted path, and Path.Combine always places it
            ' under the parent.
            If folderName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then

                MessageBox.Show("Please enter a valid folder name.",
                            "Invalid Folder Name",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)

                Exit Sub
            End If

            Dim newPath As String = Path.Combine(selected.FullPath, folderName)
            ' Directory.CreateDirectory does not fail when the folder exists, so this check is
            ' the only way the user learns of the clash.
            If Directory.Exists(newPath) Then

                MessageBox.Show("A folder with this name already exists.",
                            "Folder Already Exists",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)

                Exit Sub
            End If

            Directory.CreateDirectory(newPath)

            ' IsLoaded is cleared before LoadChildren so the listing is read again now that
            ' the new folder exists.
            selected.IsLoaded = False
            selected.LoadChildren()
            selected.IsExpanded = True

            ' Windows paths are case-insensitive, so the match ignores case. Only direct
            ' children of the parent are searched.
            Dim newNode = selected.Children.FirstOrDefault(Function(c)
                                                               Return (c IsNot Nothing AndAlso c.FullPath.Equals(newPath, StringComparison.OrdinalIgnoreCase))
                                                           End Function)

            If newNode IsNot Nothing Then

                ' Queued at Background priority so the containers for the just-expanded
                ' children can be generated first. Otherwise GetTreeViewItemFromObject would
                ' find no container and nothing would be selected.
                Dispatcher.BeginInvoke(
                New Action(Sub()
                               SelectNodeInTree(newNode)
                           End Sub),
                DispatcherPriority.Background)
            Else

                ' With no matching node, the highlight stays on the parent, so the button and
                ' label are refreshed for it.
                UpdateSelectionState()
                UpdateCurrentPathLabel()

            End If

        Catch ex As Exception

            MessageBox.Show(
                "Unable to create the folder." &
                Environment.NewLine & Environment.NewLine &
                ex.Message,
                "Create Folder Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the OK button in the bottom bar.
    ''' - In Destination mode, requires exactly one node highlighted. Otherwise, nothing happens.
    ''' - In Source mode, verifies that at least one checkbox is checked before closing.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If _mode = FolderPickerMode.Destination Then
            Dim selected = TryCast(FolderTree.SelectedItem, FolderTreeNode)
            If selected Is Nothing Then
                UpdateSelectionState()
                UpdateCurrentPathLabel()
            Else
                SelectedFolders.Clear()
                SelectedFolders.Add(selected.FullPath)
                DialogResult = True
                Me.Close()
            End If
        Else
            ' The checked paths are collected again at click time rather than reused from the
            ' last count.
            Dim allCheckedPaths As New List(Of String)
            GetCheckedPaths(_rootNodes, allCheckedPaths)
            Dim normalized = NormalizePaths(allCheckedPaths)
            If normalized.Count = 0 Then
                ' No folders checked → do nothing
                UpdateSelectionState()
            Else
                ' SelectedFolders is filled only when the dialog closes with OK, and earlier
                ' contents are cleared first.
                SelectedFolders.Clear()
                SelectedFolders.AddRange(normalized)
                DialogResult = True
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the Cancel button: close window with DialogResult = False.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Intercepts PreviewKeyDown on the TreeView. In Source mode, pressing the spacebar
    ''' toggles the checkbox of the FolderTreeNode that is currently selected. 
    ''' The default expand/collapse behavior is suppressed.
    ''' </summary>
    Private Sub FolderTree_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If _mode <> FolderPickerMode.Source Then Exit Sub

        If e.Key = Key.Space Then
            Dim node = TryCast(FolderTree.SelectedItem, FolderTreeNode)
            If node IsNot Nothing Then
                node.IsChecked = Not node.IsChecked
                ' Marking the key handled stops the TreeView from also acting on the space.
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursively collect fullPath strings for every checked node.
    ''' </summary>
    Private Sub GetCheckedPaths(
    nodes As IEnumerable(Of FolderTreeNode),
    pathList As List(Of String))

        For Each n In nodes
            If n IsNot Nothing Then
                ' Recursion continues below a checked node, so a checked parent and a checked
                ' child both land in the list. NormalizePaths merges them afterwards.
                If n.IsChecked Then
                    pathList.Add(n.FullPath)
                End If
                ' Only children already in the node's list are visited, so folders under a
                ' node that was never expanded add nothing.
                If n.Children.Count > 0 Then
                    GetCheckedPaths(n.Children, pathList)
                End If
            End If
        Next n
    End Sub

    ''' <summary>
    ''' Accepts a list of absolute paths (all of them “checked”), then returns a new list
    ''' with any child folder removed whenever one of its ancestors is also in the list.
    ''' </summary>
    Private Function NormalizePaths(paths As List(Of String)) As List(Of String)
        ' Sorting by length puts every ancestor before its descendants, so one pass can drop
        ' nested picks. Example: "D:\Data\Photos" and "D:\Data" sort to "D:\Data" first, and
        ' the longer path is then discarded.
        Dim ordered = paths.OrderBy(Function(p) p.Length).ToList()
        Dim finalList As New List(Of String)()

        For Each candidate In ordered
            ' A trailing separator is appended so a sibling that shares a prefix is not taken
            ' for a child. "D:\Data2\" does not start with "D:\Data\", so both are kept. A
            ' drive root "C:\" becomes "C:" and then "C:\" again.
            Dim candidateWithSep = candidate.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

            Dim ancestorAlreadyIncluded = finalList.Any(
                Function(parent)
                    Dim ancestorWithSep = parent.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                    ' An identical path also matches here, so duplicates collapse to one
                    ' entry. An empty input gives an empty list.
                    Return candidateWithSep.StartsWith(ancestorWithSep, StringComparison.OrdinalIgnoreCase)
                End Function)

            If Not ancestorAlreadyIncluded Then
                finalList.Add(candidate)
            End If
        Next

        Return finalList
    End Function

    Private Sub SelectNodeInTree(targetNode As FolderTreeNode)
        If targetNode Is Nothing Then Exit Sub

        Dim container As TreeViewItem = Me.GetTreeViewItemFromObject(FolderTree, targetNode)
        If container IsNot Nothing Then
            container.IsSelected = True
            container.Focus()
        End If
    End Sub

    Private Function GetTreeViewItemFromObject(parent As ItemsControl, target As Object) As TreeViewItem
        If parent Is Nothing OrElse target Is Nothing Then Return Nothing

        ' ContainerFromItem only finds direct children of this control. Deeper items are
        ' reached by recursing through the generated child containers.
        Dim directChild As TreeViewItem = TryCast(parent.ItemContainerGenerator.ContainerFromItem(target), TreeViewItem)
        If directChild IsNot Nothing Then Return directChild

        For i As Integer = 0 To parent.Items.Count - 1
            Dim containerItem As TreeViewItem = TryCast(parent.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            ' Items whose containers have not been generated are skipped, so a target below
            ' them is not found.
            If containerItem Is Nothing Then Continue For

            ' Applying the template and layout creates the item's ItemsPresenter, so its own
            ' container generator can return containers for nested items.
            containerItem.ApplyTemplate()
            containerItem.UpdateLayout()

            If containerItem.Items.Count > 0 Then
                Dim desc As TreeViewItem = GetTreeViewItemFromObject(containerItem, target)
                If desc IsNot Nothing Then Return desc
            End If
        Next

        Return Nothing
    End Function

End Class
