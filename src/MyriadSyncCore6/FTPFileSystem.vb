' Adapts an FTP or FTPS server, reached through FluentFTP's AsyncFtpClient, to the shared
' FileSystem abstraction used for playout backups. OpenAsync must run first: it parses the host
' setting into a server authority and a base folder, builds and configures the client, and marks
' the instance open. RunOperationAsync then rewrites each operation's relative source and
' destination under that base folder, dispatches on the operation type inside a retry loop, and
' brackets the work with PreOperation and PostOperation. WriteFile operations go through
' UploadFileAsync. The client, the base folder and the open flag are shared by all methods, and
' CloseAsync discards the client so a later OpenAsync starts fresh.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports FluentFTP
Imports FluentFTP.Exceptions
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.My.Resources
Imports GaldeLio.Localisation

Namespace MyriadSyncCore6
Public Class FTPFileSystem
    Inherits FileSystem
    Implements IFtpLogger

#Region "Enums"
    ''' <summary>
    ''' The Description attributes hold URI scheme prefixes; OpenAsync prepends the chosen value's
    ''' description to the host text so that the result can be parsed as a Uri.
    ''' </summary>
    Public Enum FtpProtocolEnum
        <Description("ftp://")> Ftp
        <Description("ftps://")> Ftps
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property FileSystemType As FileSystemTypeEnum = FileSystemTypeEnum.FTP

    Public Overrides ReadOnly Property Name As String = My.Resources.SyncResources.FTPServerText

    Public Overrides ReadOnly Property MustPrecreateDirectories As Boolean = False

    Public Overrides ReadOnly Property KeepConnected As Boolean = False

#End Region

#Region "Log Override for FluentFtp"
    ''' <summary>
    ''' Created only by OpenAsync, with its Logger set to this instance, and set to Nothing by
    ''' CloseAsync; every remote call goes through it, so connect and operation calls need OpenAsync
    ''' to have run.
    ''' </summary>
    Private WithEvents _ftpClient As AsyncFtpClient

#End Region

#Region "Instance Variables"
    Private _backupSettings As PlayoutBackupSettings
    ''' <summary>
    ''' The authority part of the parsed host setting, passed to the client as its host name.
    ''' </summary>
    Private _ftpServerRootPath As String
    ''' <summary>
    ''' The base folder that every operation path is placed under, normalised by OpenAsync to begin
    ''' and end with "/" so that RunOperationAsync can append relative paths directly.
    ''' </summary>
    Private _ftpServerFolderPath As String

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Captures the dispatcher of the creating thread; settings are left unset until OpenAsync
    ''' supplies them.
    ''' </summary>
    Public Sub New()
        Me.Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
    End Sub

    ''' <summary>
    ''' Settings given here are replaced by whatever OpenAsync receives later.
    ''' </summary>
    Public Sub New(settings As FTPFileSystemSettings)
        Me.Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Me._settings = settings

    End Sub
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Returns the stored settings already typed as FTP settings; OpenAsync reads them through this
    ''' after its cast succeeds.
    ''' </summary>
    Public Function GetSettings() As FTPFileSystemSettings
        Return Me._settings
    End Function

    ''' <summary>
    ''' Receives the client's log entries, because OpenAsync sets the client's Logger to this
    ''' instance; entries are written only while debugging is enabled, prefixed with their severity,
    ''' and any attached exception is appended after the message.
    ''' </summary>
    Public Sub Log(ByVal entry As FtpLogEntry) Implements IFtpLogger.Log
        If ___BRDebug.DebugEnabled = True Then
            ___BRDebug.Append2(DebugMode.Custom5, String.Format("{0}: {1}", entry.Severity, entry.Message))
            If entry.Exception IsNot Nothing Then
                ___BRDebug.AppendException2(entry.Exception)
            End If
        End If
    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' A connection that answers IsStillConnected within 5000 ms is reused. Otherwise Connect is
    ''' called on the client built by OpenAsync, so OpenAsync must have run first. Only a new
    ''' connection moves the status to RunningConnected.
    ''' </summary>
    Public Overrides Async Function ConnectAsync() As Task
        If Me._ftpClient IsNot Nothing AndAlso Await Me._ftpClient.IsStillConnected(5000) Then
            Me.Settings.IsAuthenticated = True
        Else
            Await Me._ftpClient.Connect()
            Me.Settings.IsAuthenticated = True
            Me.ConnectedStatus = ConnectedStatusEnum.RunningConnected
        End If
    End Function

    ''' <summary>
    ''' Does nothing when there is no client. After disconnecting, the status drops back to Running,
    ''' the same state OpenAsync sets.
    ''' </summary>
    Public Overrides Async Function DisconnectAsync() As Task
        If Me._ftpClient IsNot Nothing Then
            Await Me._ftpClient.Disconnect()
            Me.ConnectedStatus = ConnectedStatusEnum.Running
        End If
    End Function

    ''' <summary>
    ''' Only builds and configures the client and derives the paths; no connection is opened here,
    ''' yet settings are marked authenticated and the status set to Running. Failures surface as
    ''' exceptions (null settings, wrong settings type, or a host that Uri cannot parse), so a
    ''' returned result is always true.
    ''' </summary>
    Public Overrides Async Function OpenAsync(ByVal settings As FileSystemSettings, ByVal backupSettings As PlayoutBackupSettings) As Task(Of BooleanResult)
        If settings Is Nothing Then
            Throw New ArgumentNullException(NameOf(settings))
        End If

        ' Reopening first closes the current client so that it is disconnected and dropped before
        ' a new one replaces it.
        If Me._isOpen Then
            Await Me.CloseAsync()
        End If

        ' TryCast yields Nothing for any other settings type, which the next check turns into an
        ' exception.
        Me._settings = TryCast(settings, FTPFileSystemSettings)

        If Me._settings Is Nothing Then
            Throw New InvalidCastException(BackupResources.SettingsAreOfTheWrongTypeErrorText)
        End If

        Me._backupSettings = backupSettings

        Dim ftpSettings As FTPFileSystemSettings = Me.GetSettings()
        Dim serverUri As New Uri(EnumFunctions.EnumDescription(ftpSettings.FtpProtocol) & ftpSettings.Host)

        Me._ftpServerRootPath = serverUri.Authority
        Me._ftpServerFolderPath = Uri.UnescapeDataString(serverUri.PathAndQuery)

        ' Credentials are passed only when RequireCredentials is set; in both branches the port
        ' comes from the Port setting and the client's log goes to Log.
        If ftpSettings.RequireCredentials Then
            Me._ftpClient = New AsyncFtpClient(Me._ftpServerRootPath, New NetworkCredential(ftpSettings.Username, ftpSettings.Password), ftpSettings.Port, Nothing, Nothing) With {.Logger = Me}
        Else
            Me._ftpClient = New AsyncFtpClient(Me._ftpServerRootPath, ftpSettings.Port, Nothing, Nothing) With {.Logger = Me}
        End If

        ' PassiveMode selects PASVEX, otherwise plain PASV; no active data connection type is set
        ' here.
        If ftpSettings.PassiveMode Then
            Me._ftpClient.Config.DataConnectionType = FtpDataConnectionType.PASVEX
        Else
            Me._ftpClient.Config.DataConnectionType = FtpDataConnectionType.PASV
        End If

        ' Server times are read as UTC so listing dates line up with the LastWriteTimeUtc values
        ' set elsewhere in this class.
        Me._ftpClient.Config.TimeConversion = FtpDate.UTC
        Me._ftpClient.Config.ValidateAnyCertificate = False

        ' Only the Ftps protocol turns on encryption.
        If ftpSettings.FtpProtocol = FtpProtocolEnum.Ftps Then
            Me._ftpClient.Config.EncryptionMode = FtpEncryptionMode.Auto
        Else
            Me._ftpClient.Config.EncryptionMode = FtpEncryptionMode.None
        End If

        ' A folder path without a leading "/" is replaced by the server root.
        If Not Me._ftpServerFolderPath.StartsWith("/") Then
            Me._ftpServerFolderPath = "/"
        End If

        ' Any path other than the bare root compares greater than "/", so "/My Backups" becomes
        ' "/My Backups/" while "/" stays as it is.
        If Me._ftpServerFolderPath > "/" AndAlso Not Me._ftpServerFolderPath.EndsWith("/") Then
            Me._ftpServerFolderPath &= "/"
        End If

        Me.Settings.IsAuthenticated = True
        Me.ConnectedStatus = ConnectedStatusEnum.Running
        Me._isOpen = True

        Return BooleanResult.TrueResult()
    End Function

    ''' <summary>
    ''' Calling this when not open does nothing; once open, it disconnects, drops the client and
    ''' clears the open flag, so OpenAsync is needed again before further work.
    ''' </summary>
    Public Overrides Async Function CloseAsync() As Task(Of BooleanResult)
        If Me._isOpen Then
            Await Me.DisconnectAsync()
            Me._ftpClient = Nothing
            Me._isOpen = False
        End If

        Return BooleanResult.TrueResult()
    End Function


    ''' <summary>
    ''' Same effect as CloseAsync; nothing happens if already closed.
    ''' </summary>
    Public Overrides Async Function ShutdownAsync() As Task
        If Me._isOpen Then
            Await Me.CloseAsync()
        End If
    End Function


    ''' <summary>
    ''' No check is made against the server; the call completes at once.
    ''' </summary>
    Public Overrides Async Function VerifyAccessAsync() As Task
        Await Task.CompletedTask
    End Function

    Public Overrides Async Function GetStorageAvailableAsync() As Task(Of ObjectResult(Of ULong))
        ' Cannot find a way to get the disk space on an FTP server - so return the maximum value.
        Await Task.CompletedTask
        Return New ObjectResult(Of ULong)(ULong.MaxValue)
    End Function

    ''' <summary>
    ''' Looks up the item's path with "/" prefixed when missing. The base folder that
    ''' RunOperationAsync adds is not applied. The server's description is stored in item.Entity,
    ''' and its absence gives a false result. An exception clears Entity and is returned inside a
    ''' false result instead of being thrown.
    ''' </summary>
    Public Overrides Async Function GetItemLastModifiedUtcAsync(item As FileSystemItem) As Task(Of BooleanResult)
        ' Resets entity based on current path.
        ' Clears modified if does not exist.
        Dim exists As Boolean

        Try
            Dim pathText As String = item.Path

            ' FTP requires absolute paths
            If Not pathText.StartsWith("/"c) Then
                pathText = "/" & pathText
            End If

            ' Nothing here means the server could not describe the path, which is reported as not
            ' existing.
            Dim result As FtpListItem = Await _ftpClient.GetObjectInfo(pathText)

            exists = (result IsNot Nothing)

            ' Store modified entity.
            item.Entity = result

            Return If(exists, BooleanResult.TrueResult(), BooleanResult.FalseResult())

        Catch ex As Exception
            item.Entity = Nothing
            Return New BooleanResult(False, ex)

        End Try
    End Function


    ''' <summary>
    ''' Returns the same operation object, or Nothing when given Nothing, in which case no work is
    ''' done. Each pass of the loop runs one attempt and leaves its outcome in Result. OK or
    ''' Cancelled ends the loop. Errored is retried while attempts remain. PostOperation runs once
    ''' after the loop, whatever the outcome.
    ''' </summary>
    Public Overrides Async Function RunOperationAsync(ByVal operation As FileSystemOperation) As Task(Of FileSystemOperation)
        ' Copy reference to operation to ensure reference remains for UI thread.
        Dim operationReference = operation

        If operationReference Is Nothing = False Then
            ___BRDebug.EnterMethod2(DebugMode.Custom5, String.Format("Operation: {0}", operationReference.OperationType))

            Dim operationTimer As Stopwatch = Stopwatch.StartNew()

            Me.PreOperation(operationReference)
            ' Operations without a cancellation source get the default token, which never signals
            ' cancellation.
            Dim cancelToken As CancellationToken = If(operationReference.CancelTokenSource Is Nothing, Nothing, operationReference.CancelTokenSource.Token)
            ' Empty strings stand in for a missing source or destination so Path.Combine never
            ' receives Nothing.
            Dim sourcePath As String = Path.Combine(If(operationReference.Source?.Path, ""), If(operationReference.Source?.Name, ""))
            Dim destPath As String = Path.Combine(If(operationReference.Destination?.Path, ""), If(operationReference.Destination?.Name, ""))

            ' FTP requires absolute paths
            sourcePath = sourcePath.Replace("\", "/")

            ' Example: base "/backups/", source path "sub\dir" and name "a.zip" give
            ' "sub\dir\a.zip", then "sub/dir/a.zip", then "/backups/sub/dir/a.zip". The leading
            ' "/" is stripped because the base folder already ends with one.
            If sourcePath.StartsWith("/"c) Then
                sourcePath = sourcePath.Substring(1)
            End If

            sourcePath = Me._ftpServerFolderPath & sourcePath

            destPath = destPath.Replace("\", "/")

            If destPath.StartsWith("/"c) Then
                destPath = destPath.Substring(1)
            End If

            ' Built the same way as the source path, under the same base folder.
            destPath = Me._ftpServerFolderPath & destPath

            ___BRDebug.Append2(DebugMode.Custom5, String.Format("Source: {0}", sourcePath))
            ___BRDebug.Append2(DebugMode.Custom5, String.Format("Dest: {0}", destPath))

            ' Guarantees one attempt even when OperationAttemptCount is zero or negative.
            Dim maxAttempt As Integer = Math.Max(Me.Settings.OperationAttemptCount, 1)

            For attempt As Integer = 1 To maxAttempt
                Select Case operationReference.OperationType
                    ' The working directory is set to the source path before the directory is
                    ' created at the absolute destination path. A false return from
                    ' CreateDirectory is recorded as an error.
                    Case FileSystemOperation.OperationTypeEnum.CreateFolder
                        Me.IncrementWriteRequests()

                        Try
                            Await Me._ftpClient.SetWorkingDirectory(sourcePath)

                            Dim result As Boolean = Await Me._ftpClient.CreateDirectory(destPath, cancelToken)

                            If result = False Then
                                operationReference.ErrorInfo.Exception = New Exception(String.Format(GeneralResources.FailedToCreateDirectoryValueText, destPath))
                                operationReference.Result = FileSystemOperation.ResultEnum.Errored
                            Else
                                ' The result item takes its name from the destination and its time
                                ' from the local UTC clock, because no server time is read back.
                                Dim resultItem As New FileSystemItem(operationReference.Destination.Name)

                                resultItem.Path = destPath
                                resultItem.IsFolder = True
                                resultItem.Entity = Nothing
                                resultItem.LastWriteTimeUtc = Date.UtcNow

                                operationReference.ResultItems.Add(resultItem)
                            End If

                        Catch ex As FtpAuthenticationException
                            operationReference.ErrorInfo.IsAuth = True
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As TaskCanceledException
                            ' TaskCanceledException derives from OperationCanceledException, so
                            ' this clause must come first for the operation to be marked
                            ' Cancelled; in this case other cancellations leave Result unchanged.
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As OperationCanceledException
                            ' Operation was cancelled during processing, but may have completed anyway.

                        Catch ex As Exception
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        End Try


                    ' The item is looked up first, so a missing item is not an error and leaves
                    ' DidSomething false. Only a found item is deleted, by file or directory call
                    ' according to the operation type.
                    Case FileSystemOperation.OperationTypeEnum.DeleteFolder, FileSystemOperation.OperationTypeEnum.DeleteFile
                        ' Operation will cause reasons to write to file system.
                        Me.IncrementWriteRequests()

                        Me.IsBusy = True

                        Try
                            Dim entity As FtpListItem = Await Me._ftpClient.GetObjectInfo(sourcePath, False, cancelToken)

                            If entity IsNot Nothing Then
                                If operationReference.OperationType = FileSystemOperation.OperationTypeEnum.DeleteFile Then
                                    Await Me._ftpClient.DeleteFile(sourcePath, cancelToken)
                                Else
                                    Await Me._ftpClient.DeleteDirectory(sourcePath, cancelToken)
                                End If

                                ' The message is stamped with local time, not UTC.
                                Me.LastOperationDescription = String.Format(BackupResources.NowValueDeletedText, Now(), operationReference.Source.Name)
                                operationReference.DidSomething = True
                            End If

                        Catch ex As FtpAuthenticationException
                            operationReference.ErrorInfo.IsAuth = True
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As TaskCanceledException
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As OperationCanceledException
                            ' Operation was cancelled during processing, but may have completed anyway.
                            Exit Select

                        Catch ex As FtpCommandException When ex.CompletionCode = 550
                            ' Cannot find the directory/file.  Therefore we assume it has been deleted

                        Catch ex As FtpCommandException When ex.CompletionCode = 530
                            ' Not authenticated()
                            operationReference.ErrorInfo.IsAuth = True
                            ' Reply code 530 is treated like an authentication failure so that the
                            ' auth flag is raised.
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As Exception
                            operationReference.ErrorInfo.Exception = ex
                            ' The server's last reply code and message are added to the
                            ' information text. If the client is gone, the ?. chain yields Nothing
                            ' for both values.
                            operationReference.InformationText = String.Format(GeneralResources.FailedCodeMessageText, Me._ftpClient?.LastReply.Code, Me._ftpClient?.LastReply.ErrorMessage)
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        End Try

                    ' A missing file leaves ResultItems empty and Result unchanged, so it is not
                    ' an error. A found object yields one item with its size and modified time.
                    Case FileSystemOperation.OperationTypeEnum.GetFile
                        ' Get file just returns the item if it exists in the file system.
                        Me.IncrementReadRequests()

                        Try
                            Dim result As FtpListItem = Nothing

                            ' Passing True asks the client for the modified date as well, which
                            ' fills LastWriteTimeUtc below.
                            result = Await Me._ftpClient.GetObjectInfo(sourcePath, True, cancelToken)

                            If result IsNot Nothing Then
                                Dim resultItem As New FileSystemItem

                                resultItem.IsDeleted = False
                                resultItem.IsFile = (result.Type = FtpObjectType.File)
                                resultItem.Name = result.Name
                                resultItem.Path = sourcePath
                                resultItem.Entity = result
                                resultItem.Size = result.Size
                                resultItem.LastWriteTimeUtc = result.Modified

                                operationReference.ResultItems.Add(resultItem)
                            End If

                        Catch ex As FtpAuthenticationException
                            operationReference.ErrorInfo.IsAuth = True
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As TaskCanceledException
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As OperationCanceledException
                            ' Operation was cancelled during processing, but may have completed anyway.
                            Exit Select

                        Catch ex As Exception
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        End Try


                    ' Only the object at the source path itself is described; its children are not
                    ' listed.
                    Case FileSystemOperation.OperationTypeEnum.GetFolder
                        ' Get just returns all the files in the folder.
                        Me.IncrementReadRequests()

                        Try
                            Dim result As FtpListItem = Nothing

                            ' NB: ListDirectory does not list .zip files for some peculiar reason - So use GetObjectInfo instead.
                            Await Me._ftpClient.SetWorkingDirectory("")
                            result = Await Me._ftpClient.GetObjectInfo(sourcePath, True, cancelToken)

                            If result IsNot Nothing Then
                                Dim resultItem As New FileSystemItem
                                resultItem.IsDeleted = (result Is Nothing)
                                resultItem.IsFolder = (result.Type = FtpObjectType.Directory)
                                resultItem.Name = result.Name
                                resultItem.Path = sourcePath
                                resultItem.Entity = result
                                resultItem.LastWriteTimeUtc = result.Modified

                                operationReference.ResultItems.Add(resultItem)
                            End If

                        Catch ex As FtpAuthenticationException
                            operationReference.ErrorInfo.IsAuth = True
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As TaskCanceledException
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As OperationCanceledException
                            ' Operation was cancelled during processing, but may have completed anyway.
                            Exit Select

                        Catch ex As Exception
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        End Try


                    ' The listing asks for modify dates, and only entries that are files ending in
                    ' ".zip" (any case) become result items. Directories and other files are
                    ' dropped.
                    Case FileSystemOperation.OperationTypeEnum.ListFolder
                        ' List Folder Directory just returns all the files in the folder.
                        Me.IncrementReadRequests()

                        Dim ftpResults As FtpListItem() = Nothing

                        Try
                            ' On any failure ftpResults stays Nothing, so ResultItems is left as
                            ' it was.
                            ftpResults = Await Me._ftpClient.GetListing(sourcePath, FtpListOption.Modify, cancelToken)
                        Catch ex As FtpAuthenticationException
                            operationReference.ErrorInfo.IsAuth = True
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As TaskCanceledException
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As OperationCanceledException
                            ' A cancelled listing is incomplete, so it is not reported as a folder.
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As Exception
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        End Try

                        If ftpResults IsNot Nothing Then
                            ' ResultItems is replaced, not appended to; the capacity is the full
                            ' listing count even though filtering may keep fewer items.
                            operationReference.ResultItems = New List(Of FileSystemItem)(ftpResults.Count)

                            For Each result In ftpResults.Where(Function(it) it.Type = FtpObjectType.File AndAlso it.Name.EndsWith(".zip", StringComparison.InvariantCultureIgnoreCase))
                                ' Each item's time is passed through RoundUpToSecond before it is
                                ' stored.
                                Dim resultItem As New FileSystemItem(result.Name, result, True, False, False, RoundUpToSecond(result.Modified))
                                operationReference.ResultItems.Add(resultItem)
                            Next
                        End If

                    ' Downloads the whole remote file into the destination's EntityStream,
                    ' reporting progress through a wrapper stream. When the remote object cannot
                    ' be found, reading its Size throws, and the general catch records the
                    ' operation as Errored.
                    Case FileSystemOperation.OperationTypeEnum.ReadFileContent
                        ' Read file reads from the FTP server and stores the data in a stream
                        Me.IncrementReadRequests()

                        Me.HasProgress = True

                        Dim sourceEntity As FtpListItem
                        Dim resultStream As ReadWriteProgressStream
                        Dim downloadProgressHandler As ReadWriteProgressStream.WriteProgressEventHandler

                        Dim remotePath As String

                        resultStream = Nothing
                        downloadProgressHandler = Nothing

                        If operationReference.Progress IsNot Nothing Then
                            downloadProgressHandler = Sub(sender As Object, e As ProgressChangedEventArgs)
                                                          ' Runs on each WriteProgress event of the wrapper
                                                          ' and updates both the percentage and the caption
                                                          ' shown to the user.
                                                          operationReference.Progress.CurrentActionProgress = e.ProgressPercentage
                                                          operationReference.Progress.CurrentActionCaption = String.Format(GeneralResources.DownloadingPercentageEllipsisText, e.ProgressPercentage)
                                                      End Sub
                        End If

                        Try
                            ' A retry writes from the start of the destination, over what the
                            ' failed attempt wrote.
                            If attempt > 1 Then operationReference.Destination.EntityStream.Seek(0, SeekOrigin.Begin)
                            ' remotePath is normally the same as sourcePath.
                            remotePath = sourcePath


                            If Not sourcePath.StartsWith("/"c) Then
                                remotePath = "/" & remotePath
                            End If

                            sourceEntity = Await Me._ftpClient.GetObjectInfo(remotePath, False, cancelToken)

                            ' The destination is wrapped so that writes raise WriteProgress. The
                            ' remote size is passed to the wrapper as well.
                            Using progressStream As New ReadWriteProgressStream(operationReference.Destination.EntityStream, True, sourceEntity.Size)
                                resultStream = progressStream

                                If operationReference.Progress IsNot Nothing Then
                                    AddHandler progressStream.WriteProgress, downloadProgressHandler
                                End If

                                ' Offset 0 downloads the file from its first byte.
                                Await Me._ftpClient.DownloadStream(progressStream, remotePath, 0, Nothing, cancelToken)
                            End Using

                        Catch ex As FtpAuthenticationException
                            operationReference.ErrorInfo.IsAuth = True
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Catch ex As TaskCanceledException
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As OperationCanceledException
                            ' A cancelled download is partial, so it is not reported as done.
                            operationReference.Result = FileSystemOperation.ResultEnum.Cancelled

                        Catch ex As Exception
                            operationReference.ErrorInfo.Exception = ex
                            operationReference.Result = FileSystemOperation.ResultEnum.Errored

                        Finally
                            ' The handler is removed even when the attempt failed, so a retry does
                            ' not attach a second one to a new wrapper.
                            If resultStream IsNot Nothing Then
                                RemoveHandler resultStream.WriteProgress, downloadProgressHandler
                            End If
                            ' The destination stream is disposed once no retry follows, whatever the
                            ' outcome, so callers must not use it afterwards.
                            If operationReference.Result <> FileSystemOperation.ResultEnum.Errored OrElse attempt >= Me.Settings.OperationAttemptCount Then operationReference.Destination.EntityStream?.Dispose()

                        End Try


                    ' Uses the local source path without the server base folder, together with the
                    ' absolute server destination path, and leaves the outcome in Result for the
                    ' retry logic.
                    Case FileSystemOperation.OperationTypeEnum.WriteFile
                        Me.IncrementWriteRequests()
                        Me.HasProgress = True
                        operationReference.InformationText = String.Format(BackupResources.BackingUpValueText, operationReference.Source.Name)
                        operationReference.IsActive = True

                        ' The source is a local file, so its own path goes up, not the server path.
                        Await Me.UploadFileAsync(operationReference, Path.Combine(If(operationReference.Source?.Path, ""), If(operationReference.Source?.Name, "")), destPath)


                End Select

                ' Counts every attempt, including the final failed one.
                operationReference.AttemptCount += 1

                Select Case operationReference.Result
                    Case FileSystemOperation.ResultEnum.Cancelled, FileSystemOperation.ResultEnum.OK
                        ' Cancelled.  Leave so that the task can continue to cancel deal with cancelled tasks.
                        Exit For
                    Case Else
                        ' Example: with OperationAttemptCount 3 and every attempt failing,
                        ' attempts 1 and 2 call BeginRetryAsync and reset the state, while attempt
                        ' 3 keeps Errored and the loop ends. With a count of 0 one attempt still
                        ' runs and is never retried, since attempt is never below 0.
                        If attempt < Me.Settings.OperationAttemptCount AndAlso operationReference.Result = FileSystemOperation.ResultEnum.Errored Then
                            ' Reset the resource semaphore.
                            Await Me.BeginRetryAsync(attempt, operationReference)

                            ' BeginRetryAsync can itself mark the operation Cancelled, which stops
                            ' retrying.
                            If operationReference.Result = FileSystemOperation.ResultEnum.Cancelled Then
                                Exit For
                            End If

                            ' Ready to retry.
                            operationReference.ErrorInfo = New FileSystem.FileSystemErrorInfo
                            ' Clearing the error and resetting Result to OK gives the next attempt
                            ' a clean start; a later case only has to set Errored or Cancelled.
                            operationReference.Result = FileSystemOperation.ResultEnum.OK
                        End If
                End Select
            Next

            ' Work out whether we can retry or should return an error.
            Me.PostOperation(operationReference)

            ' Used only in the debug exit message.
            Dim elapsedTime = operationTimer.Elapsed

            ___BRDebug.ExitMethod2(DebugMode.Custom5, String.Format("{0} {1} Elapsed: {2}ms", operationReference.OperationType, operationReference.Source?.Name, elapsedTime.TotalMilliseconds))
        End If

        Return operationReference
    End Function

    ''' <summary>
    ''' Uploads from the caller's EntityStream when one is set, rewound to the start, or else from
    ''' the file at sourcePath. After a successful upload, the remote modified time is set to the
    ''' source's LastWriteTimeUtc and a result item is added. Every outcome is recorded in the
    ''' operation's Result and ErrorInfo instead of being thrown.
    ''' </summary>
    Public Async Function UploadFileAsync(operation As FileSystemOperation, sourcePath As String, destPath As String) As Task

        ___BRDebug.EnterMethod2(DebugMode.Custom5, "")

        Dim source As Stream = Nothing
        Dim resultStream As ReadWriteProgressStream = Nothing
        ' Without a cancellation source the default token is used, and it never signals.
        Dim cancelToken As CancellationToken = If(operation.CancelTokenSource Is Nothing, Nothing, operation.CancelTokenSource.Token)

        ' Updates the progress whenever the stream reports progress changes
        Dim reportProgress = Sub(sender As Object, e As ProgressChangedEventArgs)
                                 ' Attached below only when Progress is set, so this handler never
                                 ' runs with Progress as Nothing.
                                 operation.Progress.CurrentActionProgress = e.ProgressPercentage
                             End Sub

        Try
            Dim remoteEntity As FtpListItem

            ' Cast source stream to file stream
            If operation.Source.EntityStream IsNot Nothing Then
                source = operation.Source.EntityStream
                ' A stream that is reused by a retry is rewound here, so each attempt uploads from
                ' the first byte.
                source.Seek(0, SeekOrigin.Begin)
            Else
                ' FileShare.None keeps other writers and readers out of the file while it is being
                ' uploaded.
                source = New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.None)
            End If


            Using progressStream As New ReadWriteProgressStream(source)
                resultStream = progressStream

                If operation.Progress IsNot Nothing Then
                    AddHandler progressStream.ReadProgress, reportProgress
                End If

                ' With no client the method returns early; the Finally block still runs and Result
                ' stays unchanged.
                If Me._ftpClient Is Nothing Then
                    Return
                End If

                ' An existing remote file is overwritten, and True asks the client to create
                ' missing remote folders along destPath.
                Dim ftpResult As FtpStatus = Await Me._ftpClient.UploadStream(progressStream, destPath, FtpRemoteExists.Overwrite, True, , cancelToken)

                ' A cancellation requested by the time the upload returns counts as cancelled even
                ' if the transfer finished; the thrown exception lands in the
                ' OperationCanceledException clause.
                If cancelToken.IsCancellationRequested Then
                    Throw New OperationCanceledException
                ElseIf ftpResult <> FtpStatus.Success Then
                    operation.ErrorInfo.Exception = New Exception(GeneralResources.UploadFailedText)
                    operation.Result = FileSystemOperation.ResultEnum.Errored

                Else
                    ' Ensure modified date carries over.
                    remoteEntity = Await Me._ftpClient.GetObjectInfo("/" & destPath, True, cancelToken)

                    If remoteEntity Is Nothing Then
                        ' A successful upload whose object cannot be read back is still recorded
                        ' as Errored, so the retry loop may upload it again.
                        operation.ErrorInfo.Exception = New Exception(String.Format(BackupResources.FailedToReadObjectInfoForValueErrorText, destPath))
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Else

                        ' Copying the source's time onto the remote file makes the remote modified
                        ' date match the local file instead of the upload time.
                        Await Me._ftpClient.SetModifiedTime("/" & destPath, operation.Source.LastWriteTimeUtc)

                        ' Create a result item
                        Dim resultItem As New FileSystemItem(remoteEntity.Name)

                        resultItem.Path = destPath
                        resultItem.IsFile = remoteEntity.Type = FtpObjectType.File
                        resultItem.Entity = remoteEntity
                        ' The item's time is the source time that was just written to the server,
                        ' not a value read back from it.
                        resultItem.LastWriteTimeUtc = operation.Source.LastWriteTimeUtc

                        ' Add to result list.
                        operation.ResultItems.Add(resultItem)
                        operation.DidSomething = True
                    End If
                End If
            End Using

        Catch ex As FtpAuthenticationException
            operation.ErrorInfo.IsAuth = True
            operation.ErrorInfo.Exception = ex
            operation.Result = FileSystemOperation.ResultEnum.Errored

        Catch ex As TaskCanceledException
            operation.Result = FileSystemOperation.ResultEnum.Cancelled

        Catch ex As OperationCanceledException
            ' Operation was cancelled during processing, but may have completed anyway.
            operation.Result = FileSystemOperation.ResultEnum.Cancelled

        Catch ex As Exception
            ' The exception is written to the debug log. Only one level is unwrapped: the inner
            ' exception, when present, is stored in place of the wrapper.
            ___BRDebug.AppendException2(ex)
            If ex.InnerException Is Nothing Then
                operation.ErrorInfo.Exception = ex
            Else
                operation.ErrorInfo.Exception = ex.InnerException
            End If
            operation.Result = FileSystemOperation.ResultEnum.Errored

        Finally
            ' The progress handler is removed and the wrapper disposed on every path, including
            ' the early return when there is no client.
            If resultStream IsNot Nothing Then
                RemoveHandler resultStream.ReadProgress, reportProgress
                resultStream.Dispose()
            End If
            ' A file opened here is closed again. A caller's stream stays open.
            If operation.Source.EntityStream Is Nothing Then source?.Dispose()

            ' Logs the final Result so that every exit path, early returns included, is traced.
            ___BRDebug.ExitMethod2(DebugMode.Custom5, operation.Result.ToString)

        End Try

    End Function

#End Region

End Class
End Namespace
