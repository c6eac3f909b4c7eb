' Defines the shared contract and state for a sync group that watches a set of media rows.
' Subclasses supply the item type, the description, start and stop, a membership test and the id
' and item queries. The base keeps the notification delay, the last sync date, a pending-change
' counter, a GUID and the initialised flag. Property changes are raised through
' NotifyPropertyChanged. ToXElement and ReadFromXElement persist the item type and last sync date,
' and subclasses extend them by calling the base first.
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.XmlReadWrite

Namespace MyriadSyncCore6
Public MustInherit Class MediaSyncGroupBase
  Implements INotifyPropertyChanged

  Public MustOverride ReadOnly Property SyncItemType() As SyncItemTypesEnum
  Public MustOverride ReadOnly Property Description() As String

  Public MustOverride Sub Initialise(ByVal cb As IMediaSyncGroupCallback)
  Public MustOverride Sub [Stop]()
  Public MustOverride Function GetMediaItemsAsync(useSyncDate As Boolean) As Task(Of List(Of MediaItemModifiedInfo))
  Public MustOverride Function MediaIdIsInGroup(mediaId As Integer) As Boolean
  Public MustOverride Function GetMediaIdsAsync() As Task(Of List(Of Integer))

  ' Raises PropertyChanged event for INotifyPropertyChanged interface
  Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ' Delay between sql notification and calling notification callback
  Protected _notificationDelay As TimeSpan = TimeSpan.FromSeconds(5)
  Public Property NotificationDelay() As TimeSpan
    Get
      Return _notificationDelay
    End Get
    Set(ByVal value As Timespan)
      _notificationDelay = value
    End Set
  End Property

  ' Last sync date
  Public Property LastSyncDateUtc As DateTime = New Date(1800, 1, 1)

  ' Count of pending changes
  Private ChangeFlag As Integer
  Public Sub IncrementChange()
    Interlocked.Increment(ChangeFlag)
  End Sub
  ''' <summary>
  ''' Decrements the pending count and clamps it at zero, so an extra decrement returns 0 rather
  ''' than -1: a count of 1 becomes 0, and 0 stays 0.
  ''' </summary>
  Public Function DecrementChange() As Integer
    Dim val = Interlocked.Decrement(ChangeFlag)
    ChangeFlag = Max(val, 0)
    Return ChangeFlag
  End Function

  ' Unique identifier
  Public Property GUID As Guid = Guid.NewGuid()

  ' Initialised by calling Initialise
  Private _isInitialised As Boolean
  Public Property IsInitialised As Boolean
    Get
      Return _isInitialised
    End Get
    Protected Set(value As Boolean)
      _isInitialised = value
    End Set
  End Property
  Public Property MyriadDatabase As GaldeLio.MyriadDatabaseCore6.MyriadDatabase

  Public Overridable Function ToXElement() As XElement
    Dim el As New XElement(XName.Get("syncGroup", ""))
    el.Add("")
    el.Add(XmlFn.ToXElement(SyncItemType, "itemType"))
    el.Add(XmlFn.ToXElement(LastSyncDateUtc, "lastSyncDateUtc"))

    Return el
  End Function
  Public Overridable Sub ReadFromXElement(el As XElement)
    ' A missing lastSyncDateUtc element falls back to 1 Jan 1800, the same as the property's
    ' default, so a date-filtered query then matches any row modified after that date.
    LastSyncDateUtc = XmlFn.ReadSettingFromXml(Of DateTime)(el, "lastSyncDateUtc", New Date(1800, 1, 1))
  End Sub


End Class
End Namespace
