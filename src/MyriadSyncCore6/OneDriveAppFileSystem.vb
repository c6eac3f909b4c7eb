' Exposes the signed-in user's OneDrive app folder as a FileSystem through Microsoft Graph, with
' MSAL handling sign-in and the token cache. OpenAsync must run first: it builds the MSAL client
' and its token cache, creates the Graph client, then verifies access, which loads the drive and
' the app folder that every path below is resolved against. RunOperationAsync turns each
' FileSystemOperation into Graph requests, hands writes to UploadFileAsync's chunked upload
' session, and repeats errored attempts up to the configured count. Two pieces of shared state tie
' the parts together: the settings' Authentication, whose token the Graph credential reads on each
' request, and AuthPayload, which the cache callbacks load into MSAL and write back after changes.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Azure.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.Graph
Imports Microsoft.Graph.Models
Imports Microsoft.Graph.Models.ODataErrors
Imports Microsoft.Identity.Client
Imports Microsoft.Identity.Client.Extensions.Msal
Imports Microsoft.Kiota.Abstractions
Imports Microsoft.Kiota.Http.HttpClientLibrary.Middleware.Options
Imports BackupResources = GaldeLio.My.Resources.BackupResources
Imports GeneralResources = GaldeLio.My.Resources.GeneralResources

Namespace MyriadSyncCore6
''' <summary>
''' Holds one Graph client, drive and app folder item per open session; _drive and _appRootFolder
''' stay Nothing until authentication succeeds, and each path-based request depends on both.
''' </summary>
Public Class OneDriveAppFileSystem
    Inherits FileSystem

    Public Const ONEDRIVE_PLAYOUTBACKUP_APPID As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' Returned as the result code by GetStorageAvailableAsync when the request fails with an
    ''' HttpRequestException, so a caller can tell a transport failure from other errors, which
    ''' carry only the exception.
    ''' </summary>
    Public Const RETRY_MIGHT_WORK As Integer = -10

    ''' <summary>
    ''' 320 × 1024 × 15 × 2 = 9,830,400 bytes per upload slice; Graph upload sessions take byte
    ''' ranges in multiples of 320 KiB (327,680 bytes), and this is 30 of them.
    ''' </summary>
    Private Const MAX_SLICE_SIZE As Integer = 320 * 1024 * 15 * 2

    ''' <summary>
    ''' Delegated scopes used in every MSAL token request and given to the Graph client;
    ''' offline_access lets MSAL keep a refresh token so silent acquisition can work on later runs.
    ''' </summary>
    Private _scopes() As String = {"files.readwrite.all", "offline_access", "user.read"}
    Private _publicApp As IPublicClientApplication
    Private _client As GraphServiceClient
    Private _drive As Drive
    Private _httpClient As HttpClient
    ''' <summary>
    ''' True when this object owns _httpClient and ShutdownAsync must dispose it; a caller-supplied
    ''' client is disposed here only if the caller passed True.
    ''' </summary>
    Private _disposeHttpClient As Boolean
    ''' <summary>
    ''' Built in OpenAsync around a delegate that reads the current settings, so replacing the
    ''' stored Authentication changes the token without rebuilding the Graph client.
    ''' </summary>
    Private _credential As TokenCredential
    Private _appRootFolder As DriveItem

    Private _backupSettings As PlayoutBackupSettings

    ''' <summary>
    ''' Cached MSAL account whose home identifier matches the stored AccountIdentifier;
    ''' VerifyAccessAsync falls back to it when the stored authentication carries no account, and it
    ''' is Nothing when no cached account matches.
    ''' </summary>
    Private _account As IAccount

    Public Overrides ReadOnly Property KeepConnected As Boolean = True

    ''' <summary>
    ''' Captures the dispatcher of the constructing thread; no HttpClient is set, so _httpClient
    ''' stays Nothing and ShutdownAsync has nothing to dispose.
    ''' </summary>
    Public Sub New()
        Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
    End Sub

    ''' <summary>
    ''' Only stores settings and the HTTP client; nothing is signed in or opened until OpenAsync
    ''' runs.
    ''' </summary>
    Public Sub New(ByVal settings As OneDriveAppFileSystemSettings, ByVal httpClient As HttpClient, ByVal disposeHttpClient As Boolean)
        MyBase.new()

        _settings = settings

        If httpClient IsNot Nothing Then
            _httpClient = httpClient
            _disposeHttpClient = disposeHttpClient
        Else
            ' Graph's own handlers (retry, redirect) are kept. The infinite timeout replaces the
            ' default 100-second limit.
            _httpClient = GraphClientFactory.Create()
            _httpClient.Timeout = System.Threading.Timeout.InfiniteTimeSpan

            _disposeHttpClient = True
        End If
    End Sub

    ''' <summary>
    ''' Nothing until OnAuthenticationResultAsync has loaded the drive.
    ''' </summary>
    Public ReadOnly Property DriveId As String
        Get
            Return _drive?.Id
        End Get
    End Property

    Public Function GetSettings() As OneDriveAppFileSystemSettings
        Return _settings
    End Function

    Public Overrides ReadOnly Property Name As String = "OneDrive"
    Public Overrides ReadOnly Property FileSystemType As FileSystem.FileSystemTypeEnum = FileSystem.FileSystemTypeEnum.OneDriveBackupApp

    ''' <summary>
    ''' Both cache properties are set in OpenAsync before CreateTokenCacheAsync, which reads them to
    ''' place the token cache file.
    ''' </summary>
    Private Property CacheDirectory As String
    Private Property CacheFilename As String

    Public Overrides ReadOnly Property MustPrecreateDirectories As Boolean = True

    ''' <summary>
    ''' Drops the drive, MSAL app and Graph client and marks the file system disconnected; the
    ''' HttpClient, credential and app folder item are kept. Calling it when already closed does
    ''' nothing and still returns True.
    ''' </summary>
    Public Overrides Function CloseAsync() As System.Threading.Tasks.Task(Of Common6.BooleanResult)
        If _isOpen = True Then
            _drive = Nothing
            _publicApp = Nothing

            If _client IsNot Nothing Then
                _client.Dispose()
                _client = Nothing
            End If

            _isOpen = False
            ConnectedStatus = ConnectedStatusEnum.Disconnected
        End If

        Return Task.FromResult(BooleanResult.TrueResult)
    End Function

    Public Overrides Function ShutdownAsync() As Task
        If _isOpen = True Then
            ' CloseAsync does all its work before returning a finished task, so state is cleared
            ' before the HttpClient below is disposed even without an Await.
            CloseAsync()
        End If

        If _disposeHttpClient = True Then
            If _httpClient IsNot Nothing Then
                _httpClient.Dispose()
                _httpClient = Nothing
            End If
        End If

        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' True only while SignInAsync runs; it is set through the backing field _IsSigningIn.
    ''' </summary>
    Public Overrides ReadOnly Property IsSigningIn As Boolean

    ''' <summary>
    ''' Only changes ConnectedStatus; no request is sent, since the Graph client is created in
    ''' OpenAsync.
    ''' </summary>
    Public Overrides Async Function ConnectAsync() As Task
        Await Task.CompletedTask
        ConnectedStatus = ConnectedStatusEnum.RunningConnected
    End Function

    Public Overrides Async Function DisconnectAsync() As Task
        Await Task.CompletedTask
        ConnectedStatus = ConnectedStatusEnum.Running
    End Function

    ''' <summary>
    ''' Rebuilds the whole session: MSAL app, token cache, credential, Graph client and cached
    ''' account, then checks the token. A settings object of another type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Overrides Async Function OpenAsync(ByVal settings As FileSystemSettings, ByVal backupSettings As PlayoutBackupSettings) As System.Threading.Tasks.Task(Of Common6.BooleanResult)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        ' Reopening closes first so the previous Graph client is disposed and the drive cleared
        ' before new settings are applied.
        If _isOpen = True Then
            Await CloseAsync()
        End If
        _settings = TryCast(settings, OneDriveAppFileSystemSettings)
        If _settings Is Nothing Then Throw New InvalidCastException(BackupResources.SettingsAreOfTheWrongTypeErrorText)
        _backupSettings = backupSettings

        CacheDirectory = Profiles.GetLocalProfileDirectory(GetSettings.MyriadProfileName, "Myriad v6")
        ' The token cache file name is keyed by the sanitised account name, with "_" as the
        ' replacement text, so different account names get separate cache files under the profile
        ' directory.
        CacheFilename = $"PB-OneDrive-{SanitiseFilename(GetSettings.AccountName, "_")}.txt"

        ' The localhost redirect suits the system-browser sign-in used by SignInAsync, where MSAL
        ' receives the reply on a loopback address.
        _publicApp = PublicClientApplicationBuilder.Create(GetSettings.AppID).WithRedirectUri("http://localhost").Build()
        ' Must run after the cache paths are set and before any token call, so GetAccountsAsync
        ' below already sees the persisted accounts.
        Await CreateTokenCacheAsync(_publicApp.UserTokenCache)

        ' The delegate runs on each Graph request, so whatever token VerifyAccessAsync or
        ' OnAuthenticationResultAsync last stored in Authentication is sent; with no
        ' Authentication it returns a default AccessToken.
        _credential = DelegatedTokenCredential.Create(Function(trc, ct)
                                                          Return If(GetSettings.Authentication IsNot Nothing, New AccessToken(GetSettings.Authentication.AccessToken, GetSettings.Authentication.ExpiresOn), Nothing)
                                                      End Function)

        If _client IsNot Nothing Then _client.Dispose()
        ' With no HttpClient (the parameterless constructor) Graph makes its own.
        _client = New GraphServiceClient(_httpClient, _credential, _scopes)

        Dim accounts = Await _publicApp.GetAccountsAsync()
        ' FirstOrDefault gives Nothing when no cached account has the stored identifier, leaving
        ' silent acquisition without an account to use.
        _account = accounts.Where(Function(acc) acc.HomeAccountId.Identifier = GetSettings.AccountIdentifier).FirstOrDefault()

        ConnectedStatus = ConnectedStatusEnum.Running
        ' Status is Running before verification; if VerifyAccessAsync throws, the exception leaves
        ' OpenAsync and _isOpen stays False.
        Await VerifyAccessAsync()

        _isOpen = True

        Return BooleanResult.TrueResult
    End Function

    ''' <summary>
    ''' Reports free space in bytes from the drive quota, or a failed result instead of throwing.
    ''' </summary>
    Public Overrides Async Function GetStorageAvailableAsync() As Task(Of ObjectResult(Of ULong))
        ThrowIfClosed()

        Try
            ' Re-reads the drive for a current quota and replaces _drive; this needs _drive
            ' already loaded by authentication.
            _drive = Await _client.Drives(_drive.Id).GetAsync()

            Dim result = 0L

            ' A quota without Remaining reports 0 rather than failing.
            If _drive.Quota.Remaining.HasValue Then
                result = _drive.Quota.Remaining.Value
            End If

            Return New ObjectResult(Of ULong)(result)
        Catch ex As HttpRequestException
            Return New ObjectResult(Of ULong)(RETRY_MIGHT_WORK, ex)
        Catch ex As Exception
            Return New ObjectResult(Of ULong) With {.Exception = ex}
        End Try
    End Function

    ''' <summary>
    ''' Looks up the item beneath the app folder and leaves the DriveItem in item.Entity for the
    ''' caller to read the time from.
    ''' </summary>
    Public Overrides Async Function GetItemLastModifiedUtcAsync(ByVal item As FileSystemItem) As Task(Of BooleanResult)
        ThrowIfClosed()

        Try
            ' The path is resolved from the app folder, as the operations resolve theirs.
            Dim target As DriveItem = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(item.Path).GetAsync()

            ' True only when the item exists and reports a LastModifiedDateTime; in every other
            ' case, including any exception, Entity is cleared so a stale DriveItem is never left
            ' behind.
            If target?.FileSystemInfo Is Nothing = False AndAlso
                    target.FileSystemInfo.LastModifiedDateTime Is Nothing = False Then
                item.Entity = target
                Return BooleanResult.TrueResult
            Else
                item.Entity = Nothing
                Return BooleanResult.FalseResult
            End If
        Catch ex As Exception
            item.Entity = Nothing
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Makes sure a usable token is stored and that the drive and app folder are loaded; a failed
    ''' silent acquisition throws to the caller.
    ''' </summary>
    Public Overrides Async Function VerifyAccessAsync() As Task
        Dim driveSettings = GetSettings()
        If driveSettings.Authentication IsNot Nothing AndAlso driveSettings.Authentication.ExpiresOn.UtcDateTime > Date.UtcNow Then
            ' A token that has not expired skips MSAL, but the drive and app folder are still
            ' loaded when missing, and again whenever the stored result has no account attached.
            If _drive Is Nothing OrElse driveSettings.Authentication.Account Is Nothing Then
                Await OnAuthenticationResultAsync(driveSettings.Authentication, True)
            End If
            Exit Function
        End If

        Dim auth As AuthenticationResult = Nothing
        ' The flag starts True and is set False only after silent acquisition returns; if
        ' AcquireTokenSilent throws, the Finally block still sees True and clears the stored
        ' authentication, account name and status before the exception reaches the caller.
        Dim authenticated As Boolean = True
        Try
            ' The account on the stored result is preferred; the account matched in OpenAsync is
            ' used only when there is none.
            If driveSettings.Authentication?.Account IsNot Nothing Then
                auth = Await _publicApp.AcquireTokenSilent(_scopes, driveSettings.Authentication.Account).ExecuteAsync()
            Else
                auth = Await _publicApp.AcquireTokenSilent(_scopes, _account).ExecuteAsync()
            End If
            authenticated = False
        Finally
            If authenticated = True Then
                Me.Settings.IsAuthenticated = False
                Me.GetSettings().Authentication = auth
                Me.GetSettings().AccountName = Nothing
                Me.Settings.InfoText = GeneralResources.NotAuthenticatedText
                HasValidAuthentication = False
                LogAuthError = True
            End If
        End Try

        ' Reached only when acquisition succeeded; it stores the new token and reloads the drive
        ' and app folder.
        Await OnAuthenticationResultAsync(auth, True)
    End Function

    ''' <summary>
    ''' Checks the token once, then runs the operation up to the configured number of attempts,
    ''' leaving outcome, errors and result items on the operation itself.
    ''' </summary>
    Public Overrides Async Function RunOperationAsync(ByVal operation As FileSystemOperation) As Task(Of FileSystemOperation)
        Dim cancellationToken As Threading.CancellationToken
        Dim item As Microsoft.Graph.Models.DriveItem

        ' A null operation returns at once, before PreOperation, logging or IsBusy are touched.
        If operation Is Nothing Then Return Nothing

        EnterMethod2(DebugMode.Custom5, $"Operation: {operation.OperationType}")

        Dim swElapsed As Stopwatch = Stopwatch.StartNew

        Dim attemptCount As Integer

        PreOperation(operation)

        Try

            ' Auth is checked once per call, not per attempt. On failure the callback is raised
            ' here and PostOperation is skipped; an MsalException is also flagged IsAuth and its
            ' message replaced with the not-authenticated text.
            Await VerifyAccessAsync()

        Catch ex As MsalException
            operation.ErrorInfo.IsAuth = True
            operation.ErrorInfo.Exception = New Exception(GeneralResources.NotAuthenticatedText)
            operation.InformationText = GeneralResources.FailedText
            operation.Result = FileSystemOperation.ResultEnum.Errored
            operation.Callback?.FileSystemOperationCompleted(operation, Me)
            AppendException2(ex)

            ExitMethod2(DebugMode.Custom5, "")
            IsBusy = False
            Return operation
        Catch ex As Exception
            operation.ErrorInfo.Exception = ex
            operation.InformationText = GeneralResources.FailedText
            operation.Result = FileSystemOperation.ResultEnum.Errored
            operation.Callback?.FileSystemOperationCompleted(operation, Me)
            AppendException2(ex)
            ExitMethod2(DebugMode.Custom5, "")
            IsBusy = False
            Return operation
        End Try

        ' Without a CancelTokenSource the default token is used, which never signals cancellation.
        If operation.CancelTokenSource Is Nothing Then
            cancellationToken = Nothing
        Else
            cancellationToken = operation.CancelTokenSource.Token
        End If

        ' Path and name are joined, then backslashes become slashes for Graph: Path "Shows\Daily"
        ' and Name "a.mp3" give "Shows/Daily/a.mp3", resolved beneath the app folder. A missing
        ' Source or Destination counts as empty.
        Dim sourcePath As String = IO.Path.Combine(If(operation.Source?.Path, ""), If(operation.Source?.Name, ""))
        Dim destPath As String = IO.Path.Combine(If(operation.Destination?.Path, ""), If(operation.Destination?.Name, ""))

        sourcePath = sourcePath.Replace("\", "/")
        destPath = destPath.Replace("\", "/")

        Append2(DebugMode.Custom5, $"Source: {sourcePath}")
        Append2(DebugMode.Custom5, $"Dest: {destPath}")

        ' At least one attempt runs even if OperationAttemptCount is 0 or negative.
        Dim maxAttempts As Integer = Math.Max(Settings.OperationAttemptCount, 1)
        For attemptCount = 1 To maxAttempts

            Select Case operation.OperationType
                ' Source names the parent folder and Destination.Name the new folder; an empty or
                ' blank source path creates it directly in the app folder.
                Case FileSystemOperation.OperationTypeEnum.CreateFolder
                    IncrementWriteRequests()

                    Try

                        Dim parentFolder As DriveItem = Nothing
                        If String.IsNullOrWhiteSpace(sourcePath) = True Then
                            parentFolder = _appRootFolder
                        Else
                            parentFolder = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).GetAsync(cancellationToken:=cancellationToken)
                        End If

                        Dim newFolderItem As New DriveItem

                        newFolderItem.Name = operation.Destination.Name
                        newFolderItem.Folder = New Folder

                        Dim child = Await _client.Drives(_drive.Id).Items(parentFolder.Id).Children.PostAsync(newFolderItem, cancellationToken:=cancellationToken)

                        Dim fsi As New FileSystemItem(child.Name)
                        ' The result item's Path is the parent path, matching how other items
                        ' record the folder they sit in.
                        fsi.Path = sourcePath
                        fsi.IsFolder = True
                        fsi.Entity = child
                        fsi.LastWriteTimeUtc = child.FileSystemInfo.LastModifiedDateTime.Value.UtcDateTime

                        operation.ResultItems.Add(fsi)

                    Catch ex As Microsoft.Identity.Client.MsalException
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ex As TaskCanceledException
                        ' TaskCanceledException derives from OperationCanceledException, so it is
                        ' matched first and marks the operation Cancelled; any other
                        ' OperationCanceledException leaves Result unchanged in this case and the
                        ' next three.
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As OperationCanceledException
                        ' Nothing
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try

                Case FileSystemOperation.OperationTypeEnum.DeleteFolder,
                        FileSystemOperation.OperationTypeEnum.DeleteFile
                    IncrementWriteRequests()

                    Try

                        ' The plain delete request sends the item to the OneDrive recycle bin,
                        ' while PermanentDelete removes it outright. A 404 falls into an empty
                        ' handler, so deleting something already gone leaves Result unchanged and
                        ' DidSomething False.
                        If operation.RecycleOnDelete = True Then
                            Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).DeleteAsync(cancellationToken:=cancellationToken)
                        Else
                            Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).PermanentDelete.PostAsync(cancellationToken:=cancellationToken)
                        End If

                        LastOperationDescription = String.Format(BackupResources.NowValueDeletedText, Now, operation.Source.Name)
                        operation.DidSomething = True

                    Catch ex As Microsoft.Identity.Client.MsalException
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ex As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As OperationCanceledException
                        ' Nothing
                    Catch ex As ODataError When ex.ResponseStatusCode = 404
                        ' Not found
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try

                ' Fetches metadata only; content is read by ReadFileContent. A 404 adds no result
                ' item and leaves Result unchanged, so an empty ResultItems means not found.
                Case FileSystemOperation.OperationTypeEnum.GetFile
                    IncrementReadRequests()

                    Try
                        Dim sourceItemResponse As Microsoft.Graph.Models.DriveItem = Nothing
                        sourceItemResponse = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).GetAsync(cancellationToken:=cancellationToken)

                        Dim fsi As New FileSystemItem
                        ' Deleted and File are Graph facets; their presence, not any value inside
                        ' them, sets each flag.
                        fsi.IsDeleted = sourceItemResponse.Deleted Is Nothing = False
                        fsi.IsFile = sourceItemResponse.File Is Nothing = False
                        fsi.Name = sourceItemResponse.Name
                        fsi.Path = sourcePath
                        fsi.Entity = sourceItemResponse
                        If sourceItemResponse.Size Is Nothing = False Then fsi.Size = sourceItemResponse.Size
                        If sourceItemResponse.FileSystemInfo.LastModifiedDateTime Is Nothing = False Then
                            fsi.LastWriteTimeUtc = sourceItemResponse.FileSystemInfo.LastModifiedDateTime.Value.UtcDateTime
                        End If
                        operation.ResultItems.Add(fsi)

                    Catch ex As Microsoft.Identity.Client.MsalException
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ex As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As OperationCanceledException
                        ' Nothing
                    Catch ex As ODataError When ex.ResponseStatusCode = 404
                        ' Not found
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try

                ' IsFolder is set True without checking the Folder facet, so a file at this path
                ' is still reported as a folder.
                Case FileSystemOperation.OperationTypeEnum.GetFolder
                    IncrementReadRequests()

                    Try
                        Dim sourceItemResponse As Microsoft.Graph.Models.DriveItem
                        sourceItemResponse = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).GetAsync(cancellationToken:=cancellationToken)

                        Dim fsi As New FileSystemItem(sourceItemResponse.Name)
                        fsi.Path = sourcePath
                        fsi.IsFolder = True
                        fsi.Entity = sourceItemResponse
                        If sourceItemResponse.FileSystemInfo.LastModifiedDateTime Is Nothing = False Then
                            fsi.LastWriteTimeUtc = sourceItemResponse.FileSystemInfo.LastModifiedDateTime.Value.UtcDateTime
                        End If

                        operation.ResultItems.Add(fsi)
                    Catch ex As Microsoft.Identity.Client.MsalException
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ex As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As OperationCanceledException
                        ' Nothing
                    Catch ex As ODataError When ex.ResponseStatusCode = 404
                        ' Not found
                    Catch ex As ODataError
                        ' Only a 404 counts as not found; any other Graph error marks the attempt
                        ' Errored so the retry logic below can repeat it.
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ex As ServiceException When ex.ResponseStatusCode = 404
                        ' Not Found
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    End Try

                ' Collects the files in a folder, skipping subfolders and deleted items, and
                ' rebuilds ResultItems from them.
                Case FileSystemOperation.OperationTypeEnum.ListFolder
                    IncrementReadRequests()

                    Dim allResults As New List(Of DriveItem)

                    ' Get the items from the drive for the specified folder.
                    Dim children As DriveItemCollectionResponse = Nothing
                    Try
                        Dim requestConf = Sub(config As RequestConfiguration(Of Drives.Item.Items.Item.Children.ChildrenRequestBuilder.ChildrenRequestBuilderGetQueryParameters))
                                              ' Asks for 100 children per page; the page iterator
                                              ' fetches the rest.
                                              config.QueryParameters.Top = 100
                                          End Sub
                        children = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).Children.GetAsync(requestConf, cancellationToken:=cancellationToken)

                        ' The iterator follows each next-page link after the first page; the
                        ' callback keeps only items with neither a Folder nor a Deleted facet and
                        ' returns True so iteration runs to the last page.
                        Dim itemIterator = PageIterator(Of DriveItem, DriveItemCollectionResponse).CreatePageIterator(_client, children, Function(listedItem)
                                                                                                                                             If listedItem.Folder Is Nothing AndAlso listedItem.Deleted Is Nothing Then
                                                                                                                                                 allResults.Add(listedItem)
                                                                                                                                             End If

                                                                                                                                             Return True
                                                                                                                                         End Function)

                        Await itemIterator.IterateAsync()
                    Catch ex As Microsoft.Identity.Client.MsalException
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        ' Each failure exits the Select, so the result list below is not rebuilt
                        ' and ResultItems keeps whatever it held.
                        Exit Select
                    Catch ex As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                        Exit Select
                    Catch ex As OperationCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                        Exit Select
                    Catch ex As ServiceException When ex.ResponseStatusCode = 404
                        ' A 404 is logged but not treated as an error: Result is unchanged and no
                        ' items are added.
                        AppendException2(ex)
                        ' Not Found
                        Exit Select
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    End Try

                    ' ResultItems is replaced, not appended to, so items left from an earlier
                    ' attempt are dropped; Path is not set on these items.
                    operation.ResultItems = New List(Of FileSystemItem)(allResults.Count)

                    For Each di In allResults
                        Dim fsi As New FileSystemItem(di.Name)
                        ' Subfolders were filtered out above, so IsFolder is False for each item
                        ' here.
                        fsi.IsFolder = di.Folder IsNot Nothing
                        fsi.IsDeleted = di.Deleted IsNot Nothing
                        fsi.IsFile = di.File IsNot Nothing
                        fsi.Entity = di

                        If di.FileSystemInfo.LastModifiedDateTime Is Nothing = False Then fsi.LastWriteTimeUtc = di.FileSystemInfo.LastModifiedDateTime.Value.UtcDateTime

                        operation.ResultItems.Add(fsi)
                    Next

                ' Streams the file's bytes into Destination.EntityStream, reporting percentage
                ' progress when the operation has a Progress object.
                Case FileSystemOperation.OperationTypeEnum.ReadFileContent
                    IncrementReadRequests()
                    HasProgress = True

                    Dim readProgress As ReadWriteProgressStream = Nothing
                    Dim progressUpdater As ReadWriteProgressStream.WriteProgressEventHandler = Nothing

                    If operation.Progress Is Nothing = False Then
                        progressUpdater = Sub(sender As Object, e As ProgressChangedEventArgs)
                                              operation.Progress.CurrentActionProgress = e.ProgressPercentage
                                              operation.Progress.CurrentActionCaption = String.Format(GeneralResources.DownloadingPercentageEllipsisText, e.ProgressPercentage)
                                          End Sub
                    End If

                    Try
                        ' Get item from OneDrive
                        item = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(sourcePath).GetAsync(cancellationToken:=cancellationToken)

                        Dim stream As System.IO.Stream
                        ' Two requests: the path lookup supplies the item's Id and Size, and the
                        ' content is then fetched by Id.
                        stream = Await _client.Drives(_drive.Id).Items(item.Id).Content.GetAsync()

                        Using stream
                            ' The item's size is passed to the progress stream as the expected
                            ' length, so a file with no reported Size throws here and the attempt
                            ' is marked Errored.
                            Using progressStream = New ReadWriteProgressStream(operation.Destination.EntityStream, True, item.Size.Value)
                                readProgress = progressStream
                                If operation.Progress Is Nothing = False Then
                                    AddHandler progressStream.WriteProgress, progressUpdater
                                End If

                                Await stream.CopyToAsync(progressStream)
                            End Using
                        End Using

                        operation.DidSomething = True
                    Catch ex As MsalException
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch ex As TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As OperationCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As ODataError When ex.ResponseStatusCode = 401
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        operation.ErrorInfo.Exception = ex
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Finally
                        ' The handler is removed whether or not the copy succeeded, so the
                        ' progress stream no longer calls back into this operation.
                        If readProgress Is Nothing = False AndAlso operation.Progress Is Nothing = False Then
                            RemoveHandler readProgress.WriteProgress, progressUpdater
                        End If
                    End Try

                Case FileSystemOperation.OperationTypeEnum.WriteFile
                    IncrementWriteRequests()
                    HasProgress = True

                    operation.InformationText = String.Format(BackupResources.BackingUpValueText, operation.Source.Name)
                    operation.IsActive = True

                    ' UploadFileAsync sets Result, ResultItems and DidSomething itself, so the
                    ' retry logic below treats it like the other cases.
                    Await UploadFileAsync(operation:=operation)

            End Select

            ' A case that raised nothing leaves Result as it was, so the code expects Result to be
            ' OK at the start of an attempt.
            operation.AttemptCount += 1

            Select Case operation.Result
                Case FileSystemOperation.ResultEnum.OK, FileSystemOperation.ResultEnum.Cancelled
                    ' Done
                    Exit For
                Case Else
                    ' With OperationAttemptCount 3, an error on attempt 1 or 2 waits in
                    ' BeginRetryAsync and runs again; an error on attempt 3 is final and stays
                    ' Errored. If BeginRetryAsync leaves Result Cancelled, the loop ends.
                    If attemptCount < Settings.OperationAttemptCount AndAlso operation.Result = FileSystemOperation.ResultEnum.Errored Then
                        ' Retry logic
                        Await BeginRetryAsync(attemptCount, operation)

                        If operation.Result = FileSystemOperation.ResultEnum.Cancelled Then
                            ' Done
                            Exit For
                        Else
                            ' Error info and result are reset so the next attempt starts clean and
                            ' its own catch blocks decide the outcome.
                            operation.ErrorInfo = New FileSystemErrorInfo
                            operation.Result = FileSystemOperation.ResultEnum.OK
                        End If
                    End If
            End Select
        Next

        ' Reached after the loop for both success and failure, unlike the early auth-failure
        ' returns.
        PostOperation(operation)

        ExitMethod2(DebugMode.Custom5, $"{operation.OperationType} {operation.Source?.Name} Elapsed: {swElapsed.Elapsed.TotalMilliseconds}ms")
        IsBusy = False
        Return operation
    End Function

    ''' <summary>
    ''' Silently renews the token for the account whose identifier is stored in settings; MSAL
    ''' errors reach the caller.
    ''' </summary>
    Public Async Function RefreshTokenAsync(setResult As Boolean) As Task
        ' The stored identifier names the cached account to refresh.
        Dim auth = Await _publicApp.AcquireTokenSilent(_scopes, Await _publicApp.GetAccountAsync(GetSettings.AccountIdentifier)).ExecuteAsync()
        ' With setResult False only MSAL's cache is refreshed; the after-access callback still
        ' persists the new cache, but the stored Authentication and drive are not updated.
        If setResult = True Then
            Await OnAuthenticationResultAsync(auth, True)
        End If
    End Function

    ''' <summary>
    ''' Stores the token, then loads the user, drive and app folder; a null result clears every
    ''' sign-in field instead.
    ''' </summary>
    Private Async Function OnAuthenticationResultAsync(ByVal auth As AuthenticationResult, ByVal silentMode As Boolean) As Task
        Dim userDrive As User

        If auth IsNot Nothing Then
            userDrive = Nothing
            ' Stored first so the credential delegate already supplies this token to the requests
            ' below.
            GetSettings().Authentication = auth

            Try
                Dim userRequestConfig = Sub(config As RequestConfiguration(Of Microsoft.Graph.[Me].MeRequestBuilder.MeRequestBuilderGetQueryParameters))
                                            ' Any reply other than 200 to the /me request is
                                            ' retried, up to 7 times and within 10 seconds in
                                            ' total.
                                            Dim retryHandlerOption As New RetryHandlerOption() With {
                                                .MaxRetry = 7,
                                                .RetriesTimeLimit = TimeSpan.FromSeconds(10),
                                                .ShouldRetry = Function(delay, attempt, message) Not message.StatusCode = HttpStatusCode.OK
                                            }

                                            config.Options.Add(retryHandlerOption)
                                        End Sub

                userDrive = Await _client.[Me].GetAsync(userRequestConfig)

                _drive = Await _client.[Me].Drive.GetAsync()

                ' AppRoot is Graph's special folder reserved for this app; every path-based
                ' request in this class is resolved beneath this item, so this call must succeed
                ' before any operation.
                _appRootFolder = Await _client.Drives(_drive.Id).Special("AppRoot").GetAsync()

                ' The account's mail address serves as both the displayed info text and the stored
                ' account name.
                Settings.InfoText = userDrive.Mail
                GetSettings().AccountName = userDrive.Mail

                Settings.IsAuthenticated = True
                HasValidAuthentication = True
                LogAuthError = True
            Catch ex As Exception
                AppendException2(ex)
                ' userDrive is set only once /me succeeded, so this branch covers a signed-in
                ' account whose drive or app folder could not be loaded. Either way the stored
                ' Authentication is kept, and silentMode decides how ReportError presents the
                ' error.
                If userDrive Is Nothing = False Then

                    ReportError(BackupResources.AuthenticatingWithOneDriveErrorText, String.Format(BackupResources.SignedInButCannotUseAccountWithMyriadPlayoutBackupErrorText, vbLf, ex.Message), silentMode)
                Else
                    ReportError(BackupResources.AuthenticatingWithOneDriveErrorText, ex, silentMode)

                End If
            End Try
        Else
            Settings.IsAuthenticated = False
            GetSettings().Authentication = auth
            GetSettings().AccountName = Nothing
            Settings.InfoText = GeneralResources.NotAuthenticatedText
            HasValidAuthentication = False
            LogAuthError = True
        End If
    End Function

    ''' <summary>
    ''' Runs interactive sign-in and then the same drive and app folder loading as silent
    ''' authentication.
    ''' </summary>
    Public Overrides Async Function SignInAsync(windowHandle As IntPtr) As Task
        _IsSigningIn = True
        Dim result As AuthenticationResult = Nothing

        Try
            ' The system browser is used instead of an embedded view, and the SelectAccount prompt
            ' shows the account picker even when an account is already cached.
            result = Await _publicApp.AcquireTokenInteractive(_scopes).
                WithUseEmbeddedWebView(False).
                WithPrompt(Microsoft.Identity.Client.Prompt.SelectAccount).
                ExecuteAsync()

            Await OnAuthenticationResultAsync(result, False)

        Catch ex As Exception
            ' Any failure, including the user closing the browser, clears the session and stored
            ' sign-in data before the exception is rethrown to the caller.
            _drive = Nothing
            _appRootFolder = Nothing

            Settings.IsAuthenticated = False
            Settings.InfoText = Nothing
            GetSettings().AccountName = Nothing
            GetSettings().Authentication = Nothing
            AppendException2(ex)
            Throw
        Finally
            _IsSigningIn = False
        End Try
    End Function

    ''' <summary>
    ''' Signs every account out of the MSAL cache and clears the stored tokens and session state.
    ''' </summary>
    Public Overloads Async Function RevokeTokenAsync() As Task
        Await Task.CompletedTask

        Dim accounts As List(Of IAccount) = (Await _publicApp.GetAccountsAsync()).ToList()

        ' The account list is re-read after each removal, so the loop ends only when MSAL reports
        ' no accounts left.
        While accounts.Any()
            Await _publicApp.RemoveAsync(accounts.First)
            accounts = (Await _publicApp.GetAccountsAsync()).ToList
        End While

        Dim driveSettings = GetSettings()

        ' With Authentication cleared, the existing Graph client's credential delegate has no
        ' token to supply until sign-in runs again.
        driveSettings.IsAuthenticated = False
        driveSettings.AccountName = Nothing
        driveSettings.AuthPayload = Nothing
        driveSettings.AccessToken = Nothing
        driveSettings.RefreshToken = Nothing
        driveSettings.InfoText = Nothing
        driveSettings.Authentication = Nothing
        _appRootFolder = Nothing
        _drive = Nothing
        _credential = Nothing
    End Function

    ''' <summary>
    ''' Uploads the source through a Graph upload session in slices, stamping the source's last
    ''' write time on the new file, and records the created item on the operation.
    ''' </summary>
    Public Async Function UploadFileAsync(ByVal operation As FileSystemOperation) As Task
        Dim readProgress As ReadWriteProgressStream = Nothing

        EnterMethod2(DebugMode.Custom5, "")
        Dim readProgressUpdater As ReadWriteProgressStream.ReadProgressEventHandler = Sub(sender As Object, e As ProgressChangedEventArgs)
                                                                                          operation.Progress.CurrentActionProgress = e.ProgressPercentage
                                                                                      End Sub

        Dim sourcePath As String = If(operation.Source?.Path, "")
        Dim destPath As String = If(operation.Destination?.Path, "")

        sourcePath = sourcePath.Replace("\", "/")
        destPath = destPath.Replace("\", "/")

        Try
            Dim uploadStream As System.IO.Stream

            ' A supplied stream is rewound so the whole content is sent even if it was read
            ' before; otherwise Source.Path is opened as a local file.
            If operation.Source.EntityStream IsNot Nothing Then
                uploadStream = operation.Source.EntityStream
                uploadStream.Seek(0, SeekOrigin.Begin)
            Else
                ' FileShare.None keeps other processes from opening the file while it is uploaded.
                uploadStream = New IO.FileStream(operation.Source.Path, FileMode.Open, FileAccess.Read, FileShare.None)
            End If

            Using inputStream = New ReadWriteProgressStream(uploadStream)
                readProgress = inputStream
                If operation.Progress Is Nothing = False Then
                    AddHandler readProgress.ReadProgress, readProgressUpdater
                End If

                Dim requestBody As Drives.Item.Items.Item.CreateUploadSession.CreateUploadSessionPostRequestBody = New Drives.Item.Items.Item.CreateUploadSession.CreateUploadSessionPostRequestBody
                requestBody.Item = New Models.DriveItemUploadableProperties
                ' LastWriteTimeUtc is taken as UTC with a zero offset, so the time stored on
                ' OneDrive matches the local value later compared through LastWriteTimeUtc.
                requestBody.Item.FileSystemInfo = New Models.FileSystemInfo With {.LastModifiedDateTime = New DateTimeOffset(operation.Source.LastWriteTimeUtc, TimeSpan.Zero)}

                ' Creating the session retries any non-200 reply up to 7 times; unlike the /me
                ' request, no total time limit is set.
                Dim requestUploadConf = Sub(config As RequestConfiguration(Of DefaultQueryParameters))
                                            Dim retryHandlerOption As New RetryHandlerOption() With {
                                                .MaxRetry = 7,
                                                .ShouldRetry = Function(delay, attempt, message) Not message.StatusCode = HttpStatusCode.OK
                                            }

                                            config.Options.Add(retryHandlerOption)
                                        End Sub

                ' The target is Destination.Path plus "/" plus Destination.Name beneath the app
                ' folder: Path "Shows\Daily" and Name "a.mp3" become "Shows/Daily/a.mp3".
                Dim uploadSession = Await _client.Drives(_drive.Id).Items(_appRootFolder.Id).ItemWithPath(destPath & "/" & operation.Destination.Name).
                        CreateUploadSession.PostAsync(requestBody, requestConfiguration:=requestUploadConf)

                ' The task reads the progress stream in MAX_SLICE_SIZE pieces, so a
                ' 20,000,000-byte file goes up in three slices: two of 9,830,400 bytes and one of
                ' 339,200.
                Dim uploader = New LargeFileUploadTask(Of DriveItem)(
                        uploadSession,
                        inputStream,
                        MAX_SLICE_SIZE,
                        _client.RequestAdapter
                        )

                ' The operation's token cancels the upload; without a CancelTokenSource,
                ' CancellationToken.None is used.
                Dim uploadResult = Await uploader.UploadAsync(maxTries:=3, cancellationToken:=If(operation.CancelTokenSource?.Token, Threading.CancellationToken.None))

                Dim fsi As New FileSystemItem(uploadResult.ItemResponse.Name)
                fsi.Path = destPath
                fsi.IsFile = uploadResult.ItemResponse.File Is Nothing = False
                fsi.IsDeleted = uploadResult.ItemResponse.Deleted Is Nothing = False
                fsi.Entity = uploadResult.ItemResponse

                If uploadResult.ItemResponse.FileSystemInfo.LastModifiedDateTime Is Nothing = False Then
                    fsi.LastWriteTimeUtc = uploadResult.ItemResponse.FileSystemInfo.LastModifiedDateTime.Value.UtcDateTime
                End If

                operation.ResultItems.Add(fsi)
            End Using

            operation.DidSomething = True
        Catch ex As Microsoft.Identity.Client.MsalException
            operation.ErrorInfo.Exception = ex
            operation.Result = FileSystemOperation.ResultEnum.Errored
        Catch ex As TaskCanceledException
            operation.Result = FileSystemOperation.ResultEnum.Cancelled
        Catch ex As OperationCanceledException
            operation.Result = FileSystemOperation.ResultEnum.Cancelled
        Catch ex As ODataError
            AppendException2(ex)
            operation.ErrorInfo.Exception = ex
            operation.Result = FileSystemOperation.ResultEnum.Errored
        Catch ex As Exception
            AppendException2(ex)
            ' A wrapped error is recorded by its inner exception so the underlying cause is what
            ' the operation reports.
            If ex.InnerException Is Nothing = False Then
                operation.ErrorInfo.Exception = ex.InnerException
            Else
                operation.ErrorInfo.Exception = ex
            End If

            operation.Result = FileSystemOperation.ResultEnum.Errored
        Finally
            ' The progress handler is detached and the stream disposed on every path, including
            ' failures before the Using block completed.
            If readProgress Is Nothing = False Then
                If operation.Progress Is Nothing = False Then
                    RemoveHandler readProgress.ReadProgress, readProgressUpdater
                End If
                readProgress.Dispose()
            End If

            ExitMethod2(DebugMode.Custom5, $"{operation.Result}")
        End Try
    End Function

    ''' <summary>
    ''' MSAL calls this before each cache read; it loads the cache from the AuthPayload setting,
    ''' merging with what is already in memory.
    ''' </summary>
    Private Sub TokenCache_SetBeforeAccess(args As TokenCacheNotificationArgs)
        Try
            ' A missing payload makes GetBytes throw; the error is logged and MSAL continues with
            ' its current cache contents.
            Dim authPayload = Encoding.Default.GetBytes(GetSettings().AuthPayload)
            args.TokenCache.DeserializeMsalV3(authPayload, False)
        Catch ex As Exception
            AppendException2(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MSAL calls this after each cache access; only changes are written back to the settings and
    ''' the profile.
    ''' </summary>
    Private Async Sub TokenCache_SetAfterAccess(args As TokenCacheNotificationArgs)
        If args.HasStateChanged = True Then
            Try
                Dim authPayload = args.TokenCache.SerializeMsalV3()

                GetSettings().AuthPayload = Encoding.Default.GetString(authPayload)
                ' If the notification carries no account, the exception is caught below and
                ' logged, and the profile is not saved.
                GetSettings().AccountName = args.Account.Username
                GetSettings().AccountIdentifier = args.Account.HomeAccountId.Identifier
                ' As an Async Sub, this returns to MSAL at the first Await, so the profile save
                ' finishes after MSAL has moved on.
                Await _backupSettings.SaveProfileAsync(True, False)
            Catch ex As Exception
                AppendException2(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Registers the MSAL cache with a file-backed helper and ties its contents to the AuthPayload
    ''' setting; any failure is logged and rethrown, which makes OpenAsync fail.
    ''' </summary>
    Private Async Function CreateTokenCacheAsync(ByVal cache As ITokenCache) As Task
        Try
            ' Ask the helper to create the MSAL.Net cache.
            ' Everything else is I/O, and MsalCacheHelper manages this.
            Dim storageProperties = New StorageCreationPropertiesBuilder(CacheFilename, CacheDirectory).
            Build()

            Dim cacheHelper = Await MsalCacheHelper.CreateAsync(storageProperties)

            ' Let the helper do the app configuration.
            cacheHelper.RegisterCache(cache)

            ' The callbacks are set after registration: before each access the cache is loaded
            ' from AuthPayload, and after a change it is written back with the account name and
            ' identifier.
            cache.SetBeforeAccess(AddressOf TokenCache_SetBeforeAccess)
            cache.SetAfterAccess(AddressOf TokenCache_SetAfterAccess)
        Catch ex As Exception
            AppendException2(ex)
            Throw
        End Try
    End Function

End Class
End Namespace
