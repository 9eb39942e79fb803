' Lists the .txt logs in a fixed folder under common application data and shows the chosen one's
' text. The constructor fills the list newest first and selects the first entry, which raises
' SelectionChanged; the handler adds ".txt" back to the displayed name and reads that file. A
' missing folder or any failure is reported as text in the viewer instead of being thrown.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class LogsPage
    Inherits System.Windows.Controls.Page
    ' Hardcoded internal path
    Private ReadOnly _logDirectory As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "ElbeVex", "BackupSessions")

    Public Sub New()
        InitializeComponent()
        LoadLogFiles()
    End Sub

    Private Sub LoadLogFiles()
        Try
            If Directory.Exists(_logDirectory) Then
                Dim dirInfo As New DirectoryInfo(_logDirectory)
                Dim files As FileInfo() = dirInfo.GetFiles("*.txt")

                ' Order by LastWriteTime (Newest First)
                Dim sortedFiles As List(Of FileInfo) = files.OrderByDescending(Function(f) f.LastWriteTime).ToList()

                ' Names are shown without the extension, so the selection handler must append
                ' ".txt" again to rebuild the file name.
                lstLogFiles.ItemsSource = sortedFiles.Select(Function(f) f.Name.Replace(".txt", "")).ToList()

                If lstLogFiles.Items.Count > 0 Then
                    ' Selecting index 0 raises SelectionChanged, so the newest log opens as soon
                    ' as the page loads.
                    lstLogFiles.SelectedIndex = 0
                End If
            Else
                txtLogViewer.Text = $"Log directory not found: {_logDirectory}"
            End If
        Catch ex As Exception
            txtLogViewer.Text = "Error loading log list: " & ex.Message
        End Try
    End Sub

    Private Sub lstLogFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lstLogFiles.SelectedItem IsNot Nothing Then
            Dim baseName As String = lstLogFiles.SelectedItem.ToString()
            ' The label shows the base name, not the full path.
            lblSelectedLogName.Text = baseName
            ReadLogFile(baseName & ".txt")
        End If
    End Sub

    Private Sub ReadLogFile(fileName As String)
        Dim fullPath As String = Path.Combine(_logDirectory, fileName)
        Try
            ' FileShare.ReadWrite is key for reading the logs while the app is running
            Using fs As New FileStream(fullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As New StreamReader(fs)
                    txtLogViewer.Text = sr.ReadToEnd()

                    ' Auto-scroll to bottom
                    txtLogViewer.ScrollToEnd()
                End Using
            End Using
        Catch ex As Exception
            ' A failed read replaces any previously shown log text with this message.
            txtLogViewer.Text = $"Critical Error: Could not read log file.{vbCrLf}{vbCrLf}" &
                                $"Details: {ex.Message}"
        End Try
    End Sub
End Class
