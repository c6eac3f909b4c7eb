Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadSyncCore6
Imports Xunit

''' <summary>
''' A station profile's backup settings, its destinations' settings and a sync provider's settings
''' saved as XML and loaded back.
''' Tests that set MediaEngCoreShared.DataDirectory share this collection so they do not run at once.
''' </summary>
<Collection("MediaEngCoreShared.DataDirectory")>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own new temp data directory.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath, "galdelio-" & Guid.NewGuid.ToString)
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this holds the value from before the
    ''' constructor changes it, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly _oldDataDirectory As String = MediaEngCoreShared.DataDirectory
    Private Const Loaded = SharedSettings.LoadSettingsResultEnum.Loaded
    Private Const ReadFailed = SharedSettings.LoadSettingsResultEnum.ReadFailed

    Public Sub New()
        MediaEngCoreShared.DataDirectory = _dir
    End Sub

    ''' <summary>
    ''' Restores the global setting before deleting the folder. The Exists check covers tests that
    ''' never wrote anything.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        MediaEngCoreShared.DataDirectory = _oldDataDirectory
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' The profile's settings file lives under the v6 local files folder of whatever DataDirectory
    ''' is current. It therefore moves with the per-test directory.
    ''' </summary>
    Private Function SettingsFile(profile As String) As String
        Return Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profile, MediaEngCoreShared.MyriadVersionEnum.V6), "PlayoutBackupSettings.xml")
    End Function

    ''' <summary>
    ''' Blocks on the task and requires Loaded. For a profile with no file yet, this load writes
    ''' one, which the next test line checks.
    ''' </summary>
    Private Shared Function Load(profile As String) As PlayoutBackupSettings
        Dim s As New PlayoutBackupSettings
        Assert.Equal(Loaded, s.LoadProfileAsync(profile, Nothing, False, True).Result)
        Return s
    End Function

    <Fact>
    Public Sub ProfileSavesAndLoadsEverySettingDestinationAndGroup()
        Dim s = Load("Studio")
        Assert.True(File.Exists(SettingsFile("Studio")))
        s.TransferDBBackups = True : s.TransferDBBackupsMins = 15 : s.TransferDBBackupsSourcePath = "/db"
        s.AutoStart = True : s.IsEnabled = False : s.IsCollapsed = True
        s.WriteDelaySeconds = 20 : s.DeleteDelaySeconds = 40 : s.StartMinimised = True
        s.MinimiseToSystemTray = True : s.MyriadDatabaseName = "Myriad" : s.FullCheckHours = 2
        ' Five destinations are added in an order different from the one they load back in. Two of
        ' them are FTP and the disabled one, which EnabledFileSystems must skip later.
        s.FileSystems.Add(New OneDriveAppFileSystem With {.Settings = New OneDriveAppFileSystemSettings With {.AccountName = "od@x", .AccountIdentifier = "oid", .AuthPayload = "od-secret"}})
        s.FileSystems.Add(New FTPFileSystem(New FTPFileSystemSettings With {.Host = "ftp.x", .Port = 2121, .RequireCredentials = True, .Username = "u", .Password = "ftp-secret", .DestinationPath = "/bk", .PassiveMode = True, .FtpProtocol = FTPFileSystem.FtpProtocolEnum.Ftps, .OperationAttemptCount = 4, .OperationDelay = 7, .IsEnabled = False}))
        s.FileSystems.Add(New DiskFileSystem With {.Settings = New DiskFileSystemSettings With {.Path = "/b", .AccessToken = "at", .RefreshToken = "rt"}})
        s.FileSystems.Add(New DropboxBackupAppFileSystem(New DropboxBackupAppFileSystemSettings With {.AccountId = "dbid:1", .AccountName = "db@x"}))
        s.FileSystems.Add(New DiskFileSystem With {.Settings = New DiskFileSystemSettings With {.Path = "/a"}})
        s.MediaSyncItems.Add(New MediaSyncGroupMediaRange With {.MediaStartID = 100, .MediaEndID = 199, .LastSyncDateUtc = New Date(2024, 5, 1, 12, 0, 0, DateTimeKind.Utc)})
        Assert.True(s.SaveProfileAsync(True, False).Result)
        Dim xml = File.ReadAllText(SettingsFile("Studio"))
        Assert.DoesNotContain("ftp-secret", xml)
        Assert.DoesNotContain("od-secret", xml)

        Dim r = Load("Studio")
        Assert.Equal({True, True, False, True, True, True}, {r.TransferDBBackups, r.AutoStart, r.IsEnabled, r.IsCollapsed, r.StartMinimised, r.MinimiseToSystemTray})
        Assert.Equal({15, 20, 40, 2}, {r.TransferDBBackupsMins, r.WriteDelaySeconds, r.DeleteDelaySeconds, r.FullCheckHours})
        Assert.Equal({"/db", "Myriad"}, {r.TransferDBBackupsSourcePath, r.MyriadDatabaseName})
        ' Destinations come back in a fixed order, not the order they were added: Dropbox moves
        ' first and the two Folders swap. The indexes used below rely on this order.
        Assert.Equal({"Dropbox (db@x)", "Folder (/a)", "Folder (/b)", "FTP Server (ftp.x)", "OneDrive (od@x)"}, r.FileSystems.Select(Function(f) $"{f.Name} ({f.Settings.InfoText})"))
        ' Loading stamps every destination with the profile it was loaded for, although none of
        ' them was given a profile name.
        Assert.All(r.FileSystems, Sub(f) Assert.Equal("Studio", f.Settings.MyriadProfileName))
        Dim db = DirectCast(r.FileSystems(0).Settings, DropboxBackupAppFileSystemSettings)
        Assert.Equal({"dbid:1", "db@x"}, {db.AccountId, db.AccountName})
        Dim disk = DirectCast(r.FileSystems(2).Settings, DiskFileSystemSettings)
        Assert.Equal({"/b", "at", "rt"}, {disk.Path, disk.AccessToken, disk.RefreshToken})
        Dim ftp = DirectCast(r.FileSystems(3).Settings, FTPFileSystemSettings)
        Assert.Equal({"ftp.x", "u", "ftp-secret", "/bk"}, {ftp.Host, ftp.Username, ftp.Password, ftp.DestinationPath})
        Assert.Equal({2121, 4, 7}, {ftp.Port, ftp.OperationAttemptCount, ftp.OperationDelay})
        Assert.True(ftp.RequireCredentials AndAlso ftp.PassiveMode AndAlso Not ftp.IsEnabled)
        Assert.Equal(FTPFileSystem.FtpProtocolEnum.Ftps, ftp.FtpProtocol)
        Dim od = DirectCast(r.FileSystems(4).Settings, OneDriveAppFileSystemSettings)
        Assert.Equal({"od@x", "oid", "od-secret"}, {od.AccountName, od.AccountIdentifier, od.AuthPayload})
        ' Five destinations minus the disabled FTP server gives 4.
        Assert.Equal(4, r.EnabledFileSystems.Count)
        Dim g = DirectCast(Assert.Single(r.MediaSyncItems), MediaSyncGroupMediaRange)
        Assert.Equal({100, 199}, {g.MediaStartID, g.MediaEndID})
        ' Date equality compares ticks only, so this checks the value survives the round trip
        ' whatever its Kind.
        Assert.Equal(New Date(2024, 5, 1, 12, 0, 0), g.LastSyncDateUtc)
        ' Loading again into the same instance replaces the groups.
        Assert.Equal(Loaded, r.LoadProfileAsync("Studio", Nothing, False, True).Result)
        ' A second load replaces the group list, so there is still one group and not two.
        Assert.Single(r.MediaSyncItems)
    End Sub

    <Fact>
    Public Sub LoadKeepsOneCloudDestinationOfEachKindAndRefusesBadFiles()
        ' Builds a minimal destination element with a type attribute and an AccountName, so only
        ' the kind and the account tell entries apart.
        Dim dest = Function(type As String, account As String) <destination type=<%= type %>><settings><AccountName><%= account %></AccountName></settings></destination>
        ' Two Dropbox, two OneDrive, two Disk and one unknown "Other" destination, interleaved so
        ' that each cloud kind's first entry comes before its second.
        Dim doc = <playoutBackupSettings><settings><destinations>
                                                       <%= dest("DropboxBackupApp", "d1") %><%= dest("OneDriveBackupApp", "o1") %>
                                                       <%= dest("DropboxBackupApp", "d2") %><%= dest("OneDriveBackupApp", "o2") %>
                                                       <%= dest("Disk", "") %><%= dest("Disk", "") %><%= dest("Other", "") %>
                                                   </destinations></settings></playoutBackupSettings>
        ' Loading first creates the profile folder and file, so the hand-made document has a place
        ' to be saved over.
        Dim s = Load("Dup")
        doc.Save(SettingsFile("Dup"))
        Assert.Equal(Loaded, s.LoadProfileAsync("Dup", Nothing, False, True).Result)
        ' Only the first Dropbox (d1) and first OneDrive (o1) are kept. Both Disk entries stay,
        ' each with an empty InfoText ("Folder "), and the unknown type is dropped.
        Dim kept = {"Dropbox d1", "Folder ", "Folder ", "OneDrive o1"}
        Assert.Equal(kept, s.FileSystems.Select(Function(f) $"{f.Name} {f.Settings.InfoText}"))
        ' Read again into the same instance: the destinations already held do not count.
        Assert.True(s.ReadFromXElementAsync(doc, False, False).Result)
        Assert.Equal(kept, s.FileSystems.Select(Function(f) $"{f.Name} {f.Settings.InfoText}"))

        ' A whitespace profile name is saved under "Profile1", as the next line shows. The empty
        ' name on the following loads reads that same file.
        Dim blank = Load(" ")
        Assert.True(File.Exists(SettingsFile("Profile1")))
        ' A well-formed document with the wrong root element is refused just like text that is not
        ' XML.
        File.WriteAllText(SettingsFile("Profile1"), "<syncSettings><settings/></syncSettings>")
        Assert.Equal(ReadFailed, blank.LoadProfileAsync("", Nothing, False, True).Result)
        File.WriteAllText(SettingsFile("Profile1"), "not xml")
        Assert.Equal(ReadFailed, blank.LoadProfileAsync("", Nothing, False, True).Result)
    End Sub

    <Fact>
    Public Sub EnabledFileSystemsFollowsTheCollection()
        Dim s As New PlayoutBackupSettings
        ' New disk settings are enabled by default, which is why a is listed and b is not.
        Dim a As New DiskFileSystem With {.Settings = New DiskFileSystemSettings}
        Dim b As New DiskFileSystem With {.Settings = New DiskFileSystemSettings With {.IsEnabled = False}}
        s.FileSystems.Add(a)
        s.FileSystems.Add(b)
        Assert.Equal({a}, s.EnabledFileSystems)
        s.FileSystems.Remove(a)
        Assert.Empty(s.EnabledFileSystems)
        Dim c As New DiskFileSystem With {.Settings = New DiskFileSystemSettings}
        ' The whole collection is replaced here, and additions to the new collection still show
        ' up, so EnabledFileSystems follows the current collection, not the first one.
        s.FileSystems = New ObjectModel.ObservableCollection(Of FileSystem)({b, c})
        Assert.Equal({c}, s.EnabledFileSystems)
        s.FileSystems.Add(a)
        ' The order follows the collection's order.
        Assert.Equal({c, a}, s.EnabledFileSystems)
    End Sub

    <Fact>
    Public Sub MissingSettingsGiveDefaultsAndRetriesAreClamped()
        ' Values set before reading are overwritten. Elements missing from the XML reset to
        ' defaults (port 21, one attempt, delay 10, enabled, no password, plain FTP) rather than
        ' keeping earlier values.
        Dim ftp As New FTPFileSystemSettings With {.Password = "x", .OperationAttemptCount = 5}
        ftp.ReadFromXElement(<settings/>)
        Assert.Equal({21, 1, 10}, {ftp.Port, ftp.OperationAttemptCount, ftp.OperationDelay})
        Assert.True(ftp.IsEnabled)
        Assert.Null(ftp.Password)
        Assert.Equal(FTPFileSystem.FtpProtocolEnum.Ftp, ftp.FtpProtocol)
        Dim od As New OneDriveAppFileSystemSettings
        ' Out-of-range values are clamped: attempts to 1..10 and delay to 5..30. So 15 becomes 10
        ' and 2 becomes 5 here, and 0 becomes 1 and 99 becomes 30 below.
        od.ReadFromXElement(<settings><OperationAttemptCount>15</OperationAttemptCount><OperationDelay>2</OperationDelay></settings>)
        Assert.Equal({10, 5}, {od.OperationAttemptCount, od.OperationDelay})
        Assert.Null(od.AuthPayload)
        od.ReadFromXElement(<settings><OperationAttemptCount>0</OperationAttemptCount><OperationDelay>99</OperationDelay></settings>)
        Assert.Equal({1, 30}, {od.OperationAttemptCount, od.OperationDelay})
    End Sub

    ''' <summary>
    ''' An empty subclass, so the base class's reading and writing can be run on their own.
    ''' </summary>
    Private Class ProviderSettings
        Inherits SyncProviderSettingsBase
    End Class

    <Fact>
    Public Sub SyncProviderSettingsRoundTripWithBothGroupKinds()
        Dim p As New ProviderSettings
        ' An element holding only LastSyncDateUtc gives the defaults for every flag and no sync
        ' groups.
        p.ReadFromXElement(<s><LastSyncDateUtc>2024-05-01T12:00:00.0000000Z</LastSyncDateUtc></s>)
        Assert.Equal({True, True, True, False}, {p.TransferDBBackups, p.AutoStart, p.KeepDeletedRemoteItems, p.DoFullSyncIsEnabled})
        Assert.Empty(p.MediaSyncItems)
        p.TransferDBBackups = False : p.TransferDBBackupsMins = 5 : p.TransferDBBackupsSourcePath = "/db"
        p.AutoStart = False : p.IsEnabled = False : p.IsCollapsed = True
        p.KeepDeletedRemoteItems = False : p.DoFullSyncIsEnabled = True
        p.MediaSyncItems.Add(New MediaSyncGroupMediaRange With {.MediaStartID = 7, .MediaEndID = 9})
        ' One group of each kind, so the round trip must keep each group's concrete type and
        ' position.
        p.MediaSyncItems.Add(New MediaSyncGroupMediaType With {.MediaItemType = MyriadCore6.MediaItemTypes.Audio, .LastSyncDateUtc = New Date(2023, 1, 2)})

        Dim r As New ProviderSettings
        ' Writes under the element name "provider" and reads the result into a fresh instance, so
        ' nothing carries over from p except through the XML.
        r.ReadFromXElement(p.ToXElement("provider"))
        Assert.Equal({False, False, False, True, False, True}, {r.TransferDBBackups, r.AutoStart, r.IsEnabled, r.IsCollapsed, r.KeepDeletedRemoteItems, r.DoFullSyncIsEnabled})
        Assert.Equal(5, r.TransferDBBackupsMins)
        Assert.Equal("/db", r.TransferDBBackupsSourcePath)
        Assert.Equal(New Date(2024, 5, 1, 12, 0, 0), r.LastSyncDateUtc)
        Dim range = Assert.IsType(Of MediaSyncGroupMediaRange)(r.MediaSyncItems(0))
        Assert.Equal({7, 9}, {range.MediaStartID, range.MediaEndID})
        Dim type = Assert.IsType(Of MediaSyncGroupMediaType)(r.MediaSyncItems(1))
        Assert.Equal(MyriadCore6.MediaItemTypes.Audio, type.MediaItemType)
        Assert.Equal(New Date(2023, 1, 2), type.LastSyncDateUtc)
    End Sub

End Class
