Imports System.Data.SqlClient

Namespace Common6

    ''' <summary>
    ''' Watches the rows of one query through SQL Server query notifications (SqlDependency, which
    ''' needs the database's Service Broker) and raises NotificationTriggered once when they change.
    ''' </summary>
    Public Class SqlNotification

        ''' <summary>
        ''' One name and value pair, added to the command with AddWithValue.
        ''' </summary>
        Public Class NotificationParameter
            Public ReadOnly Property Name As String
            Public ReadOnly Property Value As Object

            Public Sub New(name As String, value As Object)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Class NotificationParams
            Public ReadOnly Property Sql As String
            ''' <summary>
            ''' Enumerated by SetupNotification, so it must not be Nothing.
            ''' </summary>
            Public ReadOnly Property Parameters As List(Of NotificationParameter)

            Public Sub New(sql As String, parameters As List(Of NotificationParameter))
                Me.Sql = sql
                Me.Parameters = parameters
            End Sub
        End Class

        ''' <summary>
        ''' Raised from SqlDependency's OnChange on the thread that delivers it. A dependency fires
        ''' at most once, so watching must be set up again after each change.
        ''' </summary>
        Public Event NotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs)

        Private ReadOnly _description As String
        Private ReadOnly _connectionString As String
        Private ReadOnly _timeoutSeconds As Integer
        Private ReadOnly _silentMode As Boolean
        ''' <summary>
        ''' True only while this instance has started the listener, so StopNotification stops only
        ''' what this instance started.
        ''' </summary>
        Private _started As Boolean

        Public Sub New(description As String, connectionString As String, timeoutSeconds As Integer, silentMode As Boolean)
            _description = description
            _connectionString = connectionString
            _timeoutSeconds = timeoutSeconds
            _silentMode = silentMode
        End Sub

        ''' <summary>
        ''' Subscribes to changes in the query's rows. startListener first starts the connection's
        ''' notification listener. A failure is reported and thrown.
        ''' </summary>
        Public Sub SetupNotification(params As NotificationParams, startListener As Boolean)
            Try
                ' The listener is started at most once per instance. It must be running before a
                ' SqlDependency is created, or creating one fails.
                If startListener AndAlso Not _started Then
                    SqlDependency.Start(_connectionString)
                    _started = True
                End If
                Using cn As New SqlConnection(_connectionString), cmd As New SqlCommand(params.Sql, cn) With {.CommandTimeout = _timeoutSeconds}
                    For Each p In params.Parameters
                        cmd.Parameters.AddWithValue(p.Name, p.Value)
                    Next
                    ' The dependency is attached before the command runs, because the subscription
                    ' is registered by that execution. The same timeout serves as both the command
                    ' timeout and the subscription timeout.
                    Dim dependency As New SqlDependency(cmd, Nothing, _timeoutSeconds)
                    AddHandler dependency.OnChange, Sub(sender, e) RaiseEvent NotificationTriggered(Me, e)
                    cn.Open()
                    ' The rows are not needed, so the reader is disposed at once. Running the
                    ' query is what registers the subscription.
                    cmd.ExecuteReader().Dispose()
                End Using
            Catch ex As Exception
                ' Only the exception message is logged here, and silent mode keeps the report off
                ' standard error. Throw then rethrows with the original stack.
                ___BRDebug.ReportError($"setting up the notification '{_description}'", ex, _silentMode, False)
                Throw
            End Try
        End Sub

        Public Sub StopNotification()
            ' Clearing the flag first means a second call does nothing.
            If _started Then
                _started = False
                SqlDependency.Stop(_connectionString)
            End If
        End Sub

    End Class

End Namespace
