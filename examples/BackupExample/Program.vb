Imports System.IO
Imports GaldeLio.MyriadSyncCore6

''' <summary>
''' What a caller of the library does: load (or create) a station profile's backup settings, add a
''' folder destination when the profile has none, back a file up to each enabled destination and
''' list what the destination holds.
''' </summary>
Module Program

    ''' <summary>
    ''' Fewer than three arguments prints the usage and exits with 1, and any extra arguments are
    ''' ignored. Blocking on RunAsync with GetAwaiter.GetResult makes its result the exit code and
    ''' lets a failure surface as its own exception, not an AggregateException.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: BackupExample <profile> <backup folder> <file to back up>")
            Console.WriteLine("The backup folder is added to the profile only when it has no destination yet.")
            Return 1
        End If
        Return RunAsync(args(0), args(1), args(2)).GetAwaiter.GetResult()
    End Function

    Private Async Function RunAsync(profile As String, folder As String, file As String) As Task(Of Integer)
        Dim settings As New PlayoutBackupSettings
        ' The load result is only printed, and the run goes on whatever it is.
        Dim loaded = Await settings.LoadProfileAsync(profile, Nothing, False, False)
        Console.WriteLine($"Profile {profile}: {loaded}, {settings.FileSystems.Count} destination(s)")

        ' The folder is made absolute before it is stored, so the saved profile does not depend on
        ' the current directory.
        If Not settings.FileSystems.Any Then
            Dim destination As New DiskFileSystem With {.Settings = New DiskFileSystemSettings With {.Path = Path.GetFullPath(folder), .MyriadProfileName = profile}}
            settings.FileSystems.Add(destination)
            Console.WriteLine($"Added the folder {destination.GetSettings.Path}; saved: {Await settings.SaveProfileAsync(False, False)}")
        End If

        Dim source As New FileInfo(file)
        ' Each enabled destination is opened with its own settings and the shared profile
        ' settings, then connected, before any operation runs on it.
        For Each fileSystem In settings.EnabledFileSystems
            Console.WriteLine($"{fileSystem.Name} ({fileSystem.Settings.InfoText})")
            Await fileSystem.OpenAsync(fileSystem.Settings, settings)
            Await fileSystem.ConnectAsync()

            ' A new stream is opened for each destination because the write reads it to the end,
            ' and Using closes it before the listing.
            Using stream = source.OpenRead()
                ' Both items carry only the file name, and the source's UTC write time goes along
                ' with the data.
                Dim write = Await fileSystem.RunOperationAsync(New FileSystemOperation With {
                    .OperationType = FileSystemOperation.OperationTypeEnum.WriteFile,
                    .Source = New FileSystemItem(source.Name) With {.EntityStream = stream, .LastWriteTimeUtc = source.LastWriteTimeUtc},
                    .Destination = New FileSystemItem(source.Name)})
                Console.WriteLine($"  WriteFile: {write.Result}, {fileSystem.LastOperationDescription}")
            End Using

            Dim list = Await fileSystem.RunOperationAsync(New FileSystemOperation With {.OperationType = FileSystemOperation.OperationTypeEnum.ListFolder, .Source = New FileSystemItem("")})
            For Each item In list.ResultItems
                ' Folders show as a marker, and files show their UTC write time in the "u"
                ' sortable format.
                Console.WriteLine($"  {If(item.IsFolder, "<folder>", item.LastWriteTimeUtc.ToString("u"))}  {item.Name}")
            Next
            Await fileSystem.CloseAsync()
        Next
        Return 0
    End Function

End Module
