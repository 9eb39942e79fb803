' WPF value converter that maps a bound BackupJob to its provider icon. Null or non-job values,
' unlisted provider types and local-network jobs whose path is not UNC all fall back to the local
' backup icon. ConvertBack throws, so the binding works one way only.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports ElbeVex.Core

Public Class JobProviderIconConverter
    Implements IValueConverter

    ''' <summary>
    ''' These pack URIs point to resources in the application assembly. Each Convert call builds a
    ''' fresh BitmapImage from these shared URIs.
    ''' </summary>
    Private Shared ReadOnly GoogleIconUri As New Uri("pack://application:,,,/assets/Google.png", UriKind.Absolute)
    Private Shared ReadOnly OneDriveIconUri As New Uri("pack://application:,,,/assets/onedrive.png", UriKind.Absolute)
    Private Shared ReadOnly LocalIconUri As New Uri("pack://application:,,,/assets/localbackup.png", UriKind.Absolute)
    Private Shared ReadOnly NetworkIconUri As New Uri("pack://application:,,,/assets/network.png", UriKind.Absolute)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim job = TryCast(value, BackupJob)

        If job Is Nothing Then
            Return New BitmapImage(LocalIconUri)
        End If

        Select Case job.ProviderType

            Case ProviderType.GoogleDrive
                Return New BitmapImage(GoogleIconUri)

            Case ProviderType.OneDrive
                Return New BitmapImage(OneDriveIconUri)

            Case ProviderType.LocalNetwork
                ' For example, "\\server\share\backups" yields the network icon, while
                ' "D:\Backups" yields the local icon.
                If IsUncPath(job.LocalFolderPath) Then
                    Return New BitmapImage(NetworkIconUri)
                Else
                    Return New BitmapImage(LocalIconUri)
                End If
        End Select

        ' Reached for any provider type not matched above.
        Return New BitmapImage(LocalIconUri)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

    Private Shared Function IsUncPath(path As String) As Boolean
        ' A blank or Nothing path counts as not UNC, so such jobs get the local icon.
        Return Not String.IsNullOrWhiteSpace(path) AndAlso path.StartsWith("\\")
    End Function

End Class
