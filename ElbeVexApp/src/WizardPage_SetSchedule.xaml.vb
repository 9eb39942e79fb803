' Lets the user choose a daily or weekly run time for a BackupJob and writes that choice straight
' into the job's Schedule. The constructor fills the hour, minute and weekday pickers with
' defaults. On Loaded the page replaces these defaults with the existing schedule, sets the
' initialization flag and syncs once. After that, each selection or schedule-type change runs
' SyncToJob and asks the hosting BackupJobWizard to refresh its navigation buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports ElbeVex.Core

Partial Public Class WizardPage_SetSchedule
    Inherits Page
    Implements IWizardPage

    Private _job As BackupJob

    ' Flags to prevent NullReferenceException when setting defaults in InitializeComponent
    Private _isUiInitialized As Boolean = False

    Public Sub New(ByVal job As BackupJob)
        InitializeComponent()
        _job = job

        ' 1. Setup UI Controls first
        PopulateDateTimePickers()

        ' 2. Setup events
        AddHandler Me.Loaded, AddressOf Page_Loaded
    End Sub

    Public Function IsValid() As Boolean Implements IWizardPage.IsValid
        Return HourComboBox.SelectedItem IsNot Nothing AndAlso MinuteComboBox.SelectedItem IsNot Nothing
    End Function

    Private Sub NotifyWizard()
        ' Until Page_Loaded sets the flag, calls are ignored. This keeps default selections made
        ' in the constructor from being written into the job before its saved schedule is loaded.
        If Not _isUiInitialized Then Return
        Me.SyncToJob()
        Dim win = TryCast(Window.GetWindow(Me), BackupJobWizard)
        If win IsNot Nothing Then win.UpdateNavigationButtons()
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Load existing schedule if editing
        LoadCurrentSchedule()
        _isUiInitialized = True
        NotifyWizard()
    End Sub

    Private Sub PopulateDateTimePickers()
        HourComboBox.Items.Clear()
        For i As Integer = 0 To 23
            HourComboBox.Items.Add(i.ToString("D2"))
        Next

        MinuteComboBox.Items.Clear()
        For i As Integer = 0 To 55 Step 5
            MinuteComboBox.Items.Add(i.ToString("D2"))
        Next

        ' Default to 8:00 AM
        HourComboBox.SelectedIndex = 8
        MinuteComboBox.SelectedIndex = 0

        ' Default DayOfWeek to Monday (index 1)
        DayOfWeekComboBox.SelectedIndex = 1
    End Sub

    Private Sub LoadCurrentSchedule()
        Try
            If _job.Schedule Is Nothing Then _job.Schedule = New BackupSchedule

            ' Set schedule type
            If _job.Schedule.Frequency = "Daily" Then
                DailyRadioButton.IsChecked = True
                WeeklyOptionsPanel.Visibility = Visibility.Collapsed
            Else
                WeeklyRadioButton.IsChecked = True
                WeeklyOptionsPanel.Visibility = Visibility.Visible
                ' The combo index is used as the DayOfWeek number (Sunday 0, Monday 1), which
                ' matches the Monday default at index 1.
                DayOfWeekComboBox.SelectedIndex = Math.Max(0, CInt(_job.Schedule.DayOfWeek))
            End If

            ' Set time
            Dim runTime As DateTime = _job.Schedule.RunTime
            HourComboBox.SelectedItem = runTime.Hour.ToString("D2")

            ' Round minutes down to a multiple of 5
            Dim minutes As Double = Math.Floor(runTime.Minute / 5) * 5
            MinuteComboBox.SelectedItem = CInt(minutes).ToString("D2")
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine($"Error loading schedule: {ex.Message}")
        End Try
    End Sub

    Public Sub SyncToJob() Implements IWizardPage.SyncToJob
        Try
            If Not IsValid() Then Return

            ' Set time
            Dim hour As Integer = Integer.Parse(HourComboBox.SelectedItem.ToString())
            Dim minute As Integer = Integer.Parse(MinuteComboBox.SelectedItem.ToString())

            ' Only the time part matters here. The date is set to today, so each sync replaces
            ' whatever date RunTime held.
            _job.Schedule.RunTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, hour, minute, 0)

            ' Set schedule type
            _job.Schedule.Frequency = If(WeeklyRadioButton.IsChecked, "Weekly", "Daily")
            ' ScheduleType is copied from Frequency, so after a sync both fields hold the same
            ' "Daily" or "Weekly" value.
            _job.Schedule.ScheduleType = _job.Schedule.Frequency

            ' For daily schedules the stored DayOfWeek is left as it was.
            If WeeklyRadioButton.IsChecked Then
                _job.Schedule.DayOfWeek = CType(Math.Max(0, DayOfWeekComboBox.SelectedIndex), DayOfWeek)
            End If
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine("Schedule Sync Exception: " & ex.Message)
        End Try

    End Sub

    Private Sub ScheduleType_Changed(sender As Object, e As RoutedEventArgs)
        ' Only process if WeeklyOptionsPanel is initialized
        If WeeklyOptionsPanel IsNot Nothing Then
            If WeeklyRadioButton.IsChecked Then
                WeeklyOptionsPanel.Visibility = Visibility.Visible
            Else
                WeeklyOptionsPanel.Visibility = Visibility.Collapsed
            End If

            NotifyWizard()
        End If
    End Sub

    Private Sub Selection_Changed(sender As Object, e As SelectionChangedEventArgs)
        ' This triggers the wizard to enable the Next button
        NotifyWizard()
    End Sub
End Class
