Imports System.Windows

''' <summary>
''' Media library stored in a SQL Server Compact file, with a media table and an id3tag table,
''' mirrored in memory by items.
''' </summary>
Public Class Media

    ''' <summary>
    ''' One library entry. nextMedia and prevMedia are set by Playlist.getNext to chain the play
    ''' history.
    ''' </summary>
    Class mediaElement
        Private sFilename As String
        Private sTitle As String
        Private iLength As Integer
        Private aArtist As String
        Private aAlbum As String

        Private mNextMedia As mediaElement
        Private mPrevMedia As mediaElement

        Property nextMedia As mediaElement
            Get
                Return mNextMedia
            End Get
            Set(ByVal value As mediaElement)
                mNextMedia = value
            End Set
        End Property

        Property prevMedia As mediaElement
            Get
                Return mPrevMedia
            End Get
            Set(ByVal value As mediaElement)
                mPrevMedia = value
            End Set
        End Property
        Public tags As List(Of ID3.Frame)

        ''' <summary>
        ''' src and Filename return the same full path; Playlist compares entries by src.
        ''' </summary>
        ReadOnly Property src() As String
            Get
                Return sFilename
            End Get
        End Property

        ReadOnly Property Title() As String
            Get
                Return sTitle
            End Get
        End Property

        ReadOnly Property Artist() As String
            Get
                Return aArtist
            End Get
        End Property

        ReadOnly Property Album() As String
            Get
                Return aAlbum
            End Get
        End Property

        ReadOnly Property Filename() As String
            Get
                Return sFilename
            End Get
        End Property

        ''' <summary>
        ''' length is a String assigned to an Integer field, so it is converted implicitly. Text
        ''' that isn't numeric throws here.
        ''' </summary>
        Sub New(ByVal filename As String, ByVal title As String, ByVal length As String, ByVal artist As String, ByVal album As String)
            sFilename = filename
            sTitle = title
            iLength = length
            aAlbum = album
            aArtist = artist
        End Sub

    End Class

    ''' <summary>
    ''' A single connection, opened in initDatabase and kept open, shared by every query.
    ''' </summary>
    Private cn As System.Data.SqlServerCe.SqlCeConnection
    ''' <summary>
    ''' Keyed by full path as produced in addMediaElement; searchMediaFiles maps database rows back
    ''' to these objects.
    ''' </summary>
    Private items As New Dictionary(Of String, mediaElement)


    ''' <summary>
    ''' initDatabase must open cn before initLibrary queries it. On a first run initDatabase also
    ''' starts the background scan, whose synchronized addMediaElement calls wait while initLibrary
    ''' holds the lock.
    ''' </summary>
    Public Sub New()
        initDatabase()
        initLibrary()
    End Sub

    ''' <summary>
    ''' Synchronized like initLibrary and addMediaElement: the first run's scan adds media on its own
    ''' thread, and items and the connection must not be used by two threads at once.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Public Function searchMediaFiles(ByVal tag As String) As List(Of mediaElement)
        Dim result As New List(Of mediaElement)
        ' The %...% pattern matches any tag value containing the text. Passing it as a parameter
        ' keeps it out of the SQL, but % and _ in tag still act as wildcards.
        Dim query As New System.Data.SqlServerCe.SqlCeCommand("SELECT DISTINCT media FROM id3tag WHERE value LIKE @p", Me.cn)
        query.Parameters.Add("@p", String.Format("%{0}%", tag))
        Dim res As System.Data.SqlServerCe.SqlCeResultSet = query.ExecuteResultSet(System.Data.SqlServerCe.ResultSetOptions.Scrollable)
        If res.HasRows Then
            While res.Read()
                ' DISTINCT gives each file once even when several of its tag values match. Item
                ' throws if a row names a file that isn't in items.
                result.Add(Me.items.Item(res.Item("media")))
            End While
        End If
        res.Close()
        Return result
    End Function

    Public Sub scanDirectory(ByVal dir As String)
        ' The scan runs on its own thread so the caller returns at once.
        Dim t As New System.Threading.Thread(AddressOf Me.scanWorker)
        t.Start(dir)
    End Sub

    ''' <summary>
    ''' A folder that can't be listed, or a file that can't be read, is left out and the scan goes on.
    ''' </summary>
    Sub scanWorker(ByVal dir As String)
        ' Depth-first: files in this folder first, then each subfolder. The outer Catch is per
        ' call, so a failing folder ends only that folder.
        Dim _file As String
        Try
            For Each _file In IO.Directory.GetFiles(dir)
                ' Only .mp3 files are scanned, although addMediaElement also accepts other media
                ' extensions.
                If (IO.Path.GetExtension(_file).ToLower() = ".mp3") Then
                    Try
                        Me.addMediaElement(_file)
                    Catch
                    End Try
                End If
            Next
            Dim _dir As String
            For Each _dir In System.IO.Directory.GetDirectories(dir)
                Me.scanWorker(_dir)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Loads every media row into items. filename is the table's primary key, so Dictionary.Add
    ''' never meets a duplicate from this query.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Sub initLibrary()
        Dim query As New System.Data.SqlServerCe.SqlCeCommand("SELECT * FROM media", Me.cn)
        Dim res As System.Data.SqlServerCe.SqlCeResultSet = query.ExecuteResultSet(System.Data.SqlServerCe.ResultSetOptions.Scrollable)
        If res.HasRows Then
            While res.Read()
                ' Columns are read by name, and the author column becomes Artist.
                Me.items.Add(res.Item("filename"), New mediaElement(res.Item("filename"), res.Item("title"), res.Item("length"), res.Item("author"), res.Item("album")))
            End While
        End If
    End Sub

    Sub initDatabase()
        Me.cn = New System.Data.SqlServerCe.SqlCeConnection(Me.connectionString)

        ' A missing library file is treated as a first run: create the folder, the database and
        ' the tables, then start the scan.
        If Not System.IO.File.Exists(Me.LibraryFile) Then
            Dim engine As New System.Data.SqlServerCe.SqlCeEngine(Me.connectionString)
            ' Creates the Playr\Library folder chain; CreateDirectory does nothing for parts that
            ' already exist.
            System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Me.LibraryFile))
            engine.CreateDatabase()

            Me.cn.Open()
            Dim cm As System.Data.SqlServerCe.SqlCeCommand
            ' filename is the primary key, so inserting the same path twice fails.
            cm = New System.Data.SqlServerCe.SqlCeCommand("CREATE TABLE media ( filename NVARCHAR(255) NOT NULL PRIMARY KEY," & _
                "title NVARCHAR(200) NOT NULL," & _
                "length INT," & _
                "author NVARCHAR(100)," & _
                "album NVARCHAR(100))", cn)
            cm.ExecuteNonQuery()

            cm = New System.Data.SqlServerCe.SqlCeCommand("CREATE TABLE tag ( media NVARCHAR(255) NOT NULL," & _
                                  "text NVARCHAR(200) NOT NULL)", cn)
            ' One row per frame with no key, so a file can have many rows.
            cm = New System.Data.SqlServerCe.SqlCeCommand("CREATE TABLE id3tag ( media NVARCHAR(255) NOT NULL," & _
                                  "tag NVARCHAR(255) NOT NULL," & _
                                  "value NTEXT NOT NULL)", cn)
            cm.ExecuteNonQuery()
            MessageBox.Show("Bei der ersten Programmausführung wird im Hintergrund der Musikordner durchsucht und indiziert")
            ' scanDirectory returns immediately, so initLibrary next loads an empty table while
            ' the scan adds entries.
            Me.scanDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.MyMusic))
        Else
            Me.cn.Open()
        End If
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Public Function addMediaElement(ByVal filename As String) As mediaElement
        ' Normalizing to a full path makes relative and absolute forms of one file share a key.
        ' For example, "music\a.mp3" is resolved against the current directory.
        filename = New IO.DirectoryInfo(filename).FullName
        ' A known file returns its cached element without reading tags or touching the database.
        If Me.items.ContainsKey(filename) Then
            Return Me.items(filename)
        End If

        ' For anything other than .mp3 this yields an empty list, so the title falls back to the
        ' file name and the author stays "Unknown".
        Dim tags As List(Of ID3.Frame) = ID3.getID3V2Tag(filename)
        Dim element As mediaElement
        Dim author As String = "Unknown"
        Dim album As String = ""
        Dim title As String = IO.Path.GetFileNameWithoutExtension(filename)

        ' Any other extension returns Nothing, which Playlist.addFile ignores.
        Dim exts = ".mp3;.avi;.mpg;.mpeg;.wav;.mid;.midi;.wav;.wma;.wmv".Split(";")
        If Not exts.Contains(IO.Path.GetExtension(filename).ToLower()) Then
            Return Nothing
        End If

        ' Every frame is stored as a raw row. The three known IDs then override the defaults, and
        ' a later frame with the same ID wins.
        For Each tag As ID3.Frame In tags

            ' wenn nur so angelegt werden soll
            Dim query As New System.Data.SqlServerCe.SqlCeCommand("INSERT INTO id3tag (media, tag, value) VALUES (@1, @2, @3)", cn)
            query.Parameters.Add("@1", filename)
            query.Parameters.Add("@2", tag.Name)
            query.Parameters.Add("@3", tag.Data)
            query.ExecuteNonQuery()

            Select Case (tag.Name)
                Case "TPE1", "TP1"
                    author = tag.Data
                Case "TALB", "TAL"
                    album = tag.Data
                Case "TIT2", "TT2"
                    title = tag.Data
            End Select
        Next
        ' The media row is written after all tag rows, with length always 0.
        Dim query2 As New System.Data.SqlServerCe.SqlCeCommand("INSERT INTO media (filename, title, length, author, album) VALUES (@0, @1, @2, @3, @4)", cn)
        query2.Parameters.Add("@0", filename)
        query2.Parameters.Add("@1", title)
        query2.Parameters.Add("@2", 0)
        query2.Parameters.Add("@3", author)
        query2.Parameters.Add("@4", album)
        query2.ExecuteNonQuery()
        element = New mediaElement(filename, title, 0, author, album)
        ' The element enters items last, while the lock is still held, so other callers find
        ' either no entry or a complete one.
        Me.items.Add(filename, element)
        Return element
    End Function

    ReadOnly Property connectionString() As String
        Get
            ' The same string both creates the database in initDatabase and opens it, so the
            ' password part must not change once the file exists.
            Return String.Format("DataSource=""{0}""; Password=""{1}""", _
                                 Me.LibraryFile, _
                                 "<library-password>")
        End Get
    End Property

    ReadOnly Property LibraryFile() As String
        Get
            ' Builds LocalApplicationData\Playr\Library\library.sdf with the platform's separator.
            Dim files() As String = {Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                                    "Playr", _
                                    "Library", _
                                    "library.sdf"}
            Return Join(files, IO.Path.DirectorySeparatorChar)
        End Get
    End Property

End Class
