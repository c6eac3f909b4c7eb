Imports System.ComponentModel

Namespace Common6

    ''' <summary>
    ''' The caption and percentage of the action in progress, bound by screens.
    ''' </summary>
    Public Class ProgressClass
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Raised only when a setter actually changes a value.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _CurrentActionCaption As String
        Public Property CurrentActionCaption As String
            Get
                Return _CurrentActionCaption
            End Get
            Set(ByVal value As String)
                ' While the caption is Nothing, every assignment stores the value and raises the
                ' event, even another Nothing. Otherwise String.Equals compares ordinally, so a
                ' change of case counts as a change.
                If _CurrentActionCaption Is Nothing OrElse Not _CurrentActionCaption.Equals(value) Then
                    _CurrentActionCaption = value
                    NotifyPropertyChanged(NameOf(CurrentActionCaption))
                End If
            End Set
        End Property

        Private _CurrentActionProgress As Integer
        Public Property CurrentActionProgress As Integer
            Get
                Return _CurrentActionProgress
            End Get
            Set(ByVal value As Integer)
                ' There is no range check, so values outside 0 to 100 are stored and reported as
                ' given.
                If Not _CurrentActionProgress.Equals(value) Then
                    _CurrentActionProgress = value
                    NotifyPropertyChanged(NameOf(CurrentActionProgress))
                End If
            End Set
        End Property

    End Class

End Namespace
