Imports System.Runtime.InteropServices
Imports System.Text
Imports ElbeVex.Core

''' <summary>
''' Helper that populates local destination metadata on a BackupJob
''' using its selected path.
''' </summary>
Friend NotInheritable Class LocalDestinationMetadataHelper

    ' Win32: retrieves information about the file system and volume.
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function GetVolumeInformation(lpRootPathName As String,
                                         lpVolumeNameBuffer As StringBuilder,
                                         nVolumeNameSize As Integer,
                                         ByRef lpVolumeSerialNumber As UInteger,
                                         ByRef lpMaximumComponentLength As UInteger,
                                         ByRef lpFileSystemFlags As UInteger,
                                         lpFileSystemNameBuffer As StringBuilder,
                                         nFileSystemNameSize As Integer) As Boolean
    End Function

    Private Sub New()
        ' Static-only helper.
    End Sub

    ''' <summary>
    ''' Populates local destination metadata on the given job based on the selected path.
    ''' </summary>
    Public Shared Sub Populate(job As BackupJob, selectedPath As String)
        ' A missing job is ignored without touching anything; any other call always clears the
        ' fields first.
        If job Is Nothing Then Exit Sub

        ' Reset local metadata
        job.IsRemovableDestination = False
        ' Clearing before the path checks means an empty, UNC or rootless path leaves blank
        ' metadata rather than values from an earlier selection.
        job.LocalOriginalDriveRoot = String.Empty
        job.LocalRelativePath = String.Empty
        job.LocalDeviceHardwareId = String.Empty
        job.LocalVolumeSerial = String.Empty
        job.LocalVolumeLabel = String.Empty

        If String.IsNullOrWhiteSpace(selectedPath) Then Exit Sub

        ' Only handle local drive paths like E:\Elite Backups
        If selectedPath.StartsWith("\\") Then
            ' Do not attempt to stamp UNC/network shares here
            Exit Sub
        End If

        ' drive root (e.g. "E:\")
        Dim driveRoot As String = System.IO.Path.GetPathRoot(selectedPath)
        ' A relative path such as "Backups" has no root, so the job keeps only the cleared
        ' values.
        If String.IsNullOrWhiteSpace(driveRoot) Then Exit Sub

        Dim driveInfo As New System.IO.DriveInfo(driveRoot)

        ' Root path we intend to use:
        job.LocalOriginalDriveRoot = driveRoot

        ' Compute relative path from drive root, using backslashes semantics
        Dim rootNormalized As String = driveRoot.TrimEnd("\"c)
        ' Both sides lose trailing backslashes so the lengths compare. For example, "E:\"
        ' becomes "E:" and "E:\Elite Backups\" becomes "E:\Elite Backups", giving the relative
        ' path "Elite Backups".
        Dim selectedPathNormalized As String = selectedPath.TrimEnd("\"c)

        ' Selecting the drive root itself gives equal lengths and an empty relative path.
        If selectedPathNormalized.Length > rootNormalized.Length Then
            ' strip root chars and any leading backslashes
            job.LocalRelativePath = selectedPathNormalized.Substring(rootNormalized.Length).TrimStart("\"c)
        Else
            job.LocalRelativePath = String.Empty
        End If

        ' Volume label (best effort)
        Try
            ' The label is read only when the drive is ready. Any failure leaves it empty.
            If driveInfo.IsReady Then
                job.LocalVolumeLabel = driveInfo.VolumeLabel
            End If
        Catch
            job.LocalVolumeLabel = String.Empty
        End Try

        ' Volume serial (best effort)
        Dim serial As String = GetVolumeSerial(driveRoot)
        ' This is empty when the volume query fails.
        job.LocalVolumeSerial = serial

        ' Removable classification
        Try
            job.IsRemovableDestination = (driveInfo.DriveType = IO.DriveType.Removable)
        Catch
            job.IsRemovableDestination = False
        End Try

        ' For removable drives, make hardware ID a "hard" gate.
        ' We prefer a hardware-based ID (USB/physical) so that a different
        ' physical device mounting under the same letter cannot masquerade.
        If job.IsRemovableDestination Then
            ' Only removable drives get a device id. If no hardware id is found, the volume
            ' serial is stored instead, and that may also be empty.
            Dim hardwareId As String = DriveLetterHardwareIdResolver.GetHardwareIdForDriveRoot(driveRoot)
            If Not String.IsNullOrWhiteSpace(hardwareId) Then
                job.LocalDeviceHardwareId = hardwareId
            Else
                ' Fallback only when no hardware ID is available
                job.LocalDeviceHardwareId = serial
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the serial as eight uppercase hex digits, so 0x1A2B3C4D becomes "1A2B3C4D".
    ''' Returns empty on failure or exception.
    ''' </summary>
    Private Shared Function GetVolumeSerial(rootPath As String) As String
        Try
            Dim volumeNameBuffer As New StringBuilder(261)
            Dim fileSystemNameBuffer As New StringBuilder(261)
            Dim serialNumber As UInteger = 0UI
            Dim maxComponentLength As UInteger = 0UI
            Dim fileSystemFlags As UInteger = 0UI

            ' Passing each buffer's Capacity as its size keeps the sizes matched to the
            ' buffers.
            Dim result As Boolean = GetVolumeInformation(
                rootPath,
                volumeNameBuffer,
                volumeNameBuffer.Capacity,
                serialNumber,
                maxComponentLength,
                fileSystemFlags,
                fileSystemNameBuffer,
                fileSystemNameBuffer.Capacity
            )

            If result Then
                Return serialNumber.ToString("X8")
            End If
        Catch
            ' Best-effort only; fall through to empty
        End Try

        Return String.Empty
    End Function

End Class
