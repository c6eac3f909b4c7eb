' Reads deletion records newer than a cutoff from the DeletedMedia table and keeps the latest
' delete time it has seen in LastReadDateUtc. With useLastReadDate set, each later call on the
' same instance skips rows that an earlier call already returned.
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadSyncCore6 

Public Class MediaSyncDeletedMedia
    Public Property MyriadDatabase As MyriadDatabase
    Public Property LastReadDateUtc As Data.SqlTypes.SqlDateTime

    Public Sub New(ByVal myriadDatabase As MyriadDatabase)
        MyBase.New
        Me.MyriadDatabase = myriadDatabase
    End Sub

    Public Async Function GetDeletedItemsAsync(ByVal useLastReadDate As Boolean, ByVal deletedAfterUtc As DateTime) As Task(Of List(Of MediaItemDeletedInfo))
        Dim deletedItems As New List(Of MediaItemDeletedInfo)()
        Try
            Using cn = Await MyriadDatabase.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(MyriadDatabase.DatabaseName, True)
                Using cmd As New SqlCommand("SELECT * FROM [DeletedMedia] WHERE [DeleteDateUtc] > @DeletedAfter", cn)
                    cmd.Parameters.AddWithValue("@DeletedAfter", deletedAfterUtc)
                    ' A null LastReadDateUtc, which is the default until a row is read, leaves
                    ' only the deletedAfterUtc filter; otherwise both filters apply, so the later
                    ' of the two dates decides.
                    If useLastReadDate AndAlso Not LastReadDateUtc.IsNull Then
                        cmd.CommandText &= " AND [DeleteDateUtc] > @DeleteDate"
                        cmd.Parameters.AddWithValue("@DeleteDate", LastReadDateUtc)
                    End If
                    cmd.CommandText &= " ORDER BY [MediaId]"

                    Using rdr = Await Common6.DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)
                        While Await rdr.ReadAsync()
                            Dim dt As Date = Convert.ToDateTime(rdr("DeleteDateUtc"))
                            ' Rows come ordered by MediaId rather than by date, so the maximum is
                            ' kept row by row: dates of 10:00 then 09:00 leave the mark at 10:00.
                            If LastReadDateUtc.IsNull OrElse dt > LastReadDateUtc Then
                                LastReadDateUtc = dt
                            End If
                            deletedItems.Add(New MediaItemDeletedInfo(CInt(Val(rdr("MediaId"))), dt))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The exception is logged and rethrown, so the caller gets no partial list, although
            ' LastReadDateUtc may already have moved forward.
            ___BRDebug.AppendException2(ex)
            Throw
        End Try
        Return deletedItems
    End Function



End Class


End Namespace
