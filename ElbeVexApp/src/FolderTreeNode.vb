Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO

''' <summary>
''' Represents a node in the folder selection tree. Implements lazy-loading of children.
''' </summary>
Public Class FolderTreeNode
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Gets the display name for the folder (just the folder name, not the full path).
    ''' </summary>
    Public Property DisplayName As String

    ''' <summary>
    ''' Gets the full path to the folder.
    ''' </summary>
    Public Property FullPath As String

    ' Event raised when checkbox state changes
    Public Event FolderSelectionChanged As System.EventHandler

    Private _isChecked As Boolean
    ''' <summary>
    ''' Gets or sets whether this folder and optionally its children are selected.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            ' Assigning the current value raises neither PropertyChanged nor
            ' FolderSelectionChanged.
            If _isChecked <> value Then
                _isChecked = value
                OnPropertyChanged(NameOf(IsChecked))
                ' Notify parent that selection changed
                RaiseEvent FolderSelectionChanged(Me, System.EventArgs.Empty)
            End If
        End Set
    End Property

    Private _isExpanded As Boolean
    ''' <summary>
    ''' Gets or sets whether this folder's children are loaded and expanded in UI.
    ''' </summary>
    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            If _isExpanded <> value Then
                _isExpanded = value
                OnPropertyChanged(NameOf(IsExpanded))
                ' Children load on expand. After the first load, LoadChildren returns early, so
                ' re-expanding does not rescan the disk.
                If _isExpanded Then LoadChildren()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether children have been loaded (for lazy loading).
    ''' </summary>
    Public Property IsLoaded As Boolean = False

    ''' <summary>
    ''' Gets the child folders. Loaded on demand.
    ''' </summary>
    Public Property Children As ObservableCollection(Of FolderTreeNode) = New ObservableCollection(Of FolderTreeNode)()

    ''' <summary>
    ''' Gets whether this node has an unloaded dummy child (indicates expandable).
    ''' </summary>
    Public ReadOnly Property HasDummyChild As Boolean
        Get
            ' A single Nothing entry is the placeholder from AddDummyChild. It makes the tree show
            ' an expander without listing the folder's subfolders.
            Return Children.Count = 1 AndAlso Children(0) Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the FolderTreeNode class.
    ''' </summary>
    Public Sub New(path As String, Optional isDrive As Boolean = False)
        FullPath = path
        DisplayName = If(isDrive, path, System.IO.Path.GetFileName(path))
        ' GetFileName returns an empty string for a root such as "C:\", so the full path is shown
        ' instead.
        If String.IsNullOrEmpty(DisplayName) Then DisplayName = path

        ' If this folder has children, add dummy placeholder for expansion indicator
        If CanExpand(path) Then
            AddDummyChild()
        End If
    End Sub

    ''' <summary>
    ''' Adds a dummy child to indicate this node can be expanded (lazy load).
    ''' </summary>
    Private Sub AddDummyChild()
        Children.Clear()
        Children.Add(Nothing) ' Dummy child
    End Sub

    ''' <summary>
    ''' Determines if this folder path has child directories.
    ''' </summary>
    Private Function CanExpand(path As String) As Boolean
        Try
            ' Any() stops at the first directory found. Hidden and system folders count here but
            ' are skipped when loading, so a node can expand to an empty list.
            Return System.IO.Directory.EnumerateDirectories(path).Any()
        Catch
            ' Unreadable folders are treated as having no subfolders.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads child folders on demand (lazy loading).
    ''' </summary>
    Public Sub LoadChildren()
        If IsLoaded Then Return

        ' Removes the dummy placeholder before the real children are added.
        Children.Clear()

        Try
            Dim dirInfo As New DirectoryInfo(FullPath)
            For Each subDir As DirectoryInfo In dirInfo.GetDirectories().Where(Function(d) (d.Attributes And (FileAttributes.Hidden Or FileAttributes.System)) = 0).OrderBy(Function(d) d.Name)
                Dim child As New FolderTreeNode(subDir.FullName)
                ' Child events are re-raised with the child as sender, so a handler on a top node
                ' hears changes at any loaded depth.
                AddHandler child.FolderSelectionChanged, AddressOf HandleChildSelectionChanged
                Children.Add(child)
            Next
        Catch
            ' Access denied or other error; just leave children empty
        End Try

        ' Set even when listing failed, so a failed folder is not retried on the next expand.
        IsLoaded = True
    End Sub

    ''' <summary>
    ''' Handles checkbox state changes from child folders.
    ''' </summary>
    Private Sub HandleChildSelectionChanged(sender As Object, e As System.EventArgs)
        RaiseEvent FolderSelectionChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Occurs when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the PropertyChanged event.
    ''' </summary>
    Protected Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
