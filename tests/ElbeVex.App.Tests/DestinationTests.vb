Imports System.IO
Imports ElbeVex.Core
Imports Xunit

Public Class DestinationTests

    <Fact>
    Public Sub Populate_NetworkShare_ClearsEarlierDriveMetadata()
        ' The job starts out described as a removable drive, so the test can see every drive field
        ' cleared.
        Dim job As New BackupJob With {
            .IsRemovableDestination = True, .LocalOriginalDriveRoot = "E:\", .LocalRelativePath = "Backups",
            .LocalDeviceHardwareId = "USB\VID_0781", .LocalVolumeSerial = "1A2B3C4D", .LocalVolumeLabel = "Stick"}

        ' A UNC path is a network share, and the asserts expect the removable flag off and all
        ' five drive fields set to empty strings.
        LocalDestinationMetadataHelper.Populate(job, "\\NAS01\Backups")

        Assert.False(job.IsRemovableDestination)
        Assert.All({job.LocalOriginalDriveRoot, job.LocalRelativePath, job.LocalDeviceHardwareId, job.LocalVolumeSerial, job.LocalVolumeLabel},
                   Sub(value) Assert.Equal(String.Empty, value))
    End Sub

    <Fact>
    Public Async Function GetRootFolders_RefusesAccountsThatAreNotReadyOneDriveAccounts() As Task
        ' A unique temp file name per run, deleted in Finally.
        Dim accountsFile = Path.Combine(Path.GetTempPath(), $"elbevex-app-tests-{Guid.NewGuid():N}.json")
        Try
            Dim repository As New CloudAccountRepository(accountsFile)
            repository.AddOrUpdateAccount(New CloudAccount With {.AccountId = "google1", .ProviderType = ProviderType.GoogleDrive, .IsActive = True})
            repository.AddOrUpdateAccount(New CloudAccount With {.AccountId = "onedrive1", .ProviderType = ProviderType.OneDrive, .IsActive = False})
            Dim service As New CloudDestinationWorkflowService(New BackupPipeClient(), repository)

            ' The four calls walk the refusals in turn: blank ID, unknown ID, an active account of
            ' the wrong provider, and a OneDrive account with IsActive False; each message is
            ' matched by substring only.
            Assert.Contains("select a OneDrive account", (Await Assert.ThrowsAnyAsync(Of Exception)(Function() service.GetOneDriveRootFoldersAsync(""))).Message)
            Assert.Contains("could not be found", (Await Assert.ThrowsAnyAsync(Of Exception)(Function() service.GetOneDriveRootFoldersAsync("missing"))).Message)
            Assert.Contains("not a OneDrive account", (Await Assert.ThrowsAnyAsync(Of Exception)(Function() service.GetOneDriveRootFoldersAsync("google1"))).Message)
            Assert.Contains("inactive", (Await Assert.ThrowsAnyAsync(Of Exception)(Function() service.GetOneDriveRootFoldersAsync("onedrive1"))).Message)
        Finally
            ' File.Delete does not throw when the file was never created.
            File.Delete(accountsFile)
        End Try
    End Function

    <Fact>
    Public Async Function CloudFolderTree_AFailedLoadKeepsThePlaceholderAndTheNextExpandLoads() As Task
        Dim calls = 0
        ' The loader fails on its first call and returns one child folder on every later call,
        ' counted through the captured calls variable.
        Dim node As New CloudFolderTreeNode(New CloudFolder With {.Id = "root", .Name = "OneDrive"}, ProviderType.OneDrive,
            Function(folderId)
                calls += 1
                If calls = 1 Then Throw New IOException("network down")
                Return Task.FromResult(New List(Of CloudFolder) From {New CloudFolder With {.Id = "c1", .Name = "Backups"}})
            End Function)

        ' The awaited call is expected not to throw, so the loader's IOException must be absorbed
        ' inside LoadChildrenAsync.
        Await node.LoadChildrenAsync()
        Assert.False(node.IsLoaded)
        ' After the failure the node stays unloaded and keeps its dummy child, so it can be
        ' expanded again.
        Assert.True(node.HasDummyChild)

        Await node.LoadChildrenAsync()
        ' The second call succeeds, and Single proves the placeholder is gone, leaving only the
        ' loaded folder.
        Assert.True(node.IsLoaded)
        Assert.Equal("Backups", node.Children.Single().DisplayName)
    End Function
End Class
