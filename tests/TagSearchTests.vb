''' <summary>
''' The tag search that every stream runs (GenericStream.ReadTags).
''' </summary>
Public Class TagSearchTests

    ''' <summary>Exposes the bytes that the found tags take at either end.</summary>
    Private Class Probe
        Inherits GenericStream
        Public Sub New(file As String)
            ' GenericStream runs the tag search during construction, so the tags and byte counts
            ' are ready as soon as New returns.
            MyBase.New(file, True, False)
        End Sub
        Public ReadOnly Property Top As Long
            Get
                ' Counts the bytes taken by tags at the start of the file, for example the ID3v2
                ' tag plus the APE tag in AllTagsAtOnce.
                Return junk_bytes_top
            End Get
        End Property
        Public ReadOnly Property Bottom As Long
            Get
                Return junk_bytes_bottom
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The bytes run from 200 down to 151, all distinct, so a shifted or cut picture fails the
    ''' equality checks.
    ''' </summary>
    Private Shared ReadOnly Picture As Byte() = Enumerable.Range(0, 50).Select(Function(i) CByte(200 - i)).ToArray()

    Private Shared Function SyncSafe(n As Integer) As Byte()
        ' A syncsafe value stores seven bits per byte with the high bit clear. For example, 200
        ' becomes 0, 0, 1, 72.
        Return {CByte((n >> 21) And &H7F), CByte((n >> 14) And &H7F), CByte((n >> 7) And &H7F), CByte(n And &H7F)}
    End Function

    Private Shared Function Frame(major As Integer, id As String, body As Byte()) As Byte()
        Dim t = New TestFiles().Text(id)
        Select Case major
            ' ID3v2.2 frames have a 3-character id and a 3-byte size and no flags. v2.3 uses a
            ' plain 4-byte size plus two flag bytes, and v2.4 uses a syncsafe size.
            Case 2 : t.Num(body.Length, 3, True)
            Case 3 : t.BE32(body.Length).Bytes(0, 0)
            Case Else : t.Bytes(SyncSafe(body.Length)).Bytes(0, 0)
        End Select
        Return t.Bytes(body).ToArray()
    End Function

    ''' <summary>An ID3v2 tag with a title and a picture frame; a footer makes it findable from the end.</summary>
    Private Shared Function Id3v2(major As Integer, title As String, footer As Boolean) As Byte()
        Dim text = New TestFiles().Bytes(0).Text(title).ToArray()
        ' v2.2 PIC gives a 3-character image format, while APIC gives a zero-terminated MIME type.
        ' Both then carry picture type 3 and the zero-terminated description "Cover" before the
        ' picture bytes.
        Dim pic = If(major = 2, New TestFiles().Bytes(0).Text("PNG").Bytes(3).Text("Cover").Bytes(0), New TestFiles().Bytes(0).Text("image/png").Bytes(0, 3).Text("Cover").Bytes(0)).Bytes(Picture).ToArray()
        Dim body = Frame(major, If(major = 2, "TT2", "TIT2"), text).Concat(Frame(major, If(major = 2, "PIC", "APIC"), pic)).ToArray()
        ' &H10 sets the footer flag. The syncsafe size counts only the frames, not the 10-byte
        ' header or footer.
        Dim t = New TestFiles().Text("ID3").Bytes(CByte(major), 0, If(footer, &H10, 0)).Bytes(SyncSafe(body.Length)).Bytes(body)
        ' The footer repeats version, flags and size under "3DI", so a search from the end can
        ' step back to the header.
        If footer Then t.Text("3DI").Bytes(CByte(major), 0, &H10).Bytes(SyncSafe(body.Length))
        Return t.ToArray()
    End Function

    Private Shared Function Id3v1(title As String, track As Byte) As Byte()
        ' This is a 128-byte layout: 3 + 30 title + 64 zeros + "Note" padded to 28 + zero byte +
        ' track + genre 17. A non-zero track is what the assertions name v1.1.
        Return New TestFiles().Text("TAG").Text(title.PadRight(30, Chr(0))).Zeros(64).Text("Note").Zeros(24).Bytes(0, track, 17).ToArray()
    End Function

    Private Shared Function Titles(tag As TagID3v2) As String
        ' Frames(0) is the title because Id3v2 always writes the title frame first.
        Return tag.Frames(0).FrameDataToString
    End Function

    <Theory>
    <InlineData(2, "ID3 v2.2")>
    <InlineData(3, "ID3 v2.3")>
    <InlineData(4, "ID3 v2.4")>
    Public Sub Id3v2AtStartWithPictureAndId3v1(major As Integer, name As String)
        ' The 110000 zeros separate the two tags and keep the file above the 102400-byte minimum
        ' below which the search is skipped.
        Dim s As New Probe(New TestFiles().Bytes(Id3v2(major, "Start", False)).Zeros(110000).Bytes(Id3v1("Old", 0)).Save("id3v2" & major & ".mp3"))
        Assert.Equal({name, "ID3 v1.0"}, s.Tags.Select(Function(t) t.TagNameFromTagType).ToArray())
        Dim tag = CType(s.Tags(0), TagID3v2)
        Assert.Equal("Start", Titles(tag))
        Assert.Equal(Picture, tag.Frames(1).FrameData)
        Assert.Contains("Description: Cover", tag.Frames(1).GetApicInfo)
        ' Top equals the whole tag: the 10-byte header plus the body.
        Assert.Equal(Id3v2(major, "Start", False).Length, s.Top)
        Assert.Equal("Old", CType(s.Tags(1), TagID3v1).TagItems(0).ValueToString)
    End Sub

    <Theory>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub Id3v2FramesFollowTheExtendedHeader(major As Integer)
        ' v2.4 counts the size field in the extended header's size, v2.3 does not.
        Dim ext = If(major = 4, New TestFiles().Bytes(SyncSafe(6)).Bytes(1, 0), New TestFiles().BE32(6).Bytes(0, 0).BE32(0)).ToArray()
        ' The v2.4 extended header is 6 bytes (size, flag-byte count 1, flags 0). The v2.3 one is
        ' 10 bytes (size 6, two flag bytes, padding size 0). &H40 in the tag header announces it.
        Dim body = ext.Concat(Frame(major, "TIT2", New TestFiles().Bytes(0).Text("Start").ToArray())).ToArray()
        Dim tag = New TestFiles().Text("ID3").Bytes(CByte(major), 0, &H40).Bytes(SyncSafe(body.Length)).Bytes(body).ToArray()
        Dim s As New Probe(New TestFiles().Bytes(tag).Zeros(110000).Save("ext" & major & ".mp3"))
        Assert.Equal("Start", Titles(CType(Assert.Single(s.Tags), TagID3v2)))
        Assert.Equal(tag.Length, s.Top)
    End Sub

    <Fact>
    Public Sub Id3v2TextEncodings()
        ' Encoding byte 2 is UTF-16BE without BOM, and 0 is ISO-8859-1 (code page 28591).
        Dim utf16be = New TestFiles().Bytes(2).Bytes(Text.Encoding.BigEndianUnicode.GetBytes("Été")).ToArray()
        Dim latin1 = New TestFiles().Bytes(0).Bytes(Text.Encoding.GetEncoding(28591).GetBytes("Café")).ToArray()
        ' The MIME type stays single-byte even with encoding 2. After its terminator come type 3
        ' and an empty description closed by two zero bytes.
        Dim pic = New TestFiles().Bytes(2).Text("image/png").Bytes(0, 3, 0, 0).Bytes(Picture).ToArray()
        Dim body = Frame(4, "TIT2", utf16be).Concat(Frame(4, "TALB", latin1)).Concat(Frame(4, "APIC", pic)).ToArray()
        Dim tag = New TestFiles().Text("ID3").Bytes(4, 0, 0).Bytes(SyncSafe(body.Length)).Bytes(body).ToArray()
        Dim frames = CType(Assert.Single(New Probe(New TestFiles().Bytes(tag).Zeros(110000).Save("encodings.mp3")).Tags), TagID3v2).Frames
        Assert.Equal({"Été", "Café"}, frames.Take(2).Select(Function(f) f.FrameDataToString).ToArray())
        Assert.Equal(Picture, frames(2).FrameData)
    End Sub

    <Fact>
    Public Sub UnterminatedStringEndsAtTheEndOfTheStream()
        Dim r As New BinaryReaderEx(New MemoryStream(New Byte() {&H41, 0}), Text.Encoding.Default, False)
        ' The read runs on a task so that a read that never ends cannot hang the test. The
        ' three-zero separator never appears in the two bytes.
        Dim read = Threading.Tasks.Task.Run(Function() r.ReadBytesUntilSeparator({0, 0, 0}))
        ' ContinueWith yields True only if the read faulted, and the test waits at most five
        ' seconds for it.
        Assert.True(read.ContinueWith(Function(t) t.IsFaulted).Wait(5000))
        Assert.IsType(Of EndOfStreamException)(read.Exception.InnerException)
    End Sub

    <Fact>
    Public Sub AllTagsAtOnce()
        Dim top = Id3v2(3, "Top", False)
        ' The cover item's value is a UTF-8 file name, a zero byte, then the picture.
        ' GetCoverPreamble returns the name part.
        Dim apeTop = TestFiles.ApeTag(2000, "Title", "Ape top", "Cover Art (front)", Text.Encoding.UTF8.GetBytes("cöver.png").Concat({CByte(0)}).Concat(Picture).ToArray())
        Dim apeBottom = TestFiles.ApeTag(1000, "Artist", "Ape bottom")
        Dim appended = Id3v2(4, "Appended", True)
        ' Each Lyrics3 v2 field is a 3-character id, a 5-digit length and the value. "000034" is
        ' the size from LYRICSBEGIN through the last field: 11 + 10 + 13.
        Dim lyrics = New TestFiles().Text("LYRICSBEGIN").Text("IND00002").Text("10").Text("LYR00005").Text("Words").Text("000034").Text("LYRICS200").ToArray()
        Dim t As New TestFiles()
        ' From the start, the file holds ID3v2.3, an APE v2 tag with header, zeros, an APE v1
        ' footer-only tag, ID3v2.4 with footer, Lyrics3 v2 and ID3v1 last.
        t.Bytes(top).Bytes(apeTop).Zeros(110000).Bytes(apeBottom).Bytes(appended).Bytes(lyrics).Bytes(Id3v1("Last", 7))
        Dim s As New Probe(t.Save("all.mp3", 0))

        Assert.Equal({"ID3 v2.3", "ID3 v1.1", "Lyrics3 v2.00", "ID3 v2.4", "APE v2.0", "APE v1.0"}, s.Tags.Select(Function(g) g.TagNameFromTagType).ToArray())
        Assert.Equal(top.Length + apeTop.Length, s.Top)
        ' Bottom adds up every tag behind the audio, from the 128-byte ID3v1 inward to the APE v1
        ' tag.
        Assert.Equal(128 + lyrics.Length + appended.Length + apeBottom.Length, s.Bottom)
        ' Each offset points at its tag's first byte. For example, the ID3v2.4 tag starts before
        ' the lyrics and ID3v1, and the bottom APE tag starts right after the 110000 zeros.
        Assert.Equal({0L, t.Length - 128, t.Length - 128 - lyrics.Length, t.Length - 128 - lyrics.Length - appended.Length, top.Length, top.Length + apeTop.Length + 110000},
                     s.Tags.Select(Function(g) g.TagOffset).ToArray())

        Assert.Equal("Appended", Titles(CType(s.Tags(3), TagID3v2)))
        Dim v11 = CType(s.Tags(1), TagID3v1).TagItems
        Assert.Equal("7", v11.Single(Function(i) i.Key = "Track").ValueToString)
        Assert.Equal({"IND=10", "LYR=Words"}, CType(s.Tags(2), TagLyrics3v2).Fields.Select(Function(f) f.Key & "=" & f.ValueToString).ToArray())
        Dim apeItems = CType(s.Tags(4), TagApe).TagItems
        Assert.Equal("Ape top", apeItems(0).ValueToString)
        Assert.Equal(Picture, apeItems(1).Value)
        Assert.Equal("cöver.png", apeItems(1).GetCoverPreamble)
        Assert.Equal("Ape bottom", CType(s.Tags(5), TagApe).TagItems(0).ValueToString)
    End Sub

    <Fact>
    Public Sub Lyrics3v1WhereNoV2IsFound()
        ' Lyrics3 v1 has no size field and ends with "LYRICSEND". It must be found just before
        ' ID3v1, at offset 110000.
        Dim lyrics = New TestFiles().Text("LYRICSBEGIN").Text("[00:01]Words").Text("LYRICSEND").ToArray()
        Dim t As New TestFiles()
        t.Zeros(110000).Bytes(lyrics).Bytes(Id3v1("Last", 0))
        Dim s As New Probe(t.Save("lyrics1.mp3", 0))
        Assert.Equal({"ID3 v1.0", "Lyrics3 v1.00"}, s.Tags.Select(Function(g) g.TagNameFromTagType).ToArray())
        Assert.Equal(110000L, s.Tags(1).TagOffset)
        Assert.Equal(128 + lyrics.Length, s.Bottom)
        Assert.Equal("[00:01]Words", Assert.Single(CType(s.Tags(1), TagLyrics3v1).Fields).ValueToString)
    End Sub

    <Fact>
    Public Sub SmallFileIsNotSearched()
        ' A minLength of 1000 replaces the default padding, so the file stays under 102400 bytes
        ' and even the ID3v2 tag at its start is not read.
        Dim s As New Probe(New TestFiles().Bytes(Id3v2(3, "Tiny", False)).Save("tiny.mp3", 1000))
        Assert.Empty(s.Tags)
        Assert.False(s.IsValid)
        Assert.Contains("err:  Analysis aborted. Stream length is below 102400 bytes!", TestFiles.LogText(s.Logger))
    End Sub

End Class
