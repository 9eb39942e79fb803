Imports System.Globalization
Imports ElbeVex.Core
Imports Xunit

Public Class BackupProgressSnapshotTests

    <Fact>
    Public Sub Progress_NeverMovesBack_AndAFailedRunResetsIt()
        ' The store is shared by the whole process, and a new Guid keeps this job's snapshot apart
        ' from any other test's.
        Dim store = BackupProgressSnapshotStore.Instance
        Dim job As New BackupJob With {.JobId = Guid.NewGuid(), .Name = "Docs", .Status = "Running"}
        Dim snapshot = store.GetOrCreate(job)

        store.ApplyProgress(New JobProgressEvent With {.JobId = job.JobId, .Percent = 40}, job)
        ' 35 arrives after 40, and the test expects the shown value to stay at 40; 120 below is
        ' capped to 100.
        store.ApplyProgress(New JobProgressEvent With {.JobId = job.JobId, .Percent = 35}, job)
        Assert.Equal(40, job.DisplayProgressValue)

        store.ApplyProgress(New JobProgressEvent With {.JobId = job.JobId, .Percent = 120}, job)
        Assert.Equal(100, job.DisplayProgressValue)

        ' A failed completion drops the display to 0 and puts ErrorMessage in CurrentOperation.
        store.ApplyCompletion(New JobCompletedEvent With {.JobId = job.JobId, .IsSuccess = False, .ErrorMessage = "Disk full"}, job)
        Assert.Equal(0, job.DisplayProgressValue)
        Assert.Equal("Disk full", snapshot.CurrentOperation)
    End Sub

    <Fact>
    Public Sub ApplyProgress_FormatsRateEtaAndDetail()
        ' Invariant culture keeps the decimal point in "1.5 KB/s" independent of the machine's
        ' settings.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim snapshot As New BackupProgressSnapshot(Guid.NewGuid())

        snapshot.ApplyProgress(New JobProgressEvent With {
            .Percent = 10, .CurrentItem = "a.txt", .Message = "Copying | 3/10",
            .ThroughputBytesPerSecond = 1536, .EstimatedSecondsRemaining = 3725})

        ' CurrentOperation joins the item and the whole message, while DetailText keeps only the
        ' part of the message before " | ".
        Assert.Equal("a.txt (Copying | 3/10)", snapshot.CurrentOperation)
        Assert.Equal("Copying", snapshot.DetailText)
        ' 1536 / 1024 = 1.5, and 3725 s is 1 h 2 min 5 s, giving 01:02:05.
        Assert.Equal("1.5 KB/s", snapshot.TransferRateText)
        Assert.Equal("01:02:05", snapshot.EtaText)

        snapshot.ApplyProgress(New JobProgressEvent With {.Percent = 15, .EstimatedSecondsRemaining = 90000})
        ' 90000 s is 25 h, so hours are not wrapped at 24.
        Assert.Equal("25:00:00", snapshot.EtaText)

        snapshot.ApplyProgress(New JobProgressEvent With {.Percent = 20, .EstimatedSecondsRemaining = 125})
        ' With no throughput given the rate shows N/A, and 125 s, under an hour, drops the hours
        ' field.
        Assert.Equal("N/A", snapshot.TransferRateText)
        Assert.Equal("02:05", snapshot.EtaText)
    End Sub
End Class
