' Creates persistent Windows shadow copies through WMI's Win32_ShadowCopy class and later deletes
' them. CreatePersistentSnapshot calls Create, looks up the new copy by its returned ID to get its
' device path, and records the ID in a shared list. CleanupSnapshots walks that list, deletes each
' matching copy and removes the ID. Because the list is Shared, one cleanup call covers snapshots
' made by any instance or by the static helper.
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Collections.Generic
Imports ElbeVex.Core

Public Class VssBackup
    Implements IDisposable
    Private _disposed As Boolean = False

    ' registry to track active snapshots for purging
    Private Shared ReadOnly _activeSnapshots As New List(Of String)()

    ''' <summary>
    ''' The instance holds nothing to release, so Using only scopes a throwaway object, and the
    ''' snapshot outlives it.
    ''' </summary>
    Public Shared Function CreateSnapshot(volume As String) As String
        Using vss As New VssBackup()
            Return vss.CreatePersistentSnapshot(volume)
        End Using
    End Function

    Public Function CreatePersistentSnapshot(volume As String) As String
        ' Checked before any WMI work, so non-Windows callers get PlatformNotSupportedException.
        If Not RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
            Throw New PlatformNotSupportedException("VSS is only supported on Windows.")
        End If

        ' Failures here are logged and rethrown unchanged. A non-zero Create code is therefore
        ' logged twice, under two tags.
        Try
            ' Ensure volume ends with backslash: e.g. "C:\"
            Dim sourceVolume As String = If(volume.EndsWith("\"), volume, volume & "\")

            ' Use WMI (Win32_ShadowCopy) directly
            Dim options As New ConnectionOptions() With {
                .EnablePrivileges = True,
                .Impersonation = ImpersonationLevel.Impersonate
            }

            Dim scope As New ManagementScope("\\.\root\cimv2", options)
            scope.Connect()

            Using shadowCopyClass As New ManagementClass(scope, New ManagementPath("Win32_ShadowCopy"), Nothing)

                ' Prepare input parameters for Win32_ShadowCopy.Create
                Dim inParams = shadowCopyClass.GetMethodParameters("Create")
                ' The ClientAccessible context makes a persistent copy, which stays until it is
                ' deleted explicitly.
                inParams("Context") = "ClientAccessible"
                inParams("Volume") = sourceVolume

                ' Invoke the create method
                Dim outParams = shadowCopyClass.InvokeMethod("Create", inParams, Nothing)
                ' Only 0 counts as success. Any other code, such as 1, becomes an exception.
                Dim returnValue = Convert.ToUInt32(outParams("ReturnValue"))

                If returnValue <> 0 Then
                    Dim errMsg = $"VSS Snapshot failed (WMI Code: {returnValue}). Check Admin privileges."
                    LoggingProvider.LogException(New Exception(errMsg), "VssBackup_Create_WmiFail")
                    Throw New Exception(errMsg)
                End If

                Dim shadowID As String = outParams("ShadowID").ToString()

                ' Find the newly created snapshot path
                Dim searchQuery = New ObjectQuery($"SELECT * FROM Win32_ShadowCopy WHERE ID = '{shadowID}'")
                ' The filter on the new ID yields at most one row, and the loop returns on it.
                ' With no row, control falls through to the final throw.
                Using searcher As New ManagementObjectSearcher(scope, searchQuery), results As ManagementObjectCollection = searcher.Get()
                    For Each shadowCopy As ManagementObject In results
                        Dim deviceObject = shadowCopy("DeviceObject").ToString()
                        _activeSnapshots.Add(shadowID)

                        LoggingProvider.LogInfo($"VSS Created: {shadowID} for volume {volume}")
                        ' Adds a trailing backslash, so callers can append relative paths
                        ' directly.
                        Return If(deviceObject.EndsWith("\"), deviceObject, deviceObject & "\")
                    Next
                End Using
            End Using
        Catch ex As Exception
            LoggingProvider.LogException(ex, "VssBackup_CriticalError")
            Throw
        End Try

        ' Reached only when no copy matches the ID. It sits outside Try, so it is not logged.
        Throw New Exception("Failed to retrieve DeviceObject from WMI.")
    End Function

    ''' <summary>
    ''' Errors are logged and swallowed. A failure stops the loop, leaving the remaining IDs listed
    ''' for a later call.
    ''' </summary>
    Public Shared Sub CleanupSnapshots()
        Try
            Dim options As New ConnectionOptions() With {.EnablePrivileges = True}
            Dim scope As New ManagementScope("\\.\root\cimv2", options)
            scope.Connect()

            For Each shadowID In _activeSnapshots.ToList() ' Work on copy
                Dim searchQuery = New ObjectQuery($"SELECT * FROM Win32_ShadowCopy WHERE ID = '{shadowID}'")
                Using searcher As New ManagementObjectSearcher(scope, searchQuery), results As ManagementObjectCollection = searcher.Get()
                    For Each shadowCopy As ManagementObject In results
                        shadowCopy.Delete()
                        LoggingProvider.LogInfo($"VSS Purged: {shadowID}")
                    Next
                End Using

                ' The ID is dropped even when no copy matched, for example one already deleted
                ' elsewhere.
                _activeSnapshots.Remove(shadowID)
            Next
        Catch ex As Exception
            LoggingProvider.LogException(ex, "VssBackup_Cleanup_Error")
        End Try
    End Sub
    ''' <summary>
    ''' Snapshots are removed only by CleanupSnapshots, never here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
