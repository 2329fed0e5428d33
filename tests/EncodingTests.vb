Imports System.IO
Imports Xunit

''' <summary>
''' Each test wraps raw bytes in a MemoryStream, lets detectFile pick the reader and reads the whole
''' stream back as text.
''' </summary>
Public Class EncodingTests

    Private Shared Function read(ByVal ParamArray bytes() As Byte) As String
        Return Playr.Encoding.detectFile(New MemoryStream(bytes)).ReadToEnd()
    End Function

    <Fact>
    Public Sub TextBehindAMarkReadsBackInItsEncoding()
        ' Each input starts with a different byte order mark followed by the same two characters
        ' in that mark's encoding, so all three must decode alike.
        Assert.Equal("hä", read(&HEF, &HBB, &HBF, &H68, &HC3, &HA4))
        Assert.Equal("hä", read(&HFF, &HFE, &H68, 0, &HE4, 0))
        Assert.Equal("hä", read(&HFF, &HFE, 0, 0, &H68, 0, 0, 0, &HE4, 0, 0, 0))
    End Sub

    <Fact>
    Public Sub BigEndianMarkIsRefused()
        Assert.Throws(Of NotSupportedException)(Function() read(&HFE, &HFF, 0, &H68))
    End Sub

    <Fact>
    Public Sub ShortStreamsAndUnmarkedTextTakeTheDefault()
        Dim tiny = Playr.Encoding.detectFile(New MemoryStream(New Byte() {&H61, &H62, &H63}))
        ' Assert.Same demands the very Encoding.Default instance, both for three bytes and for
        ' five unmarked ones.
        Assert.Same(System.Text.Encoding.Default, tiny.CurrentEncoding)
        Assert.Equal("abc", tiny.ReadToEnd())
        Dim unmarked = Playr.Encoding.detectFile(New MemoryStream(New Byte() {&H61, &H62, &H63, &H64, &H65}))
        Assert.Same(System.Text.Encoding.Default, unmarked.CurrentEncoding)
        Assert.Equal("abcde", unmarked.ReadToEnd())
    End Sub

End Class
