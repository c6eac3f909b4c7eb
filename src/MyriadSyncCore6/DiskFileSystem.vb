' Implements a file system over a local or network folder rooted at the Path of its
' DiskFileSystemSettings, and builds every item location by joining that root with an item's Path
' and Name. OpenAsync and VerifyAccessAsync check the root, create it when it is missing, and
' update the authentication and connection flags. ConnectAsync, DisconnectAsync and CloseAsync
' only change status. RunOperationAsync handles one FileSystemOperation at a time, between
' PreOperation and PostOperation. It records failures on the operation itself and repeats errored
' attempts up to the configured count. Only the stream copies actually await anything; the other
' async members complete synchronously.
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadSyncCore6
''' <summary>
''' Represents a file system running locally or on network drives.
''' </summary>
Public Class DiskFileSystem
    Inherits FileSystem

    ''' <summary>
    ''' The <see cref="FileSystem"/> type enumeration value.
    ''' </summary>
    Private _FileSystemType As FileSystemTypeEnum = FileSystemTypeEnum.Disk
    ''' <summary>
    ''' The short name by which this file system is generically accessed.
    ''' </summary>
    Private _Name As String = My.Resources.SyncResources.FolderText
    ''' <summary>
    ''' Whether to pre-create directories on this file system.
    ''' </summary>
    Private _MustPrecreateDirectories As Boolean = True
    ''' <summary>
    ''' Whether this file system stays connected while active.
    ''' </summary>
    Private _KeepConnected As Boolean = True

    ''' <summary>
    ''' The <see cref="FileSystem"/> type enumeration value.
    ''' </summary>
    Public Overrides ReadOnly Property FileSystemType As FileSystemTypeEnum
        Get
            ' The value is fixed at Disk by the field initializer and nothing in this class
            ' reassigns it.
            Return _FileSystemType
        End Get
    End Property

    ''' <summary>
    ''' The short name by which this file system is generically accessed.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Whether this file system requires pre-creating of directories before file operations.
    ''' </summary>
    Public Overrides ReadOnly Property MustPrecreateDirectories As Boolean
        Get
            ' Both this flag and KeepConnected are set to True at declaration and never changed
            ' here, so a disk file system always asks for directories to be pre-created and stays
            ' connected.
            Return _MustPrecreateDirectories
        End Get
    End Property

    ''' <summary>
    ''' Whether this file system stays connected while active.
    ''' </summary>
    Public Overrides ReadOnly Property KeepConnected As Boolean
        Get
            Return _KeepConnected
        End Get
    End Property

    ''' <summary>
    ''' Create a new instance of the <see cref="DiskFileSystem"/> class.
    ''' </summary>
    Public Sub New()
        ' Adds no state beyond the field initializers; the settings read by GetSettings are held
        ' in the inherited _settings field.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the latest type-specific settings.
    ''' </summary>
    ''' <returns>A <see cref="DiskFileSystemSettings"/> instance.</returns>
    Public Function [GetSettings]() As DiskFileSystemSettings
        ' Every path this class touches starts from the Path of this settings object, so changing
        ' it re-roots all later operations.
        Return _settings
    End Function

    ''' <summary>
    ''' <para>Return the approximate amount of available storage in the current <see cref="FileSystem"/>.</para>
    ''' </summary>
    ''' <returns>
    ''' <para>If successful, an <see cref="ObjectResult(Of UInt64)"/> where 
    ''' <see cref="ObjectResult(Of UInt64).Value"/> expresses the number of bytes available.</para>
    ''' <para>Otherwise, an <see cref="ObjectResult(Of UInt64)"/> where
    ''' <see cref="ObjectResult(Of UInt64).Value"/> is <see cref="UInt64.MaxValue"/>.</para>
    ''' </returns>
    Public Overrides Function GetStorageAvailableAsync() As Task(Of ObjectResult(Of ULong))
        ' The drive is found from the root of the settings path. For example, a path under
        ' D:\Media resolves to the D:\ drive, and a UNC path resolves to its share root.
        Dim setting As DiskFileSystemSettings = GetSettings()
        Dim di As New DirectoryInfo(setting.Path)

        Try
            ' DriveInfo reports free space for the whole volume, not for the folder. On volumes
            ' with per-user quotas, AvailableFreeSpace is the amount left to the current user.
            Dim dni As New DriveInfo(di.Root.FullName)
            Return Task.FromResult(New ObjectResult(Of ULong)(CULng(dni.AvailableFreeSpace)))
        Catch ex As Exception
            ' Any failure reports unlimited space rather than an error, so a caller comparing
            ' sizes against this value will not block a copy just because the drive could not be
            ' queried.
            Return Task.FromResult(New ObjectResult(Of ULong)(UInt64.MaxValue))
        End Try

    End Function

    ''' <summary>
    ''' Asynchronously retrieves and updates the last modified date time of the specified 
    ''' <see cref="FileSystemItem"/> in the current <see cref="FileSystem"/>.  
    ''' </summary>
    ''' <param name="item">The <see cref="FileSystemItem"/> to check.  Must not be 
    ''' <see langword="null"/>.</param>
    ''' <returns>A <see cref="BooleanResult"/> which returns
    ''' <see langword="True"/> if successful or <see langword="false"/> if not.  If 
    ''' <see langword="false"/>, <see cref="BooleanResult.ErrorInfo"/> will indicate the error.</returns>
    Public Overrides Function GetItemLastModifiedUtcAsync(item As FileSystemItem) As Task(Of BooleanResult)
        ' Path.Combine discards earlier parts when a later part is rooted, so an item whose Path
        ' is absolute is looked up there rather than under the settings root. A Nothing Path is
        ' treated as the root itself.
        Dim pth As String = IO.Path.Combine(GetSettings().Path, If(item.Path, ""), item.Name)

        Try

            Dim fi As New IO.FileInfo(pth)
            ' A missing file is not an error. The item keeps its previous LastWriteTimeUtc and the
            ' method still reports success.
            If fi.Exists Then
                item.LastWriteTimeUtc = fi.LastWriteTimeUtc
            End If

            Return Task.FromResult(BooleanResult.TrueResult)
        Catch ex As Exception
            ' Failures such as an invalid path or denied access come back as a False result
            ' carrying the exception, instead of being thrown.
            Return Task.FromResult(New BooleanResult(False, ex))
        End Try

    End Function

    ''' <summary>
    ''' Performs any actions required to connect to the current <see cref="FileSystem"/>.
    ''' </summary>
    Public Overrides Async Function ConnectAsync() As Task
        Await Task.CompletedTask

        ' No real connection is needed for a disk path; only the status reported to the shared
        ' base class changes.
        ConnectedStatus = ConnectedStatusEnum.RunningConnected

    End Function

    ''' <summary>
    ''' Performs any actions required to disconnect from the current <see cref="FileSystem"/>.
    ''' </summary>
    Public Overrides Async Function DisconnectAsync() As Task
        Await Task.CompletedTask

        ConnectedStatus = ConnectedStatusEnum.Disconnected

    End Function
    ''' <summary>
    ''' <para>Asynchronously opens the <see cref="FileSystem"/>, creating its root directory if required.</para>
    ''' </summary>
    ''' <param name="settings">The general settings of the <see cref="FileSystem"/>.</param>
    ''' <param name="backupSettings">The type-specific backup settings of the 
    ''' <see cref="FileSystem"/>.</param>
    ''' <returns>A <see cref="BooleanResult"/> which returns
    ''' <see langword="True"/> if successful or <see langword="false"/> if not.  If 
    ''' <see langword="false"/>, <see cref="BooleanResult.ErrorInfo"/> will indicate the error.</returns>
    Public Overrides Async Function OpenAsync(settings As FileSystemSettings, backupSettings As PlayoutBackupSettings) As Task(Of BooleanResult)
        Await Task.CompletedTask

        ' When the root is not valid, the code tries to create it. Success opens the file system
        ' as if the folder had already existed.
        Select Case CheckDirectoryIsValid(GetSettings().Path, True)
            Case CheckDirectoryResultsEnum.Valid
                _isOpen = True
            Case Else
                If Not String.IsNullOrWhiteSpace(GetSettings().Path) Then
                    Try
                        Directory.CreateDirectory(GetSettings().Path)
                        _isOpen = True
                    Catch ex As Exception
                        ' Authentication and status are cleared before throwing, so callers that
                        ' catch the exception see the file system as disconnected and
                        ' unauthenticated.
                        Me.Settings.IsAuthenticated = False
                        ConnectedStatus = ConnectedStatusEnum.Disconnected
                        Throw New InvalidOperationException(String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.DirectoryValueIsInvalidErrorText, GetSettings().Path), ex)
                    End Try
                End If

        End Select

        ' Reached on every path that does not throw, marking the root as usable and the file
        ' system as running.
        Me.Settings.IsAuthenticated = True
        ConnectedStatus = ConnectedStatusEnum.Running
        Return BooleanResult.TrueResult

    End Function

    ''' <summary>
    ''' Asynchronously closes the current <see cref="FileSystem"/>.
    ''' </summary>
    ''' <returns>A <see cref="BooleanResult"/> which returns
    ''' <see langword="True"/> if successful or <see langword="false"/> if not.  If 
    ''' <see langword="false"/>, <see cref="BooleanResult.ErrorInfo"/> will indicate the error.</returns>
    Public Overrides Async Function CloseAsync() As Task(Of BooleanResult)
        Await Task.CompletedTask

        ' Only clears the open flag and status; there are no handles to release, because each
        ' operation opens and closes its own streams.
        _isOpen = False
        ConnectedStatus = ConnectedStatusEnum.Disconnected
        Return BooleanResult.TrueResult
    End Function

    ''' <summary>
    ''' Verifies access to the current <see cref="FileSystem"/>.  This involves checking that
    ''' its required settings are available and that its name is reachable.
    ''' </summary>
    Public Overrides Async Function VerifyAccessAsync() As Task
        Await Task.CompletedTask

        Dim setting As DiskFileSystemSettings = GetSettings()
        ' A valid root leaves HasValidAuthentication and LogAuthError as they were. Only the
        ' creation attempt below changes them.
        Select Case CheckDirectoryIsValid(setting.Path, True)
            Case CheckDirectoryResultsEnum.Valid
            Case Else
                Try
                    ' Creating a missing root is treated as proof of access. If creation fails,
                    ' the file system is marked unauthenticated and an exception naming the path
                    ' is thrown.
                    Directory.CreateDirectory(GetSettings().Path)
                    HasValidAuthentication = True
                    LogAuthError = True
                    ConnectedStatus = ConnectedStatusEnum.Disconnected
                Catch ex As Exception
                    Settings.IsAuthenticated = False
                    HasValidAuthentication = False
                    LogAuthError = True
                    Throw New InvalidOperationException(String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.DirectoryValueIsInvalidOrUnreachableErrorText, GetSettings().Path), ex)

                End Try
        End Select

        ' Any path that gets here without throwing leaves the file system authenticated and
        ' Running, which overrides the status set during directory creation.
        Settings.IsAuthenticated = True
        ConnectedStatus = ConnectedStatusEnum.Running

    End Function

    ''' <summary>
    ''' Asynchronously runs the specified <see cref="FileSystemOperation"/>.
    ''' </summary>
    ''' <param name="operation">The operation to run.</param>
    ''' <returns>The completed operation.</returns>
    ''' <remarks>Callers should set <see cref="FileSystemOperation.Result"/> 
    ''' before completing.</remarks>
    Public Overrides Async Function RunOperationAsync(operation As FileSystemOperation) As Task(Of FileSystemOperation)
        ' A Nothing operation is returned unchanged, without calling PreOperation, PostOperation
        ' or the debug logging.
        If operation Is Nothing Then Return operation

        ___BRDebug.EnterMethod2(DebugMode.Sync, $"Operation: {operation.OperationType}")
        ' Times the whole call, including every retry; the elapsed milliseconds are logged on
        ' exit.
        Dim stime As Stopwatch = Stopwatch.StartNew

        PreOperation(operation)

        ' Without a token source, a default token is used, which never signals cancellation, so
        ' the stream copies run to completion.
        Dim ct As Threading.CancellationToken = If(operation.CancelTokenSource Is Nothing, New Threading.CancellationToken, operation.CancelTokenSource.Token)

        ' Source and Destination may each be Nothing. Their missing parts become empty strings, so
        ' the combined path falls back to the settings root. For example, with root C:\Out, Path
        ' "a" and Name "b.txt", Src becomes C:\Out\a\b.txt.
        Dim Src As String = Path.Combine(GetSettings().Path, If(operation.Source?.Path, ""), If(operation.Source?.Name, ""))
        Dim Dest As String = Path.Combine(GetSettings().Path, If(operation.Destination?.Path, ""), If(operation.Destination?.Name, ""))
        ___BRDebug.Append2(DebugMode.Sync, $"Source: {Src}")
        ___BRDebug.Append2(DebugMode.Sync, $"Dest: {Dest}")

        ' Ensures at least one attempt. With OperationAttemptCount 3 the body runs up to three
        ' times; with 0 or a negative count it still runs once.
        Dim lMaxAttempt As Integer = Math.Max(Settings.OperationAttemptCount, 1)
        For AttemptCount = 1 To lMaxAttempt

            ' Success branches never assign Result. The loop therefore ends on success only if
            ' Result already held OK on entry or after the retry reset below. Each failure branch
            ' writes into ErrorInfo without a null check, so ErrorInfo must exist before the call.
            Select Case operation.OperationType

                Case FileSystemOperation.OperationTypeEnum.CreateFolder

                    IncrementWriteRequests()
                    Dim dinfo As DirectoryInfo = Nothing
                    If Not Directory.Exists(Dest) Then
                        Try
                            dinfo = Directory.CreateDirectory(Dest)
                        Catch authex As Security.SecurityException
                            operation.ErrorInfo.Exception = authex
                            operation.ErrorInfo.IsAuth = True
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                            ' Exit Select leaves the operation switch and jumps straight to the
                            ' attempt bookkeeping after it. The same pattern ends every failure
                            ' branch below.
                            Exit Select
                        Catch ex As Exception
                            operation.ErrorInfo.Exception = ex
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                            Exit Select
                        End Try
                    Else
                        ' An existing folder is not an error; it is reported exactly as a newly
                        ' created one would be.
                        dinfo = New DirectoryInfo(Dest)
                    End If

                    ' The result item's Path is the full path of the folder itself, not the
                    ' relative parent path that the request used.
                    Dim fsi As New FileSystemItem(dinfo.Name) With {
                        .Path = dinfo.FullName,
                        .IsFolder = True,
                        .Entity = dinfo,
                        .LastWriteTimeUtc = dinfo.LastWriteTimeUtc
                    }

                    operation.ResultItems.Add(fsi)

                Case FileSystemOperation.OperationTypeEnum.DeleteFile
                    IncrementWriteRequests()
                    ' A file that does not exist is skipped without error, and DidSomething stays
                    ' False. Callers can use that flag to tell a real deletion from a no-op.
                    If CheckFileExists(Src) Then
                        ' A shared flag chooses between DFSDelete and a plain File.Delete. Both
                        ' branches map a SecurityException to an authentication error and any
                        ' other exception to a plain error.
                        If DbCoreShared.UseDFSCompatibility Then
                            Try
                                DFSDelete(Src)
                            Catch authex As Security.SecurityException
                                operation.ErrorInfo.Exception = authex
                                operation.ErrorInfo.IsAuth = True
                                operation.Result = FileSystemOperation.ResultEnum.Errored
                                Exit Select
                            Catch ex As Exception
                                operation.ErrorInfo.Exception = ex
                                operation.Result = FileSystemOperation.ResultEnum.Errored
                                Exit Select
                            End Try
                        Else
                            Try
                                File.Delete(Src)
                            Catch authex As Security.SecurityException
                                operation.ErrorInfo.Exception = authex
                                operation.ErrorInfo.IsAuth = True
                                operation.Result = FileSystemOperation.ResultEnum.Errored
                                Exit Select
                            Catch ex As Exception
                                operation.ErrorInfo.Exception = ex
                                operation.Result = FileSystemOperation.ResultEnum.Errored
                                Exit Select
                            End Try
                        End If
                        operation.DidSomething = True
                    End If

                Case FileSystemOperation.OperationTypeEnum.DeleteFolder
                    IncrementWriteRequests()
                    If Directory.Exists(Src) Then
                        Try
                            ' The True argument deletes recursively, so all files and subfolders
                            ' are removed along with the folder.
                            Directory.Delete(Src, True)
                            operation.DidSomething = True
                        Catch authex As Security.SecurityException
                            operation.ErrorInfo.Exception = authex
                            operation.ErrorInfo.IsAuth = True
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                            Exit Select
                        Catch ex As Exception
                            operation.ErrorInfo.Exception = ex
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                            Exit Select
                        End Try

                    End If

                Case FileSystemOperation.OperationTypeEnum.GetFile
                    IncrementReadRequests()
                    Dim FileInfo As FileInfo
                    Dim fsi As FileSystemItem

                    Try
                        FileInfo = New FileInfo(Src)

                        ' An item is returned even when the file is missing, flagged IsDeleted.
                        ' Size, name and full path are filled in only when the file exists.
                        fsi = New FileSystemItem With {
                                .IsFile = True,
                                .IsFolder = False,
                                .IsDeleted = Not FileInfo.Exists,
                                .Entity = FileInfo
                            }

                        If FileInfo.Exists Then
                            fsi.Size = CULng(FileInfo.Length)
                            fsi.LastWriteTimeUtc = FileInfo.LastWriteTimeUtc
                            fsi.Name = FileInfo.Name
                            fsi.Path = FileInfo.FullName
                        End If

                        operation.ResultItems.Add(fsi)

                    Catch authex As Security.SecurityException
                        operation.ErrorInfo.Exception = authex
                        operation.ErrorInfo.IsAuth = True
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    End Try

                Case FileSystemOperation.OperationTypeEnum.GetFolder
                    IncrementReadRequests()
                    Dim DirInfo As DirectoryInfo
                    Dim fsi As FileSystemItem

                    Try
                        DirInfo = New DirectoryInfo(Src)

                        ' Mirrors the GetFile branch: a missing folder yields a single IsDeleted
                        ' item without a name or path, rather than an error.
                        fsi = New FileSystemItem With {
                                .IsFolder = True,
                                .IsDeleted = Not DirInfo.Exists,
                                .Entity = DirInfo
                            }

                        If DirInfo.Exists Then
                            fsi.LastWriteTimeUtc = DirInfo.LastWriteTimeUtc
                            fsi.Name = DirInfo.Name
                            fsi.Path = DirInfo.FullName
                        End If

                        operation.ResultItems.Add(fsi)

                    Catch authex As Security.SecurityException
                        operation.ErrorInfo.Exception = authex
                        operation.ErrorInfo.IsAuth = True
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    End Try

                Case FileSystemOperation.OperationTypeEnum.ListFolder
                    IncrementReadRequests()
                    ' Lazy lists let the code later tell "nothing was found" apart from "something
                    ' was found". A list's value is touched only when its listing returned at
                    ' least one entry.
                    Dim Folders As New Lazy(Of List(Of String))
                    Dim Files As New Lazy(Of List(Of String))
                    Dim ItemCount As Integer

                    'get folders
                    Try
                        ' Only the direct children of Src are listed, not deeper levels.
                        Dim gs As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(Src, FileIO.SearchOption.SearchTopLevelOnly, Nothing)

                        If gs.Any Then
                            Folders.Value.AddRange(gs)
                            ItemCount += gs.Count
                        End If
                    Catch ex As Exception
                        ___BRDebug.AppendException2(ex)
                        ' A missing folder lists as empty. Any other failure, such as an
                        ' unreachable or unreadable folder, is an error.
                        If Not TypeOf ex Is DirectoryNotFoundException Then
                            operation.ErrorInfo.Exception = ex
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                        End If
                    End Try

                    'get files
                    Try
                        ' A failure while listing folders does not stop this file listing. A
                        ' partial result can therefore be built while Result is already Errored,
                        ' and the whole listing is then redone on retry.
                        Dim gs As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Src, FileIO.SearchOption.SearchTopLevelOnly, "*.*")

                        If gs.Any Then
                            Files.Value.AddRange(gs)
                            ItemCount += gs.Count
                        End If
                    Catch ex As Exception
                        ___BRDebug.AppendException2(ex)
                        If Not TypeOf ex Is DirectoryNotFoundException Then
                            operation.ErrorInfo.Exception = ex
                            operation.Result = FileSystemOperation.ResultEnum.Errored
                        End If
                    End Try

                    ' Lazy lists are only created when a listing returned entries. Empty, missing
                    ' and failed folders stop here with ResultItems untouched.
                    If Not Folders.IsValueCreated AndAlso Not Files.IsValueCreated Then Exit Select

                    'set up the resultitems
                    operation.ResultItems = New List(Of FileSystemItem)(ItemCount)

                    ' ResultItems was replaced with a fresh list above, rather than appended to,
                    ' so a retry after a partial listing does not duplicate entries. Folders are
                    ' added before files. ItemCount only sets the initial capacity.
                    For Each s As String In Folders.Value
                        Dim DirInfo As New DirectoryInfo(s)

                        ' Each path is checked again here. An entry that disappeared between
                        ' listing and this check becomes an IsDeleted item with no name or path.
                        ' IsDeleted is read from the IsFolder value set just above it in the same
                        ' initializer.
                        Dim fsi As New FileSystemItem With {
                            .IsFolder = DirInfo.Exists,
                            .IsDeleted = Not .IsFolder,
                            .Entity = DirInfo
                        }

                        If DirInfo.Exists Then
                            fsi.LastWriteTimeUtc = DirInfo.LastWriteTimeUtc
                            fsi.Name = DirInfo.Name
                            fsi.Path = DirInfo.FullName
                        End If
                        operation.ResultItems.Add(fsi)
                    Next

                    For Each s As String In Files.Value
                        Dim FileInfo As New FileInfo(s)

                        Dim fsi As New FileSystemItem With {
                            .IsFile = FileInfo.Exists,
                            .IsDeleted = Not .IsFile,
                            .Entity = FileInfo
                        }

                        If FileInfo.Exists Then
                            fsi.LastWriteTimeUtc = FileInfo.LastWriteTimeUtc
                            fsi.Name = FileInfo.Name
                            fsi.Path = FileInfo.FullName
                        End If
                        operation.ResultItems.Add(fsi)
                    Next

                Case FileSystemOperation.OperationTypeEnum.ReadFileContent
                    IncrementReadRequests()
                    ' Marks this file system as reporting progress. That happens on every read
                    ' attempt, whether or not the operation has a Progress object.
                    HasProgress = True

                    'note that the source path and name have been put into the Src variable.

                    Dim ProgressStream As ReadWriteProgressStream = Nothing
                    Dim WriteHandler As ReadWriteProgressStream.WriteProgressEventHandler = Nothing
                    If operation.Progress IsNot Nothing Then
                        ' The handler is kept in a variable so the Finally block can detach
                        ' exactly the same delegate from the progress stream.
                        WriteHandler = Sub(sender As Object, e As ProgressChangedEventArgs)
                                           operation.Progress.CurrentActionProgress = e.ProgressPercentage
                                           operation.Progress.CurrentActionCaption = String.Format(Localisation.My.Resources.GeneralResources.DownloadingPercentageEllipsisText, e.ProgressPercentage)
                                       End Sub
                    End If

                    Try
                        ' A retry writes from the start of the destination, over what the failed
                        ' attempt wrote.
                        If AttemptCount > 1 Then operation.Destination.EntityStream.Seek(0, SeekOrigin.Begin)
                        ' FileShare.None opens the source exclusively. If another process has it
                        ' open, this throws, the attempt is recorded as an error and the operation
                        ' becomes eligible for retry.
                        Using FileStream As IO.FileStream = File.Open(Src, FileMode.Open, FileAccess.Read, FileShare.None)
                            ' The source length is passed so the wrapper can turn bytes written
                            ' into a percentage. For example, 40960 bytes written of a 163840-byte
                            ' file reports 25.
                            Using RWPS As New ReadWriteProgressStream(operation.Destination.EntityStream, True, FileStream.Length)
                                ProgressStream = RWPS
                                If operation.Progress IsNot Nothing Then
                                    AddHandler RWPS.WriteProgress, WriteHandler
                                End If

                                ' The copy uses an 81920-byte buffer and honors the token.
                                ' Cancelling it ends in one of the cancellation catches below,
                                ' which set Cancelled and are not retried.
                                Await FileStream.CopyToAsync(RWPS, 81920, ct)
                            End Using
                        End Using
                    Catch authex As Security.SecurityException
                        operation.ErrorInfo.Exception = authex
                        operation.ErrorInfo.IsAuth = True
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Catch tcex As Threading.Tasks.TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ocex As OperationCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                    Finally
                        ' ProgressStream is set only after the wrapper is created, so a failure
                        ' opening the source skips the RemoveHandler call.
                        If ProgressStream IsNot Nothing Then
                            RemoveHandler ProgressStream.WriteProgress, WriteHandler
                        End If
                        ' The caller's destination stream is disposed once no retry follows: on
                        ' success, cancellation and the last error alike. It cannot be written to
                        ' again after this operation.
                        If operation.Result <> FileSystemOperation.ResultEnum.Errored OrElse AttemptCount >= Settings.OperationAttemptCount Then operation.Destination.EntityStream?.Dispose()
                    End Try

                Case FileSystemOperation.OperationTypeEnum.WriteFile
                    IncrementWriteRequests()
                    HasProgress = True

                    ' The source stream is not disposed in this branch. Whatever stream ends up in
                    ' Source.EntityStream stays owned by the operation after the copy.
                    Dim dskST As System.IO.Stream = Nothing

                    ' The caption and active flag are set once before the first attempt's work and
                    ' are not cleared here on success or failure.
                    operation.InformationText = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.BackingUpValueText, operation.Source.Name)

                    operation.IsActive = True

                    Try

                        Dim di_destpath As String = Path.GetDirectoryName(Dest)
                        ' Missing parent folders of the destination are created first, so writing
                        ' into a new subfolder does not fail for lack of a directory.
                        If Not Directory.Exists(di_destpath) Then Directory.CreateDirectory(di_destpath)

                        If operation.Source.EntityStream IsNot Nothing Then
                            dskST = operation.Source.EntityStream
                            ' A supplied stream is rewound on every attempt so a retry sends the
                            ' whole content again. This requires that stream to support seeking.
                            dskST.Seek(0, SeekOrigin.Begin)
                        Else
                            ' The fallback opens Source.Name exactly as given, without joining it
                            ' to the settings root. It is then stored on the operation, so a retry
                            ' reuses and rewinds this same stream.
                            dskST = New FileStream(operation.Source.Name, FileMode.Open, FileAccess.Read, FileShare.None)
                            operation.Source.EntityStream = dskST
                        End If

                        Dim Length As Long = dskST.Length
                        ' FileMode.Create truncates any existing destination, so each attempt
                        ' overwrites what an earlier, failed attempt left behind.
                        Using FileStream As New IO.FileStream(Dest, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                            Using FSRWPS As New ReadWriteProgressStream(FileStream, True, Length)
                                If operation.Progress IsNot Nothing Then
                                    ' This handler updates only the percentage, not the caption.
                                    ' It is not removed explicitly because the wrapper is disposed
                                    ' when its Using block ends.
                                    AddHandler FSRWPS.WriteProgress, Sub(sender As Object, e As ProgressChangedEventArgs)
                                                                         operation.Progress.CurrentActionProgress = e.ProgressPercentage
                                                                     End Sub
                                End If

                                Await dskST.CopyToAsync(FSRWPS, 81920, ct)
                            End Using
                        End Using
                        ' The timestamp is copied only after both streams are closed, because
                        ' writing and closing would otherwise move it forward again. Setting
                        ' LastWriteTimeUtc on a FileInfo writes the time to the file immediately.
                        Dim fi As New IO.FileInfo(Dest) With {
                            .LastWriteTimeUtc = operation.Source.LastWriteTimeUtc
                        }
                        fi.Refresh()

                        operation.DidSomething = True
                    Catch authex As Security.SecurityException
                        operation.ErrorInfo.Exception = authex
                        operation.ErrorInfo.IsAuth = True
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    Catch tcex As Threading.Tasks.TaskCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                        Exit Select
                    Catch ocex As OperationCanceledException
                        operation.Result = FileSystemOperation.ResultEnum.Cancelled
                        Exit Select
                    Catch ex As Exception
                        operation.ErrorInfo.Exception = ex
                        operation.Result = FileSystemOperation.ResultEnum.Errored
                        Exit Select
                    End Try

            End Select

            ' This counts attempts on the operation itself, so callers see how many tries were
            ' made even when the loop exits early.
            operation.AttemptCount += 1
            Select Case operation.Result
                Case FileSystemOperation.ResultEnum.Cancelled, FileSystemOperation.ResultEnum.OK
                    Exit For
                Case FileSystemOperation.ResultEnum.Errored
                    ' BeginRetryAsync receives the attempt number and the operation. If it marks
                    ' the operation Cancelled, no further attempt is made.
                    Await BeginRetryAsync(AttemptCount, operation)
                    If operation.Result = FileSystemOperation.ResultEnum.Cancelled Then Exit For

                    ' Only attempts before the last one clear the error. For example, with
                    ' OperationAttemptCount 3, failures on attempts 1 and 2 are reset to OK and
                    ' retried, while a failure on attempt 3 stays Errored and is returned with its
                    ' ErrorInfo.
                    If AttemptCount < Settings.OperationAttemptCount Then 'ready for retry
                        operation.ErrorInfo = New FileSystemErrorInfo()
                        operation.Result = FileSystemOperation.ResultEnum.OK
                    End If
            End Select

        Next

        ' Runs once after the final attempt, whatever the outcome, and before the elapsed time is
        ' logged.
        PostOperation(operation)

        ___BRDebug.ExitMethod2(DebugMode.Sync, $"{operation.OperationType} {operation.Source?.Name} Elapsed: {stime.Elapsed.TotalMilliseconds}ms")

        Return operation

    End Function

End Class
End Namespace
