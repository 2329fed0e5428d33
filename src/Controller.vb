' Coordinates playback as a shared singleton. The constructor stores itself in inst, loads the
' media library and the last-played playlist, and installs a system-wide low-level keyboard hook.
' It also creates the movie window, whose MediaElement plays every track, and the library window.
' Play, Pause and Stop keep a private status that turns repeated calls into no-ops and report the
' state to the player window. Navigation takes filenames from the playlist and assigns them as the
' MediaElement source. unload closes the windows, removes the hook and saves the playlist for the
' next start.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls


Public Class Controller
    ''' <summary>
    ''' Set by the constructor and returned by instance().
    ''' </summary>
    Public Shared inst As Controller
    ''' <summary>
    ''' Matches the record the low-level hook passes as lParam; structures use sequential layout, so
    ''' the field order must stay as declared.
    ''' </summary>
    Public Structure KBDLLHOOKSTRUCT
        Dim vkCode As Integer
        Dim scanCode As Integer
        Dim flags As Integer
        Dim time As Integer
        Dim dwExtraInfo As Integer
    End Structure
    Private Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Integer
    Private Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As KeyboardHookDelegate, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer
    Private Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As KBDLLHOOKSTRUCT) As Integer

    Private Const WM_KEYUP As Integer = 257
    Private Const WM_SYSKEYUP As Long = 261
    Private Const WH_KEYBOARD_LL As Long = 13
    Private Const VK_RCONTROL As Long = 163
    Private Const VK_UP As Long = 38
    Private Const VK_DOWN As Long = 40
    Private Const VK_LEFT As Long = 37
    Private Const VK_RIGHT As Long = 39

    Private Delegate Function KeyboardHookDelegate(ByVal Code As Integer, ByVal wParam As Integer, ByRef lParam As KBDLLHOOKSTRUCT) As Integer

    ''' <summary>
    ''' Kept in a field so the delegate given to native code stays referenced while the hook is
    ''' installed; a local could be garbage-collected.
    ''' </summary>
    Private cbKeyboard As KeyboardHookDelegate = Nothing '// Keyboard-Callback-Funktion
    ''' <summary>
    ''' Returned by SetWindowsHookEx, used by CallNextHookEx and UnhookWindowsHookEx, and reset to 0
    ''' only after unhooking succeeds.
    ''' </summary>
    Private hwndKeyboard As IntPtr = 0 '// Handle des Keyboard Hooks
    ''' <summary>
    ''' Nothing means the map is closed; isCharmapVisible checks this reference, not the window's
    ''' visibility.
    ''' </summary>
    Private charmapWindow As Charmap = Nothing '// Pointer für das Charmap-Fenster
    Private playerWindow As Player = Nothing '// Pointer für das Player-Fenster
    Private movieWindow As Movie
    Private playerControl As MediaElement
    Private libraryWindow As Library
    Private status As PlayerStatus = PlayerStatus.Stop



    Private Enum PlayerStatus
        Playing
        Pause
        [Stop]
    End Enum

    Public ReadOnly Property Library() As Media
        Get
            Return mlib
        End Get
    End Property

    ''' <summary>
    ''' Only FileNotFoundException is caught: its message and stack trace are put on the clipboard
    ''' and shown, and any fields not yet assigned stay Nothing.
    ''' </summary>
    Public Sub New(ByVal player As Player)
        Try
            inst = Me
            mlib = New Media
            mplaylist = Playlist.fromFile(LastPlayedList)
            playerWindow = player

            HookKeyboard()
            movieWindow = New Movie
            playerControl = movieWindow.mediaPlayer
            libraryWindow = New Library
        Catch e As FileNotFoundException
            Clipboard.Clear()
            Clipboard.SetText(e.Message & vbNewLine & e.StackTrace)
            MessageBox.Show(e.Message & vbNewLine & e.StackTrace)
        End Try
    End Sub
    Private mlib As Media
    Private mplaylist As Playlist


    Public Sub addMediaFileToPlaylist(media As Media.mediaElement)
        mplaylist.addFile(media)
    End Sub

    ''' <summary>
    ''' Saves to the same path the constructor reads, so the next start resumes this playlist.
    ''' </summary>
    Public Sub unload()
        closeCharmap() '// Character Map schließen
        UnhookKeyboard()
        movieWindow.Close()
        libraryWindow.Close()
        mplaylist.savePlaylistM3U(LastPlayedList)
    End Sub

    Public ReadOnly Property LastPlayedList() As String
        Get
            Dim patharray As String() = New String() _
                                                      {Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                                                       "Playr", _
                                                       "Library", _
                                                       "lastPlayed.m3u"}
            ' On Windows this gives something like LocalAppData\Playr\Library\lastPlayed.m3u.
            Return String.Join(IO.Path.DirectorySeparatorChar, patharray)
        End Get
    End Property

    Public Sub switchLibrary()
        If libraryWindow.IsVisible Then
            libraryWindow.Hide()
        Else
            libraryWindow.Show()
        End If
    End Sub

    Public Sub closeCharmap()
        If isCharmapVisible() Then
            charmapWindow.Close()
            charmapWindow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The guard keeps a second map window from opening.
    ''' </summary>
    Public Sub showCharmap()
        If isCharmapVisible() Then
            Exit Sub
        End If
        charmapWindow = New Charmap
        charmapWindow.Show()
    End Sub

    Public Function isCharmapVisible() As Boolean
        Return charmapWindow IsNot Nothing
    End Function


    Public Property Playlist() As Playlist
        Get
            Return mplaylist
        End Get

        Set(ByVal value As Playlist)
            mplaylist = value
            updatePlaylistSource()
        End Set
    End Property

    Public Sub updatePlaylistSource()
        libraryWindow.updatePlaylistSource()
    End Sub


    ''' <summary>
    ''' Recurses depth-first, adding subdirectories before this folder's files, and adds every file
    ''' without the extension filter DropFiles uses.
    ''' </summary>
    Public Sub addDirectory(dir As String)
        Dim M As Media.mediaElement
        For Each currDir As String In IO.Directory.GetDirectories(dir)
            addDirectory(currDir)
        Next
        For Each currFile As String In IO.Directory.GetFiles(dir)
            M = mlib.addMediaElement(currFile)
            mplaylist.addFile(M)
        Next
    End Sub


    Public Sub DropFiles(e As DragEventArgs)
        Dim data As Object
        Dim M As Media.mediaElement
        data = e.Data.GetData(DataFormats.FileDrop, True)
        ' GetExtension includes the leading dot; it is lowered so ".MP3" matches ".mp3".
        Dim exts As String() = ".mp3;.avi;.mpg;.mpeg;.wav;.mid;.midi;.wav;.wma;.wmv".Split(";")

        For Each str As String In data
            ' Dropped folders are added recursively; single files are added only when their
            ' extension is listed.
            If New IO.DirectoryInfo(str).Attributes.HasFlag(FileAttributes.Directory) Then
                Me.addDirectory(str)
            Else
                If (exts.Contains(IO.Path.GetExtension(str).ToLower())) Then
                    M = mlib.addMediaElement(str)
                    mplaylist.addFile(M)
                End If
            End If
        Next
        ' Play is called even if nothing was added; it returns early on an empty playlist.
        Play()
    End Sub

    ''' <summary>
    ''' Already playing means nothing happens. With no source, or a playlist that reports it is not
    ''' playing, the next item is loaded; otherwise the current source resumes, for example after
    ''' Pause.
    ''' </summary>
    Public Sub Play()
        If status = PlayerStatus.Playing Then
            Exit Sub
        End If
        ' Or evaluates both sides, so mplaylist.isPlaying() runs even when Source is Nothing.
        If (playerControl.Source Is Nothing) Or (mplaylist.isPlaying() = False) Then
            ' An empty playlist leaves status unchanged.
            If (mplaylist.Length = 0) Then Exit Sub
            playerControl.Source = New System.Uri(mplaylist.getNext(Nothing).Filename)
        End If
        playerControl.Play()
        status = PlayerStatus.Playing
        playerWindow.changePlayStatus(isPlaying)
        playerWindow.changeTitle(mplaylist.current.Title)
    End Sub

    ''' <summary>
    ''' Skips the status check and lets getNext(media) choose the given item.
    ''' </summary>
    Public Sub PlayFile(ByVal media As Media.mediaElement)
        playerControl.Source = New System.Uri(mplaylist.getNext(media).Filename)
        playerControl.Play()
        status = PlayerStatus.Playing
        playerWindow.changePlayStatus(isPlaying)
        playerWindow.changeTitle(mplaylist.current.Title)
    End Sub

    ''' <summary>
    ''' Unlike Play and Pause, this does not notify the player window.
    ''' </summary>
    Public Sub [Stop]()
        If status = PlayerStatus.Stop Then
            Exit Sub
        End If
        playerControl.Stop()
        status = PlayerStatus.Stop
    End Sub

    Public Sub Pause()
        If status = PlayerStatus.Pause Then
            Exit Sub
        End If
        playerControl.Pause()
        status = PlayerStatus.Pause
        playerWindow.changePlayStatus(isPlaying)
    End Sub

    ''' <summary>
    ''' Changes only the source and title; status is left unchanged.
    ''' </summary>
    Public Sub PlayForward()
        If mplaylist.Length = 0 Then
            [Stop]()
        Else
            playerControl.Source = New System.Uri(mplaylist.getNext(Nothing).Filename)
            playerWindow.changeTitle(mplaylist.current.Title)
        End If
    End Sub

    Public Sub PlayBackward()
        playerControl.Source = New System.Uri(mplaylist.getPrev().Filename)
        playerWindow.changeTitle(mplaylist.current.Title)
    End Sub

    Public ReadOnly Property isPlaying() As Boolean
        Get
            Return status = PlayerStatus.Playing
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds in both directions; setting 1500.7 gives CInt 1501, a 1.501-second TimeSpan.
    ''' </summary>
    Public Property Position() As Double
        Get
            Return playerControl.Position.TotalMilliseconds
        End Get
        Set(ByVal value As Double)
            playerControl.Position = New TimeSpan(0, 0, 0, 0, CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' Pairs with Position as the millisecond range of the open media.
    ''' </summary>
    Public ReadOnly Property Maximum() As Double
        Get
            Return playerControl.NaturalDuration.TimeSpan.TotalMilliseconds
        End Get
    End Property

    Public Sub onMediaOpened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        playerWindow.onMediaOpened(sender, e)
        ' Runs after the player window's handler and overwrites tbContent with the filename and
        ' natural duration.
        playerWindow.tbContent.Text = mplaylist.current.Filename & " - Dauer:" & playerControl.NaturalDuration.ToString

    End Sub

    ''' <summary>
    ''' Advances automatically when a track finishes.
    ''' </summary>
    Public Sub onMediaEnded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        PlayForward()
    End Sub

    ''' <summary>
    ''' Passing a Player builds a new controller that replaces the shared one; without an argument
    ''' it returns the existing one, or Nothing before the first creation.
    ''' </summary>
    Public Shared Function instance(Optional ByVal ref As Player = Nothing) As Controller
        If ref IsNot Nothing Then
            inst = New Controller(ref)
        End If
        Return inst
    End Function

    ''' <summary>
    ''' Acts only on key-up, so a held key toggles once. Right Ctrl opens or closes the map; while
    ''' it is open, Up pauses, Down plays, Left goes back and Right goes forward. Every event is
    ''' still passed on through CallNextHookEx, so keys reach other applications.
    ''' </summary>
    Function KeyboardCallback(ByVal Code As Integer, ByVal wParam As Integer, ByRef lParam As KBDLLHOOKSTRUCT) As Integer
        If wParam = WM_KEYUP Or wParam = WM_SYSKEYUP Then
            If lParam.vkCode = VK_RCONTROL Then
                If isCharmapVisible() Then
                    closeCharmap()
                Else
                    showCharmap()
                End If
            ElseIf isCharmapVisible() Then
                Select Case lParam.vkCode
                    Case VK_UP
                        Pause()
                    Case VK_DOWN
                        Play()
                    Case VK_LEFT
                        PlayBackward()
                    Case VK_RIGHT
                        PlayForward()
                    Case Else
                        Exit Select
                End Select

            End If
        End If
        Return CallNextHookEx(hwndKeyboard, Code, wParam, lParam)
    End Function

    Public Sub UnhookKeyboard()
        Dim ret As Integer

        ret = UnhookWindowsHookEx(hwndKeyboard)
        If ret <> 0 Then
            hwndKeyboard = 0
        End If
    End Sub

    Public Sub HookKeyboard()
        cbKeyboard = AddressOf KeyboardCallback

        ' Thread id 0 with WH_KEYBOARD_LL installs the hook for the whole desktop, not just this
        ' process.
        hwndKeyboard = SetWindowsHookEx(WH_KEYBOARD_LL, cbKeyboard, Process.GetCurrentProcess.MainModule.BaseAddress, 0)

    End Sub
End Class
