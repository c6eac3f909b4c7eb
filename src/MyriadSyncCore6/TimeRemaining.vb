Imports System.Threading, System.Timers, System.Diagnostics

Namespace MyriadSyncCore6
''' <summary>
''' Estimates the total time as length / position × elapsed. A timer publishes the total minus the
''' elapsed time every updateFreqMs.
''' </summary>
Public Class TimeRemaining

    Private WithEvents _timer As New System.Timers.Timer
    Private _updateFreqMs As Integer
    Private _length As ULong
    Private _currentPosition As ULong
    Private _stopwatch As Stopwatch
    Private _timeRemaining As TimeSpan
    Private _isRunning As Integer
    Private _timeToCompletion As TimeSpan


    ''' <summary>
    ''' Instantiates a new TimeRemaining Object.
    ''' </summary>
    ''' <param name="updateFreqMs">The delay between recalculation and updates of the time remaining in milliseconds.</param>
    Public Sub New(updateFreqMs As Integer)
        _updateFreqMs = updateFreqMs
    End Sub

    ''' <summary>
    ''' Starts a new TimeRemaining.
    ''' </summary>
    Public Sub Start()
        ' Calling Start while running does nothing. The stopwatch and estimate reset only on a
        ' fresh Start.
        If Interlocked.Read(_isRunning) Then Exit Sub
        Interlocked.Exchange(_isRunning, 1)
        ' A new timer is needed each Start because Close disposes the old one. Assigning to the
        ' WithEvents field moves the Elapsed handler onto the new timer.
        _timer = New System.Timers.Timer() With {.Interval = _updateFreqMs}
        _stopwatch = Stopwatch.StartNew()
        _timeToCompletion = TimeSpan.Zero
        _timer.Start()
    End Sub

    ''' <summary>
    ''' Stops tracking the time remaining.
    ''' </summary>
    Public Sub Close()

        If Interlocked.Read(_isRunning) Then
            _timer?.Stop()
            _timer?.Dispose()
            Interlocked.Exchange(_isRunning, 0)
        End If
    End Sub

    ''' <summary>
    ''' Sets the length of the information that we are using to calculate the time remaining.
    ''' </summary>
    ''' <param name="length">The length of the information.</param>
    Public Sub SetLength(length As ULong)
        _length = Convert.ToUInt64(Math.Max(length, 0))
        ' This needs Start to have run, since _stopwatch is created there. Example: length 1000,
        ' position 250 and 20 s elapsed give an 80 s total, so 60 s are left. A position of 0
        ' keeps the previous estimate.
        If _currentPosition > 0 Then _timeToCompletion = TimeSpan.FromTicks(_length / _currentPosition * _stopwatch.Elapsed.Ticks)
    End Sub

    ''' <summary>
    ''' Sets the current size of the information that we are using to calculate the time remaining.
    ''' </summary>
    ''' <param name="pos">The current position.</param>
    Public Sub SetCurrentPosition(pos As ULong)
        _currentPosition = Convert.ToUInt64(Math.Max(pos, 0))
        ' The estimate is recalculated the same way as in SetLength, so the two setters can be
        ' called in either order.
        If _currentPosition > 0 Then _timeToCompletion = TimeSpan.FromTicks(_length / _currentPosition * _stopwatch.Elapsed.Ticks)
    End Sub

    Private Sub _timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _timer.Elapsed
        ' A System.Timers.Timer without a SynchronizingObject fires on a thread-pool thread, so
        ' TimeLeftChanged is raised off the UI thread. The result never goes below zero.
        TimeLeft = ModGeneral.RoundUpToSecond(ModGeneral.Max(_timeToCompletion - _stopwatch.Elapsed, TimeSpan.Zero))
    End Sub

    ''' <summary>
    ''' The duration left on the given progress.
    ''' </summary>
    Public Property TimeLeft As TimeSpan
        Get
            Return _timeRemaining
        End Get
        Private Set(value As TimeSpan)
            ' The event is raised only on change, so ticks that produce the same value stay
            ' silent.
            If value <> _timeRemaining Then
                _timeRemaining = value
                RaiseEvent TimeLeftChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Event TimeLeftChanged(sender As Object, e As EventArgs)
End Class
End Namespace
