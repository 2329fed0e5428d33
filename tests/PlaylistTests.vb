Imports System.IO
Imports Xunit

Public Class PlaylistTests

    ''' <summary>
    ''' The name serves as both title and file stem, so equal names give equal file paths, which the
    ''' removeDuplicates test relies on.
    ''' </summary>
    Private Shared Function track(ByVal name As String) As Media.mediaElement
        Return New Media.mediaElement(name & ".mp3", name, "0", "", "")
    End Function

    Private Shared Function playlistOf(ByVal ParamArray names() As String) As Playlist
        Dim pl As New Playlist()
        For Each name In names
            pl.addFile(track(name))
        Next
        Return pl
    End Function

    <Fact>
    Public Sub GetNextGoesInOrderAndWrapsToTheFirst()
        Dim pl = playlistOf("a", "b")
        Assert.Equal("a", pl.getNext().Title)
        Assert.Equal("b", pl.getNext().Title)
        ' A third call past the last entry wraps back to the first.
        Assert.Equal("a", pl.getNext().Title)
    End Sub

    <Fact>
    Public Sub GetNextWithMediaPlaysItAndGoesOnFromThere()
        Dim pl = playlistOf("a", "b", "c")
        ' Passing an entry returns that same instance and makes it current, and the following
        ' getNext continues from its position, giving c.
        Assert.Same(pl.items(1), pl.getNext(pl.items(1)))
        Assert.Same(pl.items(1), pl.current)
        Assert.Equal("c", pl.getNext().Title)
    End Sub

    <Fact>
    Public Sub GetPrevGoesBackAlongWhatPlayed()
        Dim pl = playlistOf("a", "b", "c")
        pl.getNext()
        pl.getNext(pl.items(2))
        ' The play order was a then c, so stepping back lands on a rather than on b, which sits
        ' next to c in the list.
        Assert.Equal("a", pl.getPrev().Title)
        Assert.Equal("a", pl.current.Title)
    End Sub

    <Fact>
    Public Sub ShuffleDrawsEveryEntryAndNothingElse()
        Dim pl = playlistOf("a", "b")
        pl.Shuffle = True
        Dim drawn As New HashSet(Of Media.mediaElement)
        ' The draws come from only two entries; the count and subset checks together accept only
        ' those two, each drawn at least once.
        For i = 1 To 200
            drawn.Add(pl.getNext())
        Next
        Assert.Equal(2, drawn.Count)
        Assert.Subset(New HashSet(Of Media.mediaElement)(pl.items), drawn)
    End Sub

    <Fact>
    Public Sub AddFileIgnoresNothing()
        Dim pl As New Playlist()
        Assert.Null(pl.addFile(Nothing))
        Assert.Equal(0, pl.Length)
        ' An empty playlist gives Nothing from getNext rather than failing.
        Assert.Null(pl.getNext())
    End Sub

    <Fact>
    Public Sub ClearStartsAgainFromTheNewFirstEntry()
        Dim pl = playlistOf("a", "b")
        pl.getNext()
        pl.Clear()
        Assert.Equal(0, pl.Length)
        Assert.False(pl.isPlaying())
        pl.addFile(track("c"))
        ' After Clear, playback restarts at the first entry added afterwards instead of resuming
        ' from the old position.
        Assert.Equal("c", pl.getNext().Title)
    End Sub

    <Fact>
    Public Sub RemoveDuplicatesKeepsTheFirstOfEachFile()
        Dim pl = playlistOf("a", "a", "a", "b", "a", "b")
        pl.removeDuplicates()
        Assert.Equal(New String() {"a", "b"}, pl.items.Select(Function(m) m.Title).ToArray())
    End Sub

    <Fact>
    Public Sub SavePlaylistM3UWritesHeaderAndEntries()
        Dim file = Path.GetTempFileName()
        Try
            Dim pl As New Playlist()
            pl.addFile(New Media.mediaElement(Path.Combine("music", "one.mp3"), "One", "0", "", ""))
            pl.savePlaylistM3U(file)
            ' The expected lines are the header, an EXTINF line carrying 0 and the file name
            ' without its folder, then the full path, and the trailing empty string means an empty
            ' line ends the file.
            Assert.Equal(New String() {"#EXTM3U", "#EXTINF:0,one.mp3", Path.Combine("music", "one.mp3"), ""},
                         IO.File.ReadAllLines(file))
        Finally
            ' The Finally block removes the temp file even when an assertion fails.
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' The .m3u and .wpl branches name Controller and MessageBox, which Mono can't load.
    ''' </summary>
    <Fact>
    Public Sub FromFileGivesNothingForOtherExtensions()
        Assert.Null(Playlist.fromFile("list.txt"))
    End Sub

End Class
