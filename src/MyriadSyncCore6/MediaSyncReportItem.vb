' Holds one row of a sync report, made of a media id, a status text and an icon, for display
' through data binding. Each setter raises PropertyChanged only when the stored value changes, so
' bound views refresh without redundant events.
Imports System.ComponentModel

Namespace MyriadSyncCore6

    Public Class MediaSyncReportItem
        Implements INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Protected Friend lets other code in the same assembly raise the event for a property.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _MediaId As Integer
        Public Property MediaId() As Integer
            Get
                Return _MediaId
            End Get
            Set(ByVal value As Integer)
                If Not _MediaId.Equals(value) Then
                    _MediaId = value
                    NotifyPropertyChanged("MediaId")
                End If
            End Set
        End Property

        Private _Status As String
        Public Property Status() As String
            Get
                Return _Status
            End Get
            Set(ByVal value As String)
                ' When the current status is Nothing the event is always raised, even if Nothing
                ' is assigned again.
                If _Status Is Nothing OrElse Not _Status.Equals(value) Then
                    _Status = value
                    NotifyPropertyChanged("Status")
                End If
            End Set
        End Property

        Private _Icon As Windows.Media.ImageSource
        Public Property Icon() As Windows.Media.ImageSource
            Get
                Return _Icon
            End Get
            Set(ByVal value As Windows.Media.ImageSource)
                ' As with Status, assigning while no icon is stored always raises the event.
                If _Icon Is Nothing OrElse Not _Icon.Equals(value) Then
                    _Icon = value
                    NotifyPropertyChanged("Icon")
                End If
            End Set
        End Property

    End Class

End Namespace
