' Presents the live progress of one backup job to a manual-run view. It reads from a shared
' progress snapshot kept per job by a store, so several views of the same job show the same state.
' Text changes on the snapshot are passed on as this object's own change notifications, while the
' progress value is polled on a timer and eased toward its target. The caller must call Dispose to
' stop the timer and detach from the snapshot, which would otherwise keep this object alive and
' ticking.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports ElbeVex.Core
Public Class ManualRunProgressViewModel
    Implements INotifyPropertyChanged, IDisposable

    Private ReadOnly _job As BackupJob
    Private ReadOnly _snapshot As BackupProgressSnapshot
    Private ReadOnly _animationTimer As DispatcherTimer
    Private _animatedProgressValue As Double

    Public Sub New(job As BackupJob)
        If job Is Nothing Then Throw New ArgumentNullException(NameOf(job))

        _job = job
        ' GetOrCreate means a view opened while a run is already going picks up its current state
        ' instead of starting blank.
        _snapshot = BackupProgressSnapshotStore.Instance.GetOrCreate(job)
        AddHandler _snapshot.PropertyChanged, AddressOf Snapshot_PropertyChanged
        ' Starting at the current target, clamped to 0 to 100, lets a reopened view show, say, 42
        ' at once rather than animating up from 0.
        _animatedProgressValue = Math.Max(0, Math.Min(100, _snapshot.TargetProgressValue))
        ' A DispatcherTimer ticks on the dispatcher of the thread that creates it, so this object
        ' must be built on the UI thread; 33 ms is about 30 updates a second.
        _animationTimer = New DispatcherTimer(DispatcherPriority.Render)
        _animationTimer.Interval = TimeSpan.FromMilliseconds(33)
        AddHandler _animationTimer.Tick, AddressOf AnimationTimer_Tick
        _animationTimer.Start()
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _job.Name
        End Get
    End Property

    Public ReadOnly Property LiveLog As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _job.LiveLog
        End Get
    End Property

    Public ReadOnly Property CurrentOperation As String
        Get
            Return _snapshot.CurrentOperation
        End Get
    End Property

    Public ReadOnly Property PhaseText As String
        Get
            Return _snapshot.PhaseText
        End Get
    End Property

    Public ReadOnly Property CurrentItemText As String
        Get
            Return _snapshot.CurrentItemText
        End Get
    End Property

    Public ReadOnly Property DetailText As String
        Get
            Return _snapshot.DetailText
        End Get
    End Property

    Public ReadOnly Property TransferRateText As String
        Get
            Return _snapshot.TransferRateText
        End Get
    End Property

    Public ReadOnly Property EtaText As String
        Get
            Return _snapshot.EtaText
        End Get
    End Property

    Public Property AnimatedProgressValue As Double
        Get
            Return _animatedProgressValue
        End Get
        Private Set(value As Double)
            ' The value is capped at 100 and can never fall below what is shown, so the bar only
            ' moves forward; changes under 0.01 raise no notification.
            value = Math.Max(_animatedProgressValue, Math.Min(100, value))
            If Math.Abs(_animatedProgressValue - value) < 0.01 Then Return
            _animatedProgressValue = value
            RaisePropertyChanged(NameOf(AnimatedProgressValue))
            RaisePropertyChanged(NameOf(ProgressText))
        End Set
    End Property

    Public ReadOnly Property ProgressText As String
        Get
            ' Rounding is away from zero, so 12.5 shows as "13% Complete".
            Return $"{CInt(Math.Round(AnimatedProgressValue, MidpointRounding.AwayFromZero))}% Complete"
        End Get
    End Property

    Private Sub Snapshot_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' TargetProgressValue is not passed on here because the timer polls it; names not listed
        ' are ignored.
        Select Case e.PropertyName
            Case NameOf(BackupProgressSnapshot.CurrentOperation)
                RaisePropertyChanged(NameOf(CurrentOperation))
            Case NameOf(BackupProgressSnapshot.PhaseText)
                RaisePropertyChanged(NameOf(PhaseText))
            Case NameOf(BackupProgressSnapshot.CurrentItemText)
                RaisePropertyChanged(NameOf(CurrentItemText))
            Case NameOf(BackupProgressSnapshot.DetailText)
                RaisePropertyChanged(NameOf(DetailText))
            Case NameOf(BackupProgressSnapshot.TransferRateText)
                RaisePropertyChanged(NameOf(TransferRateText))
            Case NameOf(BackupProgressSnapshot.EtaText)
                RaisePropertyChanged(NameOf(EtaText))
            Case NameOf(BackupProgressSnapshot.JobName)
                RaisePropertyChanged(NameOf(Name))
        End Select
    End Sub

    Private Sub AnimationTimer_Tick(sender As Object, e As EventArgs)
        Dim targetValue = _snapshot.TargetProgressValue
        ' When the target is not ahead of the shown value, nothing moves, so a target that drops
        ' is never shown.
        If targetValue <= AnimatedProgressValue Then
            If targetValue >= 100 AndAlso AnimatedProgressValue < 100 Then
                AnimatedProgressValue = 100
            End If
            Return
        End If
        Dim gap = targetValue - AnimatedProgressValue
        ' Each tick covers 18% of the remaining gap, at least 0.35: from 20 toward 60 the gap is
        ' 40, so the step is 7.2 and the bar reaches 27.2.
        Dim stepSize = Math.Max(0.35, gap * 0.18)
        Dim nextValue = Math.Min(targetValue, AnimatedProgressValue + stepSize)
        ' Snaps onto the target when within 0.15, so the easing ends instead of creeping: from
        ' 59.8 toward 60 the step of 0.35 is capped at 60.
        If targetValue - nextValue < 0.15 Then
            nextValue = targetValue
        End If
        AnimatedProgressValue = nextValue
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Detaching from the snapshot matters because the store keeps the snapshot, and its event
        ' would hold this view model alive.
        RemoveHandler _snapshot.PropertyChanged, AddressOf Snapshot_PropertyChanged
        If Not _animationTimer Is Nothing Then
            _animationTimer.Stop()
            RemoveHandler _animationTimer.Tick, AddressOf AnimationTimer_Tick
        End If
    End Sub
End Class
