Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A station's SQL Server database (tables in MyriadDatabaseSchema.sql). Connections use the
    ''' connection string of FileLocations.SqlConnectionSettings with DatabaseName as the catalog.
    ''' </summary>
    Public Class MyriadDatabase

        Public Property DatabaseName As String
        Public ReadOnly Property FileLocations As New FileLocations
        Public ReadOnly Property Media As MediaStorage
        Public ReadOnly Property NotificationManager As NotificationManager

        Public Sub New()
            Media = New MediaStorage(Me)
            NotificationManager = New NotificationManager(Me)
        End Sub

        ''' <summary>
        ''' Runs a query on the given open connection, or on a new one that is closed afterwards. It
        ''' never resumes on the caller's context, so the synchronous readers can wait on it.
        ''' </summary>
        Friend Async Function ReadAsync(Of T)(sql As String, parameters As Dictionary(Of String, Object), connection As SqlConnection, readRow As Func(Of SqlDataReader, T)) As Task(Of List(Of T))
            Dim cn = If(connection, Await FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, True).ConfigureAwait(False))
            Try
                Using cmd As New SqlCommand(sql, cn)
                    For Each p In parameters
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                    Dim rows As New List(Of T)
                    Using reader = Await cmd.ExecuteReaderRetryAsync(5, 250).ConfigureAwait(False)
                        While Await reader.ReadAsync().ConfigureAwait(False)
                            rows.Add(readRow(reader))
                        End While
                    End Using
                    Return rows
                End Using
            Finally
                If connection Is Nothing Then cn.Dispose()
            End Try
        End Function

    End Class

    Public Class FileLocations
        Public ReadOnly Property SqlConnectionSettings As New SqlConnectionSettings
    End Class

    Public Class SqlConnectionSettings

        ''' <summary>
        ''' The setting that points the library at the station's SQL Server.
        ''' </summary>
        Public Property ConnectionString As String

        Public Async Function GetDatabaseConnectionAsync(databaseName As String, open As Boolean) As Task(Of SqlConnection)
            Dim builder As New SqlConnectionStringBuilder(ConnectionString)
            If Not String.IsNullOrEmpty(databaseName) Then builder.InitialCatalog = databaseName
            Dim cn As New SqlConnection(builder.ToString)
            Try
                If open Then Await cn.OpenAsync().ConfigureAwait(False)
            Catch
                cn.Dispose()
                Throw
            End Try
            Return cn
        End Function

    End Class

    Public Class DbCoreShared
        ''' <summary>
        ''' Set where backups go to DFS shares, whose files are deleted through DFSDelete.
        ''' </summary>
        Public Shared Property UseDFSCompatibility As Boolean
    End Class

    ''' <summary>
    ''' Reads the Media table.
    ''' </summary>
    Public Class MediaStorage

        Private ReadOnly _database As MyriadDatabase

        Friend Sub New(database As MyriadDatabase)
            _database = database
        End Sub

        ''' <summary>
        ''' The item's type, Unknown when the id is not in the table. The database is the only
        ''' source there is.
        ''' </summary>
        Public Function ReadItemTypeByMediaId(mediaId As Integer, source As MyriadMedia.ItemSourceFlags, connection As SqlConnection) As MyriadMedia
            Dim types = _database.ReadAsync("SELECT [ItemType] FROM [Media] WHERE [MediaId] = @MediaId", New Dictionary(Of String, Object) From {{"@MediaId", mediaId}}, connection, Function(r) CType(CInt(r("ItemType")), MediaItemTypes)).GetAwaiter.GetResult()
            Return New MyriadMedia With {.ItemType = If(types.Any, types(0), MediaItemTypes.Unknown)}
        End Function

        ''' <summary>
        ''' The ids of the type's items as runs of consecutive ids.
        ''' </summary>
        Public Function ReadMediaRanges(itemType As MediaItemTypes) As List(Of MediaRange)
            Dim ids = _database.ReadAsync("SELECT [MediaId] FROM [Media] WHERE [ItemType] = @ItemType ORDER BY [MediaId]", New Dictionary(Of String, Object) From {{"@ItemType", CInt(itemType)}}, Nothing, Function(r) CInt(r("MediaId"))).GetAwaiter.GetResult()
            Dim ranges As New List(Of MediaRange)
            For Each id In ids
                If ranges.Any AndAlso ranges.Last.EndId = id - 1 Then
                    ranges.Last.EndId = id
                Else
                    ranges.Add(New MediaRange With {.StartId = id, .EndId = id})
                End If
            Next
            Return ranges
        End Function

    End Class

End Namespace
