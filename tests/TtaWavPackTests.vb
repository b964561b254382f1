''' <summary>
''' Checks TTAStream and WVStream on files written byte by byte. The TTA test writes a header, a
''' seek table of frame sizes and frames ending in recognizable four-byte values. Block writes
''' WavPack blocks from (id, data) sub-block pairs, and the tests vary flags and sub-blocks to check
''' lossless, hybrid, MD5 and sample-rate reporting, and the APE tag after the blocks. The last test
''' gives both readers the wrong signature.
''' </summary>
Public Class TtaWavPackTests

    <Fact>
    Public Sub TtaSummarySeekTableAndFrames()
        Dim t As New TestFiles()
        ' At 32000 Hz a frame holds 33436 samples (256 × 32000 / 245, truncated), so 66874 take 3.
        t.Text("TTA1").LE16(1).LE16(2).LE16(16).LE32(32000).LE32(66874).LE32(0)
        ' The seek table holds one size per frame plus a zero CRC word. With the 22-byte header
        ' and this 16-byte table, the third frame starts at 22 + 16 + 80000.
        t.LE32(40000).LE32(40000).LE32(30000).LE32(0)
        For Each size In {40000, 40000, 30000}
            ' Each frame's last four bytes are read as its CRC. CA FE, size \ 10000 and 0 give
            ' "cafe0400" for a 40000-byte frame.
            t.Zeros(size - 4).Bytes(&HCA, &HFE, CByte(size \ 10000), 0)
        Next
        Dim s As New TTAStream(t.Save("song.tta"), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal(TTA_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal("1", .Version)
            Assert.Equal(2, .Channels)
            Assert.Equal(16, .BitsPerSample)
            Assert.Equal(66874L, .TotalSamples)
            Assert.Equal(3L, .TotalFrames)
            Assert.True(.Lossless)
        End With
        Assert.Equal({40000UI, 40000UI, 30000UI}, s.Seektable.hSeekPoints)
        Assert.Equal({"cafe0400", "cafe0400", "cafe0300"}, s.Frames.Select(Function(f) f.hCRC).ToArray())
        Assert.Equal(22L + 16 + 80000, s.Frames(2).Offset)
    End Sub

    ''' <summary>A WavPack block: the 32-byte header, then the sub-blocks as (id, data) pairs.</summary>
    Private Shared Sub Block(t As TestFiles, flags As UInteger, ParamArray subBlocks As Tuple(Of Integer, Byte())())
        Dim body As New TestFiles()
        For Each sb In subBlocks
            ' Sizes are counted in 16-bit words, rounded up. An odd length sets &H40 and gets one
            ' zero pad byte, so 49999 bytes become 25000 words.
            Dim words = (sb.Item2.Length + 1) \ 2
            Dim id = sb.Item1 Or If(sb.Item2.Length Mod 2 = 1, &H40, 0)
            ' Above 255 words, &H80 selects a 3-byte little-endian count. The 60000-byte
            ' bitstream, at 30000 words, needs it.
            If words > 255 Then body.Bytes(CByte(id Or &H80)).Num(words, 3) Else body.Bytes(CByte(id), CByte(words))
            body.Bytes(sb.Item2).Zeros(sb.Item2.Length Mod 2)
        Next
        ' The size field counts what follows the first 8 bytes: the 24 remaining header bytes plus
        ' the body. Then come version &H410, total samples 88200, block index 0, 44100 block
        ' samples, the flags and CRC &H1234.
        t.Text("wvpk").LE32(24 + body.Length).LE16(&H410).Bytes(0, 0).LE32(88200).LE32(0).LE32(44100).LE32(flags).LE32(&H1234).Bytes(body.ToArray())
    End Sub

    <Fact>
    Public Sub LosslessWavPackWithApeTag()
        Dim md5 = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim riff = New TestFiles().Text("RIFF").LE32(36 + 352800).Text("WAVE").Text("fmt ").LE32(16).LE16(1).LE16(2).LE32(44100).LE32(176400).LE16(4).LE16(16) _
            .Text("data").LE32(352800).ToArray()
        Dim t As New TestFiles()
        ' Flag bits 0–1 store bytes per sample minus one (1 means 16 bits). Bits 23 and up hold
        ' the sample-rate index, where 9 gives 44100 Hz.
        Dim flags = 1UI Or (9UI << 23)
        Block(t, flags, Tuple.Create(&H25, New Byte() {0, 0, 8, 0}), Tuple.Create(&H21, riff), Tuple.Create(&HA, New Byte(59999) {}))
        ' The 49999-byte bitstream exercises the odd-length flag and padding.
        Block(t, flags, Tuple.Create(&HA, New Byte(49998) {}))
        ' As wavpack -m writes it, the MD5 stands in a block of its own at the end.
        Block(t, flags, Tuple.Create(&H26, md5))
        t.Bytes(TestFiles.ApeTag(2000, "Title", "Packed"))
        Dim s As New WVStream(t.Save("song.wv", 0), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal(WV_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal(16, .BitsPerSample)
            Assert.Equal(2, .Channels)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(88200L, .TotalSamples)
            ' Three blocks give three frames, and 88200 samples at 44100 Hz give 2000 ms.
            Assert.Equal(3L, .TotalFrames)
            Assert.Equal(2000.0, .PlaytingTime)
            Assert.Equal("0102030405060708090a0b0c0d0e0f10", .MD5)
            Assert.True(.Lossless)
        End With
        Dim subBlocks = s.Blocks(0).SubBlocks
        Assert.Equal({WV_SUB_BLOCK_ID.CONFIG_BLOCK, WV_SUB_BLOCK_ID.RIFF_HEADER, WV_SUB_BLOCK_ID.WV_BITSTREAM}, subBlocks.Select(Function(b) b.hID).ToArray())
        Assert.True(CType(subBlocks(0), WVSubBlockConfig).MD5_CHECKSUM)
        Assert.Equal(60000UI, subBlocks(2).hDataSize)
        Assert.Equal({"fmt", "data"}, CType(subBlocks(1), WVSubBlockRIFFHeader).cChunks.Select(Function(c) c.ChunkIDToString).ToArray())
        Dim tag = Assert.IsType(Of TagApe)(Assert.Single(s.Tags))
        Assert.Equal("Packed", tag.TagItems(0).ValueToString)
        Assert.Empty(s.Logger.Cast(Of LogItem).Where(Function(i) i.Type <> _log_type.info))
    End Sub

    <Fact>
    Public Sub HybridWavPackIsNotLossless()
        Dim t As New TestFiles()
        ' Flags 4 and 8 select mono and hybrid. Rate index 15 defers to sub-block &H27, whose
        ' bytes CE 56 00 read as &H56CE = 22222 Hz. The bitstream alone exceeds the minimum
        ' length, since Save adds no padding.
        Block(t, 1UI Or 4UI Or 8UI Or (15UI << 23), Tuple.Create(&H27, New Byte() {&HCE, &H56, 0}), Tuple.Create(&HA, New Byte(GenericStream.MIN_STREAM_LENGTH) {}))
        Dim s As New WVStream(t.Save("hybrid.wv", 0), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.False(.Lossless)
            Assert.Equal(1, .Channels)
            Assert.Equal(22222UI, .SampleRate)
        End With
        Assert.Equal("Hybrid", s.Blocks(0).xMode)
    End Sub

    <Fact>
    Public Sub MissingSignaturesAreInvalid()
        Dim tta As New TTAStream(New TestFiles().Text("XYZ1").Save("fake.tta"), True)
        Dim wv As New WVStream(New TestFiles().Text("wvpx").Save("fake.wv"), True)
        Assert.False(tta.IsValid)
        Assert.False(wv.IsValid)
        ' The expected log lines combine the item type, title and message as LogText joins them.
        Assert.Contains("err: Unable to read file Stream is not a valid TTA file.", TestFiles.LogText(tta.Logger))
        Assert.Contains("err: Unable to read file Stream is not a valid WavPack file.", TestFiles.LogText(wv.Logger))
    End Sub

End Class
