Imports System.Diagnostics

#Region "Namespace"
Namespace MyriadSyncCore6
#End Region

    ''' <summary>
    ''' Pairs a media ID with its last-modified time in UTC, and both are plain settable properties
    ''' with no validation.
    ''' </summary>
    <DebuggerDisplay("ID:{MediaId}, Modified UTC:{LastModifiedUtc}")>
    Public Class MediaItemModifiedInfo

        Public Property MediaId As Integer

        Public Property LastModifiedUtc As Date

    End Class

#Region "Namespace"
End Namespace
#End Region
