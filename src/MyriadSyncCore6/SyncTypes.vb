Namespace MyriadSyncCore6

    ''' <summary>
    ''' The kind of a media sync group, written as its itemType.
    ''' </summary>
    Public Enum SyncItemTypesEnum
        MediaRange
        MediaItemType
    End Enum

    ''' <summary>
    ''' Told when a sync group's media changed. The library's caller implements it.
    ''' </summary>
    Public Interface IMediaSyncGroupCallback
        Sub OnMyriadMediaChanged(group As MediaSyncGroupBase)
    End Interface

    ''' <summary>
    ''' A media file kept in cloud storage.
    ''' </summary>
    Public Class MediaTransportFile
    End Class

    ''' <summary>
    ''' Whether a RestoreItem is selected; Unselected is the default.
    ''' </summary>
    Public Enum StatusEnum
        Unselected
        Selected
    End Enum

    ''' <summary>
    ''' What restoring a RestoreItem does.
    ''' </summary>
    Public Enum ActionEnum
        None
        Restore
    End Enum

    ''' <summary>
    ''' How a local item's last modified time compares with the cloud copy's.
    ''' </summary>
    Public Enum LastModifiedCompareEnum
        Unknown
        Older
        Same
        Newer
    End Enum

End Namespace
