Imports System.Text

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GeneralResources = GaldeLio.My.Resources.GeneralResources
Imports BackupResources = GaldeLio.My.Resources.BackupResources

#Region "Namespace"
Namespace MyriadSyncCore6
#End Region

' an object that represents a collection of notifications to process.

    ''' <summary>
    ''' Represents a cache that stores notification data about errors that need to be processed and shipped to an external endpoint
    ''' </summary>
    ''' <remarks>
    ''' This is designed to be an in-memory cache:
    ''' - with a pre-built query-able strucutre
    ''' - minimal GC overhead
    ''' - null defaults returned to nullable property types
    ''' 
    ''' As its only stuff held within lists with some structuring information, this won't hog lots of memory (unless it has to)
    ''' </remarks>
    Public Class NotificationCache

        Public Sub New()

        End Sub

        Public Class SuppressionInfo

            Public Property Type As Type
            Public Property Predicate As Func(Of Exception, Boolean)

        End Class

        Private _Lock As New Object

        Private _Errors As New List(Of ErrorInfo)

        Private _LastNotificationTimeUtc As Date

        ''' <summary>
        ''' Represents a collection of exeption types and the predicates that must match for a given exception type to be suppressed
        ''' </summary>
        Private _suppressExceptionTypes As New Dictionary(Of Type, List(Of Func(Of Exception, Boolean)))

        ''' <summary>
        ''' Adds an exception type and suppression predicate to be tested on any call to AddError
        ''' </summary>
        Public Sub AddPredicate(type As Type, predicate As Func(Of Exception, Boolean))
            If type Is Nothing Then
                Throw New ArgumentNullException("type")
            End If

            SuppressExceptionType(type, {predicate})
        End Sub

        ''' <summary>
        ''' Adds an exception type and collection of suppression predicates to be tested on any call to AddError
        ''' </summary>
        Public Sub SuppressExceptionType(type As Type, predicates As IEnumerable(Of Func(Of Exception, Boolean)))

            If type Is Nothing Then
                Throw New ArgumentNullException("type")
            End If

            Dim predList As List(Of Func(Of Exception, Boolean)) = Nothing
            If predicates IsNot Nothing Then
                predList = predicates.Where(Function(p) p IsNot Nothing).ToList
            End If

            If Not _suppressExceptionTypes.ContainsKey(type) Then
                _suppressExceptionTypes.Add(type, predList)
            Else
                If predList IsNot Nothing AndAlso predList.Any Then
                    If _suppressExceptionTypes(type) Is Nothing Then
                        _suppressExceptionTypes(type) = New List(Of Func(Of Exception, Boolean))
                    End If

                    _suppressExceptionTypes(type).AddRange(predList)
                End If
            End If
        End Sub

        Public Class NotificationErrors

            Public Params As NotificationParams
            Public NotifyType As NotificationTypeEnum

        End Class

        Public Class ErrorInfo

            Public DateTimeUtc As Date
            Public IsApp As Boolean
            Public IsAuth As Boolean
            Public Exception As Exception
            Public Filename As String
            Public FileSystem As FileSystem

            'state things
            Public FileSystemStopped As Boolean
            Public AppStopped As Boolean

        End Class

        ''' <summary>
        ''' Adds an error to be processed
        ''' </summary>
        ''' <param name="errInfo"></param>
        ''' <remarks>
        ''' If any filters exist, this will test each incoming error and not add it to the cache if it needs to be suppressed
        ''' </remarks>
        Public Sub AddError(errInfo As ErrorInfo)

            If errInfo.Exception Is Nothing Then
                Throw New Exception(GeneralResources.ErrorinfoExceptionPropertyCannotBeNullText)
            End If

            'check if this is suppressed
            Dim exceptionType = errInfo.Exception.GetType

            If _suppressExceptionTypes.ContainsKey(exceptionType) Then
                'is suppressed

                Dim exceptionSuppressionList = _suppressExceptionTypes(exceptionType)
                If exceptionSuppressionList IsNot Nothing AndAlso exceptionSuppressionList.Any AndAlso exceptionSuppressionList.FirstOrDefault(Function(f) f(errInfo.Exception)) IsNot Nothing Then
                    Dim debugMsg = String.Format("{0}: Exception type {1} was suppressed by passing a filter predicate", "NotificationCache", exceptionType)
                    ___BRDebug.Append2(DebugMode.Notifications, debugMsg)
                    Exit Sub
                End If
            End If

            SyncLock _Lock
                _Errors.Add(errInfo)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Indicates the next availably notification parameters
        ''' </summary>
        ''' <param name="minimumDurationSinceLastNotifications">The minimum duration before notifications are sent once more.</param>
        Public Function GetNextNotificationParams(minimumDurationSinceLastNotifications As TimeSpan) As List(Of NotificationErrors)

            'find the next things we can add

            If _Errors.Count = 0 Then Return Nothing

            If Date.UtcNow - _LastNotificationTimeUtc < minimumDurationSinceLastNotifications Then
                'we've just had our minimum one we want
                Return Nothing
            End If

            'AUTH ERRORS
            'append these (only once!)
            'a message that says this has auth errors
            'As well as a message for each auth error we have?
            'Each message could be for a specific file system if we have one

            'file problems
            'each filesystem could have a message of errors maybe separated by file types

            Dim params As New List(Of NotificationErrors)
            SyncLock _Lock

                Dim authErrNP = GetAuthErrorNotifyParams()

                If authErrNP IsNot Nothing Then
                    params.Add(authErrNP)
                End If

                Dim fileErrNP = GetBackupErrorNotifyParams()

                If fileErrNP IsNot Nothing Then
                    params.Add(fileErrNP)
                End If

                Dim appStopErr = GetBackupAppStoppedNotifyParams()

                If appStopErr IsNot Nothing Then
                    params.Add(appStopErr)
                End If

            End SyncLock

            Return params

        End Function

        Private Function GetBackupAppStoppedNotifyParams() As NotificationErrors
            'app stopped errors

            'This is for all file system-related errors.

            Dim notificationErrors As New NotificationErrors()
            notificationErrors.NotifyType = NotificationTypeEnum.NBackupDestinationFilesCleanupStopped

            Dim stoppedFileSystemErrors As List(Of ErrorInfo) = _Errors.Where(Function(e) e.AppStopped).ToList()

            If stoppedFileSystemErrors.Any() Then
                Dim np As New NotificationParams
                np.Title = BackupResources.MyriadPlayoutBackupBackupStoppedText

                'get the number of separate (unique) exceptions that have been thrown
                Dim sb = New StringBuilder
                sb.AppendLine(String.Format(BackupResources.MyriadPlayoutBackupHasStoppedNoMoreFilesText, My.Computer.Name.ToUpper))
                sb.AppendLine(vbLf)
                sb.AppendLine(GeneralResources.MoreInformationColonText)
                sb.AppendLine(vbLf)

                'we want the first of each exception that has been stopped
                Dim allUniqueStoppedFileSystemErrors As New Dictionary(Of String, ErrorInfo)
                For Each err As ErrorInfo In stoppedFileSystemErrors
                    If Not allUniqueStoppedFileSystemErrors.ContainsKey(err.Exception.Message) Then
                        allUniqueStoppedFileSystemErrors.Add(err.Exception.Message, err)
                    End If
                Next

                sb.AppendLine(Join(allUniqueStoppedFileSystemErrors.Select(Function(a) a.Key).ToArray, Environment.NewLine))

                np.SimpleText = sb.ToString
                np.LongText = np.SimpleText

                notificationErrors.Params = np
            Else
                Return Nothing
            End If

            Return notificationErrors
        End Function

        Private Function GetBackupErrorNotifyParams() As NotificationErrors

            Dim ne As New NotificationErrors
            ne.NotifyType = NotificationTypeEnum.NBackupDestinationFilesCleanupError

            'general (non-auth, file error)
            'group by file system
            'only show the first exception in the report
            Dim groupedErrs = _Errors.Where(Function(e) e.FileSystem IsNot Nothing).ToList

            If Not HasItems(groupedErrs) Then
                Return Nothing
            End If

            Dim errConcat As New Dictionary(Of FileSystem, List(Of ErrorInfo))
            For Each err As ErrorInfo In groupedErrs
                If Not errConcat.ContainsKey(err.FileSystem) Then
                    errConcat.Add(err.FileSystem, New List(Of ErrorInfo))
                End If
                errConcat(err.FileSystem).Add(err)
            Next

            Dim np As New NotificationParams
            np.Title = BackupResources.MyriadPlayoutBackupBackupErrorsText

            'get the number of separate (unique) exceptions that have been thrown
            Dim sb = New StringBuilder
            sb.AppendLine(String.Format(BackupResources.MyriadPlayoutBackupRunningOnValueHasEncounteredErrorsText, My.Computer.Name.ToUpper))
            sb.AppendLine(vbLf)
            sb.AppendLine(GeneralResources.MoreInformationColonText)
            sb.AppendLine(vbLf)

            sb.AppendLine(vbLf)

            For Each kvp In errConcat
                'kvp.Key // filesystem
                'kvp.Value // errors

                sb.AppendLine(String.Format("{0} ({1}):", kvp.Key.Name, kvp.Key.Settings.InfoText))
                sb.AppendLine(vbLf)
                sb.AppendLine(String.Format("{0}", kvp.Value.First.Exception.Message))
                If kvp.Value.Count > 1 Then
                    sb.AppendLine(String.Format(BackupResources.AndValueOtherErrorsText, kvp.Value.Count - 1))
                End If
                sb.AppendLine(vbLf)
                sb.AppendLine(vbLf)
            Next

            np.SimpleText = sb.ToString
            np.LongText = np.SimpleText

            ne.Params = np

            Return ne
        End Function

        Private Function GetAuthErrorNotifyParams() As NotificationErrors

            Dim ne As New NotificationErrors
            ne.NotifyType = NotificationTypeEnum.NBackupDestinationFilesCleanupAuthCredentialsError

            If Not HasItems(_Errors.Where(Function(e) e.IsAuth).ToList) Then
                Return Nothing
            End If

            Dim groupedErrs = _Errors.Where(Function(e) e.IsAuth AndAlso e.FileSystem IsNot Nothing).ToList

            Dim errConcat As New Dictionary(Of FileSystem, List(Of ErrorInfo))
            For Each err As ErrorInfo In groupedErrs
                If Not errConcat.ContainsKey(err.FileSystem) Then
                    errConcat.Add(err.FileSystem, New List(Of ErrorInfo))
                End If
                errConcat(err.FileSystem).Add(err)
            Next

            Dim np As New NotificationParams
            np.Title = BackupResources.MyriadPlayoutBackupAuthenticationFailedText

            Dim sb = New StringBuilder
            sb.AppendLine(String.Format(BackupResources.MyriadPlayoutBackupEncounteredAuthenticationErrorsText, My.Computer.Name.ToUpper))
            sb.AppendLine(vbLf)
            sb.AppendLine(BackupResources.MustReAuthenticateMyriadPlayoutBackupText)
            sb.AppendLine(vbLf)
            sb.AppendLine(GeneralResources.MoreInformationColonText)
            sb.AppendLine(vbLf)

            If errConcat.Count = 1 Then
                Dim onlyValueKeyIsh = errConcat.First
                sb.AppendLine(String.Format(BackupResources.NoMoreFilesWillBeBackedUpToValueText, onlyValueKeyIsh.Key.Name, onlyValueKeyIsh.Key.Settings.InfoText))
                np.SimpleText = sb.ToString
            Else
                sb.AppendLine(BackupResources.NoMoreFilesWillBeBackedUpToTheseDestinationsColonText)
                sb.AppendLine(vbLf)

                For Each kvp In errConcat
                    sb.AppendLine(String.Format("{0} ({1})", kvp.Key.Name, kvp.Key.Settings.InfoText))
                Next

                np.SimpleText = sb.ToString
            End If

            np.LongText = np.SimpleText

            ne.Params = np

            Return ne
        End Function

        ''' <summary>
        ''' Removes all the errors that have already occured and moves the time forward that the last notification was sent from
        ''' </summary>
        ''' <remarks>
        ''' This should be called once a notification has been processed and it is acceptable that no errors have been seen for the period from
        ''' when this was called to the next sync iteration
        ''' </remarks>
        Public Sub ClearErrorsAndSetLastNotificationDate()

            'so clear all the errors and set the date to now for when the last notification (the last)

            SyncLock _Lock
                _Errors.Clear()
                _LastNotificationTimeUtc = Date.UtcNow
            End SyncLock
        End Sub

    End Class

#Region "Namespace"
End Namespace
#End Region
