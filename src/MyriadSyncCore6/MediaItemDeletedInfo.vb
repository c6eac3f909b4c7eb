Namespace MyriadSyncCore6
''' <summary>
''' Pairs a media ID with the time it was deleted in UTC, and the debugger view shows only the ID.
''' </summary>
<DebuggerDisplay("{MediaId}")> Public Class MediaItemDeletedInfo
    Public MediaId As Integer
    Public DeletedDateUtc As Date

    Public Sub New(mediaId As Integer, dateDeletedUtc As Date)
        Me.MediaId = mediaId
        Me.DeletedDateUtc = dateDeletedUtc
    End Sub

End Class

End Namespace
