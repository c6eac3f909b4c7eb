Namespace MyriadCore6

    ''' <summary>
    ''' The kind of a media item, as stored in the ItemType column of the Media table.
    ''' </summary>
    Public Enum MediaItemTypes
        Unknown = 0
        Audio = 1
    End Enum

    Public Class MyriadMedia

        ''' <summary>
        ''' Where an item's details are read from.
        ''' </summary>
        <Flags>
        Public Enum ItemSourceFlags
            Database = 1
        End Enum

        Public Property ItemType As MediaItemTypes

    End Class

    ''' <summary>
    ''' A run of media ids, both ends included.
    ''' </summary>
    Public Class MediaRange
        Public Property StartId As Integer
        Public Property EndId As Integer
    End Class

End Namespace
