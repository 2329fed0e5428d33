Imports System.Xml.XPath
Imports System.IO
Imports System.Windows

''' <summary>
''' Ordered entries plus a play cursor (nowPlaying) and the first and last added items.
''' </summary>
Public Class Playlist
    Private entries As List(Of Media.mediaElement)
    Private nowPlaying As Media.mediaElement
    Private firstItem As Media.mediaElement
    Private lastItem As Media.mediaElement
    Private bShuffle As Boolean = False

    Public Sub New()
        entries = New List(Of Media.mediaElement)
    End Sub

    ''' <summary>
    ''' Resetting the cursor makes the next getNext start from the first item again.
    ''' </summary>
    Public Sub Clear()
        entries.Clear()
        nowPlaying = Nothing
        firstItem = Nothing
        lastItem = Nothing
    End Sub

    ReadOnly Property Length() As Integer
        Get
            Return entries.Count
        End Get
    End Property

    ''' <summary>
    ''' Keeps the first copy of each path. For example, A, B, A, C, B becomes A, B, C. j is not
    ''' advanced after a removal because the following item shifts into position j.
    ''' </summary>
    Sub removeDuplicates()
        Dim i As Integer
        While i < entries.Count
            Dim j = i + 1
            While j < entries.Count
                If entries.Item(i).src = entries.Item(j).src Then
                    entries.RemoveAt(j)
                Else
                    j += 1
                End If
            End While
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Chooses the parser by extension, ignoring case; any other extension yields Nothing.
    ''' </summary>
    Public Shared Function fromFile(ByVal filename As String) As Playlist
        Dim pl As New Playlist()
        If (filename.EndsWith(".m3u", StringComparison.OrdinalIgnoreCase)) Then
            Return fromFileM3U(filename, pl)
        ElseIf (filename.EndsWith(".wpl", StringComparison.OrdinalIgnoreCase)) Then
            Return fromFileWpl(filename, pl)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' WPL is SMIL XML; each media element under /smil/body/seq supplies a src attribute. The
    ''' function has no declared type, so it returns Object.
    ''' </summary>
    Private Shared Function fromFileWpl(ByVal filename As String, ByVal pl As Playlist)
        Dim playlistFolder = System.IO.Path.GetDirectoryName(filename)
        If Not IO.File.Exists(filename) Then
            Return Nothing
        End If
        Try
            Dim xmlFile As New XPathDocument(filename)
            Dim xmlNav As XPathNavigator
            xmlNav = xmlFile.CreateNavigator()

            Dim iterate As XPathNodeIterator
            iterate = xmlNav.Select("/smil/body/seq/*")
            While iterate.MoveNext()
                If iterate.Current.Name = "media" Then
                    Dim current = iterate.Current.GetAttribute("src", "")
                    Dim fn As IO.DirectoryInfo
                    ' A colon as the second character marks a drive path such as "C:\a.mp3";
                    ' anything else is resolved against the playlist's folder. A src shorter than
                    ' two characters throws here.
                    If (current.Substring(1, 1) = ":") Then
                        fn = New IO.DirectoryInfo(current)
                    Else
                        fn = New IO.DirectoryInfo(playlistFolder + Path.DirectorySeparatorChar + current)
                    End If
                    ID3.getID3V2Tag(fn.FullName)
                    ' Goes through the shared library so the file is cached and stored. A Nothing
                    ' result for an unsupported extension is dropped by addFile.
                    pl.addFile(Controller.instance(Nothing).Library.addMediaElement(fn.FullName))
                End If
            End While
        Catch ex As Exception
            ' On any error the playlist is returned with the entries read so far.
            MessageBox.Show(ex.Message)
            Return pl
        End Try
        Return pl
    End Function

    ''' <summary>
    ''' Only a line that follows an #EXTINF line is taken as a path; path lines without one are
    ''' skipped.
    ''' </summary>
    Private Shared Function fromFileM3U(ByVal filename As String, ByVal pl As Playlist)
        If Not IO.File.Exists(filename) Then
            Return New Playlist()
        End If
        Dim playlistFolder = System.IO.Path.GetDirectoryName(filename)
        Dim reader As StreamReader
        reader = Encoding.detectFile(New FileStream(filename, FileMode.Open, FileAccess.Read))

        Try
            ' The first line must be exactly "#EXTM3U"; otherwise the empty playlist is returned.
            If Not reader.ReadLine = "#EXTM3U" Then
                Return pl
            End If
            While Not reader.EndOfStream
                Dim zeile = reader.ReadLine()
                If (zeile.Length = 0) Then
                    'Keine weitere Verarbeitung nötig
                ElseIf zeile.StartsWith("#EXTINF:") Then
                    Dim mf = reader.ReadLine()
                    ' An #EXTINF line at the end of the file has no path, so parsing stops.
                    If mf Is Nothing Then Exit While
                    ' For example, "#EXTINF:123,Artist - Song" splits into two parts and gives the
                    ' title "Artist - Song". A title containing a comma gives more parts, so the
                    ' file name is used instead.
                    Dim metaArr = zeile.Split(",")
                    Dim title As String = ""
                    If (metaArr.Length = 2) Then
                        title = metaArr(1)
                    Else
                        title = IO.Path.GetFileName(mf)
                    End If
                    If Not (mf.Substring(1, 1) = ":") Then
                        mf = playlistFolder + IO.Path.DirectorySeparatorChar + mf
                    End If
                    ' Paths that don't exist are skipped without a message.
                    If Not File.Exists(mf) Then
                        Continue While
                    End If
                    Dim fn As IO.DirectoryInfo
                    fn = New IO.DirectoryInfo(mf)
                    pl.addFile(Controller.instance(Nothing).Library.addMediaElement(fn.FullName))
                End If
            End While
        Finally
            ' Closing the reader also closes the FileStream it was built on.
            reader.Close()
        End Try
        Return pl
    End Function

    Public Sub savePlaylistM3U(ByVal filename As String)
        Dim writer As New StreamWriter(filename, False)
        writer.WriteLine("#EXTM3U")
        For Each item As Media.mediaElement In entries
            ' Duration is written as 0 and the file name serves as the title.
            writer.WriteLine("#EXTINF:" & "0," & IO.Path.GetFileName(item.Filename))
            ' WriteLine adds its own line end after vbCrLf, leaving a blank line that fromFileM3U
            ' skips.
            writer.WriteLine(item.Filename + vbCrLf)
        Next
        writer.Close()
    End Sub

    ''' <summary>
    ''' Nothing is ignored. The first item added becomes firstItem, and the latest becomes lastItem.
    ''' </summary>
    Public Function addFile(ByVal media As Media.mediaElement) As Media.mediaElement
        If media Is Nothing Then
            'Nothing ist sehr unschön!
            Return Nothing
        End If
        entries.Add(media)
        If firstItem Is Nothing Then
            firstItem = media
        End If
        lastItem = media
        Return media
    End Function


    ''' <summary>
    ''' With an argument, playback jumps to that item; without one, shuffle picks at random and may
    ''' repeat the current item, otherwise the next index is used, wrapping to firstItem. For
    ''' example, with 3 entries at index 2, 2 + 1 is not below 3, so firstItem comes next.
    ''' </summary>
    Public Function getNext(Optional ByVal media As Media.mediaElement = Nothing) As Media.mediaElement
        If Length = 0 Then
            Return Nothing
        End If
        ' IndexOf finds the first copy, so with duplicates playback continues after the first
        ' occurrence.
        Dim current As Integer = entries.IndexOf(nowPlaying)
        Dim nextItem As Media.mediaElement
        If media Is Nothing Then
            If bShuffle Then
                ' A new Random is made on every call, and the upper bound of Next is exclusive.
                nextItem = entries(New System.Random().Next(0, entries.Count))
            Else
                If current < 0 Then
                    nextItem = firstItem
                ElseIf current + 1 < Length Then
                    nextItem = entries(current + 1)
                Else
                    nextItem = firstItem
                End If
            End If
        Else
            nextItem = media
        End If

        ' Links the history so getPrev can step back. Playing A, B, A leaves A.prevMedia pointing
        ' to B.
        nextItem.prevMedia = nowPlaying
        If Not nowPlaying Is Nothing Then
            nowPlaying.nextMedia = nextItem
        End If
        nowPlaying = nextItem
        Return nextItem
    End Function
    Public Function getPrev() As Media.mediaElement
        ' Steps back along the history links and returns Nothing at its start. Requires nowPlaying
        ' to be set.
        nowPlaying = nowPlaying.prevMedia
        Return nowPlaying
    End Function

    Public Function isPlaying() As Boolean
        Return Not nowPlaying Is Nothing
    End Function

    Property Shuffle() As Boolean
        Get
            Return bShuffle
        End Get
        Set(ByVal value As Boolean)
            bShuffle = value
        End Set
    End Property

    ReadOnly Property current() As Media.mediaElement
        Get
            Return nowPlaying
        End Get
    End Property

    ReadOnly Property items() As List(Of Media.mediaElement)
        Get
            ' Returns the live list, so callers' changes alter the playlist directly.
            Return entries
        End Get
    End Property


End Class
