' Sync group covering an inclusive range of media ids, persisted as start and end ids on top of
' the base XML. Initialise registers a SQL change notification on active media rows in the range.
' When the notification fires, the handler waits the notification delay, marks the group
' uninitialised and calls back. GetMediaItemsAsync queries the same rows, optionally only those
' modified after LastSyncDateUtc, and advances that date. GetMediaIdsAsync lists each id in the
' range without touching the database.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.XmlReadWrite
Imports System.Data.SqlClient

Namespace MyriadSyncCore6
<DebuggerDisplay("MediaRange ({MediaStartID} - {MediaEndID})")>
Public Class MediaSyncGroupMediaRange
  Inherits MediaSyncGroupBase

  Public Overrides ReadOnly Property SyncItemType As SyncItemTypesEnum
    Get
      Return SyncItemTypesEnum.MediaRange
    End Get
  End Property

  Private _MediaStartID As Integer = 1
  Public Property MediaStartID As Integer
    Get
      Return _MediaStartID
    End Get
    Set(value As Integer)
      ' Notifies only on an actual change, so assigning the same id again raises no
      ' PropertyChanged.
      If Not _MediaStartID.Equals(value) Then
        _MediaStartID = value
        NotifyPropertyChanged("MediaStartID")
      End If
    End Set
  End Property

  Private _MediaEndID As Integer = 1
  Public Property MediaEndID As Integer
    Get
      Return _MediaEndID
    End Get
    Set(value As Integer)
      If Not _MediaEndID.Equals(value) Then
        _MediaEndID = value
        NotifyPropertyChanged("MediaEndID")
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property Description As String
    Get
      Return $"Myriad Local Sync (MediaRange {MediaStartID} - {MediaEndID})"
    End Get
  End Property

  Public Overrides Function ToXElement() As XElement
    Dim el = MyBase.ToXElement()
    el.Add(XmlFn.ToXElement(MediaStartID, "mediaStartID"))
    el.Add(XmlFn.ToXElement(MediaEndID, "mediaEndID"))
    Return el
  End Function
  Public Overrides Sub ReadFromXElement(el As XElement)
    MyBase.ReadFromXElement(el)
    MediaStartID = XmlFn.ReadSettingFromXml(Of Integer)(el, "mediaStartID", 0)
    MediaEndID = XmlFn.ReadSettingFromXml(Of Integer)(el, "mediaEndID", 0)
  End Sub

  ' Initialisation
  Private WithEvents _sqlNotify As SqlNotification
  Private _notifyParams As SqlNotification.NotificationParams
  Private _callback As IMediaSyncGroupCallback

  Public Overrides Sub Initialise(ByVal cb As IMediaSyncGroupCallback)
    ' Returns early when already set up, so repeated calls do not register a second notification;
    ' Stop and the notification handler clear the flag so setup can run again.
    If IsInitialised Then Return
    ___BRDebug.EnterMethod2(DebugMode.Verbose, "")

    _callback = cb

    ' Setup notification
    Dim params As New List(Of SqlNotification.NotificationParameter)
    params.Add(New SqlNotification.NotificationParameter("@MediaStart", MediaStartID))
    params.Add(New SqlNotification.NotificationParameter("@MediaEnd", MediaEndID))
    ' Uses the same filter as GetMediaItemsAsync, with inclusive range bounds and ItemStatus 0, so
    ' the watched rows match the rows that query reads.
    _notifyParams = New SqlNotification.NotificationParams("SELECT [MediaId],[LastModifiedDateUtc] FROM [dbo].[Media] WHERE [MediaId] BETWEEN @MediaStart AND @MediaEnd  AND [ItemStatus] = 0", params)
    ' Copies the shared connection settings but points InitialCatalog at this database's name.
    Dim scsb = New SqlClient.SqlConnectionStringBuilder(MyriadDatabase.FileLocations.SqlConnectionSettings.ConnectionString)
    scsb.InitialCatalog = MyriadDatabase.DatabaseName
    _sqlNotify = New SqlNotification(Description, scsb.ToString(), 30, True)
    _sqlNotify.SetupNotification(_notifyParams, True)

    IsInitialised = True
    ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
  End Sub

  Public Overrides Sub [Stop]()
    If _sqlNotify IsNot Nothing Then _sqlNotify.StopNotification()
    IsInitialised = False
  End Sub

  Public Overrides Function MediaIdIsInGroup(mediaId As Integer) As Boolean
    ' Inclusive on both ends: with range 100-200, ids 100 and 200 are in the group and 201 is not.
    Return (mediaId >= MediaStartID AndAlso mediaId <= MediaEndID)
  End Function

  Private Async Sub _sqlNotify_NotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs) Handles _sqlNotify.NotificationTriggered
    ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
    ' A zero or negative delay skips the wait and calls back at once.
    If (_notificationDelay > TimeSpan.Zero) Then
      Await Task.Delay(_notificationDelay)
    End If
    ' Clearing the flag lets the next Initialise pass its guard and register the notification
    ' again.
    IsInitialised = False
    _callback.OnMyriadMediaChanged(Me)
    ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
  End Sub

  Public Overrides Async Function GetMediaItemsAsync(useSyncDate As Boolean) As Task(Of List(Of MediaItemModifiedInfo))
    ___BRDebug.EnterMethod2(___BRDebug.DebugMode, "")
    Dim items = New List(Of MediaItemModifiedInfo)
    Dim previousSyncDateUtc = LastSyncDateUtc

    Try
      Using connection = Await MyriadDatabase.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(MyriadDatabase.DatabaseName, True)
        Dim selectCommand As String

        selectCommand = "SELECT [MediaId],[LastModifiedDateUtc] FROM [Media] WHERE [ItemStatus] = 0 AND [MediaId] BETWEEN @MediaStart AND @MediaEnd "
        Using cmd = New SqlCommand("", connection)

          ' Without the date filter, every active row in the range is returned, and
          ' LastSyncDateUtc is still advanced.
          If useSyncDate Then
            selectCommand &= " AND [LastModifiedDateUtc] > @LastSyncedDate"
            cmd.Parameters.AddWithValue("@LastSyncedDate", LastSyncDateUtc)
          End If
          ' The new sync date is taken before the query runs, so rows modified while it reads have
          ' a later date and are picked up by the next date-filtered call.
          LastSyncDateUtc = DateTime.UtcNow
          selectCommand &= " ORDER BY [MediaId] DESC"
          cmd.CommandText = selectCommand
          cmd.Parameters.AddWithValue("@MediaStart", MediaStartID)
          cmd.Parameters.AddWithValue("@MediaEnd", MediaEndID)

          Using reader = Await cmd.ExecuteReaderRetryAsync(5, 250)
            While Await reader.ReadAsync()
              Dim mmi As New MediaItemModifiedInfo With
                {
                   .MediaId = CInt(reader("MediaId")),
                   .LastModifiedUtc = CDate(reader("LastModifiedDateUtc"))
                }
              ' Each modified date is rounded up to a whole second by RoundUpToSecond and marked
              ' with the UTC kind.
              mmi.LastModifiedUtc = DateTime.SpecifyKind(RoundUpToSecond(mmi.LastModifiedUtc), DateTimeKind.Utc)
              items.Add(mmi)
            End While
          End Using
        End Using
      End Using
    Catch ex As Exception
      ' A failed read returns no items, so the next sync starts from the old date again.
      LastSyncDateUtc = previousSyncDateUtc
      ___BRDebug.AppendException2(ex)
      ' The exception is rethrown after the date is restored, so callers see the failure rather
      ' than an empty list.
      Throw
    Finally
      ___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"Found {items.Count} items in range {ToInvariantString(MediaStartID)}-{ToInvariantString(MediaEndID)} needing sync")
    End Try
    Return items
  End Function

  Public Overrides Async Function GetMediaIdsAsync() As Task(Of List(Of Integer))
    Await Task.CompletedTask
    ' The count is end - start + 1, so a range of 10-12 gives 10, 11 and 12; if end is below
    ' start, the count is negative and Enumerable.Range throws ArgumentOutOfRangeException.
    Dim ids = Enumerable.Range(MediaStartID, MediaEndID - MediaStartID + 1).ToList()
    Return ids
  End Function

End Class
End Namespace
