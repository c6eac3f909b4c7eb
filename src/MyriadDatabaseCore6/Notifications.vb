Imports System.Data.SqlClient

Namespace MyriadDatabaseCore6.Notifications

    Public Enum NotificationClassEnum
        BackupDestination = 310000
    End Enum

    ''' <summary>
    ''' Each type belongs to the class of its value rounded down to a whole thousand.
    ''' </summary>
    Public Enum NotificationTypeEnum
        NBackupDestinationFilesCleanupError = 310001
        NBackupDestinationFilesCleanupAuthCredentialsError = 310002
        NBackupDestinationFilesCleanupStopped = 310003
    End Enum

    Public Class NotificationParams
        Public Property Title As String
        Public Property SimpleText As String
        Public Property LongText As String
    End Class

    ''' <summary>
    ''' A subscription to one notification type, sent through a channel.
    ''' </summary>
    Public Class Subscription
        Public Property NotificationType As NotificationTypeEnum
        Public Property NotificationReference As String
        Public Property ChannelReference As Integer

        Public ReadOnly Property NotificationClass As NotificationClassEnum
            Get
                Return GetNotificationClassForType(NotificationType)
            End Get
        End Property

        Public Shared Function GetNotificationClassForType(type As NotificationTypeEnum) As NotificationClassEnum
            Return CType((CInt(type) \ 1000) * 1000, NotificationClassEnum)
        End Function
    End Class

    Public Class NotificationManager
        Public ReadOnly Property Storage As NotificationStorage

        Friend Sub New(database As MyriadDatabase)
            Storage = New NotificationStorage(database)
        End Sub
    End Class

    ''' <summary>
    ''' Reads the NotificationSubscriptions table.
    ''' </summary>
    Public Class NotificationStorage

        Private ReadOnly _database As MyriadDatabase

        Friend Sub New(database As MyriadDatabase)
            _database = database
        End Sub

        ''' <summary>
        ''' The subscriptions to the types of one class, on the given open connection or a new
        ''' one. A failure gives a result code of -1, the exception and no list.
        ''' </summary>
        Public Async Function ReadSubscriptionsAsync(notificationClass As NotificationClassEnum, connection As SqlConnection) As Task(Of ObjectResult(Of List(Of Subscription)))
            Try
                Dim parameters As New Dictionary(Of String, Object) From {{"@ClassStart", CInt(notificationClass)}, {"@ClassEnd", CInt(notificationClass) + 1000}}
                Return New ObjectResult(Of List(Of Subscription))(Await _database.ReadAsync("SELECT [NotificationType],[NotificationReference],[ChannelReference] FROM [NotificationSubscriptions] WHERE [NotificationType] > @ClassStart AND [NotificationType] < @ClassEnd", parameters, connection,
                    Function(r) New Subscription With {.NotificationType = CType(CInt(r("NotificationType")), NotificationTypeEnum), .NotificationReference = If(IsDBNull(r("NotificationReference")), Nothing, CStr(r("NotificationReference"))), .ChannelReference = CInt(r("ChannelReference"))}))
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Return New ObjectResult(Of List(Of Subscription))(-1, ex)
            End Try
        End Function

    End Class

End Namespace
