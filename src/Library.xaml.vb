' Library window that searches the controller's media library into lvSearch, and edits and plays
' the controller's shared playlist shown in lvPlaylist. Every action goes through
' Playr.Controller.instance(Nothing). After a change, lvPlaylist is re-bound or refreshed so it
' shows the shared list. Results are kept in the items field and bound to lvSearch only by
' searchFinished, which the search button calls directly and searchMedia queues through the
' dispatcher.
Imports System.Threading
Public Class Library

    Public Delegate Sub searchThreadFinished()

    Dim mousePosition As Windows.Point
    Dim searchThread As Thread
    ''' <summary>
    ''' Created once in the constructor so that searchMedia can queue searchFinished on the
    ''' dispatcher.
    ''' </summary>
    Dim searchFinishedCallback As searchThreadFinished
    Dim items As List(Of Media.mediaElement)
    ''' <summary>
    ''' Counts searchMedia calls, so a call overtaken by a later one can drop its results.
    ''' </summary>
    Dim searchNumber As Integer
    Dim displayNumber As Integer

    Public Sub New()
        InitializeComponent()
        searchFinishedCallback = New searchThreadFinished(AddressOf searchFinished)
        lvPlaylist.ItemsSource = Playr.Controller.instance(Nothing).Playlist.items
    End Sub

    Private Sub frmLibrary_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' A left press in the top 24 units drags the window; presses lower down are ignored here.
        If e.GetPosition(Me).Y < 24 And e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub frmLibrary_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
        If e.GetPosition(Me).Y < 24 And e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            ' Double-clicking that same strip hides the window rather than closing it, so the
            ' instance can be shown again.
            Me.Hide()
        End If
    End Sub

    Sub searchFinished()
        Me.lvSearch.BeginInit()
        Me.lvSearch.ItemsSource = items
        Me.lvSearch.EndInit()
    End Sub


    Sub searchMedia(ByVal q As String)
        searchNumber += 1
        Dim current = searchNumber
        items = Playr.Controller.instance(Nothing).Library.searchMediaFiles(q)
        ' If another searchMedia call started while this one was searching, the newer one wins.
        ' For example, when calls 1 and 2 overlap, call 1 sees searchNumber 2 and exits.
        If searchNumber <> current Then Exit Sub
        ' BeginInvoke runs searchFinished on lvSearch's UI thread, because WPF controls may only
        ' be touched on that thread.
        Me.lvSearch.Dispatcher.BeginInvoke(searchFinishedCallback)
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
        items = Playr.Controller.instance(Nothing).Library.searchMediaFiles(Me.txtSearch.Text)
        searchFinished()
    End Sub

    Private Sub lvSearch_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvSearch.MouseDoubleClick
        If Me.lvSearch.SelectedItems.Count = 0 Then Exit Sub
        addSelectedItems()
        Me.tcContent.SelectedIndex = 0
        'we have to refresh the layout here or the Playlist will not have initialized
        Me.tcContent.UpdateLayout()
        ' SelectedItem is the first selected search result, which addSelectedItems has just put in
        ' the playlist, so it can be selected, scrolled to and played there.
        Me.lvPlaylist.SelectedItem = Me.lvSearch.SelectedItem
        Me.lvPlaylist.ScrollIntoView(Me.lvSearch.SelectedItem)
        Playr.Controller.instance(Nothing).PlayFile(Me.lvSearch.SelectedItem)

    End Sub

    Sub addSelectedItems()
        lvPlaylist.BeginInit()
        For Each item As Media.mediaElement In Me.lvSearch.SelectedItems
            Playr.Controller.instance(Nothing).addMediaFileToPlaylist(item)
        Next
        Me.lvPlaylist.ItemsSource = Playr.Controller.instance(Nothing).Playlist.items
        lvPlaylist.EndInit()
    End Sub

    Private Sub lvPlaylist_Drop(ByVal sender As System.Object, ByVal e As System.Windows.DragEventArgs) Handles lvPlaylist.Drop
        Playr.Controller.instance(Nothing).DropFiles(e)
        updatePlaylistSource()
    End Sub

    ''' <summary>
    ''' Setting ItemsSource to the list it already holds changes nothing, so the items are refreshed
    ''' as well: a drop adds to the same list.
    ''' </summary>
    Sub updatePlaylistSource()
        Me.lvPlaylist.ItemsSource = Playr.Controller.instance(Nothing).Playlist.items
        Me.lvPlaylist.Items.Refresh()
    End Sub

    Private Sub lvPlaylist_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvPlaylist.MouseDoubleClick

        Playr.Controller.instance(Nothing).PlayFile(lvPlaylist.SelectedItem)

    End Sub


    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuAdd.Click
        addSelectedItems()
    End Sub


    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuRemove.Click
        Me.lvPlaylist.BeginInit()
        ' Removes each selected element from the controller's own playlist list.
        For Each item As Media.mediaElement In Me.lvPlaylist.SelectedItems
            Playr.Controller.instance(Nothing).Playlist.items.Remove(item)
        Next
        Me.lvPlaylist.EndInit()
    End Sub

    Private Sub mnuNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuNew.Click
        Playr.Controller.instance(Nothing).Playlist = New Playlist()
    End Sub



End Class
