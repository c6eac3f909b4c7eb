' Holds the persisted settings of a sync provider and the observable state of each item offered
' for restore. SyncProviderSettingsBase exposes its settings as properties that raise
' PropertyChanged only when a value actually changes. ReadFromXElement loads them and builds a
' media sync group object for each syncGroup element, and ToXElement writes them back. RestoreItem
' carries one media item's id, file name, cloud file and local item, plus selection, activity and
' status flags that a UI can bind to. Its selection is locked while the item is active.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports GaldeLio.Common6.Metrics

Namespace MyriadSyncCore6
''' <summary>
''' ReadFromXElement and ToXElement are both Overridable, so an override that skips the base call
''' loses the settings handled here.
''' </summary>
Public MustInherit Class SyncProviderSettingsBase
    Implements INotifyPropertyChanged

    Private ReadOnly _ObjectWatcher As New ObjectWatcher(Me)

#Region "***  PropertyChanged  ***"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter calls this only after comparing the new value with the stored one, so assigning
    ''' the same value raises no event.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "***  Properties  ***"
    Public Property TempFolder As String
        Get
            Return _TempFolder
        End Get
        Set(ByVal value As String)
            ' For string and reference properties the Nothing test comes first. While the field is
            ' Nothing, every assignment raises a notification, even an assignment of Nothing;
            ' after that, Equals decides.
            If (_TempFolder Is Nothing OrElse Not _TempFolder.Equals(value)) Then
                _TempFolder = value
                NotifyPropertyChanged("TempFolder")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts at the system temp path. Neither ReadFromXElement nor ToXElement in this class
    ''' handles it, so it keeps this value unless a caller or derived class sets it.
    ''' </summary>
    Private _TempFolder As String = System.IO.Path.GetTempPath()

    Public Property LastSyncDateUtc As DateTime
        Get
            Return _LastSyncDateUtc
        End Get
        Friend Set(value As DateTime)
            If Not _LastSyncDateUtc.Equals(value) Then
                _LastSyncDateUtc = value
                NotifyPropertyChanged("LastSyncDateUtc")
            End If
        End Set
    End Property
    Private _LastSyncDateUtc As DateTime

    Public Property TransferDBBackupsSourcePath As String
        Get
            Return _TransferDBBackupsSourcePath
        End Get
        Set(ByVal value As String)
            If (_TransferDBBackupsSourcePath Is Nothing OrElse Not _TransferDBBackupsSourcePath.Equals(value)) Then
                _TransferDBBackupsSourcePath = value
                NotifyPropertyChanged("TransferDBBackupsSourcePath")
            End If
        End Set
    End Property
    Private _TransferDBBackupsSourcePath As String

    Public Property TransferDBBackupsMins As Integer
        Get
            Return _TransferDBBackupsMins
        End Get
        Set(ByVal value As Integer)
            If Not _TransferDBBackupsMins.Equals(value) Then
                _TransferDBBackupsMins = value
                NotifyPropertyChanged("TransferDBBackupsMins")
            End If
        End Set
    End Property
    ''' <summary>
    ''' This field default of 60 matches the fallback that ReadFromXElement passes for this setting.
    ''' </summary>
    Private _TransferDBBackupsMins As Integer = 60

    Public Property TransferDBBackups As Boolean
        Get
            Return _TransferDBBackups
        End Get
        Set(ByVal value As Boolean)
            If Not _TransferDBBackups.Equals(value) Then
                _TransferDBBackups = value
                NotifyPropertyChanged("TransferDBBackups")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts False, but ReadFromXElement passes True as the fallback for TransferDBBackups, as it
    ''' does for AutoStart, so a freshly constructed object and a loaded one can differ.
    ''' </summary>
    Private _TransferDBBackups As Boolean

    Public Property AutoStart As Boolean
        Get
            Return _AutoStart
        End Get
        Set(ByVal value As Boolean)
            If Not _AutoStart.Equals(value) Then
                _AutoStart = value
                NotifyPropertyChanged("AutoStart")
            End If
        End Set
    End Property
    Private _AutoStart As Boolean

    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property
    Private _IsEnabled As Boolean = True

    Public Property IsCollapsed As Boolean
        Get
            Return _IsCollapsed
        End Get
        Set(ByVal value As Boolean)
            If Not _IsCollapsed.Equals(value) Then
                _IsCollapsed = value
                NotifyPropertyChanged("IsCollapsed")
            End If
        End Set
    End Property
    Private _IsCollapsed As Boolean = False

    Public Property KeepDeletedRemoteItems As Boolean
        Get
            Return _KeepDeletedRemoteItems
        End Get
        Set(ByVal value As Boolean)
            If Not _KeepDeletedRemoteItems.Equals(value) Then
                _KeepDeletedRemoteItems = value
                NotifyPropertyChanged("KeepDeletedRemoteItems")
            End If
        End Set
    End Property
    Private _KeepDeletedRemoteItems As Boolean = True

    Public Property CheckInterval As TimeSpan
        Get
            Return _CheckInterval
        End Get
        Set(ByVal value As TimeSpan)
            If Not _CheckInterval.Equals(value) Then
                _CheckInterval = value
                NotifyPropertyChanged("CheckInterval")
            End If
        End Set
    End Property
    ''' <summary>
    ''' One minute by default; like TempFolder, it is not part of this class's XML round trip.
    ''' </summary>
    Private _CheckInterval As New TimeSpan(0, 1, 0)

    ''' <summary>
    ''' Excluded from Newtonsoft JSON output; the groups are persisted through the syncItems element
    ''' in ToXElement instead.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property MediaSyncItems As List(Of MediaSyncGroupBase)
        Get
            Return _MediaSyncItems
        End Get
        Set(ByVal value As List(Of MediaSyncGroupBase))
            ' List does not override Equals, so this compares references. Assigning a different
            ' list raises the event, while adding to or removing from the current list raises
            ' nothing.
            If (_MediaSyncItems Is Nothing OrElse Not _MediaSyncItems.Equals(value)) Then
                _MediaSyncItems = value
                NotifyPropertyChanged("MediaSyncItems")
            End If
        End Set
    End Property
    Private _MediaSyncItems As New List(Of MediaSyncGroupBase)

    Public Property DoFullSyncIsEnabled As Boolean
        Get
            Return _DoFullSyncIsEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _DoFullSyncIsEnabled.Equals(value) Then
                _DoFullSyncIsEnabled = value
                NotifyPropertyChanged("DoFullSyncIsEnabled")
            End If
        End Set
    End Property
    Private _DoFullSyncIsEnabled As Boolean
#End Region

#Region "***  Public Functions  ***"
    ''' <summary>
    ''' Each setting is read through ReadSettingFromXml with the fallback shown, and each assignment
    ''' through a property raises PropertyChanged when the value differs from the current one.
    ''' </summary>
    Public Overridable Sub ReadFromXElement(ByVal el As XElement)
        TransferDBBackups = ReadSettingFromXml(el, "TransferDBBackups", True)

        TransferDBBackupsMins = ReadSettingFromXml(el, "TransferDBBackupsMins", 60)

        TransferDBBackupsSourcePath = ReadSettingFromXml(el, "TransferDBBackupsSourcePath", CStr(Nothing))

        AutoStart = ReadSettingFromXml(el, "AutoStart", True)

        IsEnabled = ReadSettingFromXml(el, "IsEnabled", True)

        IsCollapsed = ReadSettingFromXml(el, "IsCollapsed", False)

        LastSyncDateUtc = ReadSettingFromXml(el, "LastSyncDateUtc", Date.MinValue)

        KeepDeletedRemoteItems = ReadSettingFromXml(el, "KeepDeletedRemoteItems", True)

        ' Media Sync Media filters
        Dim xItems As XElement = el.Element("syncItems")
        ' Groups are appended to MediaSyncItems without clearing it first, so a second call on the
        ' same object adds every group again.
        If xItems IsNot Nothing Then
            Dim xSyncGroups = xItems.Elements("syncGroup")
            For Each xSyncGroup In xSyncGroups
                ' MediaRange is passed as the fallback for itemType; a value that matches neither
                ' Case adds no group and raises no error.
                Select Case ReadSettingFromXml(xSyncGroup, "itemType", SyncItemTypesEnum.MediaRange)
                    Case SyncItemTypesEnum.MediaRange
                        ' NotificationDelay is set to five seconds before the group reads its own
                        ' XML, so that value is already in place when the group's ReadFromXElement
                        ' runs.
                        Dim newSyncGroup As New MediaSyncGroupMediaRange() With {
                            .NotificationDelay = New TimeSpan(0, 0, 5)
                        }
                        newSyncGroup.ReadFromXElement(xSyncGroup)
                        MediaSyncItems.Add(newSyncGroup)
                    Case SyncItemTypesEnum.MediaItemType
                        Dim newSyncGroup As New MediaSyncGroupMediaType() With {
                            .NotificationDelay = New TimeSpan(0, 0, 5)
                        }
                        newSyncGroup.ReadFromXElement(xSyncGroup)
                        MediaSyncItems.Add(newSyncGroup)
                End Select
            Next
        End If

        ' Read after the groups, so a PropertyChanged handler for DoFullSyncIsEnabled already sees
        ' MediaSyncItems filled.
        DoFullSyncIsEnabled = ReadSettingFromXml(el, "DoFullSyncIsEnabled", False)
    End Sub

    ''' <summary>
    ''' Writes the settings that ReadFromXElement reads, under the same element names, with each
    ''' group's own element nested in syncItems; TempFolder and CheckInterval are left out.
    ''' </summary>
    Public Overridable Function ToXElement(ByVal name As String) As XElement
        Dim el As New XElement(name)

        el.Add(XmlFn.ToXElement(TransferDBBackups, "TransferDBBackups"))

        el.Add(XmlFn.ToXElement(TransferDBBackupsMins, "TransferDBBackupsMins"))

        el.Add(XmlFn.ToXElement(TransferDBBackupsSourcePath, "TransferDBBackupsSourcePath"))

        el.Add(XmlFn.ToXElement(AutoStart, "AutoStart"))

        el.Add(XmlFn.ToXElement(IsEnabled, "IsEnabled"))

        el.Add(XmlFn.ToXElement(IsCollapsed, "IsCollapsed"))

        el.Add(XmlFn.ToXElement(LastSyncDateUtc, "LastSyncDateUtc"))

        el.Add(XmlFn.ToXElement(KeepDeletedRemoteItems, "KeepDeletedRemoteItems"))

        ' Media Sync Items
        Dim xItems As XElement = New XElement(XName.Get("syncItems", ""))
        xItems.Add("")
        ' The syncItems element is attached before its children are added. LINQ to XML keeps the
        ' reference rather than a copy, so groups added in the loop still appear inside el.
        el.Add(xItems)
        For Each itm In MediaSyncItems
            xItems.Add(itm.ToXElement())
        Next

        el.Add(XmlFn.ToXElement(DoFullSyncIsEnabled, "DoFullSyncIsEnabled"))


        Return el
    End Function
#End Region


End Class

#Region "***  Download Classes  ***"
''' <summary>
''' Every setter follows the same compare-then-notify rule as SyncProviderSettingsBase, through this
''' class's own PropertyChanged event.
''' </summary>
<DebuggerDisplay("{MediaId}")>
Public Class RestoreItem
    Implements INotifyPropertyChanged

#Region "***  PropertyChanged  ***"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "***  Properties  ***"
    ''' <summary>
    ''' The constructor assigns through the properties, so each assignment runs the setter's
    ''' comparison and raises PropertyChanged, though no handler can be attached yet.
    ''' </summary>
    Public Sub New(ByVal mediaId As Integer, ByVal filename As String, ByVal cloudFile As MediaTransportFile, ByVal localMediaItem As MyriadMediaEngineCore6.MediaItem)
        MyBase.New
        Me.MediaId = mediaId
        Me.Filename = filename
        Me.CloudFile = cloudFile
        Me.LocalMediaItem = localMediaItem
    End Sub

    Public Property LocalMediaItem As MyriadMediaEngineCore6.MediaItem
        Get
            Return _LocalMediaItem
        End Get
        Set(ByVal value As MyriadMediaEngineCore6.MediaItem)
            If (_LocalMediaItem Is Nothing OrElse Not _LocalMediaItem.Equals(value)) Then
                _LocalMediaItem = value
                NotifyPropertyChanged("LocalMediaItem")
            End If
        End Set
    End Property
    Private _LocalMediaItem As MyriadMediaEngineCore6.MediaItem

    Public Property MediaId As Integer
        Get
            Return _MediaId
        End Get
        Set(ByVal value As Integer)
            If Not _MediaId.Equals(value) Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property
    Private _MediaId As Integer

    Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set(ByVal value As String)
            If (_Filename Is Nothing OrElse Not _Filename.Equals(value)) Then
                _Filename = value
                NotifyPropertyChanged("Filename")
            End If
        End Set
    End Property
    Private _Filename As String

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            If Not _IsSelected.Equals(value) Then
                ' While IsActive is True, the new selection is dropped without an event, so an
                ' item being processed cannot be selected or deselected; the request is not
                ' queued.
                If Not IsActive Then
                    _IsSelected = value
                    NotifyPropertyChanged("IsSelected")
                    ' Selection drives Status: True sets Selected and False sets Unselected,
                    ' overwriting any other status the item had. Status raises its own event after
                    ' the IsSelected event.
                    [Status] = If(_IsSelected, StatusEnum.Selected, StatusEnum.Unselected)
                End If
            End If
        End Set
    End Property
    Private _IsSelected As Boolean

    ''' <summary>
    ''' Changing IsActive does not touch IsSelected or Status, so a selection attempted while it was
    ''' True must be made again after it is cleared.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            If Not _IsActive.Equals(value) Then
                _IsActive = value
                NotifyPropertyChanged("IsActive")
            End If
        End Set
    End Property
    Private _IsActive As Boolean

    Public Property [Action] As ActionEnum
        Get
            Return _Action
        End Get
        Set(ByVal value As ActionEnum)
            If Not _Action.Equals(value) Then
                _Action = value
                NotifyPropertyChanged("Action")
            End If
        End Set
    End Property
    Private _Action As ActionEnum

    Public Property [Status] As StatusEnum
        Get
            Return _Status
        End Get
        Set(ByVal value As StatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property
    Private _Status As StatusEnum

    Public Property CloudFile As MediaTransportFile
        Get
            Return _cloudFile
        End Get
        Set(ByVal value As MediaTransportFile)
            If (_cloudFile Is Nothing OrElse Not _cloudFile.Equals(value)) Then
                _cloudFile = value
                NotifyPropertyChanged("CloudFile")
            End If
        End Set
    End Property
    Private _cloudFile As MediaTransportFile

    Public Property Progress As Common6.ProgressClass
        Get
            Return _Progress
        End Get
        Set(ByVal value As Common6.ProgressClass)
            If (_Progress Is Nothing OrElse Not _Progress.Equals(value)) Then
                _Progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each item starts with its own ProgressClass instance rather than Nothing.
    ''' </summary>
    Private _Progress As New Common6.ProgressClass

    Public Property Info As String
        Get
            Return _Info
        End Get
        Set(ByVal value As String)
            If (_Info Is Nothing OrElse Not _Info.Equals(value)) Then
                _Info = value
                NotifyPropertyChanged("Info")
            End If
        End Set
    End Property
    Private _Info As String

    Public Property TempFile As String
        Get
            Return _TempFile
        End Get
        Set(ByVal value As String)
            If (_TempFile Is Nothing OrElse Not _TempFile.Equals(value)) Then
                _TempFile = value
                NotifyPropertyChanged("TempFile")
            End If
        End Set
    End Property
    Private _TempFile As String

    Public Property LocalItemLastModifiedComparison As LastModifiedCompareEnum
        Get
            Return _LocalItemLastModifiedComparison
        End Get
        Set(ByVal value As LastModifiedCompareEnum)
            If Not _LocalItemLastModifiedComparison.Equals(value) Then
                _LocalItemLastModifiedComparison = value
                NotifyPropertyChanged("LocalItemLastModifiedComparison")
            End If
        End Set
    End Property
    Private _LocalItemLastModifiedComparison As LastModifiedCompareEnum

    Public Property LastModifiedUtc As DateTime
        Get
            Return _LastModifiedUtc
        End Get
        Set(ByVal value As DateTime)
            If Not _LastModifiedUtc.Equals(value) Then
                _LastModifiedUtc = value
                NotifyPropertyChanged("LastModifiedUtc")
                ' LastModifiedLocal has no setter and is computed from this field, so its change
                ' is announced here as well.
                NotifyPropertyChanged("LastModifiedLocal")
            End If
        End Set
    End Property
    Private _LastModifiedUtc As DateTime

    ReadOnly Property LastModifiedLocal As DateTime
        Get
            ' ToLocalTime treats a DateTimeKind.Unspecified value as UTC and converts on every
            ' read; on a UTC+2 machine, 10:00 UTC reads as 12:00.
            Return LastModifiedUtc.ToLocalTime()
        End Get
    End Property
#End Region

End Class
#End Region


End Namespace
