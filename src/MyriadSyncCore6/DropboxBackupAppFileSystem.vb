' Backs up files to a Dropbox account through the Dropbox.Api client, as one FileSystem
' implementation. OpenAsync builds the DropboxClient from the stored tokens and checks them with
' an account lookup. VerifyAccessAsync and RefreshAccessTokenAsync later recheck and renew access
' on time windows measured from _lastTokenRefreshUtc. RunOperationAsync turns each
' FileSystemOperation's source and destination into slash-separated Dropbox paths, dispatches on
' the operation type and retries errored attempts; file writes go through UploadFileAsync, which
' picks a single upload or a chunked upload session. Operation outcomes are set on the operation
' rather than thrown, while open and access failures are thrown.
Imports Dropbox.Api
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.IO
Imports System.Net.Http
Imports GaldeLio.Localisation

Namespace MyriadSyncCore6
Public Class DropboxBackupAppFileSystem
    Inherits FileSystem
    ''' <summary>
    ''' Created in the set state. CloseAsync waits on it before disposing the client, and
    ''' ShutdownAsync disposes it after closing.
    ''' </summary>
    Private _event As ManualResetEventSlim = New ManualResetEventSlim(True)


    ''' <summary>
    ''' Built by OpenAsync and disposed and cleared by CloseAsync. Every Dropbox call in the class
    ''' goes through it, so operations need an open instance.
    ''' </summary>
    Private _client As DropboxClient

    ''' <summary>
    ''' Shared by VerifyAccessAsync and RefreshAccessTokenAsync to limit how often they run. It
    ''' starts at Date.MinValue, so the first verify always contacts the server and the first
    ''' refresh attempt always runs.
    ''' </summary>
    Private _lastTokenRefreshUtc As Date

    Private _KeepConnected As Boolean = True
    Public Overrides ReadOnly Property KeepConnected As Boolean
        Get
            Return _KeepConnected
        End Get
    End Property


    ''' <summary>
    ''' Captures the dispatcher of the constructing thread and starts with default Dropbox settings.
    ''' </summary>
    Public Sub New()
        Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Settings = New DropboxBackupAppFileSystemSettings
    End Sub

    ''' <summary>
    ''' Keeps the given settings object until OpenAsync replaces it with the settings it is passed.
    ''' </summary>
    Public Sub New(ByVal settings As DropboxBackupAppFileSystemSettings)
        Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Me.Settings = settings
    End Sub

    ''' <summary>
    ''' Casts directly, so it throws if the stored settings are of another type, unlike
    ''' DropboxSettings, which gives Nothing.
    ''' </summary>
    Public Function GetSettings() As DropboxBackupAppFileSystemSettings
        Return CType(Me._settings, DropboxBackupAppFileSystemSettings)
    End Function

    Private _Name As String = "Dropbox"
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Private ReadOnly Property DropboxSettings As DropboxBackupAppFileSystemSettings
        Get
            Return TryCast(Settings, DropboxBackupAppFileSystemSettings)
        End Get
    End Property

    Private _FileSystemType As FileSystemTypeEnum = FileSystemTypeEnum.DropboxBackupApp
    Public Overrides ReadOnly Property FileSystemType As FileSystemTypeEnum
        Get
            Return _FileSystemType
        End Get
    End Property

    Private _MustPrecreateDirectories As Boolean = True
    Public Overrides ReadOnly Property MustPrecreateDirectories As Boolean
        Get
            Return _MustPrecreateDirectories
        End Get
    End Property

    ''' <summary>
    ''' Fills LastWriteTimeUtc from the Dropbox ClientModified time, which UploadFileAsync sets from
    ''' the source's last write time. Only file items whose Entity holds Dropbox metadata succeed.
    ''' Nothing or non-file items give a False result, and a file item without metadata throws.
    ''' </summary>
    Public Overrides Function GetItemLastModifiedUtcAsync(item As FileSystemItem) As Task(Of BooleanResult)
        If item IsNot Nothing Then
            If item.IsFile Then
                Dim x = TryCast(item.Entity, Files.Metadata)
                If x Is Nothing Then
                    Throw New ArgumentException(My.Resources.GeneralResources.FilesystemitemItemNotMetadataText)
                End If

                item.LastWriteTimeUtc = x.AsFile.ClientModified
                Return Task.FromResult(BooleanResult.TrueResult)
            End If
        End If
        Return Task.FromResult(BooleanResult.FalseResult)

    End Function

    ''' <summary>
    ''' Closes before disposing the event, because CloseAsync waits on it. The Nothing checks let a
    ''' second call pass through.
    ''' </summary>
    Public Overrides Async Function ShutdownAsync() As Task
        If _isOpen Then Await CloseAsync()
        If _event IsNot Nothing Then
            _event.Dispose()
            _event = Nothing
        End If
    End Function

#Region "Authentication"

    ''' <summary>
    ''' Confirms access with an echo call, but at most once per 15 minutes. With a last refresh at
    ''' 10:00 UTC, a call at 10:10 returns at once and one at 10:16 goes to the server. If the echo
    ''' comes back changed, it falls back to a token refresh. HttpException is only recorded.
    ''' AuthException clears the authenticated flags, and it and any other exception are logged and
    ''' rethrown wrapped.
    ''' </summary>
    Public Overrides Async Function VerifyAccessAsync() As Task
        If (_lastTokenRefreshUtc + TimeSpan.FromMinutes(15)) > Date.UtcNow Then Exit Function

        Dim s As String = "CHEESE"
        Try


            Dim arg = New Check.EchoArg(s)
            ' Remembered so the success message is logged only on a change from unauthenticated to
            ' authenticated.
            Dim wasAuthenticated As Boolean = DropboxSettings.IsAuthenticated
            Dim r = (Await _client.Check.UserAsync(arg))

            ' Access counts as valid only if the server returns the sent string unchanged.
            DropboxSettings.IsAuthenticated = (r.Result = s)
            If DropboxSettings.IsAuthenticated Then
                If Not wasAuthenticated Then
                    LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", My.Resources.BackupResources.AuthenticatingDropboxAccessOKText, True, Nothing)
                End If
                ' A successful check restarts both the 15-minute window here and the one-hour
                ' window in RefreshAccessTokenAsync.
                _lastTokenRefreshUtc = Date.UtcNow
            Else
                If Await RefreshAccessTokenAsync() Then
                    LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", My.Resources.BackupResources.AuthenticatingDropboxAccessOKText, True, Nothing)
                End If
            End If
            ' Reached after either branch, including a refresh that returned False, since only
            ' exceptions skip it.
            HasValidAuthentication = True
            LogAuthError = True
        Catch ex As HttpException
            AppendException(ex)
        Catch ex As AuthException
            AppendException(ex)
            Settings.IsAuthenticated = False
            HasValidAuthentication = False

            LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", My.Resources.BackupResources.VerifyAccessText, False, ex)
            Throw New Exception(ex.Message, ex)
        Catch ex As Exception
            AppendException(ex)
            LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", My.Resources.BackupResources.VerifyAccessText, False, ex)
            Throw New Exception(ex.Message, ex)

        Finally
            LogAuthError = True
        End Try
    End Function

    ''' <summary>
    ''' Renews the access token only when the last recorded refresh is over an hour old; otherwise
    ''' it returns True without calling the server. With a last refresh at 09:00, a call at 09:30
    ''' returns True unchanged and one at 10:05 refreshes. Exceptions are logged and turned into
    ''' False, so callers never see them.
    ''' </summary>
    Public Async Function RefreshAccessTokenAsync() As Task(Of Boolean)
        Dim result As Boolean = True
        AppendEnterMethod()
        Try
            If (_lastTokenRefreshUtc + TimeSpan.FromHours(1)) < Date.UtcNow Then
                result = Await _client.RefreshAccessToken({""})

                If result Then
                    _lastTokenRefreshUtc = Date.UtcNow
                End If
            End If
        Catch ex As Exception
            result = False
            LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", String.Format(My.Resources.InternetResources.AuthenticatingDropboxAccessFailedValueText, ex.Message), True, Nothing)
        Finally
            AppendExitMethod()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Revokes the token on the server only while open, logging and ignoring a failure. It then
    ''' clears the stored tokens, account name and info text in every case, so no token remains in
    ''' the settings.
    ''' </summary>
    Public Async Function RevokeTokenAsync() As Task
        AppendEnterMethod()
        Try
            If Me.IsOpen Then
                Await _client.Auth.TokenRevokeAsync
            End If
        Catch ex As Exception
            LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", My.Resources.BackupResources.RevokeTokenAsyncText, False, ex)
        End Try

        With Me.GetSettings
            .IsAuthenticated = False
            .AccessToken = Nothing
            .RefreshToken = Nothing
            .AccountName = Nothing
            .InfoText = ""
        End With
        AppendExitMethod()

    End Function
#End Region

#Region "Open/Close"

    ''' <summary>
    ''' Returns at once if already open, leaving the new settings unused. Otherwise it stores the
    ''' settings, builds a client and checks the credentials with an account lookup by AccountId;
    ''' only then is the instance marked open. Any failure clears the account name and authenticated
    ''' flag, sets an error text and the Disconnected status, logs, and throws a wrapped exception
    ''' naming this file system.
    ''' </summary>
    Public Overrides Async Function OpenAsync(ByVal settings As FileSystemSettings, ByVal backupSettings As PlayoutBackupSettings) As Task(Of BooleanResult)
        If _isOpen Then
            Return BooleanResult.TrueResult
        End If

        If settings Is Nothing Then
            Throw New ArgumentNullException("settings")
        End If
        Me._settings = settings
        Dim config As New DropboxClientConfig
        ' An infinite timeout keeps long uploads and downloads from being cut off by the
        ' HttpClient default timeout.
        config.HttpClient = New HttpClient() With {.Timeout = Timeout.InfiniteTimeSpan}

        With DropboxSettings
            ' With no stored access token, the client starts from the refresh token and app key
            ' alone. A client left by a failed open is released first.
            _client?.Dispose()
            If .AccessToken Is Nothing Then
                _client = New DropboxClient(.RefreshToken, .AppKey, config)
            Else
                _client = New DropboxClient(.AccessToken, .RefreshToken, .AppKey, .AppSecret, config)
            End If


        End With

        Try
            ' Throws on bad or expired credentials, which the catch below turns into a failed
            ' open.
            Dim r = Await _client.Users.GetAccountAsync(GetSettings.AccountId)

            GetSettings.AccountName = r.Email
            Me.Settings.IsAuthenticated = True

            ConnectedStatus = ConnectedStatusEnum.Running
            ' Set last, so a failed lookup leaves the instance closed and a later open tries
            ' again.
            _isOpen = True

        Catch ex As Exception
            GetSettings.AccountName = Nothing
            Me.Settings.IsAuthenticated = False
            Me.Settings.InfoText = My.Resources.GeneralResources.ErrorText2

            ConnectedStatus = ConnectedStatusEnum.Disconnected
            LogMessage(AppLogItemStruct.SourceTypeEnum.FileSystem, "Dropbox", My.Resources.GeneralResources.OpenAsyncText, False, ex)
            Throw New Exception(String.Format(My.Resources.GeneralResources.ErrorConnectingToValueMessageText, Name, ex.Message), ex)
        End Try


        Return BooleanResult.TrueResult

    End Function


    ''' <summary>
    ''' Waits on the event, which is created set, then disposes the client. It also works when
    ''' already closed, because the client is checked for Nothing.
    ''' </summary>
    Public Overrides Async Function CloseAsync() As Task(Of BooleanResult)
        Await Task.CompletedTask

        If _event IsNot Nothing Then
            _event.Wait()
        End If
        If _client IsNot Nothing Then
            _client.Dispose()
        End If

        _client = Nothing
        _isOpen = False
        ConnectedStatus = ConnectedStatusEnum.Disconnected
        Return BooleanResult.TrueResult
    End Function

#End Region


    ''' <summary>
    ''' Returns free space as allocated minus used bytes. For an individual allocation of
    ''' 2,000,000,000 bytes with 500,000,000 used, the result holds 1,500,000,000. Any exception, or
    ''' an allocation that is neither team nor individual, gives an empty result instead.
    ''' </summary>
    Public Overrides Async Function GetStorageAvailableAsync() As Task(Of ObjectResult(Of ULong))
        Dim result As New ObjectResult(Of ULong)
        Try
            Dim space = Await _client.Users.GetSpaceUsageAsync
            If space.Allocation.IsTeam Then
                Dim a = space.Allocation.AsTeam.Value
                result = New ObjectResult(Of ULong)(a.Allocated - a.Used)
            ElseIf space.Allocation.IsIndividual Then
                Dim a = space.Allocation.AsIndividual.Value
                result = New ObjectResult(Of ULong)(a.Allocated - space.Used)
            End If
        Catch ex As Exception
            result = New ObjectResult(Of ULong)()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs one operation against Dropbox and returns the same object. Each branch records failures
    ''' in ErrorInfo and Result instead of throwing, so the retry loop below can inspect them.
    ''' PreOperation and PostOperation wrap the whole run, including all attempts. A Nothing
    ''' operation is returned unchanged without logging.
    ''' </summary>
    Public Overrides Async Function RunOperationAsync(operation As FileSystemOperation) As Task(Of FileSystemOperation)
        If operation Is Nothing Then
            Return operation
        End If
        AppendEnterMethod("Operation: " & operation.OperationType.ToString())
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim ct As CancellationToken

        PreOperation(operation)

        ' A missing token source gives a default token, which never cancels.
        ct = If(operation.CancelTokenSource Is Nothing, Nothing, operation.CancelTokenSource.Token)


        ' Builds Dropbox paths from path and name. For Path Backups\Day1 and Name a.mp3,
        ' Path.Combine gives Backups\Day1\a.mp3, the leading backslash makes it
        ' \Backups\Day1\a.mp3, and the replacement below turns it into /Backups/Day1/a.mp3. An
        ' empty path and name stay empty.
        Dim sourcePath As String = Path.Combine(If(operation.Source?.Path, ""), If(operation.Source?.Name, ""))
        Dim destPath As String = Path.Combine(If(operation.Destination?.Path, ""), If(operation.Destination?.Name, ""))

        If sourcePath > "" AndAlso sourcePath.StartsWith("\") = False Then
            sourcePath = "\" & sourcePath
        End If

        If destPath > "" AndAlso destPath.StartsWith("\") = False Then
            destPath = "\" & destPath
        End If

        sourcePath = sourcePath.Replace("\", "/")
        destPath = destPath.Replace("\", "/")

        AppendString(DebugMode.FileSystemInfo, $"Source: {sourcePath}")
        AppendString(DebugMode.FileSystemInfo, $"Dest: {destPath}")


        ' At least one attempt runs even if the setting is zero or negative.
        Dim maxAttempts = Math.Max(Settings.OperationAttemptCount, 1)
        Dim attempt As Integer = 1
        Do While attempt <= maxAttempts
            Select Case operation.OperationType
                Case FileSystemOperation.OperationTypeEnum.WriteFile
                    IncrementWriteRequests()
                    HasProgress = True

                    operation.InformationText = String.Format(My.Resources.BackupResources.BackingUpValueText, operation.Source.Name)
                    operation.IsActive = True

                    ' UploadFileAsync sets Result itself, and both of its path arguments here are
                    ' the destination.
                    Await UploadFileAsync(operation, destPath, destPath)

                Case FileSystemOperation.OperationTypeEnum.GetFile
                    IncrementReadRequests()
                    Dim r As Files.Metadata = Nothing
                    Try

                        Dim arg = New Files.GetMetadataArg(sourcePath)
                        r = Await _client.Files.GetMetadataAsync(arg)

                        ' A file's ClientModified becomes its last write time; folders get
                        ' Nothing.
                        operation.ResultItems.Add(New FileSystemItem(r.Name, r, r.IsFile, r.IsFolder, r.IsDeleted, If(r.IsFile, r.AsFile.ClientModified, Nothing)))

                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch SEx As StructuredException(Of Files.GetMetadataError)
                        ' A missing path is not an error. Result is left untouched and no item is
                        ' added, so an empty ResultItems means the item does not exist.
                        If SEx.ErrorResponse.IsPath AndAlso SEx.ErrorResponse.AsPath.Value.IsNotFound Then

                        Else
                            operation.ErrorInfo.Exception = SEx
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                        End If
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try

                Case FileSystemOperation.OperationTypeEnum.ReadFileContent
                    IncrementReadRequests()
                    HasProgress = True
                    Dim destStream As ReadWriteProgressStream = Nothing

                    Dim writeProgress As ReadWriteProgressStream.WriteProgressEventHandler = Nothing


                    Try


                        If operation.Progress IsNot Nothing Then
                            ' Forwards write progress percentages to the operation's progress
                            ' object.
                            writeProgress = Sub(sender, e) operation.Progress.CurrentActionProgress = e.ProgressPercentage
                        End If


                        ' A retry writes from the start of the destination, over what the failed
                        ' attempt wrote.
                        If attempt > 1 Then operation.Destination.EntityStream.Seek(0, SeekOrigin.Begin)
                        Using result = Await _client.Files.DownloadAsync(sourcePath)

                            Using input = Await result.GetContentAsStreamAsync
                                ' Wraps the destination so writes raise progress events measured
                                ' against the response size. The result item is added before
                                ' copying, so it is present even when the copy then fails.
                                Using progressStream As New ReadWriteProgressStream(operation.Destination.EntityStream, True, CLng(result.Response.Size))
                                    destStream = progressStream

                                    If operation.Progress IsNot Nothing Then
                                        AddHandler progressStream.WriteProgress, writeProgress
                                    End If
                                    operation.ResultItems.Add(operation.Source)
                                    ' Copies in 81,920-byte blocks and honours the cancellation
                                    ' token, which surfaces in one of the cancellation catches
                                    ' below.
                                    Await input.CopyToAsync(progressStream, 81920, ct)

                                End Using
                            End Using
                        End Using
                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ce As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch oce As OperationCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Finally
                        ' Detaches the handler only if it was attached and the wrapper was
                        ' created.
                        If operation.Progress IsNot Nothing AndAlso destStream IsNot Nothing Then
                            RemoveHandler destStream.WriteProgress, writeProgress

                        End If
                    End Try

                Case FileSystemOperation.OperationTypeEnum.DeleteFile
                    IncrementWriteRequests()
                    Try
                        Dim arg = New Files.DeleteArg(sourcePath)
                        modSyncCore.ToNiceFilename(operation.Source.Name)
                        Dim r = Await _client.Files.DeleteV2Async(arg)
                        ' The result item keeps the source name and uses the delete time as its
                        ' last write time.
                        operation.ResultItems.Add(New FileSystemItem(operation.Source.Name, r.Metadata, r.Metadata.IsFile, r.Metadata.IsFolder, r.Metadata.IsDeleted, Date.UtcNow))
                        LastOperationDescription = String.Format(My.Resources.BackupResources.NowValueDeletedText, Now, operation.Source.Name)
                        operation.DidSomething = True
                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch SEx As StructuredException(Of Files.DeleteError)
                        ' Deleting a path that is already gone leaves Result untouched and is not
                        ' treated as an error.
                        If SEx.ErrorResponse.IsPathLookup AndAlso SEx.ErrorResponse.AsPathLookup.Value.IsNotFound Then

                        Else
                            operation.ErrorInfo.Exception = SEx
                            operation.Result = FileSystemOperation.ResultEnum.Errored

                        End If
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try


                Case FileSystemOperation.OperationTypeEnum.CreateFolder
                    IncrementWriteRequests()
                    Try
                        ' The folder path is source and destination joined. With source /Backups
                        ' and destination /Day1, the folder created is /Backups/Day1.
                        Dim arg = New Files.CreateFolderArg(sourcePath & destPath)
                        Dim r = Await _client.Files.CreateFolderV2Async(arg)

                        operation.Source.Entity = r.Metadata

                        operation.ResultItems.Add(operation.Source)
                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch FEx As ApiException(Of Files.CreateFolderError)
                        Dim writeError As Files.WriteError = FEx.ErrorResponse.AsPath.Value
                        If Not writeError.IsConflict Then
                            If writeError.IsInsufficientSpace Then
                                operation.Result = FileSystemOperation.ResultEnum.QuotaError
                            ElseIf writeError.IsNoWritePermission Then
                                operation.Result = FileSystemOperation.ResultEnum.AuthError
                            Else
                                ' Any other write failure, such as a disallowed name, is a general
                                ' error.
                                operation.Result = FileSystemOperation.ResultEnum.Errored
                            End If
                            operation.ErrorInfo.Exception = FEx
                        End If
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored

                    End Try


                Case FileSystemOperation.OperationTypeEnum.GetFolder
                    IncrementReadRequests()
                    Try
                        Dim arg1 = New Files.GetMetadataArg(sourcePath)
                        Dim r = Await _client.Files.GetMetadataAsync(arg1)
                        operation.ResultItems.Add(New FileSystemItem(r.Name, r, r.IsFile, r.IsFolder, r.IsDeleted, If(r.IsFile, r.AsFile.ClientModified, Nothing)))
                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored

                    Catch SEx As StructuredException(Of Files.GetMetadataError)
                        If SEx.ErrorResponse.IsPath AndAlso SEx.ErrorResponse.AsPath.Value.IsNotFound Then

                        Else
                            operation.ErrorInfo.Exception = SEx
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                        End If
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try

                Case FileSystemOperation.OperationTypeEnum.DeleteFolder
                    IncrementWriteRequests()


                    Try
                        Dim arg = New Files.DeleteArg(sourcePath)

                        Dim r = Await _client.Files.DeleteV2Async(arg)

                        ' Stores the deleted item's metadata and the delete time on the source
                        ' item, which becomes the result. Unlike DeleteFile, a missing folder is
                        ' an error here.
                        operation.Source.Entity = r.Metadata

                        operation.Source.LastWriteTimeUtc = Date.UtcNow
                        operation.ResultItems.Add(operation.Source)

                        operation.DidSomething = True

                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored

                    Catch ce As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try


                Case FileSystemOperation.OperationTypeEnum.ListFolder

                    IncrementReadRequests()

                    ' Lists one folder level only, not recursively; further pages come through the
                    ' cursor loop below.
                    Dim arg As New Files.ListFolderArg(sourcePath, False, False, True, False, True, Nothing, Nothing, Nothing, False)
                    Dim hasCursor As Boolean
                    Dim cursor As String = Nothing
                    Dim r As Files.ListFolderResult = Nothing
                    ' With no filter callback, every entry is kept.
                    Dim HasFilterCallback As Boolean = FilterItemMethod IsNot Nothing

                    ' A limit of zero or less means no limit. With a limit of 500 and pages of
                    ' 2,000 entries, listing stops at the 500th kept entry and no further page is
                    ' requested.
                    Dim countLimit As Integer = operation.MaxListResults
                    Dim countLimitReached As Boolean


                    Try
                        r = Await _client.Files.ListFolderAsync(arg)

                    Catch AEx As AuthException
                        operation.ErrorInfo.IsAuth = True
                        operation.ErrorInfo.Exception = AEx
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        ' Exit Select skips the listing and goes straight to the retry check.
                        Exit Select

                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    End Try
                    If r.Entries IsNot Nothing AndAlso r.Entries.Any Then
                        For Each item As Files.Metadata In r.Entries
                            Dim FSItem As New FileSystemItem(item.Name)
                            ' Path holds the lower-cased full path from Dropbox, not the parent
                            ' folder.
                            FSItem.Path = item.PathLower
                            FSItem.IsFolder = item.IsFolder
                            FSItem.IsFile = item.IsFile
                            FSItem.IsDeleted = item.IsDeleted

                            If item.IsFile Then
                                FSItem.LastWriteTimeUtc = item.AsFile.ClientModified
                                FSItem.Size = item.AsFile.Size
                            End If
                            FSItem.Entity = item
                            If HasFilterCallback = False _
                        OrElse FilterItemMethod(FSItem) Then
                                operation.ResultItems.Add(FSItem)
                            End If


                            ' Counts kept items only, so filtered-out entries do not use up the
                            ' limit.
                            If countLimit > 0 AndAlso operation.ResultItems.Count = countLimit Then
                                countLimitReached = True
                                Exit For
                            End If

                        Next
                    End If

                    ' Reaching the limit on the first page stops paging even when more entries
                    ' exist.
                    hasCursor = r.HasMore AndAlso countLimitReached = False
                    If hasCursor Then
                        cursor = r.Cursor
                    End If

                    Do While hasCursor
                        Try
                            r = Await _client.Files.ListFolderContinueAsync(New Files.ListFolderContinueArg(cursor))

                        Catch AEx As AuthException
                            operation.ErrorInfo.IsAuth = True
                            operation.ErrorInfo.Exception = AEx
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                            Exit Select

                        Catch ex As Exception
                            operation.ErrorInfo.Exception = ex
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                            Exit Select
                        End Try
                        ' Each later page is mapped and filtered the same way as the first.
                        If r.Entries IsNot Nothing AndAlso r.Entries.Count <> 0 Then
                            For Each item As Files.Metadata In r.Entries
                                Dim FSItem As New FileSystemItem(item.Name)
                                FSItem.Path = item.PathLower
                                FSItem.IsFolder = item.IsFolder
                                FSItem.IsFile = item.IsFile
                                FSItem.IsDeleted = item.IsDeleted

                                If item.IsFile Then
                                    FSItem.LastWriteTimeUtc = item.AsFile.ClientModified
                                    FSItem.Size = item.AsFile.Size
                                End If
                                FSItem.Entity = item
                                If HasFilterCallback = False _
                            OrElse FilterItemMethod(FSItem) Then
                                    operation.ResultItems.Add(FSItem)
                                End If


                                ' Exit Do leaves paging at once when the limit is reached
                                ' mid-page.
                                If countLimit > 0 AndAlso operation.ResultItems.Count = countLimit Then
                                    Exit Do
                                End If

                            Next
                        End If

                        cursor = r.Cursor
                        hasCursor = r.HasMore
                    Loop

            End Select


            ' Counts every pass, whether it succeeded, failed or was cancelled.
            operation.AttemptCount += 1
            ' OK and Cancelled end the loop. Only an Errored result has its error and result items
            ' cleared and is reset to OK before the next attempt, after BeginRetryAsync, which can
            ' itself cancel.
            Select Case operation.Result
                Case FileSystemOperation.ResultEnum.OK, FileSystemOperation.ResultEnum.Cancelled
                    Exit Do
                Case Else


                    ' Compares against the raw setting, so the last attempt's error stays on the
                    ' operation. With a setting of 3, errors on attempts 1 and 2 are retried and
                    ' an error on attempt 3 is returned.
                    If attempt < Settings.OperationAttemptCount Then
                        If operation.Result = FileSystemOperation.ResultEnum.Errored Then
                            Await BeginRetryAsync(attempt, operation)
                            If operation.Result = FileSystemOperation.ResultEnum.Cancelled Then
                                Exit Do
                            End If

                            ' Clearing the results stops items from a failed attempt from mixing
                            ' with those of the next.
                            operation.ErrorInfo = New FileSystemErrorInfo()
                            operation.ResultItems = New List(Of FileSystemItem)
                            operation.Result = FileSystemOperation.ResultEnum.OK
                        End If
                    End If
            End Select

            attempt += 1
        Loop

        PostOperation(operation)

        Dim el As TimeSpan = sw.Elapsed

        AppendExitMethod($"{operation.OperationType} {operation.Source?.Name} Elapsed: {el.TotalMilliseconds}ms")

        Return operation

    End Function

    ''' <summary>
    ''' Uploads the source stream to Dropbox, overwriting any existing file and stamping it with the
    ''' source's last write time. Streams longer than DROPBOX_SINGLE_UPLOAD_LIMIT go through an
    ''' upload session in 4 MiB chunks with read progress; shorter ones go in one call with
    ''' indeterminate progress. Outcomes are written to the operation, not thrown.
    ''' </summary>
    Private Async Function UploadFileAsync(operation As FileSystemOperation, sourcePath As String, destPath As String) As Task
        AppendEnterMethod()

        Dim ct As CancellationToken
        modSyncCore.ToNiceFilename(Path.GetFileName(sourcePath))

        ct = If(operation.CancelTokenSource Is Nothing, Nothing, operation.CancelTokenSource.Token)

        Dim result As Files.FileMetadata = Nothing

        Dim arg As Files.UploadSessionAppendArg
        Dim CHUNK_SIZE As Integer
        Dim buffer As Byte()
        Dim session As Files.UploadSessionStartResult
        Dim cursor As Files.UploadSessionCursor


        Dim mStream As MemoryStream
        Dim iStream As ReadWriteProgressStream

        ' Used only to finish the session; the single upload builds matching arguments of its own.
        Dim committed As Files.CommitInfo = New Files.CommitInfo(sourcePath, Files.WriteMode.Overwrite.Instance, False, operation.Source.LastWriteTimeUtc, True)

        Dim bytesRead As Integer


        Dim sessionId As String = ""
        Dim chunk = 0


        Dim readProgress As ReadWriteProgressStream.ReadProgressEventHandler = Nothing

        iStream = Nothing

        Try

            If operation.Progress IsNot Nothing Then
                readProgress = Sub(sender, e) operation.Progress.CurrentActionProgress = e.ProgressPercentage
            End If

            ' Rewinds so that a retry sends the whole stream again.
            operation.Source.EntityStream.Seek(0, SeekOrigin.Begin)

            If operation.Source.EntityStream.Length > DROPBOX_SINGLE_UPLOAD_LIMIT Then
                CHUNK_SIZE = 4 * 1024 * 1024
                ReDim buffer(0 To CHUNK_SIZE - 1)
                sessionId = ""

                cursor = Nothing

                iStream = New ReadWriteProgressStream(operation.Source.EntityStream)
                If operation.Progress IsNot Nothing Then
                    AddHandler iStream.ReadProgress, readProgress
                End If


                ' Reads through the progress wrapper, so each chunk read reports progress.
                bytesRead = iStream.Read(buffer, 0, buffer.Length)
                Do While bytesRead > 0
                    ' Cancellation is checked before each chunk and surfaces as
                    ' OperationCanceledException.
                    ct.ThrowIfCancellationRequested()

                    mStream = New MemoryStream(buffer, 0, bytesRead)

                    Using mStream
                        ' The first chunk opens the session. Later chunks append at an offset
                        ' equal to the stream position less the bytes just read, and the chunk
                        ' that brings the position to the end finishes the session with the commit
                        ' info. For a 10 MiB stream, chunk 0 starts with 4 MiB, chunk 1 appends at
                        ' offset 4 MiB, and chunk 2 finishes with the last 2 MiB at offset 8 MiB.
                        If chunk = 0 Then
                            session = Await _client.Files.UploadSessionStartAsync(False, Nothing, Nothing, mStream)

                            sessionId = session.SessionId
                        Else
                            cursor = New Files.UploadSessionCursor(sessionId, CULng(operation.Source.EntityStream.Position - bytesRead))

                            If operation.Source.EntityStream.Position < operation.Source.EntityStream.Length Then
                                arg = New Files.UploadSessionAppendArg(cursor, False)

                                Await _client.Files.UploadSessionAppendV2Async(arg, mStream)

                            Else
                                Dim rFinfo As New Files.UploadSessionFinishArg(cursor, committed)

                                result = Await _client.Files.UploadSessionFinishAsync(rFinfo, mStream)
                                Exit Do

                            End If
                        End If

                        chunk += 1
                    End Using

                    bytesRead = iStream.Read(buffer, 0, buffer.Length)


                Loop

            Else
                ' A single upload raises no progress events, so progress is marked indeterminate
                ' and set to 100 when the upload is done.
                ProgressIsIndeterminate = True

                If Not ct.IsCancellationRequested Then


                    Dim rArgs As New Files.UploadArg(destPath, Files.WriteMode.Overwrite.Instance, False,
                                             operation.Source.LastWriteTimeUtc, True)

                    result = Await _client.Files.UploadAsync(rArgs, operation.Source.EntityStream)
                Else
                    ' Turns an already-cancelled token into an OperationCanceledException for the
                    ' catch below.
                    ct.ThrowIfCancellationRequested()
                End If
                If operation.Progress IsNot Nothing Then
                    operation.Progress.CurrentActionProgress = 100
                End If
                ProgressIsIndeterminate = False
            End If

            ' The returned metadata becomes the source item's entity.
            operation.Source.Entity = result
            operation.DidSomething = True
        Catch AEx As AuthException
            operation.ErrorInfo.IsAuth = True
            operation.ErrorInfo.Exception = AEx
            operation.Result = FileSystemOperation.ResultEnum.Errored
        Catch ce As TaskCanceledException
            operation.Result = FileSystemOperation.ResultEnum.Cancelled
        Catch oce As OperationCanceledException
            operation.Result = FileSystemOperation.ResultEnum.Cancelled
        Catch ex As Exception
            operation.ErrorInfo.Exception = ex
            operation.Result = FileSystemOperation.ResultEnum.Errored
        Finally
            ' Detaches the progress handler and disposes the wrapper, which only the chunked path
            ' creates.
            If iStream IsNot Nothing Then
                If operation.Progress IsNot Nothing Then
                    RemoveHandler iStream.ReadProgress, readProgress
                End If

                iStream?.Dispose()
            End If

        End Try

        AppendExitMethod(operation.Result.ToString)
    End Function

#Region "Connectivity"

    ''' <summary>
    ''' Only sets the status; no request is made.
    ''' </summary>
    Public Overrides Async Function ConnectAsync() As Task
        Await Task.CompletedTask
        ConnectedStatus = ConnectedStatusEnum.RunningConnected
    End Function


    ''' <summary>
    ''' Only sets the status; the client stays open until CloseAsync.
    ''' </summary>
    Public Overrides Async Function DisconnectAsync() As Task
        Await Task.CompletedTask
        ConnectedStatus = ConnectedStatusEnum.Disconnected
    End Function


#End Region


End Class
End Namespace
