' Resolves a drive root such as "E:\" to the Plug and Play device ID of the physical disk behind
' it by walking WMI associations: logical disk to partition, partition to disk drive, then disk
' drive to its PNPDeviceID. GetHardwareIdForDriveRoot runs these lookups in that fixed order. Each
' step passes the DeviceID it extracted from an association's Antecedent path into the next query.
' The chain stops with an empty string at the first blank result, and any exception also becomes
' an empty string. No state is kept between calls.
Imports System.Management

Friend NotInheritable Class DriveLetterHardwareIdResolver
    Private Sub New()
    End Sub

    Public Shared Function GetHardwareIdForDriveRoot(driveRoot As String) As String
        Try
            If String.IsNullOrWhiteSpace(driveRoot) Then
                Return String.Empty
            End If

            ' Only letter-colon forms survive normalization, e.g. "e:\" becomes "E:" while
            ' "C:\Data" becomes empty.
            Dim normalized As String = NormalizeDriveLetter(driveRoot)
            If String.IsNullOrWhiteSpace(normalized) Then
                Return String.Empty
            End If

            Dim partitionDeviceId As String = GetPartitionDeviceId(normalized)
            If String.IsNullOrWhiteSpace(partitionDeviceId) Then
                Return String.Empty
            End If

            Dim diskDriveDeviceId As String = GetDiskDriveDeviceId(partitionDeviceId)
            If String.IsNullOrWhiteSpace(diskDriveDeviceId) Then
                Return String.Empty
            End If

            Dim pnpDeviceId As String = GetPnpDeviceId(diskDriveDeviceId)
            Return If(pnpDeviceId, String.Empty)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function GetPartitionDeviceId(logicalDiskDeviceId As String) As String
        Dim deviceId As String = EscapeWmiString(logicalDiskDeviceId)

        ' Dependent holds a full object path ending in DeviceID="E:", so LIKE with % wildcards
        ' matches on the embedded key rather than on equality.
        Dim query As String =
            $"SELECT * FROM Win32_LogicalDiskToPartition WHERE Dependent LIKE '%DeviceID=""{deviceId}""%'"

        Using searcher As New ManagementObjectSearcher("root\CIMV2", query)
            Using results = searcher.Get()
                ' The first association whose Antecedent yields a non-blank ID wins. Errors on a
                ' single row are swallowed so the loop moves on to the next row.
                For Each association As ManagementObject In results
                    Try
                        Dim antecedent As String = TryCast(association("Antecedent"), String)
                        If String.IsNullOrWhiteSpace(antecedent) Then
                            Continue For
                        End If

                        Dim partitionId As String = ExtractDeviceIdFromAssociationPath(antecedent)
                        If Not String.IsNullOrWhiteSpace(partitionId) Then
                            Return partitionId
                        End If
                    Catch
                    End Try
                Next
            End Using
        End Using

        Return String.Empty
    End Function

    Private Shared Function GetDiskDriveDeviceId(partitionDeviceId As String) As String
        Dim deviceId As String = EscapeWmiString(partitionDeviceId)

        Dim query As String =
            $"SELECT * FROM Win32_DiskDriveToDiskPartition WHERE Dependent LIKE '%DeviceID=""{deviceId}""%'"

        Using searcher As New ManagementObjectSearcher("root\CIMV2", query)
            Using results = searcher.Get()
                For Each association As ManagementObject In results
                    Try
                        Dim antecedent As String = TryCast(association("Antecedent"), String)
                        If String.IsNullOrWhiteSpace(antecedent) Then
                            Continue For
                        End If

                        Dim diskId As String = ExtractDeviceIdFromAssociationPath(antecedent)
                        If Not String.IsNullOrWhiteSpace(diskId) Then
                            Return diskId
                        End If
                    Catch
                    End Try
                Next
            End Using
        End Using

        Return String.Empty
    End Function

    Private Shared Function GetPnpDeviceId(diskDriveDeviceId As String) As String
        Dim deviceId As String = EscapeWmiString(diskDriveDeviceId)

        ' A disk DeviceID looks like \\.\PHYSICALDRIVE1, so its backslashes must already be
        ' doubled by EscapeWmiString for this WQL literal to match.
        Dim query As String =
            $"SELECT PNPDeviceID FROM Win32_DiskDrive WHERE DeviceID = ""{deviceId}"""

        Using searcher As New ManagementObjectSearcher("root\CIMV2", query)
            Using results = searcher.Get()
                For Each diskDrive As ManagementObject In results
                    Try
                        Dim pnp As String = TryCast(diskDrive("PNPDeviceID"), String)
                        If Not String.IsNullOrWhiteSpace(pnp) Then
                            Return pnp
                        End If
                    Catch
                    End Try
                Next
            End Using
        End Using

        Return String.Empty
    End Function

    Private Shared Function NormalizeDriveLetter(driveRoot As String) As String
        Dim trimmed As String = driveRoot.Trim()

        ' Only one trailing backslash is removed, so "E:\\" still fails the length check below.
        If trimmed.EndsWith("\") Then
            trimmed = trimmed.Substring(0, trimmed.Length - 1)
        End If

        ' The first character is not checked to be a letter, so "1:" would also pass.
        If trimmed.Length = 2 AndAlso trimmed(1) = ":"c Then
            Return trimmed.ToUpperInvariant()
        End If

        Return String.Empty
    End Function

    Private Shared Function EscapeWmiString(input As String) As String
        ' Doubles each backslash because WQL string literals treat backslash as an escape
        ' character, e.g. \\.\PHYSICALDRIVE1 becomes \\\\.\\PHYSICALDRIVE1.
        Return input.Replace("\", "\\")
    End Function

    Private Shared Function ExtractDeviceIdFromAssociationPath(associationPath As String) As String
        Dim key As String = "DeviceID="""
        ' The key is matched case-insensitively, and only its first occurrence in the path is
        ' used.
        Dim startIndex As Integer = associationPath.IndexOf(key, StringComparison.OrdinalIgnoreCase)
        If startIndex < 0 Then
            Return String.Empty
        End If

        startIndex += key.Length
        Dim endIndex As Integer = associationPath.IndexOf("""", startIndex, StringComparison.OrdinalIgnoreCase)
        ' Rejects both a missing closing quote (IndexOf returns -1) and an empty value between the
        ' quotes.
        If endIndex <= startIndex Then
            Return String.Empty
        End If

        Dim rawValue As String = associationPath.Substring(startIndex, endIndex - startIndex)
        ' Object paths store backslashes escaped, so they are un-doubled here. For example,
        ' DeviceID="\\\\.\\PHYSICALDRIVE1" yields \\.\PHYSICALDRIVE1, ready to be re-escaped by
        ' the next query.
        Return rawValue.Replace("\\", "\")
    End Function
End Class
