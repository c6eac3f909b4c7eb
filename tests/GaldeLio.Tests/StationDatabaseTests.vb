Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadSyncCore6
Imports Xunit

''' <summary>
''' The SQL Server stand-in (stubs/SqlServer, built with the tests) on a free 127.0.0.1 port,
''' loaded with the station schema; killed on dispose.
''' </summary>
Public Class SqlServerStandIn
    Implements IDisposable

    ''' <summary>
    ''' This class starts the process, owns it and kills it in Dispose.
    ''' </summary>
    Private ReadOnly _server As Process
    Public ReadOnly ConnectionString As String

    Public Sub New()
        ' Trimming the trailing separator makes Parent step up from the net48 folder itself
        ' instead of from an empty last segment.
        Dim bin = New DirectoryInfo(AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))  ' tests/GaldeLio.Tests/bin/<Configuration>/net48
        ' Five parents up from bin/<Configuration>/net48 goes through Configuration, bin,
        ' GaldeLio.Tests and tests to the repository root.
        Dim root = bin.Parent.Parent.Parent.Parent.Parent.FullName
        ' The server DLL is taken from the same configuration folder name as the tests. It is
        ' given the port and the schema script, and has 30 seconds to start listening.
        Dim started = LocalServer.Start("dotnet", Function(p) $"""{Path.Combine(root, "stubs", "SqlServer", "bin", bin.Parent.Name, "net10.0", "SqlServer.dll")}"" {p} ""{Path.Combine(root, "src", "MyriadDatabaseCore6", "MyriadDatabaseSchema.sql")}""", TimeSpan.FromSeconds(30))
        _server = started.Server
        ' SqlClient's "host,port" form points every connection at the port LocalServer picked.
        ConnectionString = $"Data Source=127.0.0.1,{started.Port};User ID=sa;Password=x"
    End Sub

    ''' <summary>A station database whose connection-string setting points at the stand-in.</summary>
    Public Function Database() As MyriadDatabase
        Dim db As New MyriadDatabase With {.DatabaseName = "MyriadStation"}
        ' Every MyriadDatabase this returns reads through this connection string.
        db.FileLocations.SqlConnectionSettings.ConnectionString = ConnectionString
        Return db
    End Function

    ''' <summary>Runs sql through SqlClient with the values bound as @p0, @p1, ...</summary>
    Public Sub Exec(sql As String, ParamArray values As Object())
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, cn)
            For i = 0 To values.Length - 1
                ' Nothing is mapped to DBNull.Value so that a null value binds as SQL NULL.
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Drops pooled connections that point at the server before the server is killed.
        SqlConnection.ClearAllPools()
        _server.Kill()
        ' Waits for the kill to finish before the process handle is released.
        _server.WaitForExit()
        _server.Dispose()
    End Sub
End Class

''' <summary>
''' The jobs that read the station database, run against the SQL Server stand-in: the media sync
''' groups' items, ids and membership, deleted media, the profile's notification subscriptions,
''' and the query-notification watch, which needs a Service Broker the stand-in lacks. The profile
''' test sets MediaEngCoreShared.DataDirectory, so the class shares that setting's collection.
''' </summary>
<Collection("MediaEngCoreShared.DataDirectory")>
Public Class StationDatabaseTests
    Implements IClassFixture(Of SqlServerStandIn)

    ''' <summary>
    ''' IClassFixture gives every test in the class the same server instance.
    ''' </summary>
    Private ReadOnly _sql As SqlServerStandIn
    ''' <summary>
    ''' A VB date literal has Kind Unspecified. The reads below are expected to return Utc-kind
    ''' dates built from these values.
    ''' </summary>
    Private Shared ReadOnly T0 As Date = #2024-03-01 10:00:00#

    Public Sub New(sql As SqlServerStandIn)
        _sql = sql
        ' The server is shared but the class is built anew for each test, so every test starts
        ' from empty tables.
        _sql.Exec("DELETE FROM [Media]; DELETE FROM [DeletedMedia]; DELETE FROM [NotificationSubscriptions]")
    End Sub

    ''' <summary>
    ''' Media rows: 1 Audio (T0), 2 Audio (T0+2h, 400 ms), 3 Audio inactive, 4 Unknown (T0+2h),
    ''' 5 Audio (T0+3h).
    ''' </summary>
    Private Sub AddMedia()
        ' @p2 is bound twice, so rows 3 and 4 share the time T0+2h.
        _sql.Exec("INSERT INTO [Media] VALUES (1,1,0,@p0),(2,1,0,@p1),(3,1,1,@p2),(4,0,0,@p2),(5,1,0,@p3)",
                  T0, T0.AddHours(2).AddMilliseconds(400), T0.AddHours(2), T0.AddHours(3))
    End Sub

    Private Shared Function Ids(items As List(Of MediaItemModifiedInfo)) As Integer()
        Return items.Select(Function(i) i.MediaId).ToArray
    End Function

    <Fact>
    Public Async Function MediaSyncGroupsReadChangedItemsSinceTheLastSyncAndAllActiveItems() As Task
        AddMedia()
        Dim before = Date.UtcNow.AddSeconds(-1)
        Dim type As New MediaSyncGroupMediaType With {.MyriadDatabase = _sql.Database, .MediaItemType = MediaItemTypes.Audio, .LastSyncDateUtc = T0.AddHours(1)}

        ' Since T0+1h, only active Audio rows 2 and 5 have changed. Row 1 is older, row 3 is
        ' inactive and row 4 is not Audio.
        Dim changed = Await type.GetMediaItemsAsync(True)
        Assert.Equal({5, 2}, Ids(changed))
        ' Row 2's T0+2h plus 400 ms comes back as T0+2h+1s, the next whole second.
        Assert.Equal(T0.AddHours(2).AddSeconds(1), changed(1).LastModifiedUtc)
        Assert.Equal(DateTimeKind.Utc, changed(1).LastModifiedUtc.Kind)
        ' A changed-only read moves LastSyncDateUtc to about now.
        Dim synced = type.LastSyncDateUtc
        Assert.InRange(synced, before, Date.UtcNow)
        ' A full read returns every active Audio row and leaves the sync date where the previous
        ' read set it.
        Assert.Equal({5, 2, 1}, Ids(Await type.GetMediaItemsAsync(False)))
        Assert.Equal(synced, type.LastSyncDateUtc)
        ' The sync date is now later than every row, so nothing counts as changed.
        Assert.Empty(Await type.GetMediaItemsAsync(True))

        Dim range As New MediaSyncGroupMediaRange With {.MyriadDatabase = _sql.Database, .MediaStartID = 1, .MediaEndID = 4, .LastSyncDateUtc = T0.AddHours(1)}
        ' The range group ignores the type, so Unknown row 4 is included. Inactive row 3 and
        ' out-of-range row 5 are not. The order is by descending id, not by time: row 4 (T0+2h)
        ' comes before row 2 (T0+2h+400 ms).
        Assert.Equal({4, 2}, Ids(Await range.GetMediaItemsAsync(True)))
        Assert.InRange(range.LastSyncDateUtc, before, Date.UtcNow)
        Assert.Equal({4, 2, 1}, Ids(Await range.GetMediaItemsAsync(False)))
    End Function

    <Fact>
    Public Async Function AFailedReadLeavesTheSyncDateAsItWas() As Task
        ' Renaming the table makes every media query fail. The Finally block puts it back for the
        ' other tests that share the server.
        _sql.Exec("ALTER TABLE [Media] RENAME TO [MediaAway]")
        Try
            For Each group As MediaSyncGroupBase In {New MediaSyncGroupMediaType With {.MyriadDatabase = _sql.Database, .LastSyncDateUtc = T0},
                                                     New MediaSyncGroupMediaRange With {.MyriadDatabase = _sql.Database, .LastSyncDateUtc = T0}}
                Await Assert.ThrowsAsync(Of SqlException)(Function() group.GetMediaItemsAsync(True))
                ' The sync date is moved only after a successful read.
                Assert.Equal(T0, group.LastSyncDateUtc)
            Next
        Finally
            _sql.Exec("ALTER TABLE [MediaAway] RENAME TO [Media]")
        End Try
    End Function

    <Fact>
    Public Async Function MediaTypeGroupIdsAndMembershipComeFromTheMediaTable() As Task
        AddMedia()
        Dim type As New MediaSyncGroupMediaType With {.MyriadDatabase = _sql.Database, .MediaItemType = MediaItemTypes.Audio}
        ' Ids include inactive row 3, so the active flag plays no part here, unlike in
        ' GetMediaItemsAsync.
        Assert.Equal({1, 2, 3, 5}, Await type.GetMediaIdsAsync())
        Assert.True(type.MediaIdIsInGroup(3))
        Assert.False(type.MediaIdIsInGroup(4))
        Assert.False(type.MediaIdIsInGroup(99))
    End Function

    <Fact>
    Public Async Function DeletedMediaAfterADateAndAfterTheLastRead() As Task
        ' Deleted rows 7, 3 and 9 at T0 plus 1, 2 and 3 hours.
        _sql.Exec("INSERT INTO [DeletedMedia] VALUES (7,@p0),(3,@p1),(9,@p2)", T0.AddHours(1), T0.AddHours(2), T0.AddHours(3))
        Dim deleted As New MediaSyncDeletedMedia(_sql.Database)

        ' Reading from T0 returns all three in id order and records the latest deletion time as
        ' LastReadDateUtc.
        Dim items = Await deleted.GetDeletedItemsAsync(True, T0)
        Assert.Equal({3, 7, 9}, items.Select(Function(i) i.MediaId))
        Assert.Equal(T0.AddHours(2), items(0).DeletedDateUtc)
        Assert.Equal(T0.AddHours(3), deleted.LastReadDateUtc.Value)
        ' With False the given date is used, and the comparison is strict: row 7, deleted exactly
        ' at T0+1h, is left out.
        Assert.Equal({3, 9}, (Await deleted.GetDeletedItemsAsync(False, T0.AddHours(1))).Select(Function(i) i.MediaId))

        _sql.Exec("INSERT INTO [DeletedMedia] VALUES (5,@p0)", T0.AddHours(4))
        ' With True the given T0 is ignored in favour of LastReadDateUtc, so only the row added
        ' after the last read comes back.
        Assert.Equal({5}, (Await deleted.GetDeletedItemsAsync(True, T0)).Select(Function(i) i.MediaId))
        Assert.Equal(T0.AddHours(4), deleted.LastReadDateUtc.Value)
    End Function

    <Fact>
    Public Async Function ProfileLoadReadsTheClassSubscriptionsAndAddsMissingDefaults() As Task
        ' The last row's type is not among the expected results below, so it is not loaded.
        _sql.Exec("INSERT INTO [NotificationSubscriptions] VALUES (310002,'ops',2),(310001,NULL,1),(310001,'ops',2),(320001,'other',0)")
        Dim saved = MediaEngCoreShared.DataDirectory
        ' Uses its own data directory and restores the old one in Finally, because this setting is
        ' global to the collection.
        MediaEngCoreShared.DataDirectory = Path.Combine(Path.GetTempPath, "galdelio-" & Guid.NewGuid.ToString)
        Try
            Dim settings As New PlayoutBackupSettings
            ' The first load writes the default file, the second reads it and the subscriptions.
            Assert.Equal(-1, CInt(Await settings.LoadProfileAsync("Studio", _sql.Database, True, True)))
            Assert.Equal(-1, CInt(Await settings.LoadProfileAsync("Studio", _sql.Database, True, True)))
            ' The first entry has no row in the table and is added on load. The table's rows
            ' follow in this order.
            Dim expected = {"310003::0", "310001::1", "310001:ops:2", "310002:ops:2"}
            Assert.Equal(expected, settings.NotificationSubscriptions.Select(Function(s) $"{CInt(s.NotificationType)}:{s.NotificationReference}:{s.ChannelReference}"))
            ' A store that cannot be read leaves the subscriptions as they were.
            Dim unreachable As New MyriadDatabase
            ' Connect Timeout=1 keeps the failed connection attempt to about a second.
            unreachable.FileLocations.SqlConnectionSettings.ConnectionString = "Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=1"
            Assert.Equal(-1, CInt(Await settings.LoadProfileAsync("Studio", unreachable, True, True)))
            Assert.Equal(expected, settings.NotificationSubscriptions.Select(Function(s) $"{CInt(s.NotificationType)}:{s.NotificationReference}:{s.ChannelReference}"))
        Finally
            ' Deletes while DataDirectory still points at the temp folder, then restores it.
            Directory.Delete(MediaEngCoreShared.DataDirectory, True)
            MediaEngCoreShared.DataDirectory = saved
        End Try
    End Function

    <Fact>
    Public Sub WatchFailsCleanlyWithoutServiceBroker()
        For Each group As MediaSyncGroupBase In {New MediaSyncGroupMediaType With {.MyriadDatabase = _sql.Database}, New MediaSyncGroupMediaRange With {.MyriadDatabase = _sql.Database}}
            Dim sw = Stopwatch.StartNew
            ' Initialise must throw a SqlException within five seconds instead of waiting for a
            ' notification that cannot arrive.
            Assert.ThrowsAny(Of SqlException)(Sub() group.Initialise(Nothing))
            Assert.InRange(sw.Elapsed.TotalSeconds, 0, 5)
            Assert.False(group.IsInitialised)
            ' Stop must still be callable on a group whose Initialise failed.
            group.Stop()
        Next
    End Sub
End Class
