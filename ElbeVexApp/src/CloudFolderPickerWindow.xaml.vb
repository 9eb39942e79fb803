' A modal WPF dialog that lets the user browse a cloud account's folder tree and then pick or
' create a backup destination folder. All cloud access goes through three delegates passed to the
' constructor: one loads the root folders when the window loads, one is handed to every root node,
' and one creates a folder under the selected node or at the root. Root nodes live in an
' observable collection bound to the tree. Loading and empty-state overlays and the OK and Create
' buttons are toggled around each asynchronous call. On OK, a copy of the selected node's folder
' is exposed through SelectedFolder with DialogResult True.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ElbeVex.Core

''' <summary>
''' Callers should read SelectedFolder only after ShowDialog returns True. Every root load clears
''' it, and only the OK handler assigns it.
''' </summary>
Public Class CloudFolderPickerWindow
    Inherits Window

    ''' <summary>
    ''' Chooses the window texts, the Google banner and the create-dialog subtitle, and is passed to
    ''' every root node.
    ''' </summary>
    Private ReadOnly _provider As ProviderType
    Private ReadOnly _cloudAccountId As String
    Private ReadOnly _loadRootFoldersFunc As Func(Of Task(Of List(Of CloudFolder)))
    Private ReadOnly _loadChildrenFunc As Func(Of String, Task(Of List(Of CloudFolder)))
    Private ReadOnly _createFolderFunc As Func(Of String, String, Task(Of CloudFolder))
    ''' <summary>
    ''' Bound as the tree's ItemsSource, so clearing or adding here updates the tree directly. Its
    ''' count also decides whether the empty-state overlay shows.
    ''' </summary>
    Private ReadOnly _rootNodes As New ObservableCollection(Of CloudFolderTreeNode)

    Public Property SelectedFolder As CloudFolder

    Public Sub New(
        provider As ProviderType,
        cloudAccountId As String,
        loadRootFoldersFunc As Func(Of Task(Of List(Of CloudFolder))),
        loadChildrenFunc As Func(Of String, Task(Of List(Of CloudFolder))),
        createFolderFunc As Func(Of String, String, Task(Of CloudFolder)))

        InitializeComponent()

        ' Any invalid argument throws from the constructor, so the window is never shown
        ' half-configured.
        If String.IsNullOrWhiteSpace(cloudAccountId) Then
            Throw New ArgumentException("cloudAccountId is required.", NameOf(cloudAccountId))
        End If

        If loadRootFoldersFunc Is Nothing Then
            Throw New ArgumentNullException(NameOf(loadRootFoldersFunc))
        End If

        If loadChildrenFunc Is Nothing Then
            Throw New ArgumentNullException(NameOf(loadChildrenFunc))
        End If

        If createFolderFunc Is Nothing Then
            Throw New ArgumentNullException(NameOf(createFolderFunc))
        End If

        _provider = provider
        _cloudAccountId = cloudAccountId
        _loadRootFoldersFunc = loadRootFoldersFunc
        _loadChildrenFunc = loadChildrenFunc
        _createFolderFunc = createFolderFunc

        ' Runs after the fields are assigned because it reads _provider. At this point _rootNodes
        ' is still empty.
        ConfigureUiForProvider()

        FolderTree.ItemsSource = _rootNodes

        ' Expanded is a bubbling routed event raised by each TreeViewItem. One handler on the
        ' window therefore catches expansion at any depth, including items whose containers are
        ' generated later.
        Me.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf OnFolderExpanded))

        AddHandler FolderTree.SelectedItemChanged, AddressOf FolderTree_SelectedItemChanged
    End Sub

    Private Sub ConfigureUiForProvider()
        ' Only OneDrive and GoogleDrive get their own texts. Any other provider value falls to the
        ' generic wording, and only GoogleDrive shows the managed-space banner.
        If _provider = ProviderType.OneDrive Then
            Title = "Select OneDrive Backup Destination"
            txtHeading.Text = "Select OneDrive Backup Destination Folder"
            txtInstruction.Text = "Browse your OneDrive folders, highlight a destination, or create a new folder at the selected location or root."
            GoogleManagedSpaceBanner.Visibility = Visibility.Collapsed
            txtEmptyStateTitle.Text = "No folders found yet"
            txtEmptyStateMessage.Text = "Click Create Folder to create your first backup destination."
        ElseIf _provider = ProviderType.GoogleDrive Then
            Title = "Select Google Drive Backup Destination"
            txtHeading.Text = "Select Google Drive Backup Destination Folder"
            txtInstruction.Text = "Browse your dedicated ElbeVex space in Google Drive, highlight a destination, or create a new folder."
            GoogleManagedSpaceBanner.Visibility = Visibility.Visible
            txtEmptyStateTitle.Text = "No folders found yet in your ElbeVex space"
            txtEmptyStateMessage.Text = "This is your dedicated ElbeVex area in Google Drive. Click Create Folder to create your first backup destination."
        Else
            Title = "Select Cloud Backup Destination"
            txtHeading.Text = "Select Cloud Backup Destination Folder"
            txtInstruction.Text = "Browse your cloud folders, highlight a destination, or create a new folder at the selected location or root."
            GoogleManagedSpaceBanner.Visibility = Visibility.Collapsed
            txtEmptyStateTitle.Text = "No folders found yet"
            txtEmptyStateMessage.Text = "Click Create Folder to create your first backup destination."
        End If

        UpdateEmptyStateVisibility()
    End Sub

    Private Sub FolderTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        UpdateSelectionState()
        UpdateCurrentPathLabel()
    End Sub

    Private Sub UpdateSelectionState()
        Dim selectedNode = GetCurrentlySelectedNode()
        ' OK is enabled exactly when a node is selected. ShowLoading disables it regardless, and
        ' HideLoading calls this method to restore it.
        btnOK.IsEnabled = selectedNode IsNot Nothing
    End Sub

    Private Sub UpdateCurrentPathLabel()
        Dim selectedNode = GetCurrentlySelectedNode()

        If selectedNode Is Nothing Then
            ' With nothing selected the label reads "(Root)", matching the create handler, which
            ' then creates at the root.
            txtCurrentPath.Text = "(Root)"
        Else
            txtCurrentPath.Text = selectedNode.DisplayName
        End If
    End Sub

    Private Sub UpdateEmptyStateVisibility()
        ' The loading overlay takes precedence, so the two overlays are never visible together.
        If LoadingOverlay IsNot Nothing AndAlso LoadingOverlay.Visibility = Visibility.Visible Then
            EmptyStateOverlay.Visibility = Visibility.Collapsed
            Return
        End If

        If _rootNodes Is Nothing OrElse _rootNodes.Count = 0 Then
            EmptyStateOverlay.Visibility = Visibility.Visible
        Else
            EmptyStateOverlay.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Function GetCurrentlySelectedNode() As CloudFolderTreeNode
        Return TryCast(FolderTree.SelectedItem, CloudFolderTreeNode)
    End Function

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedNode = GetCurrentlySelectedNode()

        If selectedNode Is Nothing Then
            UpdateSelectionState()
            Return
        End If

        ' A node with no folder or a blank Id cannot be returned, so the dialog stays open and the
        ' user must pick again.
        If selectedNode.Folder Is Nothing OrElse String.IsNullOrWhiteSpace(selectedNode.Folder.Id) Then
            MessageBox.Show(
                "The selected folder is invalid. Please choose a valid cloud folder.",
                "Invalid Folder Selection",
                MessageBoxButton.OK,
                MessageBoxImage.Warning)

            UpdateSelectionState()
            Return
        End If

        ' Only Id, Name and RelativePath are copied into a new instance, so the caller does not
        ' hold the tree node's own folder object.
        SelectedFolder = New CloudFolder With {
            .Id = selectedNode.Folder.Id,
            .Name = selectedNode.Folder.Name,
            .RelativePath = selectedNode.Folder.RelativePath
        }
        DialogResult = True
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Awaiting inside an Async Sub is acceptable here because LoadRootFoldersAsync catches its own
    ''' exceptions.
    ''' </summary>
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Await LoadRootFoldersAsync()
    End Sub

    ''' <summary>
    ''' Always paired with HideLoading in a Finally block, so the buttons come back even when the
    ''' awaited call fails.
    ''' </summary>
    Private Sub ShowLoading(message As String)
        txtLoading.Text = message
        LoadingOverlay.Visibility = Visibility.Visible
        EmptyStateOverlay.Visibility = Visibility.Collapsed
        btnCreateFolder.IsEnabled = False
        btnOK.IsEnabled = False
    End Sub

    Private Sub HideLoading()
        LoadingOverlay.Visibility = Visibility.Collapsed
        ' Create is re-enabled unconditionally, while OK is recomputed from the current selection.
        btnCreateFolder.IsEnabled = True
        UpdateSelectionState()
        UpdateEmptyStateVisibility()
    End Sub

    Private Sub SelectNodeInTree(ByVal targetNode As CloudFolderTreeNode)
        If targetNode Is Nothing Then Return

        ' Tree containers are generated lazily. This forces layout so the container for a newly
        ' added node can exist before the search.
        FolderTree.UpdateLayout()

        Dim treeViewItem As TreeViewItem = GetTreeViewItemFromObject(FolderTree, targetNode)

        If treeViewItem Is Nothing Then
            ' If the first search misses, a synchronous dispatch at Loaded priority lets pending
            ' higher-priority work run before layout is forced again. If the second search also
            ' misses, the method selects nothing.
            Dispatcher.Invoke(Sub()
                                  FolderTree.UpdateLayout()
                              End Sub, DispatcherPriority.Loaded)

            treeViewItem = GetTreeViewItemFromObject(FolderTree, targetNode)
        End If

        If treeViewItem IsNot Nothing Then
            ' Setting IsSelected raises SelectedItemChanged, which refreshes the OK button and the
            ' path label.
            treeViewItem.IsSelected = True
            treeViewItem.BringIntoView()
            treeViewItem.Focus()
        End If
    End Sub

    ''' <summary>
    ''' A depth-first search. It first asks this level's generator for the target's container, then
    ''' descends into each realized child that has items. Unrealized children are skipped, so a
    ''' target beneath them yields Nothing.
    ''' </summary>
    Private Function GetTreeViewItemFromObject(ByVal parent As ItemsControl, ByVal target As Object) As TreeViewItem
        If parent Is Nothing OrElse target Is Nothing Then Return Nothing

        Dim container As TreeViewItem = TryCast(parent.ItemContainerGenerator.ContainerFromItem(target), TreeViewItem)
        If container IsNot Nothing Then Return container

        For i As Integer = 0 To parent.Items.Count - 1
            Dim childContainer As TreeViewItem = TryCast(parent.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            If childContainer Is Nothing Then Continue For

            ' Applying the template and updating layout makes the child generate its own item
            ' containers before the recursive lookup.
            childContainer.ApplyTemplate()
            childContainer.UpdateLayout()

            If childContainer.Items.Count > 0 Then
                Dim recursiveMatch As TreeViewItem = GetTreeViewItemFromObject(childContainer, target)
                If recursiveMatch IsNot Nothing Then Return recursiveMatch
            End If
        Next

        Return Nothing
    End Function

    Private Async Function LoadRootFoldersAsync() As Task
        Try
            ShowLoading("Loading folders...")
            ' The tree and SelectedFolder are cleared before the fetch, so a failed load leaves an
            ' empty tree with the empty-state overlay.
            _rootNodes.Clear()
            SelectedFolder = Nothing

            Dim rootFolders As List(Of CloudFolder) = Await _loadRootFoldersFunc.Invoke()

            If rootFolders IsNot Nothing Then
                For Each folder As CloudFolder In rootFolders
                    ' Nothing entries and blank Ids are dropped. For example, folders with Ids
                    ' "a", Nothing-folder and " " produce one root node.
                    If folder Is Nothing OrElse String.IsNullOrWhiteSpace(folder.Id) Then
                        Continue For
                    End If

                    Dim rootNode As New CloudFolderTreeNode(folder, _provider, _loadChildrenFunc, canExpand:=True)
                    _rootNodes.Add(rootNode)
                Next
            End If

            UpdateSelectionState()
            UpdateCurrentPathLabel()
            UpdateEmptyStateVisibility()
        Catch ex As Exception
            ' Errors are shown rather than rethrown because the caller is an Async Sub event
            ' handler.
            MessageBox.Show("Unable to load cloud folders." & Environment.NewLine & Environment.NewLine & ex.Message,
                        "Cloud Folder Browser Error",
                        MessageBoxButton.OK,
                        MessageBoxImage.Error)
        Finally
            HideLoading()
        End Try
    End Function

    Private Async Sub OnFolderExpanded(sender As Object, e As RoutedEventArgs)
        Dim treeViewItem As TreeViewItem = TryCast(e.OriginalSource, TreeViewItem)
        If treeViewItem Is Nothing Then Exit Sub

        ' The TreeViewItem's DataContext is the bound node. Nodes whose IsLoaded is already True
        ' are skipped, so re-expanding does not start another fetch.
        Dim node As CloudFolderTreeNode = TryCast(treeViewItem.DataContext, CloudFolderTreeNode)
        If node Is Nothing OrElse node.IsLoaded Then Exit Sub

        Try
            ShowLoading("Loading subfolders...")
            Await node.LoadChildrenAsync()
        Finally
            HideLoading()
        End Try
    End Sub

    Private Async Sub btnCreateFolder_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim newFolder As CloudFolder = Nothing
            Dim selectedNode As CloudFolderTreeNode = GetCurrentlySelectedNode()
            Dim createDialog As New CreateCloudFolderDialog With {
                .Owner = Me,
                .WindowCaption = "Create New Cloud Folder",
                .DialogTitleText = "Create Backup Destination Folder"
            }

            ' With no selection the folder is created at the root, and the subtitle says so. For
            ' Google Drive the root is worded as the user's ElbeVex space.
            If selectedNode Is Nothing Then
                If _provider = ProviderType.GoogleDrive Then
                    createDialog.DialogSubtitleText = "Enter a name for the new backup folder to create inside your ElbeVex space."
                Else
                    createDialog.DialogSubtitleText = "Enter a name for the new cloud folder to create at the root."
                End If
            Else
                createDialog.DialogSubtitleText = "Enter a name for the new cloud folder."
            End If

            ' Cancelling the name dialog, or entering a blank name, leaves without calling the
            ' create delegate. The Finally block still calls HideLoading.
            If Not createDialog.ShowDialog() Then Exit Sub

            Dim newFolderName As String = createDialog.FolderName
            If String.IsNullOrWhiteSpace(newFolderName) Then Exit Sub

            ' The overlay appears only after the name is entered, so it covers just the cloud
            ' calls.
            ShowLoading("Creating folder...")

            ' A Nothing parent id means create at the root, which for Google Drive is the
            ' managed ElbeVex space.
            Dim parentFolderId As String = If(selectedNode Is Nothing, Nothing, selectedNode.FolderId)

            ' The delegate takes the parent Id first and the new name second.
            newFolder = Await _createFolderFunc.Invoke(parentFolderId, newFolderName)

            ' A missing result or blank Id is turned into an exception so it reaches the same
            ' error message box as other failures.
            If newFolder Is Nothing OrElse String.IsNullOrWhiteSpace(newFolder.Id) Then
                Throw New Exception("The folder could not be created.")
            End If

            If selectedNode IsNot Nothing Then
                ' Clearing IsLoaded marks the selected node's children as stale before they are
                ' fetched again with the new folder included, and the node is then expanded to
                ' show them.
                selectedNode.IsLoaded = False
                Await selectedNode.LoadChildrenAsync()
                selectedNode.IsExpanded = True

                ' The new child is found by Id, ignoring case, since the child nodes are freshly
                ' created objects.
                Dim createdChild = selectedNode.Children.FirstOrDefault(Function(c) c IsNot Nothing AndAlso c.FolderId.Equals(newFolder.Id, StringComparison.OrdinalIgnoreCase))

                If createdChild IsNot Nothing Then
                    ' Selection is deferred at Background priority so the expansion's layout is
                    ' processed first and the child's container can be found.
                    Dispatcher.BeginInvoke(Sub() SelectNodeInTree(createdChild), DispatcherPriority.Background)
                Else
                    ' If the new folder is not among the reloaded children, the current selection
                    ' stays and the labels are refreshed.
                    UpdateSelectionState()
                    UpdateCurrentPathLabel()
                End If
            Else
                ' A root-level folder has no parent node to refresh, so the whole root list is
                ' rebuilt and the new folder is selected there.
                Await ReloadRootAndSelectAsync(newFolder.Id)
            End If

        Catch ex As Exception
            MessageBox.Show("Unable to create the cloud folder." & Environment.NewLine & Environment.NewLine & ex.Message,
                        "Create Folder Error",
                        MessageBoxButton.OK,
                        MessageBoxImage.Error)
        Finally
            HideLoading()
        End Try
    End Sub

    ''' <summary>
    ''' This method has no error handling of its own and relies on the caller's Catch and its
    ''' loading overlay. Ids are matched ignoring case, so "abc" selects a root with Id "ABC".
    ''' </summary>
    Private Async Function ReloadRootAndSelectAsync(ByVal newFolderId As String) As Task
        _rootNodes.Clear()
        SelectedFolder = Nothing

        Dim rootFolders As List(Of CloudFolder) = Await _loadRootFoldersFunc.Invoke()
        Dim nodeToSelect As CloudFolderTreeNode = Nothing

        If rootFolders IsNot Nothing Then
            For Each folder As CloudFolder In rootFolders
                If folder Is Nothing OrElse String.IsNullOrWhiteSpace(folder.Id) Then Continue For

                Dim rootNode As New CloudFolderTreeNode(folder, _provider, _loadChildrenFunc, canExpand:=True)
                _rootNodes.Add(rootNode)

                If String.Equals(folder.Id, newFolderId, StringComparison.OrdinalIgnoreCase) Then
                    nodeToSelect = rootNode
                End If
            Next
        End If

        ' Forcing layout here generates containers for the new roots before the selection is
        ' attempted.
        FolderTree.UpdateLayout()
        UpdateSelectionState()
        UpdateCurrentPathLabel()
        UpdateEmptyStateVisibility()

        If nodeToSelect IsNot Nothing Then
            ' The selection is awaited at Loaded priority, so it completes before the caller's
            ' HideLoading recomputes the OK button from the selection.
            Await Dispatcher.InvokeAsync(Sub() SelectNodeInTree(nodeToSelect), DispatcherPriority.Loaded)
        End If
    End Function
End Class
