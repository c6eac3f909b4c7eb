' Holds the state of one transfer for binding: current and total progress, a cancellation source,
' and a time-remaining text that raises PropertyChanged. Disposing optionally disposes the
' cancellation source.
Imports System, System.Threading
Imports GaldeLio.Common6

Namespace MyriadSyncCore6
    Public Class TransferParams
        Implements IDisposable, ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Starts with the localised ready caption so a bound view shows it before any transfer
        ''' runs.
        ''' </summary>
        Public Property CurrentProgress As New Common6.ProgressClass With {.CurrentActionCaption = Localisation.My.Resources.GeneralResources.ReadyText}
        Public Property TotalProgress As New Common6.ProgressClass


        ''' <summary>
        ''' Publicly settable, so Dispose disposes whichever source is set at that moment.
        ''' </summary>
        Public Property CancellationTokenSource As New CancellationTokenSource

        Public Property ShowTimeRemaining As Boolean

        ''' <summary>
        ''' False leaves the cancellation source undisposed on Dispose, for when another owner
        ''' disposes it.
        ''' </summary>
        Public Sub New(ByVal disposeToken As Boolean)
            _disposeToken = disposeToken
        End Sub

        Private _TimeRemaining As String = "00:00:00"
        Public Property TimeRemaining As String
            Get
                Return _TimeRemaining
            End Get
            Set(ByVal value As String)
                ' Notifies only on a real change; the Nothing check comes first because Equals
                ' cannot be called on a Nothing field.
                If _TimeRemaining Is Nothing OrElse Not _TimeRemaining.Equals(value) Then
                    _TimeRemaining = value
                    NotifyPropertyChanged("TimeRemaining")
                End If
            End Set
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls
        Private _disposeToken As Boolean
        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The token source is disposed only on an explicit Dispose call and only when
                    ' the constructor asked for it.
                    If Me._disposeToken Then
                        Me.CancellationTokenSource?.Dispose()
                    End If
                End If
            End If
            ' Set outside the check, so later Dispose calls do nothing further.
            Me.disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
