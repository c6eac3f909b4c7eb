Imports System.IO
Imports System.Threading
Imports GaldeLio.MyriadSyncCore6
Imports Xunit
Imports OpType = GaldeLio.MyriadSyncCore6.FileSystemOperation.OperationTypeEnum
Imports ResultType = GaldeLio.MyriadSyncCore6.FileSystemOperation.ResultEnum

''' <summary>
''' A local folder destination: a backup round trip, then the rules the backup rests on (missing
''' items, retries, cancellation, a folder that cannot be created).
''' </summary>
Public Class DiskFileSystemTests
    Implements IDisposable, IFileSystemOperationCallback

    ''' <summary>
    ''' Each xUnit test gets a fresh instance, so each test gets its own temp tree. The backup
    ''' folder is its "backup" subfolder, and Dispose removes the whole tree.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath, "galdelio-disk-" & Guid.NewGuid.ToString)
    ''' <summary>
    ''' Callback events in the order they arrive, written by the three callback methods below and
    ''' checked against exact lists or counts.
    ''' </summary>
    Private ReadOnly _calls As New List(Of String)
    ''' <summary>
    ''' Settings.Path points at a folder not yet on disk. The tests rely on OpenAsync creating it,
    ''' since they write a plain file named "file" straight into it afterwards.
    ''' </summary>
    Private ReadOnly _fs As New DiskFileSystem With {.Settings = New DiskFileSystemSettings With {.Path = Path.Combine(_root, "backup"), .InfoText = "backup"}}

    ''' <summary>
    ''' Deletes recursively, taking the backup folder with it, along with anything the tests wrote
    ''' there behind the file system's back.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' Adds one entry per operation start, such as "started WriteFile". Together with Completed
    ''' this gives the exact two-entry log that a first-try success produces.
    ''' </summary>
    Private Sub Started(op As FileSystemOperation, fs As FileSystem) Implements IFileSystemOperationCallback.FileSystemOperationStarted
        _calls.Add("started " & op.OperationType.ToString)
    End Sub

    Private Sub Completed(op As FileSystemOperation, fs As FileSystem) Implements IFileSystemOperationCallback.FileSystemOperationCompleted
        _calls.Add("completed " & op.Result.ToString)
    End Sub

    ''' <summary>
    ''' Status texts go in unchanged, so tests can count per-attempt messages such as "MY000002.wav:
    ''' attempt".
    ''' </summary>
    Private Sub Status(text As String, op As FileSystemOperation, fs As FileSystem) Implements IFileSystemOperationCallback.StatusMessage
        _calls.Add(text)
    End Sub

    ''' <summary>
    ''' Uses the same item as Source and Destination, so a write reads from the stream passed here
    ''' and a read fills it. The fixed LastWriteTimeUtc is what a write must stamp on the file.
    ''' SetAsCurrentOperation lets a test check that CurrentOperation is cleared afterwards, and
    ''' .Result blocks, wrapping any thrown exception in an AggregateException.
    ''' </summary>
    Private Function Run(type As OpType, folder As String, name As String, Optional stream As Stream = Nothing, Optional cts As CancellationTokenSource = Nothing) As FileSystemOperation
        Dim item As New FileSystemItem(name) With {.Path = folder, .EntityStream = stream, .LastWriteTimeUtc = #2024-05-01 10:20:30#}
        Dim op As New FileSystemOperation With {.OperationType = type, .Source = item, .Destination = item, .Callback = Me, .CancelTokenSource = cts, .SetAsCurrentOperation = True}
        Return _fs.RunOperationAsync(op).Result
    End Function

    <Fact>
    Public Sub BackupRoundTrip()
        Assert.True(_fs.OpenAsync(_fs.Settings, Nothing).Result.Result)
        Assert.True(_fs.IsOpen)
        _fs.VerifyAccessAsync.Wait()
        _fs.ConnectAsync.Wait()
        Assert.Equal(FileSystem.ConnectedStatusEnum.RunningConnected, _fs.ConnectedStatus)
        ' The range leaves out both extremes, so a report of 0 free bytes or of UInt64.MaxValue
        ' fails the test.
        Assert.InRange(_fs.GetStorageAvailableAsync.Result.Result, 1UL, UInt64.MaxValue - 1UL)

        ' The "music" subfolder does not exist yet, so the write must create it before storing the
        ' 3 bytes.
        Dim written = Run(OpType.WriteFile, "music", "MY000001.wav", New MemoryStream({1, 2, 3}))
        Assert.Equal(ResultType.OK, written.Result)
        Assert.True(written.DidSomething)
        Assert.Contains("MY000001.wav backed up", _fs.LastOperationDescription)
        ' Exactly two entries: a success on the first attempt sends no status messages.
        Assert.Equal({"started WriteFile", "completed OK"}, _calls)
        Assert.Null(_fs.CurrentOperation)

        Dim listed = Run(OpType.ListFolder, "music", Nothing)
        Assert.Equal("MY000001.wav", listed.ResultItems.Single.Name)
        ' GetFile hands back a described item: size 3 from the bytes written, and the timestamp
        ' the write applied.
        Dim found = Run(OpType.GetFile, "music", "MY000001.wav").ResultItems.Single
        Assert.False(found.IsDeleted)
        Assert.Equal(3UL, found.Size)
        Assert.Equal(#2024-05-01 10:20:30#, found.LastWriteTimeUtc)
        ' A fresh item with no timestamp, so the assert below proves that
        ' GetItemLastModifiedUtcAsync fills it in from disk.
        Dim item As New FileSystemItem("MY000001.wav") With {.Path = "music"}
        Assert.True(_fs.GetItemLastModifiedUtcAsync(item).Result.Result)
        Assert.Equal(#2024-05-01 10:20:30#, item.LastWriteTimeUtc)

        Dim content As New MemoryStream
        Assert.Equal(ResultType.OK, Run(OpType.ReadFileContent, "music", "MY000001.wav", content).Result)
        Assert.Equal({1, 2, 3}, content.ToArray)

        Assert.True(Run(OpType.DeleteFile, "music", "MY000001.wav").DidSomething)
        ' A missing file still yields one result item, flagged IsDeleted, rather than an empty
        ' list.
        Assert.True(Run(OpType.GetFile, "music", "MY000001.wav").ResultItems.Single.IsDeleted)
        ' These counts are pinned for this exact sequence of calls; adding or dropping a request
        ' anywhere above changes them.
        Assert.Equal(4L, _fs.GetReadRequestCount(True))
        Assert.Equal(2L, _fs.GetWriteRequestCount(False))
        _fs.DisconnectAsync.Wait()
        Assert.Equal(FileSystem.ConnectedStatusEnum.Disconnected, _fs.ConnectedStatus)
    End Sub

    <Fact>
    Public Sub MissingItemsAreNotErrors()
        _fs.OpenAsync(_fs.Settings, Nothing).Wait()
        ' Every one of these must treat a missing folder as nothing to do. All is also true when
        ' ResultItems is empty.
        For Each type In {OpType.DeleteFile, OpType.DeleteFolder, OpType.GetFile, OpType.GetFolder, OpType.ListFolder}
            Dim op = Run(type, "gone", "x.wav")
            Assert.Equal(ResultType.OK, op.Result)
            Assert.False(op.DidSomething)
            Assert.True(op.ResultItems.All(Function(i) i.IsDeleted))
        Next
        Assert.Equal(ResultType.OK, Run(OpType.CreateFolder, "new", Nothing).Result)
        Assert.True(Run(OpType.GetFolder, "new", Nothing).ResultItems.Single.IsFolder)
        ' Creating a folder that already exists still returns OK.
        Assert.Equal(ResultType.OK, Run(OpType.CreateFolder, "new", Nothing).Result)

        ' A folder that cannot be listed (here a file) is an error, not an empty folder.
        _fs.Settings.OperationAttemptCount = 1
        ' With OperationAttemptCount at 1, the error comes back at once instead of after retry
        ' waits. The plain file is what makes "file" impossible to list.
        File.WriteAllText(Path.Combine(_fs.GetSettings.Path, "file"), "")
        Assert.Equal(ResultType.Errored, Run(OpType.ListFolder, "file", Nothing).Result)
    End Sub

    <Fact>
    Public Sub AFailingWriteIsRetriedThenErrored()
        ' Two attempts, with one wait of OperationDelay between them.
        _fs.Settings.OperationAttemptCount = 2
        _fs.Settings.OperationDelay = 5
        _fs.OpenAsync(_fs.Settings, Nothing).Wait()
        ' A plain file named "file" sits where the write needs a folder, so every attempt fails.
        File.WriteAllText(Path.Combine(_fs.GetSettings.Path, "file"), "")
        Dim clock = Stopwatch.StartNew
        Dim op = Run(OpType.WriteFile, "file", "MY000002.wav", New MemoryStream({1}))
        ' The window rules out skipping the wait, and it also rules out a second full wait of 5,
        ' which would pass 10 seconds.
        Assert.InRange(clock.Elapsed.TotalSeconds, 5.5, 9)
        Assert.Equal(ResultType.Errored, op.Result)
        Assert.Equal(2, op.AttemptCount)
        ' One status message per attempt, each naming the file.
        Assert.Equal(2, _calls.Where(Function(c) c.Contains("MY000002.wav: attempt")).Count)
        Assert.Contains("MY000002.wav backup error", _fs.LastOperationDescription)
        Assert.Equal("Failed", op.InformationText)
    End Sub

    <Fact>
    Public Sub ACancelledTokenEndsTheOperationCancelled()
        _fs.OpenAsync(_fs.Settings, Nothing).Wait()
        Using cts As New CancellationTokenSource
            ' The token is cancelled before the run starts, so the result must be Cancelled.
            cts.Cancel()
            Assert.Equal(ResultType.Cancelled, Run(OpType.WriteFile, "music", "MY000003.wav", New MemoryStream({1}), cts).Result)
        End Using
        ' This write fails at once on the plain file, so the 500 ms timer fires only after that
        ' first attempt. The result is still Cancelled, not Errored, and no second attempt is
        ' made.
        File.WriteAllText(Path.Combine(_fs.GetSettings.Path, "file"), "")
        Using cts As New CancellationTokenSource(500)
            Dim op = Run(OpType.WriteFile, "file", "MY000003.wav", New MemoryStream({1}), cts)
            Assert.Equal(ResultType.Cancelled, op.Result)
            Assert.Equal(1, op.AttemptCount)
        End Using
        Assert.Contains("MY000003.wav backup aborted", _fs.LastOperationDescription)

        ' A sparse file just over 2 GiB, read and written until the progress of the first write
        ' cancels.
        Dim big = Path.Combine(_fs.GetSettings.Path, "music", "Big.wav")
        Directory.CreateDirectory(Path.GetDirectoryName(big))
        Using f = File.Create(big)
            ' Integer.MaxValue + 1 is 2,147,483,648 bytes, one past the Int32 range, so lengths
            ' and offsets must be handled as 64-bit values.
            f.SetLength(CLng(Integer.MaxValue) + 1)
        End Using
        ' ReadFileContent reads Big.wav from disk into Stream.Null. WriteFile takes the same file,
        ' opened read-only, as its source stream and writes it to Copy.wav.
        For Each type In {OpType.ReadFileContent, OpType.WriteFile}
            Using cts As New CancellationTokenSource, source = If(type = OpType.WriteFile, File.OpenRead(big), Nothing)
                Dim progress As New Common6.ProgressClass
                ' Any progress report cancels, so the operation must both raise progress during
                ' the copy and heed the token between chunks. Otherwise it would copy the full 2
                ' GiB and return OK.
                AddHandler progress.PropertyChanged, Sub(sender, e) cts.Cancel()
                ' Built by hand rather than through Run, because source and destination differ
                ' here and no callback is wanted.
                Dim op As New FileSystemOperation With {.OperationType = type, .CancelTokenSource = cts, .Progress = progress,
                    .Source = New FileSystemItem("Big.wav") With {.Path = "music", .EntityStream = source},
                    .Destination = New FileSystemItem("Copy.wav") With {.Path = "music", .EntityStream = Stream.Null}}
                Assert.Equal(ResultType.Cancelled, _fs.RunOperationAsync(op).Result.Result)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub OpenOnAFolderThatCannotBeCreatedThrows()
        _fs.OpenAsync(_fs.Settings, Nothing).Wait()
        File.WriteAllText(Path.Combine(_fs.GetSettings.Path, "file"), "")
        ' A path below a plain file can never be created.
        _fs.GetSettings.Path = Path.Combine(_fs.GetSettings.Path, "file", "sub")
        ' Wait wraps the thrown InvalidOperationException in an AggregateException. The failed
        ' open must also leave the settings unauthenticated and the status Disconnected.
        Dim ex = Assert.Throws(Of AggregateException)(Sub() _fs.OpenAsync(_fs.Settings, Nothing).Wait())
        Assert.IsType(Of InvalidOperationException)(ex.InnerException)
        Assert.False(_fs.Settings.IsAuthenticated)
        Assert.Equal(FileSystem.ConnectedStatusEnum.Disconnected, _fs.ConnectedStatus)
    End Sub

End Class
