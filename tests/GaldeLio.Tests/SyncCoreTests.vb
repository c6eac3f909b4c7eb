Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadSyncCore6
Imports Microsoft.Graph.Models
Imports Xunit

''' <summary>
''' The file-name, date and folder rules the backup jobs rest on, the URL commands, the progress
''' helpers and a RestoreItem's selection.
''' </summary>
Public Class SyncCoreTests

    ''' <summary>
    ''' Pins down the naming and date rules: the expected strings show the exact formats the helpers
    ''' accept.
    ''' </summary>
    <Fact>
    Public Sub FileNameAndDateRules()
        ' The folder is dropped, the base name is upper-cased and the extension lower-cased.
        Assert.Equal("TRACK.mp3", ToNiceFilename("C:\music\track.MP3"))
        Assert.True(IsAudioFile("a.OPUS"))
        Assert.False(IsAudioFile("a.zip"))
        ' A folder prefix is ignored, and the name must be "my" plus exactly six digits before
        ' ".zip", so the seven-digit name on the next line is rejected.
        Assert.True(IsFilenameTransportFile("backup\my052346.zip"))
        Assert.False(IsFilenameTransportFile("my0523467.zip"))
        ' The media id is the six-digit number with its leading zero dropped; a name without that
        ' pattern yields 0.
        Assert.Equal(52346, GetMediaIdFromFile("MY052346.wav"))
        Assert.Equal(0, GetMediaIdFromFile("notes.txt"))
        Dim d = #2024-05-01#
        ' A missing date counts as both before and after any date.
        Assert.True(IsNullOrBefore(Nothing, d) AndAlso IsNullOrAfter(Nothing, d))
        Assert.True(IsNullOrBefore(d.AddDays(-1), d))
        ' The comparison is strict, so an equal date is not after.
        Assert.False(IsNullOrAfter(d, d))
        ' An item counts as deleted when its Deleted facet is set; a bare DriveItem has none.
        Assert.True(IsDriveItemDeleted(New DriveItem With {.Deleted = New Deleted With {.State = "deleted"}}))
        Assert.False(IsDriveItemDeleted(New DriveItem))
    End Sub

    <Fact>
    Public Sub CreateDirectoryCreatesOrFindsAFolder()
        ' A fresh GUID folder keeps runs apart, and two nested levels show that missing parents
        ' are created too.
        Dim dir = Path.Combine(Path.GetTempPath, "galdelio-" & Guid.NewGuid.ToString, "a", "b")
        Assert.True(SharedMethods.CreateDirectory(dir))
        Assert.True(Directory.Exists(dir))
        ' An existing folder with a trailing separator still reports success.
        Assert.True(SharedMethods.CreateDirectory(dir & "\", True))
        ' Empty and root-only paths return False rather than throwing.
        Assert.False(SharedMethods.CreateDirectory("", True))
        Assert.False(SharedMethods.CreateDirectory("\", True))
    End Sub

    <Fact>
    Public Sub HelpLinkRecordsItsMetricsEventAndBlankLinksDoNothing()
        ' Trace output goes to a StringWriter so the test can read what the debug log wrote.
        Using log As New StringWriter, listener As New TextWriterTraceListener(log)
            Trace.Listeners.Add(listener)
            ___BRDebug.DebugEnabled = True
            Try
                ' Blank and whitespace URLs are ignored and log no OpenHelpUrl line.
                Helpers.OpenHelpUrlCommand.Execute(" ")
                Helpers.OpenUrlCommand.Execute("")
                Assert.DoesNotContain("OpenHelpUrl", log.ToString)
                Helpers.OpenHelpUrlCommand.Execute("/nonexistent/galdelio-help.html")
                ' Flushing makes the listener write out before the log is read.
                Trace.Flush()
                Assert.Contains("Helpers.OpenHelpUrl url=/nonexistent/galdelio-help.html", log.ToString)
            Finally
                ' The listener is removed in Finally so later tests don't write into a disposed
                ' writer.
                Trace.Listeners.Remove(listener)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TimeRemainingFallsUntilClosed()
        Dim values As New List(Of TimeSpan)
        Dim remaining As New TimeRemaining(100)
        AddHandler remaining.TimeLeftChanged, Sub(sender, e)
                                                  ' The lock guards the list in case the event is
                                                  ' raised off the test thread.
                                                  SyncLock values
                                                      values.Add(remaining.TimeLeft)
                                                  End SyncLock
                                              End Sub
        remaining.Start()
        Threading.Thread.Sleep(1000)
        remaining.SetLength(1000)
        remaining.SetCurrentPosition(100)
        ' The wait gives the remaining time several chances to be recalculated and fall.
        Threading.Thread.Sleep(2500)
        remaining.Close()
        Dim count = values.Count
        Threading.Thread.Sleep(1200)
        ' After Close, no further events arrive.
        Assert.Equal(count, values.Count)
        Assert.InRange(count, 2, 5)
        ' With 100 of 1000 units done about 1 s after Start, 900 units at about 100 per second
        ' leave roughly 9 s.
        Assert.InRange(values(0).TotalSeconds, 8, 10)
        For i = 1 To count - 1
            ' Each estimate must be strictly smaller than the one before.
            Assert.True(values(i) < values(i - 1))
        Next
    End Sub

    <Fact>
    Public Sub TransferParamsStartReadyAndDisposeTheirToken()
        Dim changed As New List(Of String)
        Dim params As New TransferParams(True)
        AddHandler params.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        Assert.Equal("Ready", params.CurrentProgress.CurrentActionCaption)
        ' Only one notification is expected, so the first assignment must match the starting value
        ' and raise nothing.
        params.TimeRemaining = "00:00:00"
        params.TimeRemaining = "00:01:00"
        Assert.Equal({"TimeRemaining"}, changed)
        params.Dispose()
        ' A disposed CancellationTokenSource throws when its Token is read.
        Assert.Throws(Of ObjectDisposedException)(Function() params.CancellationTokenSource.Token)
        ' With False, Dispose leaves the token source usable and not cancelled.
        Dim kept As New TransferParams(False)
        kept.Dispose()
        Assert.False(kept.CancellationTokenSource.Token.IsCancellationRequested)
    End Sub

    <Fact>
    Public Sub RestoreItemSelectionIsIgnoredWhileActive()
        Dim item As New RestoreItem(7, "MY000007.wav", Nothing, Nothing)
        Assert.Equal(StatusEnum.Unselected, item.Status)
        item.IsSelected = True
        Assert.Equal(StatusEnum.Selected, item.Status)
        ' While active, attempts to clear the selection are ignored.
        item.IsActive = True
        item.IsSelected = False
        Assert.True(item.IsSelected)
        Assert.Equal(StatusEnum.Selected, item.Status)
        item.IsActive = False
        ' Once inactive, clearing the selection applies again.
        item.IsSelected = False
        Assert.Equal(StatusEnum.Unselected, item.Status)
    End Sub

End Class
