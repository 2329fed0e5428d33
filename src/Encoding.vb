Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Inside Playr this name hides System.Text.Encoding, so the framework type is written out in full
''' here.
''' </summary>
Public Class Encoding
    ''' <summary>
    ''' Chooses the reader's encoding from a byte order mark, falling back to the ANSI code page;
    ''' streams under 4 bytes skip detection. The stream must support Length and Position.
    ''' </summary>
    Public Shared Function detectFile(ByVal file As Stream) As StreamReader
        Dim BOM(4) As Byte
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default

        If file.Length < 4 Then Return New StreamReader(file, enc)

        ' Rewinds after peeking so the StreamReader starts at offset 0 and handles the mark
        ' itself.
        file.Read(BOM, 0, 4)
        file.Position = 0 'On se replace au début...

        If (BOM.Length > 3) AndAlso BOM(0) = &HEF And BOM(1) = &HBB And BOM(2) = &HBF Then    'UTF-8
            enc = System.Text.Encoding.UTF8
        ElseIf (BOM.Length > 3) AndAlso BOM(0) = &HFF And BOM(1) = &HFE And BOM(2) = &H0 And BOM(3) = &H0 Then   'UTF-32
            enc = System.Text.Encoding.UTF32
        ElseIf BOM(0) = &HFF And BOM(1) = &HFE Then   'UTF-16
            enc = System.Text.Encoding.Unicode
        ElseIf BOM(0) = &HFE And BOM(1) = &HFF Or BOM(0) = &H0 And BOM(1) = &H0 Then 'UTF-16BE
            Throw New System.NotSupportedException
        End If

        Return New StreamReader(file, enc)
    End Function

    ''' <summary>
    ''' Scans up to 500000 bytes for UTF-8. state: 0 only ASCII so far, 1 not UTF-8, 2 a complete
    ''' multibyte sequence seen, 3 inside a sequence. The caller supplies the first two bytes, so fs
    ''' must already be past them.
    ''' </summary>
    Private Shared Function AutoDetect(ByVal fs As Stream, ByVal firstByte As Byte, ByVal secondByte As Byte, ByVal defaultEncoding As System.Text.Encoding) As StreamReader
        Dim b As Byte
        Dim i, lim, state As Int32
        Dim expectedBytes As Int32 = 0

        ' Last index scanned, e.g. a 1200-byte stream gives 0 to 1199.
        lim = CInt(Math.Min(fs.Length, 500000)) - 1
        For i = 0 To lim
            'Read if we don't already have the two first bytes loaded and checked
            If i = 0 Then
                b = firstByte
            ElseIf i = 1 Then
                b = secondByte
            Else
                b = CByte(fs.ReadByte)
            End If
            ' Below 80 is ASCII, 80-BF continuation, C2-DF, E0-EF and F0-F4 lead bytes expecting
            ' 1, 2 or 3 continuations; C0, C1 and F5-FF end the scan.
            If (b < &H80) Then
                'Exact ASCII char
                If (state = 3) Then state = 1 : Exit For
            ElseIf (b < &HC0) Then
                'Exact 10xxxxxx byte
                If (state = 3) Then
                    'Waiting for the 10xxxxxx
                    expectedBytes -= 1
                    If (expectedBytes < 0) Then
                        'Not 10xxxxxx ... switch back to ASCII and no more test of UTF8
                        state = 1 : Exit For
                    ElseIf (expectedBytes = 0) Then
                        'Got them all...
                        state = 2
                    End If
                Else
                    'Got an unexpected 10xxxxxx byte, not UTF8
                    state = 1 : Exit For
                End If
            ElseIf (b >= &HC2 AndAlso b < &HF5) Then
                'Exact 11xxxxxx byte
                If (state = 0 OrElse state = 2) Then
                    'E.g. that the 6 or 7th bytes start with 11 the first must absoletely start with 11
                    state = 3 : expectedBytes = If(b < &HE0, 1, If(b < &HF0, 2, 3))
                Else
                    'Unexpected except if it is the first byte !
                    state = 1 : Exit For
                End If
            Else 'that is if (B>=&HF5 Or B=&HC0 Or B=&HC1)
                'Invalid bytes in UTF8
                state = 1 : Exit For
            End If
        Next

        ' Pure ASCII or non-UTF-8 uses the given encoding, swapped for the ANSI code page if it is
        ' Unicode; otherwise StreamReader's UTF-8 default.
        fs.Position = 0
        Select Case state
            Case 0, 1
                'ASCII or not UTF-8
                If IsUnicode(defaultEncoding) Then defaultEncoding = System.Text.Encoding.Default
                Return New StreamReader(fs, defaultEncoding)
            Case Else
                'UTF-8
                Return New StreamReader(fs)
        End Select
    End Function

    Public Shared Function IsUnicode(ByVal encoding As System.Text.Encoding) As Boolean
        Select Case encoding.CodePage
            Case 65000, 65001, 1200, 1201
                'UTF-8, UTF-7, Unicode, BigEndianUnicode
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
