Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadSyncCore6
Imports Microsoft.Identity.Client
Imports Xunit

''' <summary>
''' The OneDrive destination's paths that need no Microsoft service: a never signed-in open, an
''' operation before sign-in, sign-out, and the calls that need an open destination. Nothing here
''' reaches sign-in or Graph: the silent sign-in has no account and fails before any request.
''' It shares the collection of the other tests that set MediaEngCoreShared.DataDirectory.
''' </summary>
<Collection("MediaEngCoreShared.DataDirectory")>
Public Class OneDriveTests

    <Fact(Timeout:=60000)>
    Public Async Function NeverSignedInDestinationStaysSignedOut() As Task
        Dim dir = Path.Combine(Path.GetTempPath, "galdelio-" & Guid.NewGuid.ToString)
        MediaEngCoreShared.DataDirectory = dir
        Try
            ' As PlayoutBackupSettings makes them.
            Dim s As New OneDriveAppFileSystemSettings With {.AppID = "YOUR_ONEDRIVE_APP_ID", .MyriadProfileName = "Test"}
            Dim fs As New OneDriveAppFileSystem With {.Settings = s}

            ' Where the token cache can be stored, the silent sign-in finds no account. On Linux
            ' MsalCacheHelper's storage is the keyring, whose attributes OpenAsync never sets.
            Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(Function() fs.OpenAsync(s, Nothing))
            Assert.True(TypeOf ex Is MsalUiRequiredException OrElse TryCast(ex, ArgumentNullException)?.ParamName = "attributeKey1", ex.ToString)
            Assert.False(fs.IsOpen)
            Assert.True(Directory.Exists(Profiles.GetLocalProfileDirectory("Test", "Myriad v6")))

            Dim op As New FileSystemOperation With {
                .OperationType = FileSystemOperation.OperationTypeEnum.GetFile,
                .Source = New FileSystemItem("a.txt")}
            Await fs.RunOperationAsync(op)
            Assert.Equal(FileSystemOperation.ResultEnum.Errored, op.Result)
            Assert.True(op.ErrorInfo.IsAuth)
            Assert.Equal(GaldeLio.My.Resources.GeneralResources.NotAuthenticatedText, op.ErrorInfo.Exception.Message)
            Assert.False(s.IsAuthenticated OrElse fs.HasValidAuthentication)
            Assert.Equal(GaldeLio.My.Resources.GeneralResources.NotAuthenticatedText, s.InfoText)

            s.AccountName = "dj@example.com"
            s.AuthPayload = "{}"
            s.AccessToken = "a"
            s.RefreshToken = "r"
            Await fs.RevokeTokenAsync()
            Assert.Equal({Nothing, Nothing, Nothing, Nothing, Nothing}, {s.AccountName, s.AuthPayload, s.AccessToken, s.RefreshToken, s.InfoText})
            Assert.Null(s.Authentication)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Function

    <Fact>
    Public Async Function ClosedDestinationRefusesDriveCalls() As Task
        Dim fs As New OneDriveAppFileSystem
        Dim closed = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.TheValueIsClosedText, NameOf(OneDriveAppFileSystem))
        Assert.Equal(closed, (Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() fs.GetStorageAvailableAsync())).Message)
        Assert.Equal(closed, (Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() fs.GetItemLastModifiedUtcAsync(New FileSystemItem("a.txt")))).Message)
    End Function

End Class
