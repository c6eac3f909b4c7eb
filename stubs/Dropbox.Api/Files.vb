' Stand-in for the Dropbox.Api SDK (not served by NuGet here): only the members the library calls, working on a local folder that plays the Dropbox account. Sign-in is not rebuilt.
' The Files routes: Dropbox path "/a/b.zip" is $DROPBOX_STANDIN_ROOT/files/a/b.zip, "" is the root.
Imports System.IO

Namespace Dropbox.Api.Files
    Public MustInherit Class Metadata
        Protected Sub New()
            IsFile = TypeOf Me Is FileMetadata
            IsFolder = TypeOf Me Is FolderMetadata
            IsDeleted = TypeOf Me Is DeletedMetadata
            AsFile = TryCast(Me, FileMetadata)
        End Sub
        Public Property Name As String
        Public Property PathLower As String
        Public ReadOnly Property IsFile As Boolean
        Public ReadOnly Property IsFolder As Boolean
        Public ReadOnly Property IsDeleted As Boolean
        Public ReadOnly Property AsFile As FileMetadata
    End Class

    Public Class FileMetadata
        Inherits Metadata
        Public Property ClientModified As Date
        Public Property Size As ULong
    End Class

    Public Class FolderMetadata
        Inherits Metadata
    End Class

    Public Class DeletedMetadata
        Inherits Metadata
    End Class

    Public Class LookupError
        ''' <summary>
        ''' IsNotFound is always true in this stub, whereas the SDK's LookupError reports the actual
        ''' failure, such as a malformed path or a path that is not a file.
        ''' </summary>
        Public ReadOnly Property IsNotFound As Boolean = True
    End Class

    Public Class WriteError
        Public Property IsConflict As Boolean
        Public Property IsInsufficientSpace As Boolean
        Public Property IsNoWritePermission As Boolean
    End Class

    Public Class GetMetadataError
        Public ReadOnly Property IsPath As Boolean = True
        Public ReadOnly Property AsPath As New UnionValue(Of LookupError)(New LookupError)
    End Class

    Public Class DeleteError
        Public ReadOnly Property IsPathLookup As Boolean = True
        Public ReadOnly Property AsPathLookup As New UnionValue(Of LookupError)(New LookupError)
    End Class

    Public Class CreateFolderError
        Public Property IsPath As Boolean = True
        Public Property AsPath As UnionValue(Of WriteError)
    End Class

    Public Class GetMetadataArg
        Public Sub New(path As String)
            Me.Path = path
        End Sub
        Public ReadOnly Property Path As String
    End Class

    Public Class DeleteArg
        Inherits GetMetadataArg
        Public Sub New(path As String)
            MyBase.New(path)
        End Sub
    End Class

    Public Class CreateFolderArg
        Inherits GetMetadataArg
        Public Sub New(path As String)
            MyBase.New(path)
        End Sub
    End Class

    Public Class DeleteResult
        Public Property Metadata As Metadata
    End Class

    Public Class CreateFolderResult
        Inherits DeleteResult
    End Class

    ''' <summary>Only path and limit are used: listings are of the folder itself, never recursive.</summary>
    Public Class ListFolderArg
        Public Sub New(path As String, recursive As Boolean, includeMediaInfo As Boolean, includeDeleted As Boolean,
                       includeHasExplicitSharedMembers As Boolean, includeMountedFolders As Boolean, limit As UInteger?,
                       sharedLink As Object, includePropertyGroups As Object, includeNonDownloadableFiles As Boolean)
            Me.Path = path
            Me.Limit = limit
        End Sub
        Public ReadOnly Property Path As String
        Public ReadOnly Property Limit As UInteger?
    End Class

    Public Class ListFolderContinueArg
        Public Sub New(cursor As String)
            Me.Cursor = cursor
        End Sub
        Public ReadOnly Property Cursor As String
    End Class

    Public Class ListFolderResult
        Public Property Entries As List(Of Metadata)
        Public Property Cursor As String
        Public Property HasMore As Boolean
    End Class

    Public Class DownloadResponse
        Implements IDisposable
        Private ReadOnly _local As String
        Private _stream As Stream
        Friend Sub New(local As String)
            _local = local
            Response = CType(Store.Meta(local), FileMetadata)
        End Sub
        Public ReadOnly Property Response As FileMetadata
        Public Function GetContentAsStreamAsync() As Task(Of Stream)
            _stream = File.OpenRead(_local)
            Return Task.FromResult(_stream)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            _stream?.Dispose()
        End Sub
    End Class

    Public Class WriteMode
        Public Class Overwrite
            Inherits WriteMode
            Public Shared ReadOnly Property Instance As New Overwrite
        End Class
    End Class

    Public Class CommitInfo
        Public Sub New(path As String, mode As WriteMode, autorename As Boolean, clientModified As Date?, mute As Boolean)
            Me.Path = path
            Me.Mode = mode
            Me.Autorename = autorename
            Me.ClientModified = clientModified
            Me.Mute = mute
        End Sub
        Public ReadOnly Property Path As String
        Public ReadOnly Property Mode As WriteMode
        Public ReadOnly Property Autorename As Boolean
        Public ReadOnly Property ClientModified As Date?
        Public ReadOnly Property Mute As Boolean
    End Class

    Public Class UploadArg
        Inherits CommitInfo
        Public Sub New(path As String, mode As WriteMode, autorename As Boolean, clientModified As Date?, mute As Boolean)
            MyBase.New(path, mode, autorename, clientModified, mute)
        End Sub
    End Class

    Public Class UploadSessionStartResult
        Public Property SessionId As String
    End Class

    Public Class UploadSessionCursor
        Public Sub New(sessionId As String, offset As ULong)
            Me.SessionId = sessionId
            Me.Offset = offset
        End Sub
        Public ReadOnly Property SessionId As String
        Public ReadOnly Property Offset As ULong
    End Class

    Public Class UploadSessionAppendArg
        Public Sub New(cursor As UploadSessionCursor, close As Boolean)
            Me.Cursor = cursor
            Me.Close = close
        End Sub
        Public ReadOnly Property Cursor As UploadSessionCursor
        Public ReadOnly Property Close As Boolean
    End Class

    Public Class UploadSessionFinishArg
        Public Sub New(cursor As UploadSessionCursor, commit As CommitInfo)
            Me.Cursor = cursor
            Me.Commit = commit
        End Sub
        Public ReadOnly Property Cursor As UploadSessionCursor
        Public ReadOnly Property Commit As CommitInfo
    End Class

    Public Class FilesRoutes
        Private Const MaxUpload As Long = 157286400 ' 150 MiB, the service's limit for a single upload request
        Private ReadOnly _client As DropboxClient
        Friend Sub New(client As DropboxClient)
            _client = client
        End Sub
        Public Function GetMetadataAsync(arg As GetMetadataArg) As Task(Of Metadata)
            _client.Authenticate()
            Dim local = Store.Local(arg.Path)
            If Not Store.Exists(local) Then Throw New ApiException(Of GetMetadataError)(New GetMetadataError, "path/not_found/")
            Return Task.FromResult(Store.Meta(local))
        End Function

        ''' <summary>Deletes a file or a whole folder.</summary>
        Public Function DeleteV2Async(arg As DeleteArg) As Task(Of DeleteResult)
            _client.Authenticate()
            Dim local = Store.Local(arg.Path)
            If Not Store.Exists(local) Then Throw New ApiException(Of DeleteError)(New DeleteError, "path_lookup/not_found/")
            Dim meta = Store.Meta(local)
            If Directory.Exists(local) Then Directory.Delete(local, True) Else File.Delete(local)
            Return Task.FromResult(New DeleteResult With {.Metadata = meta})
        End Function
        Public Function CreateFolderV2Async(arg As CreateFolderArg) As Task(Of CreateFolderResult)
            _client.Authenticate()
            Dim local = Store.Local(arg.Path)
            Dim conflict As New CreateFolderError With {.AsPath = New UnionValue(Of WriteError)(New WriteError With {.IsConflict = True})}
            ' Any existing entry, file or folder, gives path/conflict/folder/ here, whereas the
            ' service reports a clash with an existing file as path/conflict/file.
            If Store.Exists(local) Then Throw New ApiException(Of CreateFolderError)(conflict, "path/conflict/folder/")
            Directory.CreateDirectory(local)
            Return Task.FromResult(New CreateFolderResult With {.Metadata = Store.Meta(local)})
        End Function
        Public Function ListFolderAsync(arg As ListFolderArg) As Task(Of ListFolderResult)
            _client.Authenticate()
            Dim size = Environment.GetEnvironmentVariable("DROPBOX_STANDIN_PAGE_SIZE")
            Return Task.FromResult(Page(arg.Path, 0, CInt(If(arg.Limit, If(String.IsNullOrEmpty(size), 2000UI, UInteger.Parse(size))))))
        End Function

        ''' <summary>The cursor is "offset|pageSize|path".</summary>
        Public Function ListFolderContinueAsync(arg As ListFolderContinueArg) As Task(Of ListFolderResult)
            _client.Authenticate()
            Dim parts = arg.Cursor.Split({"|"c}, 3)
            Return Task.FromResult(Page(parts(2), Integer.Parse(parts(0)), Integer.Parse(parts(1))))
        End Function
        Private Function Page(folder As String, offset As Integer, size As Integer) As ListFolderResult
            Dim local = Store.Local(folder)
            ' The SDK throws ApiException of ListFolderError, whose Path case holds the
            ' LookupError; this stub throws ApiException of LookupError directly.
            If Not Directory.Exists(local) Then Throw New ApiException(Of LookupError)(New LookupError, "path/not_found/")
            Dim all = Directory.GetFileSystemEntries(local).OrderBy(Function(e) Path.GetFileName(e), StringComparer.Ordinal).ToList()
            Dim upTo = Math.Min(all.Count, offset + size)
            Return New ListFolderResult With {
                .Entries = all.Skip(offset).Take(upTo - offset).Select(Function(e) Store.Meta(e)).ToList(),
                .Cursor = $"{upTo}|{size}|{folder}",
                .HasMore = upTo < all.Count}
        End Function
        Public Function DownloadAsync(path As String) As Task(Of DownloadResponse)
            _client.Authenticate()
            Dim local = Store.Local(path)
            ' A folder at the path gives not_found here, whereas the service answers
            ' path/not_file, and the SDK throws ApiException of DownloadError rather than of
            ' LookupError.
            If Not File.Exists(local) Then Throw New ApiException(Of LookupError)(New LookupError, "path/not_found/")
            Return Task.FromResult(New DownloadResponse(local))
        End Function

        ''' <summary>Writes the file in one request; bodies over 150 MiB are refused.</summary>
        Public Function UploadAsync(arg As UploadArg, body As Stream) As Task(Of FileMetadata)
            _client.Authenticate()
            Dim temp = SessionFile("upload-" & Guid.NewGuid().ToString("N"))
            Using s = File.Create(temp)
                body.CopyTo(s)
            End Using
            If New FileInfo(temp).Length > MaxUpload Then
                File.Delete(temp)
                Throw New HttpException("413 Payload Too Large: a single upload is limited to 150 MiB, use an upload session")
            End If
            Return Task.FromResult(Commit(temp, arg))
        End Function
        Public Function UploadSessionStartAsync(close As Boolean, sessionType As Object, contentHash As String, body As Stream) As Task(Of UploadSessionStartResult)
            _client.Authenticate()
            Dim id = Guid.NewGuid().ToString("N")
            Using s = File.Create(SessionFile(id))
                body.CopyTo(s)
            End Using
            Return Task.FromResult(New UploadSessionStartResult With {.SessionId = id})
        End Function
        Public Function UploadSessionAppendV2Async(arg As UploadSessionAppendArg, body As Stream) As Task
            _client.Authenticate()
            ' arg.Close is ignored, so a closed session still takes appends in this stub, whereas
            ' the service refuses appends to a closed session.
            Append(arg.Cursor, body)
            Return Task.CompletedTask
        End Function

        ''' <summary>Appends the last chunk and moves the session's bytes to the commit path.</summary>
        Public Function UploadSessionFinishAsync(arg As UploadSessionFinishArg, body As Stream) As Task(Of FileMetadata)
            _client.Authenticate()
            Append(arg.Cursor, body)
            Return Task.FromResult(Commit(SessionFile(arg.Cursor.SessionId), arg.Commit))
        End Function
        Private Shared Function SessionFile(id As String) As String
            Return Path.Combine(Store.SubDir("sessions"), id)
        End Function
        Private Shared Sub Append(cursor As UploadSessionCursor, body As Stream)
            Dim f = SessionFile(cursor.SessionId)
            ' Failures here throw ApiException of String, not the SDK's typed upload-session
            ' errors, so callers can match the error only by its text.
            If Not File.Exists(f) Then Throw New ApiException(Of String)("not_found", "upload session not found: " & cursor.SessionId)
            Using s As New FileStream(f, FileMode.Append)
                If CULng(s.Length) <> cursor.Offset Then
                    Throw New ApiException(Of String)("incorrect_offset", $"incorrect_offset: the session holds {s.Length} bytes, not {cursor.Offset}")
                End If
                body.CopyTo(s)
            End Using
        End Sub

        ''' <summary>Moves a finished body into place (overwriting), with clientModified truncated to whole seconds.</summary>
        Private Shared Function Commit(temp As String, info As CommitInfo) As FileMetadata
            Dim local = Store.Local(info.Path)
            Directory.CreateDirectory(Path.GetDirectoryName(local))
            ' Mode, Autorename and Mute from the CommitInfo are ignored, so an existing file is
            ' always replaced, whereas the service in add mode reports a conflict or renames the
            ' file.
            If File.Exists(local) Then File.Delete(local)
            File.Move(temp, local)
            Dim d = If(info.ClientModified, Date.UtcNow)
            If d.Kind = DateTimeKind.Local Then d = d.ToUniversalTime()
            File.SetLastWriteTimeUtc(local, New Date(d.Ticks - d.Ticks Mod TimeSpan.TicksPerSecond, DateTimeKind.Utc))
            Return CType(Store.Meta(local), FileMetadata)
        End Function
    End Class
End Namespace
