Imports System.IO
Imports FluentFTP
Imports FluentFTP.Exceptions
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadSyncCore6.FileSystemOperation
Imports Xunit

''' <summary>
''' A real FTP server (Debian's pyftpdlib) on 127.0.0.1 and a free port, serving a temp folder;
''' started once for the test class and killed on dispose.
''' </summary>
Public Class FtpServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Shared by every test in the class; each test works in its own subfolder of it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath, "galdelio-ftp-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' The server process, which Dispose kills if it is still running.
    ''' </summary>
    Private ReadOnly _server As Process

    Public Sub New()
        Directory.CreateDirectory(Root)
        Try
            ' LocalServer.Start is given the python3 path, a function that builds the arguments
            ' for a port p, and a 10 second limit. The server serves Root with write access (-w)
            ' to the one user whose name and password OpenAsync below uses.
            Dim started = LocalServer.Start("/usr/bin/python3", Function(p) $"-m pyftpdlib -i 127.0.0.1 -p {p} -w -d ""{Root}"" -u backup -P secret", TimeSpan.FromSeconds(10))
            _server = started.Server
            Port = started.Port
        Catch
            Directory.Delete(Root, True)
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _server.HasExited Then _server.Kill()
        ' Waiting for the server to exit before the delete lets it let go of files under Root.
        _server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub

End Class

''' <summary>
''' IClassFixture gives all tests one FtpServerFixture, so each test uses its own remote folder ("my
''' backups", "folders", "local", "auth", "closed") and none sees another's files.
''' </summary>
Public Class FTPFileSystemTests
    Implements IClassFixture(Of FtpServerFixture)

    Private ReadOnly _server As FtpServerFixture

    Public Sub New(server As FtpServerFixture)
        _server = server
    End Sub

    ''' <summary>
    ''' The text after the slash in Host is the base folder on the server; the write test finds its
    ''' file under Root\my backups\daily. Passing fs reopens an existing instance. One attempt keeps
    ''' failures fast.
    ''' </summary>
    Private Async Function OpenAsync(folder As String, Optional password As String = "secret", Optional fs As FTPFileSystem = Nothing) As Task(Of FTPFileSystem)
        fs = If(fs, New FTPFileSystem)
        Await fs.OpenAsync(New FTPFileSystemSettings With {.Host = "127.0.0.1/" & folder, .Port = _server.Port, .RequireCredentials = True,
                                                              .Username = "backup", .Password = password, .PassiveMode = True, .OperationAttemptCount = 1}, Nothing)
        Return fs
    End Function

    Private Shared Function Run(fs As FTPFileSystem, type As OperationTypeEnum, source As FileSystemItem, Optional destination As FileSystemItem = Nothing) As Task(Of FileSystemOperation)
        Return fs.RunOperationAsync(New FileSystemOperation With {.OperationType = type, .Source = source, .Destination = destination})
    End Function

    ''' <summary>
    ''' The content is "zip " plus the name, so "a.zip" gives 9 bytes. The time stays Nothing unless
    ''' a stamp is passed.
    ''' </summary>
    Private Shared Function Zip(name As String, Optional time As Date = Nothing) As FileSystemItem
        Return New FileSystemItem(name) With {.EntityStream = New MemoryStream(Text.Encoding.UTF8.GetBytes("zip " & name)), .LastWriteTimeUtc = time}
    End Function

    <Fact>
    Public Async Function BacksUpAZipUnderTheHostsFolderAndReadsItBack() As Task
        Dim fs = Await OpenAsync("my backups")
        Await fs.ConnectAsync()
        Dim stamp = #2024-03-04 05:06:07#
        ' Neither "my backups" nor "daily" exists yet, so the write must create both, and it must
        ' set the server file's time to stamp.
        Dim write = Await Run(fs, OperationTypeEnum.WriteFile, Zip("a.zip", stamp), New FileSystemItem("a.zip") With {.Path = "daily"})
        Dim local = Path.Combine(_server.Root, "my backups", "daily", "a.zip")
        Assert.Equal(ResultEnum.OK, write.Result)
        Assert.True(write.DidSomething)
        Assert.Equal(stamp, File.GetLastWriteTimeUtc(local))
        ' A file written behind the file system's back, which the listing below must leave out.
        File.WriteAllText(Path.Combine(_server.Root, "my backups", "daily", "notes.txt"), "not a backup")

        Dim list = Await Run(fs, OperationTypeEnum.ListFolder, New FileSystemItem("daily"))
        Assert.Equal({"a.zip"}, list.ResultItems.Select(Function(i) i.Name))
        Assert.Equal(stamp, list.ResultItems(0).LastWriteTimeUtc)
        Dim getFile = Await Run(fs, OperationTypeEnum.GetFile, New FileSystemItem("a.zip") With {.Path = "daily"})
        Assert.Equal(9UL, getFile.ResultItems.Single.Size)
        Dim content As New MemoryStream
        Await Run(fs, OperationTypeEnum.ReadFileContent, New FileSystemItem("a.zip") With {.Path = "daily"}, New FileSystemItem With {.EntityStream = content})
        Assert.Equal("zip a.zip", Text.Encoding.UTF8.GetString(content.ToArray))
        ' The write's result item wraps the server's FtpListItem, which
        ' GetItemLastModifiedUtcAsync refreshes.
        Dim remote = write.ResultItems.Single
        Assert.True((Await fs.GetItemLastModifiedUtcAsync(remote)).Result)
        Assert.Equal(stamp, CType(remote.Entity, FtpListItem).Modified)

        Dim delete = Await Run(fs, OperationTypeEnum.DeleteFile, New FileSystemItem("a.zip") With {.Path = "daily"})
        Assert.Equal(ResultEnum.OK, delete.Result)
        Assert.False(File.Exists(local))
        ' Once the file is gone, the same item makes the call return False.
        Assert.False((Await fs.GetItemLastModifiedUtcAsync(remote)).Result)
        Await fs.CloseAsync()
    End Function

    <Fact>
    Public Async Function FoldersAreMadeAndRemovedAndMissingItemsDeleteWithoutError() As Task
        Directory.CreateDirectory(Path.Combine(_server.Root, "folders"))
        Dim fs = Await OpenAsync("folders")
        Await fs.ConnectAsync()
        ' Destination names the folder, which is made under the base folder; no source is needed.
        Dim create = Await Run(fs, OperationTypeEnum.CreateFolder, Nothing, New FileSystemItem("weekly"))
        Assert.Equal(ResultEnum.OK, create.Result)
        Assert.True(Directory.Exists(Path.Combine(_server.Root, "folders", "weekly")))
        Assert.True((Await Run(fs, OperationTypeEnum.GetFolder, New FileSystemItem("weekly"))).ResultItems.Single.IsFolder)
        Assert.True((Await Run(fs, OperationTypeEnum.DeleteFolder, New FileSystemItem("weekly"))).DidSomething)
        Assert.False(Directory.Exists(Path.Combine(_server.Root, "folders", "weekly")))

        ' weekly was just removed, so both deletes target a missing item. Each must return OK,
        ' record no exception and do nothing.
        For Each type In {OperationTypeEnum.DeleteFolder, OperationTypeEnum.DeleteFile}
            Dim missing = Await Run(fs, type, New FileSystemItem("gone.zip") With {.Path = "weekly"})
            Assert.Equal(ResultEnum.OK, missing.Result)
            Assert.Null(missing.ErrorInfo.Exception)
            Assert.False(missing.DidSomething)
        Next
        ' A missing file yields an empty ResultItems.
        Assert.Empty((Await Run(fs, OperationTypeEnum.GetFile, New FileSystemItem("gone.zip"))).ResultItems)
        Await fs.CloseAsync()
    End Function

    <Fact>
    Public Async Function AFileGivenByItsLocalPathIsUploadedAndReleased() As Task
        Dim local = Path.Combine(Path.GetTempPath, "galdelio-local-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(local)
        File.WriteAllText(Path.Combine(local, "c.zip"), "zip c")
        Try
            Dim fs = Await OpenAsync("local")
            Await fs.ConnectAsync()
            ' Twice: the first upload must not keep the local file locked.
            For i = 1 To 2
                ' With no EntityStream, the file system opens Path\Name itself. The second pass,
                ' and the delete in Finally, both need the first upload to have closed that file.
                Dim write = Await Run(fs, OperationTypeEnum.WriteFile, New FileSystemItem("c.zip") With {.Path = local}, New FileSystemItem("c.zip"))
                Assert.Equal(ResultEnum.OK, write.Result)
            Next
            Assert.Equal("zip c", File.ReadAllText(Path.Combine(_server.Root, "local", "c.zip")))
            Await fs.CloseAsync()
        Finally
            Directory.Delete(local, True)
        End Try
    End Function

    <Fact>
    Public Async Function AWrongPasswordFailsTheConnectWithAnAuthError() As Task
        ' Opening does not log in, so the wrong password surfaces only at ConnectAsync, and
        ' operations after that fail.
        Dim fs = Await OpenAsync("auth", "wrong")
        Await Assert.ThrowsAsync(Of FtpAuthenticationException)(Function() fs.ConnectAsync())
        Dim list = Await Run(fs, OperationTypeEnum.ListFolder, New FileSystemItem(""))
        Assert.Equal(ResultEnum.Errored, list.Result)
    End Function

    <Fact>
    Public Async Function AClosedFileSystemSendsNothingUntilOpenedAgain() As Task
        Dim fs = Await OpenAsync("closed")
        Await fs.ConnectAsync()
        Await fs.CloseAsync()
        ' A second close on an already closed instance does not throw.
        Await fs.CloseAsync()
        Assert.False(fs.IsOpen)
        ' While the instance is closed, a write is reported OK but does nothing, and nothing
        ' reaches the server. Listing and deleting below return Errored instead.
        Dim write = Await Run(fs, OperationTypeEnum.WriteFile, Zip("b.zip"), New FileSystemItem("b.zip"))
        Assert.Equal(ResultEnum.OK, write.Result)
        Assert.False(write.DidSomething)
        Assert.False(Directory.Exists(Path.Combine(_server.Root, "closed")))
        Assert.Equal(ResultEnum.Errored, (Await Run(fs, OperationTypeEnum.ListFolder, New FileSystemItem(""))).Result)
        Dim delete = Await Run(fs, OperationTypeEnum.DeleteFile, New FileSystemItem("b.zip"))
        Assert.Equal(ResultEnum.Errored, delete.Result)
        Assert.NotNull(delete.ErrorInfo.Exception)
        Assert.False(delete.DidSomething)

        ' The same instance can be opened again, after which writes reach the server.
        Await OpenAsync("closed", fs:=fs)
        Await fs.ConnectAsync()
        Assert.True((Await Run(fs, OperationTypeEnum.WriteFile, Zip("b.zip"), New FileSystemItem("b.zip"))).DidSomething)
        Assert.True(File.Exists(Path.Combine(_server.Root, "closed", "b.zip")))
        Await fs.CloseAsync()
    End Function

End Class
