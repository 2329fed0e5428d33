' Window code-behind for a media player that hands user actions to one Controller and shows that
' controller's state in its own controls. The Loaded handler creates the controller and starts a
' one-second timer that copies the playback position into the seek slider. Every other handler
' uses the controller field, so they rely on Loaded having run first. The leftmost 50-pixel strip
' of the window acts as a drag handle and shows a hand cursor.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32

Class Player
    ''' <summary>
    ''' Assigned only in frmPlayer_Loaded.
    ''' </summary>
    Private playerController As Controller
    Private tmrSeeker As DispatcherTimer

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ' @see http://www.wpf-tutorial.com/wpf-application/drag-and-drop/
#Region "Dropping"

    Private Sub frmPlayer_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles frmPlayer.Drop
        ' The dropped files are handed over first, and then the playlist source is refreshed so
        ' the list shows them.
        playerController.DropFiles(e)

        playerController.updatePlaylistSource()
    End Sub
#End Region

#Region "Loading"
    Private Sub frmPlayer_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles frmPlayer.Loaded
        playerController = Controller.instance(Me)

        ' DispatcherTimer ticks on the UI thread, so tick can set the slider directly.
        tmrSeeker = New DispatcherTimer
        tmrSeeker.Interval = TimeSpan.FromMilliseconds(1000)
        AddHandler tmrSeeker.Tick, AddressOf tick
        tmrSeeker.Start()

    End Sub

    Private Sub tick()
        ' The slider can lag the real position by up to one timer interval, which is one second.
        sdrSeeker.Value = playerController.Position

    End Sub

    Private Sub btnClose_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Unloaded
        ' Controller cleanup is tied to the close button's Unloaded event rather than to the
        ' window's.
        playerController.unload()
    End Sub
#End Region

#Region "Custom Dragging"
    Private Sub frmPlayer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles frmPlayer.MouseDown
        ' Only a left-button press at X <= 50 starts a window drag. A click at X = 30 moves the
        ' window, and one at X = 80 does nothing.
        If (e.GetPosition(Me).X <= 50 And (e.LeftButton = Input.MouseButtonState.Pressed)) Then
            Me.DragMove()
        End If
    End Sub
#End Region

#Region "Cursor animation"
    Private Sub frmPlayer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles frmPlayer.MouseMove
        ' Uses the same 50-pixel strip as MouseDown. The cursor is assigned only when it must
        ' change, and Nothing restores the default.
        If (e.GetPosition(Me).X <= 50) Then
            If (Me.Cursor Is Nothing) Then
                Me.Cursor = Windows.Input.Cursors.Hand
            End If
        Else
            If (Me.Cursor IsNot Nothing) Then
                Me.Cursor = Nothing
            End If
        End If
    End Sub
#End Region

#Region "Colors and Picture"

    Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPlay.Click
        If playerController.isPlaying Then
            playerController.Pause()
        Else
            playerController.Play()
        End If
    End Sub
#End Region

#Region "Playstatus changing"
    Public Sub changePlayStatus(ByVal playing As Boolean)
        ' The value is inverted: while playing, the pause image shows; otherwise the play image
        ' does. changeStatus uses trueImage when its flag is True.
        changeStatus(imgPlay, Not playing, "Knob%20Play.png", "Knob%20Pause.png")
    End Sub


    Public Sub changeStatus(ByVal source As Object, ByVal flag As Boolean, ByVal trueImage As String, ByVal falseImage As String)
        source.Source = getImageSource(IIf(flag, "pack://application:,,,/images/" & trueImage, "pack://application:,,,/images/" & falseImage))
    End Sub

    Private Function getImageSource(ByVal path As String) As ImageSource
        ' ImageSourceConverter parses the pack URI string into an ImageSource.
        Dim converter As ImageSourceConverter = New ImageSourceConverter
        Return converter.ConvertFromString(path)
    End Function

    Public Sub changeTitle(ByVal title As String)
        tbTitle.Text = title
    End Sub

#End Region

#Region "Seeker"
    Private Sub sdrSeeker_PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles sdrSeeker.PreviewMouseUp
        ' Seeks once, when the mouse is released, instead of on every value change during a drag.
        playerController.Position = sdrSeeker.Value

    End Sub

    Sub onMediaOpened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Sets the slider range from the controller so that the values written by tick fit within
        ' it.
        sdrSeeker.Maximum = playerController.Maximum
    End Sub
#End Region

#Region "MainMenu"
    Private Sub mnuLibrary_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLibrary.Click
        playerController.switchLibrary()

    End Sub


    Private Sub btnForward_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnForward.Click
        playerController.PlayForward()
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBack.Click
        playerController.PlayBackward()
    End Sub

    Private Sub mnuShuffle_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuShuffle.Click
        playerController.Playlist.Shuffle = mnuShuffle.IsChecked
    End Sub

    Private Sub mnuOpenFile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuOpenFile.Click
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Alle Dateien|*.mp3;*.avi;*.mpg;*.mpeg;*.wav;*.mid;*.midi;*.wav;*.wma;*.wmv"
        dlg.Multiselect = True

        If dlg.ShowDialog() Then
            ' The old playlist is emptied. Each chosen file is then registered in the library,
            ' added to the playlist, and playback starts.
            playerController.Playlist.Clear()
            For Each file As String In dlg.FileNames

                Dim element As Media.mediaElement = playerController.Library.addMediaElement(file)
                playerController.Playlist.addFile(element)

            Next

            playerController.Play()
        End If
    End Sub

    Private Sub mnuOpenPlaylist_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuOpenPlaylist.Click
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Alle Dateien|*.m3u;*.wpl"
        dlg.Multiselect = False

        If dlg.ShowDialog() Then
            ' Replaces the whole playlist object instead of clearing the existing one.
            playerController.Playlist = Playlist.fromFile(dlg.FileName)
            playerController.Play()
        End If
    End Sub
#End Region


End Class
