' Lets the user pick an encrypted backup ZIP, an optional recovery file and a destination folder,
' then restores the ZIP into that folder through a BackupPipeClient. The browse handlers only fill
' the three text boxes, and RestoreButton_Click reads those boxes as its sole input. It validates
' the paths, takes the archive password from the recovery file when one is given, and awaits the
' client's restore call. Shared state is limited to the text boxes, the button states and the
' single client, and ClearForm resets the boxes after a successful restore or a Clear click.
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ElbeVex.Core
Partial Public Class RestorePage
    Inherits Page

    ''' <summary>
    ''' Created once per page and reused by every restore started from it.
    ''' </summary>
    Private ReadOnly _pipeClient As New BackupPipeClient()

#Region "UI Events"

    Private Sub BrowseZipButton_Click(sender As Object, e As RoutedEventArgs)

        ' CheckFileExists only governs the dialog, so RestoreButton_Click still checks that the
        ' text box path exists.
        Dim dialog As New OpenFileDialog With {
            .Title = "Select Encrypted Backup ZIP File",
            .Filter = "ZIP Files (*.zip)|*.zip|All Files (*.*)|*.*",
            .CheckFileExists = True,
            .Multiselect = False
        }

        If dialog.ShowDialog() = True Then
            ZipFileTextBox.Text = dialog.FileName
        End If

    End Sub

    Private Sub BrowseRecoveryButton_Click(sender As Object, e As RoutedEventArgs)

        Dim dialog As New OpenFileDialog With {
            .Title = "Select Recovery File",
            .Filter = "Recovery Files (*.edbrecovery)|*.edbrecovery|All Files (*.*)|*.*",
            .CheckFileExists = True,
            .Multiselect = False
        }

        If dialog.ShowDialog() = True Then
            RecoveryFileTextBox.Text = dialog.FileName
        End If

    End Sub

    Private Sub BrowseDestinationButton_Click(sender As Object, e As RoutedEventArgs)

        ' This dialog comes from Windows Forms, so it is disposed by Using and its result is
        ' compared with the Forms DialogResult rather than WPF's nullable Boolean.
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {
            .Description = "Select Restore Destination Folder",
            .UseDescriptionForTitle = True
        }

            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                DestinationFolderTextBox.Text = dialog.SelectedPath
            End If

        End Using

    End Sub

    Private Async Sub RestoreButton_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' If(..., String.Empty) guards against Nothing before Trim, so a value like "
            ' C:\b.zip " is used as "C:\b.zip".
            Dim zipPath As String = If(ZipFileTextBox.Text, String.Empty).Trim()
            Dim recoveryPath As String = If(RecoveryFileTextBox.Text, String.Empty).Trim()
            Dim destinationPath As String = If(DestinationFolderTextBox.Text, String.Empty).Trim()

            If String.IsNullOrWhiteSpace(zipPath) Then
                MessageBox.Show("Please select the encrypted backup ZIP file.", "Restore Encrypted Backup", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Only the ZIP must already exist; the destination folder is checked for blankness but
            ' not for existence.
            If Not File.Exists(zipPath) Then
                MessageBox.Show("The selected encrypted backup ZIP file does not exist.", "Restore Encrypted Backup", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            If String.IsNullOrWhiteSpace(destinationPath) Then
                MessageBox.Show("Please select the restore destination folder.", "Restore Encrypted Backup", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' A blank recovery path is allowed after confirmation, and answering No returns before
            ' any button has been disabled.
            If String.IsNullOrWhiteSpace(recoveryPath) Then
                Dim result As MessageBoxResult = MessageBox.Show("No recovery file was selected." & vbCrLf & vbCrLf &
                    "For normal encrypted restore on the same system, you may continue without a recovery file." & vbCrLf &
                    "For disaster recovery scenarios such as system crash, app reinstallation, or migration, the matching recovery file (.edbrecovery) is required." & vbCrLf & vbCrLf &
                    "Do you want to continue without a recovery file?", "Restore Encrypted Backup", MessageBoxButton.YesNo, MessageBoxImage.Warning)
                If result <> MessageBoxResult.Yes Then
                    Return
                End If
            End If

            ' Buttons are disabled only after the early checks. The Finally block also runs on
            ' those early Returns and re-enables them with the original label.
            RestoreButton.IsEnabled = False
            ClearButton.IsEnabled = False
            RestoreButton.Content = "Restoring..."

            ' Stays Nothing when no recovery file was chosen, and that Nothing is what the restore
            ' call receives as the password.
            Dim archivePassword As String = Nothing

            If Not String.IsNullOrWhiteSpace(recoveryPath) Then
                ' Failures from here on are raised as exceptions instead of warnings, so the Catch
                ' block logs them and shows their message.
                If Not File.Exists(recoveryPath) Then
                    Throw New FileNotFoundException("The selected recovery file does not exist.", recoveryPath)
                End If

                Dim payload As RecoveryFilePayload = RecoveryFileService.ImportRecoveryFile(recoveryPath)

                If payload Is Nothing Then
                    Throw New InvalidOperationException("The recovery file could not be read.")
                End If

                ' Only Aes256Zip payloads are accepted, and a blank password fails as well, so
                ' a non-empty password is always sent when a recovery file is used.
                If payload.ArchiveEncryptionMode <> BackupEncryptionMode.Aes256Zip Then
                    Throw New InvalidOperationException("The selected recovery file does not contain a supported encrypted ZIP recovery payload.")
                End If

                archivePassword = payload.ArchivePassword

                If String.IsNullOrWhiteSpace(archivePassword) Then
                    Throw New InvalidOperationException("The recovery file did not contain a valid archive password.")
                End If
            End If

            ' Awaiting keeps the UI responsive. A False result is reported as a plain failure
            ' message, separately from thrown errors.
            Dim restored As Boolean = Await _pipeClient.RestoreArchiveAsync(zipPath, destinationPath, archivePassword)

            If restored Then
                MessageBox.Show("Encrypted backup restored successfully.", "Restore Complete", MessageBoxButton.OK, MessageBoxImage.Information)
                ' The form is cleared only on success, so failed inputs stay in place for a retry.
                ClearForm()
            Else
                MessageBox.Show("The restore operation failed. Please verify the selected files and try again.", "Restore Failed", MessageBoxButton.OK, MessageBoxImage.Error)
            End If

        Catch ex As Exception
            ' Every exception, including the ones thrown above for bad recovery files, is logged
            ' with this handler's name before the message box.
            LoggingProvider.LogException(ex, "RestorePage.RestoreButton_Click")
            MessageBox.Show(String.Format("Restore failed: {0}", ex.Message), "Restore Encrypted Backup", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            RestoreButton.IsEnabled = True
            ClearButton.IsEnabled = True
            RestoreButton.Content = "Restore Encrypted Backup"
        End Try

    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)

        ClearForm()

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Only the three path boxes are reset; button state is handled by RestoreButton_Click.
    ''' </summary>
    Private Sub ClearForm()

        ZipFileTextBox.Text = String.Empty
        RecoveryFileTextBox.Text = String.Empty
        DestinationFolderTextBox.Text = String.Empty

    End Sub

#End Region

End Class
