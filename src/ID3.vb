Imports System.IO
Imports System.Windows

Public Class ID3

    ''' <summary>
    ''' Major versions 2, 3 and 4 stand for ID3v2.2, v2.3 and v2.4, the tag versions whose frame
    ''' layouts getID3V2Tag tells apart.
    ''' </summary>
    Private Shared versions() = New Object() {2, 3, 4}

    ''' <summary>
    ''' Flat list of pairs: each even index holds a frame ID and the next index its display name.
    ''' Three-letter IDs are the ID3v2.2 forms and four-letter IDs the v2.3/v2.4 forms, so both
    ''' spellings map to one name. CommonName walks the list two at a time, so entries must stay
    ''' paired.
    ''' </summary>
    Private Shared commonNames() = New Object() {"PCNT", "Wiedergabeanzahl", _
                                          "TRCK", "Track", _
                                          "TRK", "Track", _
                                          "TENC", "Encoder", _
                                          "TEN", "Encoder", _
                                          "WXXX", "Link", _
                                          "TCOP", "Copyright", _
                                          "TCR", "Copyright", _
                                          "TOPE", "Artist", _
                                          "TOA", "Artist", _
                                          "TCOM", "Komponist", _
                                          "TCO", "Komponist", _
                                          "TCON", "Genre", _
                                          "COMM", "Kommentar", _
                                          "COM", "Kommentar", _
                                          "TYER", "Jahr", _
                                          "TYE", "Jahr", _
                                          "TALB", "Album", _
                                          "TAL", "Album", _
                                          "TPE1", "Artist", _
                                          "TP1", "Artist", _
                                          "TIT2", "Titel", _
                                          "TT2", "Titel", _
                                          "TLAN", "Sprache", _
                                          "TLA", "Sprache", _
                                          "TLEN", "Länge", _
                                          "TMT", "Typ", _
                                          "TMED", "Typ", _
                                          "TPUB", "Herausgeber", _
                                          "TSSE", "Software", _
                                          "TSS", "Software"}

    ''' <summary>
    ''' The ten-byte tag header that getID3V2Tag reads right after the "ID3" marker.
    ''' </summary>
    Public Class Header
        Structure SVersion
            Public Major As Byte
            Public Minor As Byte
        End Structure
        Public Version As SVersion
        Public Flags As Byte 'FEDCBA---
        ''' <summary>
        ''' Tag size without the ten header bytes, decoded from four synchsafe bytes of seven bits
        ''' each, so at most 2^28 - 1.
        ''' </summary>
        Public Size As Integer
        ReadOnly Property Extended() As Boolean
            Get
                ' Bit 6 of the header flags says an extended header follows the header, before the
                ' first frame.
                Return (Flags And &H40) = &H40
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Fields of the extended header, filled by getExtendedHeader in stream order: size, flag count
    ''' and flags, then one optional block for each flag that is set.
    ''' </summary>
    Public Class ExtendedHeader
        Public Size As Integer
        Public FlagCount As Integer
        Public Flags As Byte
        Public RestrictionFlags As Integer
        ''' <summary>
        ''' Flag bits &amp;H40, &amp;H20 and &amp;H10 each say whether one optional block is
        ''' present, and getExtendedHeader tests them in that order.
        ''' </summary>
        ReadOnly Property isUpdate() As Boolean
            Get
                Return (Flags And &H40) = &H40
            End Get
        End Property
        ReadOnly Property CRCPresent() As Boolean
            Get
                Return (Flags And &H20) = &H20
            End Get
        End Property
        ReadOnly Property Restrictions() As Boolean
            Get
                Return (Flags And &H10) = &H10
            End Get
        End Property
        Public CRC As Integer
    End Class

    ''' <summary>
    ''' One frame as read by getID3V2Tag. Size counts the payload bytes including the leading
    ''' encoding byte, and Data holds the decoded payload.
    ''' </summary>
    Public Class Frame
        Public Name As String
        Public Size As Integer
        Public Flags0 As Byte
        Public Flags1 As Byte
        Public Data As String
        Public Encoding As Byte
        Private parentHeader As Header
        ''' <summary>
        ''' Linear search through commonNames. An ID not in the list yields "Unknown", and the
        ''' property has no declared type, so it returns Object.
        ''' </summary>
        ReadOnly Property CommonName()
            Get
                ' Stepping by 2 keeps i on an ID, and i + 1 is its name.
                For i As Short = 0 To commonNames.Length - 1 Step 2
                    If Me.Name = commonNames(i) Then
                        Return commonNames(i + 1)
                    End If
                Next
                Return "Unknown"
            End Get

        End Property

        ''' <summary>
        ''' Keeps the header of the tag this frame was read from.
        ''' </summary>
        Public Sub New(ByVal h As Header)
            Me.parentHeader = h
        End Sub
    End Class

    ''' <summary>
    ''' Reads frames in file order until one of these happens: a name of zero bytes, a name with
    ''' characters outside A-Z and 0-9, a failed payload read, or the stream position passing
    ''' tag.Size. Non-.mp3 files and files that don't start with "ID3" give an empty list.
    ''' </summary>
    Public Shared Function getID3V2Tag(ByVal filename As String) As List(Of Frame)
        Dim tag As New Header()
        Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(fs)
        Dim result As New List(Of Frame)

        Try
            ' The extension test is case-insensitive, so "Song.MP3" passes and "song.wav" returns
            ' the empty list. Or evaluates both sides.
            If Not System.IO.File.Exists(filename) Or Not (System.IO.Path.GetExtension(filename).ToLower() = ".mp3") Then
                Return result
            End If

            Try
                ' The tag is only looked for at offset 0, where ID3v2 puts its three ASCII marker
                ' bytes.
                If Not New String(br.ReadChars(3)) = "ID3" Then
                    Return result
                End If
            Catch
                Debug.Print("foo @ " & filename)
            End Try
            ' After the marker come the major version, the revision and the flags, then four
            ' synchsafe size bytes, so these reads must keep this order.
            tag.Version.Major = br.ReadByte()
            tag.Version.Minor = br.ReadByte()
            tag.Flags = br.ReadByte()
            tag.Size = readSynch4(br)
            If tag.Extended Then
                ' The returned object is discarded; the call only moves the reader past the
                ' extended header so frame parsing starts in the right place.
                getExtendedHeader(br)
            End If

            Do
                ' ID3v2.2 frame IDs and size fields are three bytes long; v2.3 and v2.4 use four.
                Dim frameNameLength As Integer = If(tag.Version.Major = 2, 3, 4)
                'Lese die Frames aus
                Dim currentFrame As New Frame(tag)
                currentFrame.Name = ByteArrayToString(br.ReadBytes(frameNameLength))
                'Abbruch erkennen
                If currentFrame.Name = New String(Chr(0), frameNameLength) Then
                    ' A name of only zero bytes means the reader has reached the padding after the
                    ' last frame.
                    Exit Do
                End If
                ' Any character other than an uppercase letter or a digit means the reader is no
                ' longer at a frame boundary, so parsing stops.
                If Text.RegularExpressions.Regex.Match(currentFrame.Name, "[^A-Z0-9]").Success Then
                    Exit Do
                End If
                ' Only version 2.4 writes frame sizes synchsafe; 2.2 and 2.3 write a plain integer as
                ' long as the frame name, and 2.2 frames carry no flag bytes.
                currentFrame.Size = If(tag.Version.Major = 4, readSynch4(br), readInteger(br, frameNameLength))
                If tag.Version.Major > 2 Then
                    currentFrame.Flags0 = br.ReadByte()
                    currentFrame.Flags1 = br.ReadByte()
                End If
                Try
                    ' A zero-size frame has no encoding byte, so nothing more is read for it.
                    If currentFrame.Size = 0 Then
                        currentFrame.Data = ""
                        currentFrame.Encoding = 0
                    Else
                        ' The first payload byte of a text frame is its encoding, which leaves
                        ' Size - 1 bytes of text.
                        currentFrame.Encoding = br.ReadByte()
                        If currentFrame.Encoding < 4 Then
                            currentFrame.Data = decodeText(currentFrame.Encoding, readFrameBytes(br, currentFrame.Size - 1))
                        Else
                            ' A first byte above 3 is not an encoding, so it is kept as the first
                            ' character of the raw byte-per-character payload.
                            currentFrame.Data = Chr(currentFrame.Encoding) & ByteArrayToString(readFrameBytes(br, currentFrame.Size - 1))
                        End If
                    End If
                Catch ex As Exception
                    ' The error is shown to the user and parsing stops; frames already read are
                    ' still returned.
                    MessageBox.Show(ex.Message)
                    Exit Do
                End Try
                result.Add(currentFrame)
            Loop While (br.BaseStream.Position <= tag.Size)
        Finally
            ' Runs on every exit path, including the early Returns inside the Try.
            fs.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Clamps both values to zero or more and never asks for more than the stream holds. For
    ''' example, count 100 with 40 bytes left reads 40.
    ''' </summary>
    Private Shared Function readFrameBytes(ByVal br As BinaryReader, ByVal count As Integer) As Byte()
        Dim remaining As Long = br.BaseStream.Length - br.BaseStream.Position
        If remaining < 0 Then
            remaining = 0
        End If
        If count < 0 Then
            count = 0
        End If
        Return br.ReadBytes(CInt(Math.Min(count, remaining)))
    End Function

    ''' <summary>
    ''' Each byte becomes the character with that code via Chr, which for 128-255 goes through the
    ''' current ANSI code page.
    ''' </summary>
    Private Shared Function ByteArrayToString(ByVal Data() As Byte) As String
        Dim Result As New System.Text.StringBuilder(Data.Length)
        For i As Integer = 0 To Data.Length - 1
            Result.Append(Chr(Data(i)))
        Next
        Return Result.ToString
    End Function

    ''' <summary>
    ''' Encoding byte 0 is ISO-8859-1, 1 UTF-16 with a byte order mark, 2 UTF-16BE, 3 UTF-8.
    ''' </summary>
    Private Shared Function decodeText(ByVal encoding As Byte, ByVal Data() As Byte) As String
        ' Detection is on, so a byte order mark picks the byte order. Without one the data is read
        ' as big-endian, which is what encoding 2 needs.
        Select Case encoding
            Case 1, 2
                Return New StreamReader(New MemoryStream(Data), System.Text.Encoding.BigEndianUnicode, True).ReadToEnd()
            Case 3
                Return System.Text.Encoding.UTF8.GetString(Data)
            Case Else
                ' Encoding 0 and any other value are decoded byte per character.
                Return ByteArrayToString(Data)
        End Select
    End Function

    Private Shared Function getExtendedHeader(ByVal br As BinaryReader) As ExtendedHeader
        Dim ret As New ExtendedHeader()
        ret.Size = readSynch4(br)
        ret.FlagCount = br.ReadByte()
        ret.Flags = br.ReadByte()
        If ret.isUpdate Then
            ' The update flag carries one data byte, which is skipped.
            br.ReadByte()
        End If
        If ret.CRCPresent Then
            ' CRC data must be introduced by a length byte of 5. Otherwise an exception is thrown,
            ' which propagates out of getID3V2Tag after its Finally closes the file.
            If Not br.ReadByte() = &H5 Then
                Throw New Exception()
            End If
            ' Five synchsafe bytes give 35 bits, enough to hold a 32-bit CRC.
            ret.CRC = readSynch5(br)
        End If
        If ret.Restrictions Then
            'Die Daten einfach lesen weil noch unbekannt was es ist
            br.ReadByte()
            ' The restrictions block is a length byte, skipped above, followed by one restrictions
            ' byte.
            ret.RestrictionFlags = br.ReadByte()
        End If
        Return ret
    End Function

    Private Shared Function readInteger(ByVal br As BinaryReader, ByVal count As Integer) As Integer
        Dim value As Integer = 0
        For Each b As Byte In br.ReadBytes(count)
            ' Big-endian accumulation. For example, bytes 00 01 0A give 1 * 256 + 10 = 266.
            value = value * &H100 + b
        Next
        Return value
    End Function

    Private Shared Function readSynch3(ByVal br As BinaryReader) As Integer
        ' Three synchsafe bytes, seven bits each: b0 * 2^14 + b1 * 2^7 + b2.
        Return br.ReadByte() * &H4000 + br.ReadByte * &H80 + br.ReadByte
    End Function

    Private Shared Function readSynch4(ByVal br As BinaryReader) As Integer
        ' Four synchsafe bytes, seven bits each. For example, 00 00 02 01 gives 2 * 128 + 1 = 257.
        Return br.ReadByte() * &H200000 + br.ReadByte() * &H4000 + br.ReadByte * &H80 + br.ReadByte
    End Function

    Private Shared Function readSynch5(ByVal br As BinaryReader) As Integer
        ' Five synchsafe bytes; the first is weighted 2^28.
        Return br.ReadByte() * &H10000000 + br.ReadByte() * &H200000 + br.ReadByte() * &H4000 + br.ReadByte * &H80 + br.ReadByte
    End Function
End Class
