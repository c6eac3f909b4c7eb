' Exposes shared commands that open a URL string with Process.Start, and for help URLs first
' records a metrics event through a single shared instance.
Imports GaldeLio.Common6
Imports Prism.Commands

Public Class Helpers

#Region "Shared Instance"

    ''' <summary>
    ''' Only this instance is built with isSharedInstance True, so it alone holds SharedMetrics, and
    ''' the help command tracks through it.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As Helpers = New Helpers(True)
    Friend SharedMetrics As Common6.Metrics.ObjectWatcher

#End Region

    ''' <summary>
    ''' Instances made with this constructor leave SharedMetrics as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(isSharedInstance As Boolean)
        If (isSharedInstance) Then
            SharedMetrics = New Metrics.ObjectWatcher(Me, False, False)
        End If
    End Sub

#Region "Open URL Commands"


    Public Shared Property OpenUrlCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteOpenUrl)

    Public Shared Sub ExecuteOpenUrl(url As String)

        If Not String.IsNullOrWhiteSpace(url) Then
            Try
                ' Failures are swallowed, so a blank or unopenable URL does nothing visible.
                Process.Start(url)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Shared Property OpenHelpUrlCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteOpenHelpUrl)

    Public Shared Sub ExecuteOpenHelpUrl(HelpUrl As String)

        If Not String.IsNullOrWhiteSpace(HelpUrl) Then
            Try
                ' A tracking failure is swallowed separately so it cannot stop the URL from
                ' opening.
                SharedInstance.SharedMetrics.TrackEvent("OpenHelpUrl", Common6.Metrics.GetPropertiesFromPairsArray(New String() {"url", HelpUrl}), Nothing)
            Catch ex As Exception

            End Try

            Try
                Process.Start(HelpUrl)
            Catch ex As Exception

            End Try
        End If
    End Sub

#End Region

End Class
