' Stand-in for the Dropbox.Api SDK (not served by NuGet here): only the members the library calls, working on a local folder that plays the Dropbox account. Sign-in is not rebuilt.
' The account is the folder named by DROPBOX_STANDIN_ROOT: files/ (the account's files), tokens.txt (valid tokens),
' accounts.txt (accountId<TAB>email) and sessions/ (upload sessions in progress).
Imports System.IO

Namespace Dropbox.Api
    Public Class DropboxClientConfig
        Public Property HttpClient As System.Net.Http.HttpClient
    End Class

    Public Class HttpException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class AuthException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class StructuredException(Of T)
        Inherits Exception
        Public Sub New(errorResponse As T, message As String)
            MyBase.New(message)
            Me.ErrorResponse = errorResponse
        End Sub
        Public ReadOnly Property ErrorResponse As T
    End Class

    Public Class ApiException(Of T)
        Inherits StructuredException(Of T)
        Public Sub New(errorResponse As T, message As String)
            MyBase.New(errorResponse, message)
        End Sub
    End Class

    ''' <summary>The value behind a union tag, as in AsPath.Value or AsIndividual.Value.</summary>
    Public Class UnionValue(Of T)
        Public Sub New(value As T)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As T
    End Class

    Public Class DropboxClient
        Implements IDisposable
        Private _accessToken As String
        Private ReadOnly _refreshToken As String
        Public Sub New(refreshToken As String, appKey As String, config As DropboxClientConfig)
            Me.New(Nothing, refreshToken, appKey, Nothing, config)
        End Sub
        Public Sub New(accessToken As String, refreshToken As String, appKey As String, appSecret As String, config As DropboxClientConfig)
            _accessToken = accessToken
            _refreshToken = refreshToken
            Check = New Global.Dropbox.Api.Check.CheckRoutes(Me)
            Auth = New Global.Dropbox.Api.Auth.AuthRoutes(Me)
            Users = New Global.Dropbox.Api.Users.UsersRoutes(Me)
            Files = New Global.Dropbox.Api.Files.FilesRoutes(Me)
        End Sub
        Public ReadOnly Property Check As Global.Dropbox.Api.Check.CheckRoutes
        Public ReadOnly Property Auth As Global.Dropbox.Api.Auth.AuthRoutes
        Public ReadOnly Property Users As Global.Dropbox.Api.Users.UsersRoutes
        Public ReadOnly Property Files As Global.Dropbox.Api.Files.FilesRoutes

        ''' <summary>The token calls authenticate with: the access token, or the refresh token when there is none.</summary>
        Friend ReadOnly Property Token As String
            Get
                Return If(_accessToken, _refreshToken)
            End Get
        End Property
        Friend Sub Authenticate()
            Store.CheckToken(Token)
        End Sub

        ''' <summary>True when the refresh token is valid; from then on calls go with it (the "new access token").</summary>
        Public Function RefreshAccessToken(scopes As String()) As Task(Of Boolean)
            Store.CheckToken(_refreshToken)
            _accessToken = Nothing
            Return Task.FromResult(True)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The local folder that plays the Dropbox account.</summary>
    Friend Module Store
        Function Root() As String
            Dim r = Environment.GetEnvironmentVariable("DROPBOX_STANDIN_ROOT")
            If String.IsNullOrEmpty(r) Then Throw New InvalidOperationException("DROPBOX_STANDIN_ROOT is not set")
            Return r
        End Function
        Function SubDir(name As String) As String
            Return Directory.CreateDirectory(Path.Combine(Root(), name)).FullName
        End Function
        Function TokensFile() As String
            Return Path.Combine(Root(), "tokens.txt")
        End Function
        Function Tokens() As List(Of String)
            If Not File.Exists(TokensFile()) Then Return New List(Of String)
            Return File.ReadAllLines(TokensFile()).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToList()
        End Function
        Sub CheckToken(token As String)
            If String.IsNullOrEmpty(token) OrElse Not Tokens().Contains(token) Then
                Throw New AuthException("invalid_access_token")
            End If
        End Sub

        ''' <summary>Maps "/a/b.zip" to files/a/b.zip; each part matches an existing entry case-insensitively, as Dropbox does.</summary>
        Function Local(dropboxPath As String) As String
            Dim p = SubDir("files")
            For Each part In If(dropboxPath, "").Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim nextPath = Path.Combine(p, part)
                If Not Exists(nextPath) AndAlso Directory.Exists(p) Then
                    Dim hit = Directory.GetFileSystemEntries(p).FirstOrDefault(
                        Function(e) String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
                    If hit IsNot Nothing Then nextPath = hit
                End If
                p = nextPath
            Next
            Return p
        End Function
        Function Exists(local As String) As Boolean
            Return File.Exists(local) OrElse Directory.Exists(local)
        End Function
        Function Meta(local As String) As Global.Dropbox.Api.Files.Metadata
            Dim lower = ("/" & local.Substring(SubDir("files").Length).Replace("\"c, "/"c).Trim("/"c)).ToLowerInvariant()
            Dim name = Path.GetFileName(local)
            If Directory.Exists(local) Then Return New Global.Dropbox.Api.Files.FolderMetadata With {.Name = name, .PathLower = lower}
            Dim fi As New FileInfo(local)
            Return New Global.Dropbox.Api.Files.FileMetadata With {
                .Name = name, .PathLower = lower, .ClientModified = fi.LastWriteTimeUtc, .Size = CULng(fi.Length)}
        End Function
    End Module
End Namespace
