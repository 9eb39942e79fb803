Imports System.IO
Imports Xunit

''' <summary>Saves the licence files of the shared data folder, removes them, and puts them back on Dispose.</summary>
Public Class LicenseFilesKept
    Implements IDisposable

    ''' <summary>
    ''' Machine-wide folder under CommonApplicationData holding the licence files; the tests change
    ''' it in place.
    ''' </summary>
    Public Shared ReadOnly DataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex")
    Private Shared ReadOnly LicenseFiles As String() = {"trial.details", "license.key", "license.details"}
    ''' <summary>
    ''' Field initializers run before Sub New, so this records whether the folder existed before any
    ''' file is touched.
    ''' </summary>
    Private ReadOnly _folderExisted As Boolean = Directory.Exists(DataFolder)
    Private ReadOnly _saved As New Dictionary(Of String, Byte())

    Public Sub New()
        ' Each existing licence file is read into memory and then deleted, so a test always starts
        ' with none of the three.
        For Each name In LicenseFiles
            Dim filePath = Path.Combine(DataFolder, name)
            If File.Exists(filePath) Then
                _saved(name) = File.ReadAllBytes(filePath)
                File.Delete(filePath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saved files are written back, and files a test created that did not exist before are
    ''' deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name In LicenseFiles
            Dim filePath = Path.Combine(DataFolder, name)
            If _saved.ContainsKey(name) Then
                File.WriteAllBytes(filePath, _saved(name))
            ElseIf File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        Next
        ' The folder is removed only if this object found it absent and it is now empty; the
        ' non-recursive Directory.Delete would throw on a non-empty folder.
        If Not _folderExisted AndAlso Directory.Exists(DataFolder) AndAlso Not Directory.EnumerateFileSystemEntries(DataFolder).Any() Then
            Directory.Delete(DataFolder)
        End If
    End Sub
End Class

''' <summary>The App's licence check against the shared data folder, its licence files kept as they were found.</summary>
<Collection("ServiceHost")>
Public Class LicenseServiceTests
    Inherits LicenseFilesKept

    ''' <summary>
    ''' xUnit builds a new instance per test, so LicenseFilesKept clears and restores the files
    ''' around each test.
    ''' </summary>
    <Fact>
    Public Async Function StartTrial_ThenValidate_GivesSevenDayTrial() As Task
        Dim service As New LicenseService()
        service.StartTrial()

        Dim result = Await service.Validate()

        Assert.Equal("valid", result.validation_status)
        Assert.Equal("Trial", result.LicenseType)
        ' A trial started today reports 7 days left.
        Assert.Equal(7, result.DaysLeft)
    End Function

    <Fact>
    Public Async Function Trial_IsValidOnItsSeventhDay_AndRefusedAfter() As Task
        Dim service As New LicenseService()
        Dim trialFile = Path.Combine(DataFolder, "trial.details")

        ' The trial file holds its start date as yyyy-MM-dd: 7 days back is the last valid day
        ' with 0 left, and 8 days back is refused with type None.
        File.WriteAllText(trialFile, DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd"))
        Dim lastDay = Await service.Validate()
        Assert.Equal("valid", lastDay.validation_status)
        Assert.Equal(0, lastDay.DaysLeft)

        File.WriteAllText(trialFile, DateTime.Now.AddDays(-8).ToString("yyyy-MM-dd"))
        Dim expired = Await service.Validate()
        Assert.Equal("invalid", expired.validation_status)
        Assert.Equal("None", expired.LicenseType)
    End Function

    <Fact>
    Public Async Function Activate_IsRefused_WhileLicenceServerCannotBeReached() As Task
        Dim service As New LicenseService()

        ' The key is made up, and the test expects the activation server to be unreachable.
        Dim result = Await service.Activate("not-a-licence-key", "Test User", "0000000000", "user@localhost", "City", "District", "State")

        Assert.False(result.Item1)
        Assert.Contains("Unable to reach the activation server", result.Item2)
        ' A refused activation writes no license.key, and with the trial file removed by the base
        ' class, Validate stays invalid.
        Assert.False(File.Exists(Path.Combine(DataFolder, "license.key")))
        Assert.Equal("invalid", (Await service.Validate()).validation_status)
    End Function
End Class
