' Represents one cloud folder as a lazily loaded node for a bound tree view. The constructor seeds
' Children with a single Nothing placeholder, so an expander can show before any fetch happens.
' LoadChildrenAsync replaces that placeholder by calling the injected loader with this node's
' FolderId. Each valid result becomes a new node that shares the same loader and provider.
' IsExpanded raises PropertyChanged for bindings, and IsLoaded prevents repeat fetches.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports ElbeVex.Core

Public Class CloudFolderTreeNode
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Given a folder id, returns that folder's children. It is handed down to every child node, so
    ''' the whole tree uses one fetch routine.
    ''' </summary>
    Private ReadOnly _loadChildrenFunc As Func(Of String, Task(Of List(Of CloudFolder)))

    Public ReadOnly Property Folder As CloudFolder

    Public Property FolderId As String
    Public Property ParentFolderId As String
    Public Property DisplayName As String
    Public Property Provider As ProviderType

    Private _isExpanded As Boolean

    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            ' Returning early on an unchanged value avoids raising PropertyChanged needlessly.
            If _isExpanded = value Then Exit Property

            _isExpanded = value
            OnPropertyChanged(NameOf(IsExpanded))
        End Set
    End Property

    Public Property IsLoaded As Boolean = False

    Public Property Children As New ObservableCollection(Of CloudFolderTreeNode)

    Public ReadOnly Property HasDummyChild As Boolean
        Get
            ' True only while the sole entry is the Nothing placeholder. After a load that finds
            ' zero children, Count is 0, so this is False.
            Return Children.Count = 1 AndAlso Children(0) Is Nothing
        End Get
    End Property

    Public Sub New(folder As CloudFolder, provider As ProviderType, loadChildrenFunc As Func(Of String, Task(Of List(Of CloudFolder))), Optional canExpand As Boolean = True)

        If folder Is Nothing Then Throw New ArgumentNullException(NameOf(folder))
        If loadChildrenFunc Is Nothing Then Throw New ArgumentNullException(NameOf(loadChildrenFunc))

        Me.Folder = folder

        ' A null Id becomes an empty string, and that is the value passed to the loader for this
        ' node.
        Me.FolderId = If(folder.Id, String.Empty)
        Me.ParentFolderId = String.Empty
        Me.DisplayName = If(String.IsNullOrWhiteSpace(folder.Name), "(Unnamed Folder)", folder.Name)
        Me.Provider = provider

        _loadChildrenFunc = loadChildrenFunc

        ' With canExpand False, Children stays empty and no expander appears. Child nodes created
        ' in LoadChildrenAsync always use the default of True.
        If canExpand Then
            AddDummyChild()
        End If
    End Sub

    Private Sub AddDummyChild()

        Children.Clear()
        Children.Add(Nothing)

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(<CallerMemberName> Optional name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Async Function LoadChildrenAsync() As Task
        ' After the first load, later calls do nothing. The placeholder is cleared before
        ' fetching and put back when the fetch fails, so the next expand tries again.
        If IsLoaded Then Exit Function

        Children.Clear()

        Try
            Dim childFolders = Await _loadChildrenFunc(FolderId)

            If childFolders IsNot Nothing Then
                For Each child In childFolders
                    If child Is Nothing Then Continue For
                    ' Blank ids are skipped because the child's id is what the loader would
                    ' receive when that child is expanded.
                    If String.IsNullOrWhiteSpace(child.Id) Then Continue For

                    Dim childNode As New CloudFolderTreeNode(child, Provider, _loadChildrenFunc)
                    ' Only nodes created here get a parent id. Root nodes keep the empty string
                    ' set in the constructor.
                    childNode.ParentFolderId = FolderId
                    Children.Add(childNode)
                Next
            End If
        Catch
            AddDummyChild()
            Exit Function
        End Try

        ' Reached only on success, including when the loader returns Nothing, which leaves no
        ' children and no placeholder.
        IsLoaded = True
    End Function

End Class
