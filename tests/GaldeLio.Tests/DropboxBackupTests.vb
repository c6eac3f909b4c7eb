Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadSyncCore6
Imports Xunit
Imports Op = GaldeLio.MyriadSyncCore6.FileSystemOperation

''' <summary>
''' Backing up to Dropbox (DropboxBackupAppFileSystem) through the Dropbox.Api stand-in, whose
''' account is a temp folder made for each test.
''' </summary>
Public Class DropboxBackupTests
    Implements IDisposable

    ''' <summary>
    ''' Everything the account holds lives under this per-test temp folder, which is deleted on
    ''' Dispose.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath, "galdelio-dropbox-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' This is where files under the account's Backup/Audio folder appear on disk, so tests can
    ''' plant files there and check uploads and deletes directly.
    ''' </summary>
    Private ReadOnly _audio As String = Path.Combine(_root, "files", "Backup", "Audio")
    ''' <summary>
    ''' One fixed timestamp given to every item, so round-trip checks compare against a known value.
    ''' </summary>
    Private Shared ReadOnly Modified As Date = #2024-05-01 10:20:30#

    Public Sub New()
        Directory.CreateDirectory(_root)
        ' tokens.txt holds the refresh token that is accepted. It matches RefreshToken in
        ' NewSettings, and emptying the file makes authentication fail.
        File.WriteAllText(Path.Combine(_root, "tokens.txt"), "tok")
        ' One account line: the id, a tab, then the name. BackupRoundTrip expects the text after
        ' the tab to come back as AccountName.
        File.WriteAllText(Path.Combine(_root, "accounts.txt"), "dbid:1" & vbTab & "desk@station.example")
        ' These variables are process-wide and are set before any file system opens. They give the
        ' root, a quota of 1,000,000 bytes that the storage check subtracts from, and a page size
        ' of 2 entries that the listing test spans.
        Environment.SetEnvironmentVariable("DROPBOX_STANDIN_ROOT", _root)
        Environment.SetEnvironmentVariable("DROPBOX_STANDIN_QUOTA", "1000000")
        Environment.SetEnvironmentVariable("DROPBOX_STANDIN_PAGE_SIZE", "2")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' Gives each file system an AppLog so logging can be asserted. Without settings, it opens with
    ''' a fresh NewSettings.
    ''' </summary>
    Private Shared Async Function OpenAsync(Optional settings As DropboxBackupAppFileSystemSettings = Nothing) As Task(Of DropboxBackupAppFileSystem)
        Dim fs As New DropboxBackupAppFileSystem With {.AppLog = New AppLog}
        Await fs.OpenAsync(If(settings, NewSettings()), Nothing)
        Return fs
    End Function

    ''' <summary>Stored settings: a refresh token and the account id, one attempt (no retry waits).</summary>
    Private Shared Function NewSettings() As DropboxBackupAppFileSystemSettings
        Return New DropboxBackupAppFileSystemSettings With {.RefreshToken = "tok", .AppKey = "key", .AccountId = "dbid:1", .OperationAttemptCount = 1}
    End Function

    ''' <summary>
    ''' No callback and no cancellation. A max of 0 means the listing is not limited, as the listing
    ''' test shows.
    ''' </summary>
    Private Shared Function Run(fs As FileSystem, type As Op.OperationTypeEnum, source As FileSystemItem, Optional dest As FileSystemItem = Nothing, Optional max As Integer = 0) As Task(Of Op)
        Return fs.RunOperationAsync(New Op With {.OperationType = type, .Source = source, .Destination = dest, .MaxListResults = max})
    End Function

    ''' <summary>An item in Backup\Audio (that folder when the name is empty), or a local file to back up.</summary>
    Private Shared Function Item(name As String, Optional stream As Stream = Nothing) As FileSystemItem
        ' A stream marks a local source: its path is "Local" and only the stream supplies content.
        ' Without a stream, the item names a remote file under Backup\Audio, and an empty name
        ' means the folder itself.
        Return New FileSystemItem(name) With {.Path = If(stream Is Nothing, "Backup\Audio", "Local"), .EntityStream = stream, .LastWriteTimeUtc = Modified}
    End Function

    <Fact>
    Public Async Function BackupRoundTrip() As Task
        Dim fs = Await OpenAsync()
        Assert.Equal("desk@station.example", fs.GetSettings.AccountName)
        Assert.True(fs.IsOpen AndAlso fs.Settings.IsAuthenticated)

        Dim body = Text.Encoding.ASCII.GetBytes("RIFF audio")
        ' The source is the local stream; the destination is the remote Backup\Audio\A.wav.
        Dim w = Await Run(fs, Op.OperationTypeEnum.WriteFile, Item("A.wav", New MemoryStream(body)), Item("A.wav"))
        Assert.Equal(Op.ResultEnum.OK, w.Result)
        Assert.True(w.DidSomething)
        ' "RIFF audio" is 10 bytes, so free space drops from 1,000,000 to 999,990.
        Assert.Equal(1000000UL - CULng(body.Length), (Await fs.GetStorageAvailableAsync).Result)

        Dim listed = Assert.Single((Await Run(fs, Op.OperationTypeEnum.ListFolder, Item(""))).ResultItems)
        ' Listed items carry the full remote path in lower case with forward slashes, not the
        ' folder and name as given.
        Assert.Equal("/backup/audio/a.wav", listed.Path)
        ' Cleared so that the next call has to fill the timestamp in again.
        listed.LastWriteTimeUtc = Nothing
        Assert.True((Await fs.GetItemLastModifiedUtcAsync(listed)).Result)
        Assert.Equal(Modified, listed.LastWriteTimeUtc)
        Assert.True(Assert.Single((Await Run(fs, Op.OperationTypeEnum.GetFile, Item("A.wav"))).ResultItems).IsFile)

        Dim back As New MemoryStream
        Dim r = Await Run(fs, Op.OperationTypeEnum.ReadFileContent, Item("A.wav"), New FileSystemItem With {.EntityStream = back})
        Assert.Equal(Op.ResultEnum.OK, r.Result)
        Assert.Equal(body, back.ToArray)

        Dim d = Await Run(fs, Op.OperationTypeEnum.DeleteFile, Item("A.wav"))
        Assert.True(d.DidSomething)
        ' The delete removes the file from the account folder on disk.
        Assert.False(File.Exists(Path.Combine(_audio, "A.wav")))
        Await fs.ShutdownAsync()
        Assert.False(fs.IsOpen)
    End Function

    <Fact>
    Public Async Function FileOver150MiBArrivesWholeThroughAnUploadSession() As Task
        Const Chunk = 4 * 1024 * 1024
        ' 150 MiB + 1 is 157,286,401 bytes, one over the single-request limit. Integer division by
        ' the 4 MiB chunk (4,194,304) gives 37, so 38 marks are written at i*Chunk+7 with values 1
        ' to 38; the last one lands at 155,189,255.
        Dim size = 150L * 1024 * 1024 + 1
        Dim src = Path.Combine(_root, "big.bin")
        ' A sparse file: only a mark in each 4 MiB chunk and the last byte are written.
        Using f = File.Create(src)
            f.SetLength(size)
            For i = 0 To CInt(size \ Chunk)
                f.Position = i * Chunk + 7
                ' Distinct marks make a dropped, repeated or misordered chunk change the hash.
                f.WriteByte(CByte(i + 1))
            Next
            ' Marks the single byte past 150 MiB, so an upload that stops at the limit fails the
            ' hash check.
            f.Position = size - 1
            f.WriteByte(255)
        End Using
        Dim fs = Await OpenAsync()
        Using s = File.OpenRead(src)
            ' The stand-in refuses a single request over 150 MiB, so OK means the session was used.
            Assert.Equal(Op.ResultEnum.OK, (Await Run(fs, Op.OperationTypeEnum.WriteFile, Item("Big.bin", s), Item("Big.bin"))).Result)
        End Using
        ' Hashes the source and the file that landed in the account folder. Equal hashes mean
        ' every chunk arrived, in order.
        Using md5 = Security.Cryptography.MD5.Create(), a = File.OpenRead(src), b = File.OpenRead(Path.Combine(_audio, "Big.bin"))
            Assert.Equal(md5.ComputeHash(a), md5.ComputeHash(b))
        End Using
    End Function

    <Fact>
    Public Async Function CancellingUploadsAndDownloadsEndsThemCancelled() As Task
        Dim fs = Await OpenAsync()
        Using cts As New Threading.CancellationTokenSource
            ' The token is cancelled before the run, so the write must end Cancelled without
            ' creating A.wav.
            cts.Cancel()
            Dim w = Await fs.RunOperationAsync(New Op With {.OperationType = Op.OperationTypeEnum.WriteFile, .Source = Item("A.wav", New MemoryStream({1})), .Destination = Item("A.wav"), .CancelTokenSource = cts})
            Assert.Equal(Op.ResultEnum.Cancelled, w.Result)
            Assert.False(w.DidSomething OrElse File.Exists(Path.Combine(_audio, "A.wav")))
        End Using

        ' A sparse file just over 2 GiB, cancelled from the progress of its first write.
        Directory.CreateDirectory(_audio)
        Using f = File.Create(Path.Combine(_audio, "Big.wav"))
            f.SetLength(CLng(Integer.MaxValue) + 1)
        End Using
        Using cts As New Threading.CancellationTokenSource
            Dim progress As New Common6.ProgressClass
            ' The first progress report cancels, so the download must report progress and check
            ' the token mid-transfer to end Cancelled rather than OK.
            AddHandler progress.PropertyChanged, Sub(sender, e) cts.Cancel()
            Dim r = Await fs.RunOperationAsync(New Op With {.OperationType = Op.OperationTypeEnum.ReadFileContent, .Source = Item("Big.wav"), .Destination = New FileSystemItem With {.EntityStream = Stream.Null}, .CancelTokenSource = cts, .Progress = progress})
            Assert.Equal(Op.ResultEnum.Cancelled, r.Result)
        End Using
    End Function

    ''' <summary>A download destination whose first write lands and then fails, as a dropped connection does.</summary>
    Private Class FailsOnceStream
        Inherits MemoryStream
        Private _failed As Boolean
        ''' <summary>
        ''' The base write runs first, so the failed attempt leaves bytes behind in the stream. Only
        ''' the first call throws.
        ''' </summary>
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            MyBase.Write(buffer, offset, count)
            If Not _failed Then
                _failed = True
                Throw New IOException("The connection dropped.")
            End If
        End Sub
    End Class

    <Fact>
    Public Async Function AFailedDownloadIsRetriedFromTheStart() As Task
        Directory.CreateDirectory(_audio)
        ' Ten bytes planted directly in the account folder, to be downloaded.
        File.WriteAllText(Path.Combine(_audio, "A.wav"), "RIFF audio")
        Dim settings = NewSettings()
        ' Two attempts, so the dropped first write is retried once.
        settings.OperationAttemptCount = 2
        settings.OperationDelay = 5
        Dim fs = Await OpenAsync(settings)
        Dim back As New FailsOnceStream
        Dim r = Await Run(fs, Op.OperationTypeEnum.ReadFileContent, Item("A.wav"), New FileSystemItem With {.EntityStream = back})
        Assert.Equal(Op.ResultEnum.OK, r.Result)
        Assert.Equal(2, r.AttemptCount)
        ' Exactly one copy of the text is expected. The retry must restart the destination from
        ' the beginning, since appending after the bytes the failed write left would double it.
        Assert.Equal("RIFF audio", Text.Encoding.ASCII.GetString(back.ToArray))
        ' The retried read still reports a single result item.
        Assert.Single(r.ResultItems)
    End Function

    <Fact>
    Public Async Function ListingFiltersThenLimitsAcrossPages() As Task
        Directory.CreateDirectory(_audio)
        ' The filter below accepts a, c, d and e and rejects b.txt. With two entries per page, the
        ' pages hold [a, b], [c, d] and [e].
        For Each n In {"a.wav", "b.txt", "c.wav", "d.wav", "e.wav"}
            File.WriteAllText(Path.Combine(_audio, n), n)
        Next
        Dim fs = Await OpenAsync()
        fs.FilterItemMethod = Function(i) i.Name.EndsWith(".wav")
        ' Pages hold two entries; the limit counts accepted items only and stops on the first
        ' page (1), on a later page (3) or not at all (0).
        For Each c In {(1, "a.wav"), (3, "a.wav c.wav d.wav"), (0, "a.wav c.wav d.wav e.wav")}
            Dim l = Await Run(fs, Op.OperationTypeEnum.ListFolder, Item(""), max:=c.Item1)
            Assert.Equal(c.Item2, String.Join(" ", l.ResultItems.Select(Function(i) i.Name)))
        Next
    End Function

    <Fact>
    Public Async Function MissingFileAndExistingFolderAreNotErrors() As Task
        Dim fs = Await OpenAsync()
        ' A missing file gives an empty ResultItems here, not an item flagged as deleted.
        Dim g = Await Run(fs, Op.OperationTypeEnum.GetFile, Item("gone.wav"))
        Assert.Equal(Op.ResultEnum.OK, g.Result)
        Assert.Empty(g.ResultItems)
        Dim d = Await Run(fs, Op.OperationTypeEnum.DeleteFile, Item("gone.wav"))
        Assert.Equal(Op.ResultEnum.OK, d.Result)
        Assert.False(d.DidSomething)
        For i = 1 To 2
            ' Source names the parent folder and Destination the folder to make. The second pass
            ' hits an existing folder and must still be OK, with no exception recorded.
            Dim c = Await Run(fs, Op.OperationTypeEnum.CreateFolder, New FileSystemItem("Backup"), New FileSystemItem("Audio"))
            Assert.True(c.Result = Op.ResultEnum.OK AndAlso c.ErrorInfo.Exception Is Nothing)
        Next
        Assert.True(Directory.Exists(_audio))
    End Function

    <Fact>
    Public Async Function RevokedTokenNoLongerOpens() As Task
        Dim settings = NewSettings()
        ' Two file systems are open with the same refresh token.
        Dim fs = Await OpenAsync(settings)
        Dim other = Await OpenAsync()
        ' Revoking through the second one clears its stored token and its authentication.
        Await other.RevokeTokenAsync()
        Assert.Null(other.GetSettings.RefreshToken)
        Assert.False(other.Settings.IsAuthenticated)

        ' The first still holds the token in its settings, but reopening must fail because the
        ' token was revoked for the account.
        Await fs.CloseAsync()
        Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(Function() fs.OpenAsync(settings, Nothing))
        Assert.StartsWith("Error connecting to Dropbox", ex.Message)
        ' A failed open resets the settings: InfoText becomes "Error", the account name is cleared
        ' and the settings are not authenticated.
        Assert.Equal("Error", settings.InfoText)
        Assert.Null(settings.AccountName)
        Assert.False(settings.IsAuthenticated)
        Assert.False(fs.IsOpen)
        Assert.Equal(FileSystem.ConnectedStatusEnum.Disconnected, fs.ConnectedStatus)
    End Function

    <Fact>
    Public Async Function VerifyAccessLogsOkOnceWhenAccessComesBack() As Task
        Dim fs = Await OpenAsync()
        Dim tokens = Path.Combine(_root, "tokens.txt")
        ' Emptying tokens.txt makes the stored token fail, so VerifyAccessAsync throws and both
        ' authentication flags end up False.
        File.WriteAllText(tokens, "")
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() fs.VerifyAccessAsync())
        Assert.False(fs.Settings.IsAuthenticated OrElse fs.HasValidAuthentication)
        ' Neither the successful open nor the failed check wrote to the log.
        Assert.Empty(fs.AppLog)

        File.WriteAllText(tokens, "tok")
        ' Two successful checks in a row give a single OK entry, so the message marks the return
        ' of access, not each success.
        Await fs.VerifyAccessAsync()
        Await fs.VerifyAccessAsync()
        Assert.True(fs.Settings.IsAuthenticated AndAlso fs.HasValidAuthentication)
        Assert.Equal("Authenticating Dropbox access OK", Assert.Single(fs.AppLog).Details)
    End Function

End Class
