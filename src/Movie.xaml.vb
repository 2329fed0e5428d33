''' <summary>
''' Window around mediaPlayer that forwards its opened and ended events to the shared controller and
''' sizes itself to what is playing. Each time media opens, the window resets to natural size and
''' then shows itself only when the media has video. The size menu rescales the current video
''' through changeSize.
''' </summary>
Public Class Movie

    Private Sub border_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles border.MouseDown
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub mediaPlayer_MediaEnded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mediaPlayer.MediaEnded
        Playr.Controller.instance(Nothing).onMediaEnded(sender, e)
    End Sub

    Private Sub mediaPlayer_MediaOpened(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mediaPlayer.MediaOpened
        changeSize()
        Playr.Controller.instance(Nothing).onMediaOpened(sender, e)

        If mediaPlayer.HasVideo Then
            Me.frmMovie.Show()
        Else
            Me.frmMovie.Hide()
        End If

    End Sub

    Private Sub changeSize(Optional ByVal m As Double = 1)
        ' A zero natural width is treated as having no video: the window becomes a fixed 108 by
        ' 108 square showing the album image, whatever scale is asked for.
        If (mediaPlayer.NaturalVideoWidth = 0) Then
            'Show the album cover
            Me.frmMovie.Width = 108
            Me.frmMovie.Height = 108
            Me.imgAlbum.Visibility = Windows.Visibility.Visible
        Else
            'Show the video
            Me.imgAlbum.Visibility = Windows.Visibility.Hidden
            ' Scale m multiplies the natural size and then 8 units are added to each dimension;
            ' for example, a 640 by 360 video at 0.5 gives a 328 by 188 window.
            Me.frmMovie.Width = mediaPlayer.NaturalVideoWidth * m + 8
            Me.frmMovie.Height = mediaPlayer.NaturalVideoHeight * m + 8
        End If
    End Sub

    Private Sub mnuSize25_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSize25.Click
        changeSize(0.25)
    End Sub

    Private Sub mnuSize50_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSize50.Click
        changeSize(0.5)
    End Sub

    Private Sub mnuSize100_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSize100.Click
        changeSize()
    End Sub

    Private Sub mnuSize200_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSize200.Click
        changeSize(2)
    End Sub

End Class
