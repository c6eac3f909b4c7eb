Imports System.ComponentModel

Namespace Common6.Metrics

    ''' <summary>
    ''' Records usage events of the object it watches in the debug log: optionally its creation and
    ''' its property changes, and whatever TrackEvent is given.
    ''' </summary>
    Public Class ObjectWatcher

        Private ReadOnly _ownerName As String

        Public Sub New(owner As Object, Optional trackCreation As Boolean = True, Optional trackPropertyChanges As Boolean = True)
            _ownerName = owner.GetType.Name
            If trackCreation Then TrackEvent("Created", Nothing, Nothing)
            Dim notifier = TryCast(owner, INotifyPropertyChanged)
            If trackPropertyChanges AndAlso notifier IsNot Nothing Then
                AddHandler notifier.PropertyChanged, Sub(sender, e) TrackEvent("PropertyChanged", GetPropertiesFromPairsArray({"property", e.PropertyName}), Nothing)
            End If
        End Sub

        Public Sub TrackEvent(name As String, properties As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
            Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value}"))
            ___BRDebug.Append2(DebugMode.Normal, $"Metrics: {_ownerName}.{name} {String.Join(", ", values)}")
        End Sub

    End Class

    Public Module MetricsFunctions

        ''' <summary>
        ''' Turns {"key1", "value1", "key2", "value2"} into a dictionary; an odd last key is left out.
        ''' </summary>
        Public Function GetPropertiesFromPairsArray(pairs As String()) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For i = 0 To pairs.Length - 2 Step 2
                result(pairs(i)) = pairs(i + 1)
            Next
            Return result
        End Function

    End Module

End Namespace
