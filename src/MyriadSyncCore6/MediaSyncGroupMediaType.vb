' Keeps a sync group made of every active media row (ItemStatus 0) of one MediaItemType, stored in
' settings XML as "myriadItemType". Initialise sets up a SQL query notification on those rows.
' When it fires, the handler waits for any configured delay, clears IsInitialised and reports the
' change through the callback, so the owner must call Initialise again to watch further changes.
' GetMediaItemsAsync returns ids with modified times and can move LastSyncDateUtc forward.
' GetMediaIdsAsync expands the stored id ranges into a list of ids.
Imports GaldeLio.Common6
Imports System.Diagnostics.CodeAnalysis
Imports System.Xml.Linq
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports Prism.Mvvm

Namespace MyriadSyncCore6

    <DebuggerDisplay("MediaType ({MediaItemType})")>
    Public Class MediaSyncGroupMediaType
        Inherits MediaSyncGroupBase

        Private WithEvents _sqlNotify As SqlNotification
        Private _notifyParams As SqlNotification.NotificationParams
        Private _callback As IMediaSyncGroupCallback
        ''' <summary>
        ''' New instances default to Audio, but ReadFromXElement falls back to Unknown when the XML
        ''' has no "myriadItemType" element.
        ''' </summary>
        Private _MediaItemType As MediaItemTypes = MediaItemTypes.Audio

        Public Overrides ReadOnly Property SyncItemType As SyncItemTypesEnum
            Get
                Return SyncItemTypesEnum.MediaItemType
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Return $"Myriad Local Sync (MediaItemType {MediaItemType})"
            End Get
        End Property

        Public Property MediaItemType() As MediaItemTypes
            Get
                Return _MediaItemType
            End Get
            Set(ByVal value As MediaItemTypes)
                ' Listeners are told only when the type actually changes.
                If Not _MediaItemType.Equals(value) Then
                    _MediaItemType = value
                    NotifyPropertyChanged("MediaItemType")
                End If
            End Set
        End Property

        Public Overrides Function ToXElement() As XElement
            Dim el As XElement = MyBase.ToXElement()

            ' The element name must stay the same as the one ReadFromXElement reads, or saved
            ' settings will not round-trip.
            el.Add(XmlFn.ToXElement(MediaItemType, "myriadItemType"))

            Return el
        End Function

        Public Overrides Sub ReadFromXElement(el As XElement)
            MyBase.ReadFromXElement(el)

            ' Going through the property setter raises a change notification when the loaded type
            ' differs from the current one.
            MediaItemType = XmlFn.ReadSettingFromXml(el, "myriadItemType", MediaItemTypes.Unknown)
        End Sub

        Public Overrides Sub Initialise(cb As IMediaSyncGroupCallback)

            ' Repeat calls do nothing until Stop or a fired notification clears IsInitialised.
            If Not IsInitialised Then
                ___BRDebug.EnterMethod2(DebugMode.Custom5, "")
                _callback = cb

                'Setup notification parameters
                Dim npList As New List(Of SqlNotification.NotificationParameter)
                ' The type is captured here, so a later change to MediaItemType only affects the
                ' watched query after Initialise runs again.
                npList.Add(New SqlNotification.NotificationParameter("@MediaItemType", CInt(MediaItemType)))

                ' SQL Server query notifications need an explicit column list and a
                ' schema-qualified table name, hence [dbo].[Media] rather than [Media] as used in
                ' GetMediaItemsAsync.
                _notifyParams = New SqlNotification.NotificationParams("SELECT [MediaId],[LastModifiedDateUtc] FROM [dbo].[Media] " & "WHERE [ItemType] = @MediaItemType AND [ItemStatus] = 0", npList)

                Dim sqlConnBuilder As New SqlClient.SqlConnectionStringBuilder(MyriadDatabase.FileLocations.SqlConnectionSettings.ConnectionString)
                ' The catalog is forced to MyriadDatabase.DatabaseName, so the notification
                ' watches that database whatever catalog the stored connection string names.
                sqlConnBuilder.InitialCatalog = MyriadDatabase.DatabaseName

                _sqlNotify = New SqlNotification(Description, sqlConnBuilder.ToString, 30, True)
                _sqlNotify.SetupNotification(_notifyParams, True)

                IsInitialised = True
                ___BRDebug.ExitMethod2(DebugMode.Custom5, "")
            End If

        End Sub

        Public Overrides Sub [Stop]()
            ' The null check lets Stop run safely before Initialise has ever created the
            ' notification.
            If _sqlNotify IsNot Nothing Then _sqlNotify.StopNotification()
            IsInitialised = False
        End Sub

        Public Overrides Function MediaIdIsInGroup(mediaId As Integer) As Boolean
            Return (MyriadDatabase.Media.ReadItemTypeByMediaId(mediaId, MyriadMedia.ItemSourceFlags.Database, Nothing).ItemType = MediaItemType)
        End Function

        <SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Private Async Sub _sqlNotify_NotificationTriggered(sender As SqlNotification, e As SqlClient.SqlNotificationEventArgs) Handles _sqlNotify.NotificationTriggered
            ___BRDebug.EnterMethod2(DebugMode.Custom5, "")

            If _notificationDelay > TimeSpan.Zero Then Await Task.Delay(_notificationDelay)

            ' The notification is now spent, so clearing the flag lets the callback's owner re-arm
            ' it by calling Initialise.
            IsInitialised = False
            _callback.OnMyriadMediaChanged(Me)

            ___BRDebug.ExitMethod2(DebugMode.Custom5, "")
        End Sub

        Public Overrides Async Function GetMediaItemsAsync(useSyncDate As Boolean) As Task(Of List(Of MediaItemModifiedInfo))
            ___BRDebug.EnterMethod2(___BRDebug.DebugMode, "")
            Dim miList As New List(Of MediaItemModifiedInfo)
            ' The old value is kept so the catch block can restore it if the read fails.
            Dim previousSyncDateUtc = LastSyncDateUtc

            Try
                Using sqlConn = Await MyriadDatabase.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(MyriadDatabase.DatabaseName, True)
                    Dim sqlCommand As Data.SqlClient.SqlCommand
                    Dim sqlCmdText As String

                    sqlCmdText = "SELECT [MediaId],[LastModifiedDateUtc] FROM [Media] WHERE [ItemStatus] = 0 AND [ItemType] = @MediaItemType "

                    sqlCommand = New SqlClient.SqlCommand("", sqlConn)
                    Using sqlCommand
                        If useSyncDate Then
                            ' The parameter keeps the old date, and the stored date moves to now
                            ' before the query runs. For example, with a last sync of 10:00 and a
                            ' call at 10:05, the query fetches rows changed after 10:00 and
                            ' LastSyncDateUtc becomes 10:05.
                            sqlCmdText &= " AND [LastModifiedDateUtc] > @LastSyncedDate" : sqlCommand.Parameters.AddWithValue("@LastSyncedDate", LastSyncDateUtc) : LastSyncDateUtc = Now.ToUniversalTime
                        End If

                        ' Ids come back highest first.
                        sqlCmdText &= " ORDER BY [MediaId] DESC"

                        sqlCommand.CommandText = sqlCmdText

                        sqlCommand.Parameters.AddWithValue("@MediaItemType", CInt(MediaItemType))
                        Using sqlReader = Await sqlCommand.ExecuteReaderRetryAsync(5, 250)
                            'Process results
                            Do While Await sqlReader.ReadAsync
                                Dim mi As New MediaItemModifiedInfo With {.MediaId = CInt(sqlReader("MediaId")), .LastModifiedUtc = CDate(sqlReader("LastModifiedDateUtc"))}
                                ' Kind is set to Utc so later comparisons do not treat the
                                ' database value as local time.
                                mi.LastModifiedUtc = DateTime.SpecifyKind(ModGeneral.RoundUpToSecond(mi.LastModifiedUtc), DateTimeKind.Utc)
                                miList.Add(mi)
                            Loop
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ' A failed read returns no items, so the next sync starts from the old date again.
                LastSyncDateUtc = previousSyncDateUtc
                ___BRDebug.AppendException2(ex)
                ' The exception is rethrown after the date rollback, so callers still see the
                ' failure.
                Throw
            Finally
                ' This runs in Finally, so the count is logged on failure too (normally 0 there).
                ___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"Found {miList.Count} {MediaItemType}s needing sync")
            End Try

            Return miList
        End Function

        Public Overrides Async Function GetMediaIdsAsync() As Task(Of List(Of Integer))
            ' Awaiting a completed task only satisfies the Async signature; the rest of the method
            ' runs synchronously.
            Await Task.CompletedTask

            Dim miList As New List(Of Integer)

            'This isn't the most efficient way, but MediaItemType 
            '   is indexed so passable performance is achieved...
            '   need to look into this one day

            Dim ranges As List(Of MediaRange) = MyriadDatabase.Media.ReadMediaRanges(MediaItemType)

            For Each r In ranges
                ' Ranges include both ends: StartId 100 with EndId 103 adds 100, 101, 102 and 103.
                miList.AddRange(Enumerable.Range(r.StartId, r.EndId - r.StartId + 1))
            Next

            ' Distinct drops ids repeated by overlapping ranges.
            Return miList.Distinct.ToList
        End Function
    End Class
End Namespace
