Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadSyncCore6
Imports Xunit

Public Class NotificationCacheTests

    ''' <summary>
    ''' Builds a disk destination whose InfoText is its path, so the notification text can be
    ''' checked for the "Folder (&lt;path&gt;)" form used in the assertions below.
    ''' </summary>
    Private Shared Function Folder(path As String) As DiskFileSystem
        Return New DiskFileSystem With {.Settings = New DiskFileSystemSettings With {.Path = path, .InfoText = path}}
    End Function

    <Fact>
    Public Sub BuildsTheThreeNotificationsOnceTheIntervalHasPassed()
        Dim cache As New NotificationCache
        Dim fs1 = Folder("/backup/one"), fs2 = Folder("/backup/two")
        ' Four errors: two ordinary ones on the same destination, an auth error on a second
        ' destination, and one with no destination that marks the app as stopped.
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New IO.IOException("disk full"), .FileSystem = fs1})
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New IO.IOException("disk gone"), .FileSystem = fs1})
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New UnauthorizedAccessException("denied"), .FileSystem = fs2, .IsAuth = True})
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New Exception("stopped"), .AppStopped = True})

        ' No notification has been sent yet, so the five-minute interval already counts as passed.
        Dim params = cache.GetNextNotificationParams(TimeSpan.FromMinutes(5))
        ' Each kind of error gives its own notification, in this order: auth, ordinary errors,
        ' stopped.
        Assert.Equal({NotificationTypeEnum.NBackupDestinationFilesCleanupAuthCredentialsError, NotificationTypeEnum.NBackupDestinationFilesCleanupError, NotificationTypeEnum.NBackupDestinationFilesCleanupStopped}, params.Select(Function(p) p.NotifyType).ToArray)
        Dim auth = params(0).Params.SimpleText
        ' The auth text names only the destination whose error had IsAuth set.
        Assert.DoesNotContain("/backup/one", auth)
        Assert.Contains("No more files will be backed up to Folder (/backup/two).", auth)
        Dim errors = params(1).Params.SimpleText
        Assert.Contains("disk full", errors)
        ' Only the first message of a destination is shown, and its further errors are counted, so
        ' "disk gone" appears only inside "and 1 other error(s)". The auth error's message is
        ' listed here as well.
        Assert.DoesNotContain("disk gone", errors)
        Assert.Contains("and 1 other error(s)", errors)
        Assert.Contains("denied", errors)
        Assert.Contains("stopped", params(2).Params.LongText)
        Assert.Contains(Environment.MachineName.ToUpper, params(2).Params.SimpleText)

        ' Clearing empties the cache and starts the interval again, so an empty cache gives
        ' Nothing even with a zero interval.
        cache.ClearErrorsAndSetLastNotificationDate()
        Assert.Null(cache.GetNextNotificationParams(TimeSpan.Zero))
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New Exception("again"), .FileSystem = fs1})
        ' The new error came less than five minutes after the last notification, so it is held
        ' back until a zero interval lets it through.
        Assert.Null(cache.GetNextNotificationParams(TimeSpan.FromMinutes(5)))
        Assert.Equal(NotificationTypeEnum.NBackupDestinationFilesCleanupError, cache.GetNextNotificationParams(TimeSpan.Zero).Single.NotifyType)
    End Sub

    <Fact>
    Public Sub SuppressesOnlyErrorsThatMatchAPredicateOfTheirType()
        Dim cache As New NotificationCache
        cache.AddPredicate(GetType(TimeoutException), Function(ex) ex.Message.Contains("transient"))
        ' An error is dropped when any predicate for its exception type matches. A Nothing entry
        ' in the list is allowed.
        cache.SuppressExceptionType(GetType(TimeoutException), {Nothing, Function(ex As Exception) ex.Message = "slow"})
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New TimeoutException("transient glitch")})
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New TimeoutException("slow")})
        Assert.Null(cache.GetNextNotificationParams(TimeSpan.Zero))
        ' "lasting" matches neither predicate, so it is the only error reported.
        cache.AddError(New NotificationCache.ErrorInfo With {.Exception = New TimeoutException("lasting"), .AppStopped = True})
        Assert.Contains("lasting", cache.GetNextNotificationParams(TimeSpan.Zero).Single.Params.SimpleText)
        ' An ErrorInfo with no exception is refused, and so is a predicate with no type.
        Assert.Throws(Of Exception)(Sub() cache.AddError(New NotificationCache.ErrorInfo))
        Assert.Throws(Of ArgumentNullException)(Sub() cache.AddPredicate(Nothing, Nothing))
    End Sub

End Class
