''' <summary>
''' Builds small byte images of AAC, MP4, AIFF, AIFC, FLAC and Musepack files with TestFiles, saves
''' them and parses each with its stream class. The helpers Atom, Chunk, Comm and FlacBlock wrap a
''' body in its format's framing, so a test composes a file from nested calls. Each test then checks
''' IsValid, StreamInfoSummary, the parsed structures, the tags and the log text against the numbers
''' it wrote. Id3Title is shared with the window tests, which put it in front of an MP3.
''' </summary>
Public Class ContainerTests

    ''' <summary>An ID3v2.3 tag holding one text frame.</summary>
    Friend Shared Function Id3Title(title As String) As Byte()
        ' The frame size counts the encoding byte plus the title. The three zero bytes are the two
        ' flag bytes and encoding 0.
        Dim frame = New TestFiles().Text("TIT2").BE32(title.Length + 1).Bytes(0, 0, 0).Text(title).ToArray()
        ' "ID3", version 3.0, no flags, then the size as four big-endian bytes. These equal the
        ' syncsafe form while each byte stays below 128.
        Return New TestFiles().Text("ID3").Bytes(3, 0, 0).Num(frame.Length, 4, True).Bytes(frame).ToArray()
    End Function

    <Fact>
    Public Sub AacIsSearchedForTagsOnly()
        ' FF F1 begins an ADTS header. The stream is judged invalid, yet the ID3 tag before it is
        ' still read.
        Dim s As New GenericStream(New TestFiles().Bytes(Id3Title("Radio")).Bytes(&HFF, &HF1, &H50, &H80).Save("radio.aac"), True, False)
        Assert.False(s.IsValid)
        Dim tag = Assert.IsType(Of TagID3v2)(Assert.Single(s.Tags))
        Assert.Equal("Radio", tag.Frames(0).FrameDataToString)
    End Sub

    Private Shared Function Atom(name As String, ParamArray children As Byte()()) As Byte()
        Dim body = children.SelectMany(Function(c) c).ToArray()
        ' An atom is a 32-bit big-endian size that counts the 8 header bytes, then its
        ' four-character name and body.
        Return New TestFiles().BE32(8 + body.Length).Text(name).Bytes(body).ToArray()
    End Function

    <Fact>
    Public Sub Mp4AtomsSummaryAndItunesTag()
        Dim cover = Enumerable.Range(0, 40).Select(Function(i) CByte(i)).ToArray()
        ' mvhd fields: version and flags, two zero times, a time scale of 1000 and a duration of
        ' 2500. Those give the asserted 2500.0 (2.5 s in ms), followed by rate and volume in fixed
        ' point.
        Dim mvhd = Atom("mvhd", New TestFiles().Bytes(0, 0, 0, 0).BE32(0).BE32(0).BE32(1000).BE32(2500).BE32(&H10000).BE16(&H100).Zeros(70).ToArray())
        ' A 36-byte sound sample entry: reserved bytes, data reference 1, version, revision and
        ' vendor. Then come 2 channels, 16 bits, and 44100 as a 16.16 fixed-point rate.
        Dim mp4a = New TestFiles().BE32(36).Text("mp4a").Zeros(6).BE16(1).BE16(0).BE16(0).Zeros(4).BE16(2).BE16(16).BE16(0).BE16(0).BE32(44100UL << 16).ToArray()
        Dim stsd = Atom("stsd", New TestFiles().Bytes(0, 0, 0, 0).BE32(1).Bytes(mp4a).ToArray())
        ' tkhd, mdhd and smhd are zero-filled to 84, 24 and 8 bytes; only the sample entry inside
        ' stbl carries values.
        Dim trak = Atom("trak", Atom("tkhd", New Byte(83) {}), Atom("mdia", Atom("mdhd", New Byte(23) {}), Atom("minf", Atom("smhd", New Byte(7) {}), Atom("stbl", stsd))))
        ' A data atom holds a version byte, 3 type bytes (1 for the UTF-8 title, 0 for the binary
        ' track number, 14 for the cover), 4 zero locale bytes, then the value.
        Dim data = Function(flags As Integer, value As Byte()) Atom("data", New TestFiles().Bytes(0).Num(flags, 3, True).Zeros(4).Bytes(value).ToArray())
        ' trkn: two zero bytes, track 3, total 12 and two zero bytes, read back as "3 of 12".
        Dim ilst = Atom("ilst", Atom("©nam", data(1, Text.Encoding.UTF8.GetBytes("Tune"))), Atom("trkn", data(0, {0, 0, 0, 3, 0, 12, 0, 0})), Atom("covr", data(14, cover)))
        ' meta carries 4 version and flag bytes before its children, unlike the other containers
        ' here.
        Dim udta = Atom("udta", Atom("meta", New Byte() {0, 0, 0, 0}, Atom("hdlr", New Byte(24) {}), ilst))
        Dim t As New TestFiles()
        ' Brands are four characters, so "M4A " keeps its space; the asserted "M4A" shows it
        ' trimmed.
        t.Bytes(Atom("ftyp", New TestFiles().Text("M4A ").BE32(0).Text("isomM4A ").ToArray()))
        t.Bytes(Atom("moov", mvhd, trak, udta))
        t.Bytes(Atom("mdat", New Byte(GenericStream.MIN_STREAM_LENGTH) {}))
        Dim s As New MP4Stream(t.Save("tune.m4a", 0), True)
        Assert.True(s.IsValid)
        Assert.Equal({"ftyp", "moov", "mdat"}, s.Atoms.Select(Function(a) a.AtomID).ToArray())
        Assert.Equal({"M4A", "isom", "M4A"}, {CType(s.Atoms(0), MP4_ftyp).MajorBrand}.Concat(CType(s.Atoms(0), MP4_ftyp).CompatibleBrands).ToArray())
        With s.StreamInfoSummary
            Assert.Equal(MP4_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal(2500.0, .PlaytingTime)
            Assert.Equal(2, .Channels)
            Assert.Equal(16, .BitsPerSample)
            Assert.Equal(44100UI, .SampleRate)
        End With
        Dim tag = Assert.IsType(Of MP4Tag)(Assert.Single(s.Tags))
        Assert.Equal({"©nam", "trkn", "covr"}, tag.Atoms.Select(Function(a) a.AtomID).ToArray())
        Assert.Equal("Tune", tag.Atoms(0).DataAtoms(0).DataToString)
        Assert.Equal("3 of 12", tag.Atoms(1).DataAtoms(0).DataToString)
        Assert.Equal(cover, tag.Atoms(2).DataAtoms(0).Data)
    End Sub

    ''' <summary>An AIFF chunk with its pad byte.</summary>
    Private Shared Function Chunk(id As String, body As Byte()) As Byte()
        ' The size excludes the pad byte, which is added only for odd lengths, so a 5-byte body
        ' takes 6.
        Return New TestFiles().Text(id).BE32(body.Length).Bytes(body).Zeros(body.Length Mod 2).ToArray()
    End Function

    ''' <summary>COMM for 16-bit stereo; the rate as an 80-bit extended float.</summary>
    Private Shared Function Comm(rate As Integer, frames As Integer, Optional compression As String = Nothing) As Byte()
        ' The biased exponent of an 80-bit float: 44100 lies between 2^15 and 2^16, giving 16383 +
        ' 15.
        Dim exponent = 16383 + CInt(Math.Floor(Math.Log(rate, 2)))
        ' Shifts the rate so its top bit lands on bit 63, the explicit integer bit; 44100 is
        ' shifted left by 48.
        Dim mantissa = CULng(rate) << (63 - (exponent - 16383))
        Dim t = New TestFiles().BE16(2).BE32(frames).BE16(16).BE16(exponent).Num(mantissa, 8, True)
        ' AIFC adds the four-character compression type, then its name as a length-prefixed
        ' string.
        If compression IsNot Nothing Then t.Text(compression).Bytes(CByte(compression.Length)).Text(compression)
        Return t.ToArray()
    End Function

    <Fact>
    Public Sub AiffChunksAndSummary()
        ' Two markers: id 1 at frame 0 named "A", and id 2 at frame 4410 named "Verse". Each name
        ' is a length byte followed by its text.
        Dim mark = New TestFiles().BE16(2).BE16(1).BE32(0).Bytes(1).Text("A").BE16(2).BE32(4410).Bytes(5).Text("Verse").ToArray()
        ' One comment at time 0 on marker 2, 5 characters long ("Hello"), plus a pad byte.
        Dim comt = New TestFiles().BE16(1).BE32(0).BE16(2).BE16(5).Text("Hello").Bytes(0).ToArray()
        ' Detune -10 and gain -6; a forward sustain loop from marker 1 to 2, then a release loop.
        Dim inst = New TestFiles().Bytes(60, 246, 0, 127, 1, 127).BE16(&HFFFA).BE16(1).BE16(1).BE16(2).BE16(2).BE16(1).BE16(2).ToArray()
        ' SSND has offset and block size 0, then 176,400 bytes, which are 44,100 frames of two
        ' 16-bit channels.
        Dim body = New TestFiles().Text("AIFF").Bytes(Chunk("COMM", Comm(44100, 44100))).Bytes(Chunk("NAME", Text.Encoding.ASCII.GetBytes("Song"))) _
            .Bytes(Chunk("MARK", mark)).Bytes(Chunk("INST", inst)).Bytes(Chunk("COMT", comt)).Bytes(Chunk("SSND", New TestFiles().BE32(0).BE32(0).Zeros(176400).ToArray())).ToArray()
        Dim s As New AIFStream(New TestFiles().Text("FORM").BE32(body.Length).Bytes(body).Save("song.aiff", 0), True)
        Assert.True(s.IsValid)
        Assert.Equal({"COMM", "NAME", "MARK", "INST", "COMT", "SSND"}, s.Chunks.Select(Function(c) c.ChunkIDToString).ToArray())
        ' 44,100 frames at 44,100 Hz play for one second, the asserted 1000 ms.
        With s.StreamInfoSummary
            Assert.Equal(AIFF_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(2, .Channels)
            Assert.Equal(1000.0, .PlaytingTime)
        End With
        Assert.Equal("Song", CType(s.Chunks(1), AIFChunk_TEXT).Text)
        Assert.Equal({"1:0:A", "2:4410:Verse"}, CType(s.Chunks(2), AIFChunk_MARK).Markers.Select(Function(m) m.ID & ":" & m.Position & ":" & m.Name).ToArray())
        Assert.Equal("Hello", CType(s.Chunks(4), AIFChunk_COMT).Comments(0).Text)
        With CType(s.Chunks(3), AIFChunk_INST)
            ' 246 as a signed byte is -10, and &HFFFA as a signed word is -6. 1 and 2 match the
            ' play-mode words of the sustain and release loops.
            Assert.Equal({-10, -6, 1, 2}, {CInt(.Detune), CInt(.Gain), CInt(.SustainLoop), CInt(.ReleaseLoop)})
        End With

        ' A rate of 65536 Hz and above, and an AESD chunk.
        Dim aifc = New TestFiles().Text("AIFC").Bytes(Chunk("FVER", New TestFiles().BE32(&HA2805140UI).ToArray())).Bytes(Chunk("COMM", Comm(96000, 96000, "sowt"))) _
            .Bytes(Chunk("AESD", New TestFiles().Text("AES channel status 24 by").ToArray())).Bytes(Chunk("SSND", New TestFiles().BE32(0).BE32(0).Zeros(110000).ToArray())).ToArray()
        ' 96,000 frames at 96,000 Hz again give 1000 ms. The rate is at least 2^16, so Comm uses
        ' exponent 16383 + 16 and a shift of 47.
        s = New AIFStream(New TestFiles().Text("FORM").BE32(aifc.Length).Bytes(aifc).Save("song.aifc", 0), True)
        Assert.True(s.IsAIFFC)
        Assert.Equal("sowt", CType(s.Chunks(1), AIFChunk_COMM).CompressionType)
        Assert.Equal("AES channel status 24 by", Assert.IsType(Of AIFChunk_AESD)(s.Chunks(2)).AESChannelStatusData)
        Assert.Equal(AIFC_FILE_TYPE_DESCRIPTION, s.StreamInfoSummary.Type)
        Assert.Equal(96000UI, s.StreamInfoSummary.SampleRate)
        Assert.Equal(1000.0, s.StreamInfoSummary.PlaytingTime)
    End Sub

    Private Shared Function FlacBlock(type As Integer, body As Byte()) As Byte()
        ' A metadata block header: a type byte whose high bit marks the last block, as &H81 does
        ' below, then a 24-bit big-endian length.
        Return New TestFiles().Bytes(CByte(type)).Num(body.Length, 3, True).Bytes(body).ToArray()
    End Function

    <Fact>
    Public Sub FlacBlocksAndSummary()
        Dim md5 = Enumerable.Range(0, 16).Select(Function(i) CByte(255 - i)).ToArray()
        Dim picture = Enumerable.Range(0, 30).Select(Function(i) CByte(i * 3)).ToArray()
        ' Two 18-byte seek points: sample 0 at offset 0 and sample 44100 at offset 9000, each
        ' covering 4096 samples.
        Dim seek = New TestFiles().Num(0, 8, True).Num(0, 8, True).BE16(4096).Num(44100, 8, True).Num(9000, 8, True).BE16(4096).ToArray()
        ' Picture type 3, then a 9-byte MIME string. The description length is 7 because "Façade"
        ' has six characters but ç takes two UTF-8 bytes. Then 1x1 at 24 bits, no palette, and 30
        ' data bytes.
        Dim pic = New TestFiles().BE32(3).BE32(9).Text("image/png").BE32(7).Bytes(Text.Encoding.UTF8.GetBytes("Façade")).BE32(1).BE32(1).BE32(24).BE32(0).BE32(picture.Length).Bytes(picture).ToArray()
        ' A track at offset 0 numbered 1, its ISRC, a flag byte and 13 reserved bytes, then one
        ' index point numbered 1 at offset 0.
        Dim track = New TestFiles().Num(0, 8, True).Bytes(1).Text("USABC0000001").Bytes(0).Zeros(13).Bytes(1).Num(0, 8, True).Bytes(1).Zeros(3).ToArray()
        ' Catalog number padded with zeros to 128 bytes, 88,200 lead-in samples, flag byte &H80,
        ' 258 reserved bytes, then a count of one track.
        Dim cue = New TestFiles().Text("1234567890123").Zeros(115).Num(88200, 8, True).Bytes(&H80).Zeros(258).Bytes(1).Bytes(track).ToArray()
        Dim t As New TestFiles()
        ' The ID3 tag before "fLaC" must be skipped to find the marker, and it counts as one of
        ' the two tags asserted.
        t.Bytes(Id3Title("Before")).Text("fLaC")
        ' Above 2^32 samples: the 36-bit count's top nibble and a high byte 4 count.
        t.Bytes(FlacBlock(0, TestFiles.FlacStreamInfo(44100, 2, 16, 4410000000L, md5)))
        t.Bytes(FlacBlock(3, seek))
        t.Bytes(FlacBlock(4, TestFiles.VorbisComment("reference libFLAC 1.4.3", "ARTIST=Band")))
        t.Bytes(FlacBlock(6, pic)).Bytes(FlacBlock(5, cue)).Bytes(FlacBlock(2, New TestFiles().Text("ATCH").Zeros(4).ToArray()))
        ' &H81 marks the last block, a PADDING of MIN_STREAM_LENGTH + 1 bytes, which ends the
        ' metadata.
        t.Bytes(FlacBlock(&H81, New Byte(GenericStream.MIN_STREAM_LENGTH) {}))
        Dim s As New FLACStream(t.Save("album.flac", 0), True)
        Assert.True(s.IsValid)
        Assert.Equal({FLAC_METABLOCK_TYPE.STREAMINFO, FLAC_METABLOCK_TYPE.SEEKTABLE, FLAC_METABLOCK_TYPE.VORBIS_COMMENT, FLAC_METABLOCK_TYPE.PICTURE,
                      FLAC_METABLOCK_TYPE.CUESHEET, FLAC_METABLOCK_TYPE.APPLICATION, FLAC_METABLOCK_TYPE.PADDING}, s.Blocks.Select(Function(b) b.BlockType).ToArray())
        With s.StreamInfoSummary
            Assert.Equal(FLAC_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal("reference libFLAC 1.4.3", .Version)
            Assert.Equal(4410000000L, .TotalSamples)
            ' 4,410,000,000 samples at 44,100 Hz are 100,000 s, or 100,000,000 ms.
            Assert.Equal(100000000.0, .PlaytingTime)
            Assert.Equal(BitConverter.ToString(md5).Replace("-", "").ToLower, .MD5)
            Assert.True(.Lossless)
        End With
        Assert.Equal({0UL, 44100UL}, CType(s.Blocks(1), BlockSeekTable).bSeekPoints.Select(Function(p) p.bSampleNumber).ToArray())
        Assert.Equal(picture, CType(s.Blocks(3), BlockPicture).bBinary)
        Assert.Equal("image/png", CType(s.Blocks(3), BlockPicture).bMimeType)
        Assert.Equal("Façade", CType(s.Blocks(3), BlockPicture).bDescription)
        With CType(s.Blocks(4), BlockCueSheet)
            Assert.Equal("1234567890123", .bCatalogNumber)
            Assert.Equal("USABC0000001", .bTracks(0).bISRC)
        End With
        ' The ID is shown as the hex of its four bytes and as the text "ATCH".
        Assert.Equal("41544348 - ""ATCH""", CType(s.Blocks(5), BlockApplication).bApplicationID)
        Assert.Equal(2, s.Tags.Count)
        Assert.Equal("ARTIST=Band", s.Tags.OfType(Of TagVorbisComment).Single().TagItems.Select(Function(i) i.Key & "=" & i.ValueToString).Single())
    End Sub

    <Fact>
    Public Sub MusepackSv7AndSv8()
        ' "MP+", then version byte &H17 (read as 7.1), then 100 frames as a little-endian count.
        Dim sv7 = New TestFiles().Text("MP+").Bytes(&H17).LE32(100).LE16(0).Bytes(&H20, 0).Zeros(8).Bytes(0, 0, &HF0, &H47).Bytes(0, 0, 0, 116)
        Dim s As New MPCStream(sv7.Save("sv7.mpc"), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal("7.1", .Version)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(100L, .TotalFrames)
            ' 99 full frames of 1152 samples plus a last frame of 1151.
            Assert.Equal(99L * 1152 + 1151, .TotalSamples)
        End With

        ' Size byte 14 covers the whole SH packet: 2 ID bytes, the size byte, 4 CRC bytes, version
        ' 8, three sample-count bytes, a zero silence count and 2 more bytes. The count is a 7-bit
        ' varint: 5·16384 + 48·128 + 36 = 88,100.
        Dim sv8 = New TestFiles().Text("MPCK").Text("SH").Bytes(14).Zeros(4).Bytes(8).Bytes(&H85, &HB0, &H24).Bytes(0).Bytes(&H1F, &H1B)
        ' The AP varint &H86 &HDB &H30 is 110,000 and includes the packet's 5 header bytes, hence
        ' Zeros(110000 - 5). SE then ends the stream.
        sv8.Text("AP").Bytes(&H86, &HDB, &H30).Zeros(110000 - 5).Text("SE").Bytes(3)
        s = New MPCStream(sv8.Save("sv8.mpc", 0), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal("8", .Version)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(2, .Channels)
            Assert.Equal(88100L, .TotalSamples)
        End With
        ' AP follows the 4-byte "MPCK" and the 14-byte SH packet, so it starts at 18.
        Assert.Contains("info:  Found AP (0x4150) at position 18", TestFiles.LogText(s.Logger))
    End Sub

    <Fact>
    Public Sub WrongContentIsInvalid()
        ' Text with no "fLaC" marker at all.
        Dim s As New FLACStream(New TestFiles().Text("just some text").Save("text.flac"), True)
        Assert.False(s.IsValid)
        Assert.Contains("err: Unable to parse file Stream is not a valid FLAC file.", TestFiles.LogText(s.Logger))
    End Sub

End Class
