''' <summary>
''' Exercises the WAV, APE and OFR stream parsers by writing small synthetic files with TestFiles,
''' opening them and checking the parsed chunks, blocks, summaries and log text. Riff builds the
''' shared RIFF/WAVE prologue, which the APE and OFR tests also embed as their stored WAV header.
''' Each fact appends its bytes in file order to one builder, then saves it before the stream is
''' constructed.
''' </summary>
Public Class WavApeOfrTests

    ''' <summary>RIFF/WAVE header with a 16-bit stereo 44.1 kHz PCM fmt chunk, ending at the data chunk's header.</summary>
    Private Shared Function Riff(t As TestFiles, dataSize As UInteger, Optional extra As Byte() = Nothing, Optional bits As Integer = 16) As TestFiles
        If extra Is Nothing Then extra = {}
        ' The RIFF size counts the WAVE tag (4), the fmt chunk (8 + 16), any extra chunks, the
        ' data header (8) and dataSize. The caller appends the sample bytes, so with no extra the
        ' header is exactly 44 bytes.
        Return t.Text("RIFF").LE32(4 + 24 + extra.Length + 8 + dataSize).Text("WAVE") _
            .Text("fmt ").LE32(16).LE16(1).LE16(2).LE32(44100).LE32(176400).LE16(4).LE16(bits) _
            .Bytes(extra).Text("data").LE32(dataSize)
    End Function

    <Fact>
    Public Sub WavSummaryAndChunks()
        ' IART has an odd size, so a pad byte follows it.
        Dim extra = New TestFiles().Text("LIST").LE32(4 + 14 + 14 + 14).Text("INFO") _
            .Text("INAM").LE32(6).Text("Title").Bytes(0).Text("IART").LE32(5).Text("Band").Bytes(0, 0).Text("ICMT").LE32(6).Text("Notes").Bytes(0) _
            .Text("smpl").LE32(36).LE32(&H41).LE32(7).LE32(22675).LE32(60).LE32(0).LE32(0).LE32(0).LE32(2).LE32(0).ToArray()
        Dim s As New WAVStream(Riff(New TestFiles(), 176400, extra).Zeros(176400).Save("pcm.wav"), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal(WAV_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal("PCM", .Version)
            Assert.Equal(2, .Channels)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(16, .BitsPerSample)
            ' 176400 data bytes at 176400 bytes per second give 1000 ms and 1411.2 kbit/s, and at
            ' 4 bytes per frame give 44100 samples.
            Assert.Equal(1000.0, .PlaytingTime)
            Assert.Equal(1411.2, .AverageBitrate, 3)
            Assert.Equal(176400L, .SizeUncompressed)
            Assert.Equal(44100L, .TotalSamples)
            Assert.True(.Lossless)
        End With
        ' IDs are compared trimmed, so "fmt " reads as "fmt", and they appear in file order.
        Assert.Equal({"fmt", "LIST", "smpl", "data"}, s.Chunks.Select(Function(c) c.ChunkIDToString).ToArray())
        Dim list = CType(s.Chunks(1), WAVChunk_LIST_)
        Assert.True(list.IsValid)
        Assert.Equal({"INAM=Title", "IART=Band", "ICMT=Notes"}, list.cFields.Select(Function(f) f.Key & "=" & CStr(f.Value)).ToArray())
        Dim smpl = CType(s.Chunks(2), WAVChunk_smpl)
        Assert.Equal("Roland", smpl.cManufacturerID)
        Assert.Equal(60UI, smpl.cMIDIUnityNote)
        Assert.Equal(2UI, smpl.cSampleLoopsCount)
    End Sub

    <Fact>
    Public Sub ExtensiblePcmAndInstChunks()
        Dim t As New TestFiles()
        ' The 40-byte fmt is 16 base bytes plus a 22-byte extension: valid bits, channel mask &H3F
        ' and the PCM subformat GUID. 6 channels × 2 bytes give block align 12, and 48000 × 12
        ' gives 576000 bytes/s. The RIFF size is left at 0, yet chunks still parse.
        t.Text("RIFF").LE32(0).Text("WAVE").Text("fmt ").LE32(40).LE16(&HFFFE).LE16(6).LE32(48000).LE32(576000).LE16(12).LE16(16) _
            .LE16(22).LE16(16).LE32(&H3F).Bytes(New System.Guid("00000001-0000-0010-8000-00aa00389b71").ToByteArray())
        ' Fine-tune and gain are signed: -12 cents, -6 dB.
        t.Text("inst").LE32(7).Bytes(60, &HF4, &HFA, 0, 127, 1, 127, 0).Text("data").LE32(57600).Zeros(57600)
        ' The inst size 7 is odd, so the eighth byte (0) is its pad.
        Dim s As New WAVStream(t.Save("extensible.wav"), True)
        Assert.Equal("WAVE_FORMAT_EXTENSIBLE", s.StreamInfoSummary.Version)
        Assert.True(s.StreamInfoSummary.Lossless)
        Dim inst = CType(s.Chunks(1), WAVChunk_inst)
        Assert.True(inst.IsValid)
        Assert.Equal({-12, -6}, {CInt(inst.cFineTune), CInt(inst.cGain)})
        ' No "invalid" warning confirms the padded, odd-sized inst was accepted.
        Assert.DoesNotContain("invalid", TestFiles.LogText(s.Logger))

        ' An inst body of three bytes that ends the file is not read.
        Dim cut As New WAVStream(New TestFiles().Text("RIFF").LE32(0).Text("WAVE").Text("JUNK").LE32(102400).Zeros(102400) _
            .Text("inst").LE32(3).Bytes(60, 0, 0, 0).Save("cut-inst.wav", 0), True)
        ' 102420 = 12-byte RIFF/WAVE prologue + 8-byte JUNK header + 102400 JUNK body, which is
        ' where the inst header starts.
        Assert.Contains("warn:  Found invalid Chunk inst (696E7374) at position 102420", TestFiles.LogText(cut.Logger))
    End Sub

    <Fact>
    Public Sub NotRiffIsInvalid()
        Dim s As New WAVStream(New TestFiles().Text("This is a text file, not RIFF.").Save("text.wav"), True)
        Assert.False(s.IsValid)
        Assert.Contains("err: Unable to read file Stream is not a valid WAV file.", TestFiles.LogText(s.Logger))
    End Sub

    <Fact>
    Public Sub FormatTagNames()
        Assert.Equal("MPEG Layer 3", GetFormatTag(&H55))
        Assert.Equal("Windows Media Audio 9 Lossless", GetFormatTag(&H163))
        ' Unmapped codes fall back to text carrying the hex value.
        Assert.Equal("unknown format (0x1234)", GetFormatTag(&H1234))
        Assert.Equal("unknown manufacturer (0x99)", GetMIDIManufacturer(&H99))
    End Sub

    <Fact>
    Public Sub ApeCurrentVersion()
        Dim t As New TestFiles()
        ' Descriptor: 52 bytes; header: 24; seek table: 3 entries; WAV header: 44.
        t.Text("MAC ").LE16(3980).LE16(0).LE32(52).LE32(24).LE32(12).LE32(44).LE32(150000).LE32(0).LE32(0) _
            .Bytes(Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray())
        ' The header fields are compression 2000, flags 0, 73728 blocks per frame, 34596 in the
        ' final frame, 2 frames, 16 bits, 2 channels and 44100 Hz. Total samples are therefore one
        ' full frame plus the final one.
        t.LE16(2000).LE16(0).LE32(73728).LE32(34596).LE32(2).LE16(16).LE16(2).LE32(44100)
        ' Three 4-byte seek entries fill the 12 bytes the descriptor declared.
        t.LE32(200).LE32(50000).LE32(100000)
        ' With no extra, Riff yields exactly the 44-byte WAV header the descriptor declared.
        Riff(t, 2 * 73728 * 4)
        Dim s As New MACStream(t.Save("current.ape", 200000), True)
        Assert.True(s.IsValid)
        Assert.Equal({"Descriptor", "Header", "Seek table", "Original File Header"}, s.Blocks.Select(Function(b) CStr(CallByName(b, "BlockID", CallType.Get))).ToArray())
        Assert.Equal({200UI, 50000UI, 100000UI}, CType(s.Blocks(2), MACSeektable).hSeekPoints)
        Dim chunks = CType(s.Blocks(3), MACOriginalHeader).hChunks
        Assert.Equal({"fmt", "data"}, chunks.Select(Function(c) c.ChunkIDToString).ToArray())
        Assert.Equal(16US, CType(chunks(0), WAVChunk_fmt).cBitsPerSample)
        With s.StreamInfoSummary
            Assert.Equal(MAC_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal(73728L + 34596L, .TotalSamples)
            Assert.Equal(2, .Channels)
            ' The MD5 is the 16 descriptor bytes 1 to 16, rendered as lowercase hex.
            Assert.Equal("0102030405060708090a0b0c0d0e0f10", .MD5)
            Assert.True(.Lossless)
        End With
    End Sub

    <Fact>
    Public Sub ApeOldVersionCarriesTheWavHeader()
        Dim t As New TestFiles()
        ' Flags 4 and 16: a peak level and a seek element count come before the WAV header.
        t.Text("MAC ").LE16(3970).LE16(2000).LE16(8 Or 4 Or 16).LE16(1).LE32(48000).LE32(44).LE32(0).LE32(3).LE32(1000).LE32(32767).LE32(3)
        ' Before this come the fields version 3970, compression 2000, flags, 1 channel, 48000 Hz,
        ' a 44-byte WAV header, 0 terminating bytes, 3 frames and 1000 final-frame blocks, then
        ' peak 32767 and seek count 3.
        Riff(t, 12345)
        Dim s As New MACStream(t.Save("old.ape"), True)
        Assert.True(s.IsValid)
        Assert.IsType(Of MACHeaderOld)(s.Blocks(0))
        Dim chunks = CType(s.Blocks(1), MACOriginalHeader).hChunks
        Assert.Equal({"fmt", "data"}, chunks.Select(Function(c) c.ChunkIDToString).ToArray())
        With s.StreamInfoSummary
            ' The channels and bits come from the MAC header, not the embedded fmt, which says 2
            ' channels and 16 bits. The 24 bits are tied to flag 8.
            Assert.Equal(24, .BitsPerSample)
            Assert.Equal(1, .Channels)
            Assert.Equal(48000UI, .SampleRate)
            ' Two full frames of 294912 blocks plus the 1000-block final frame give 590824.
            Assert.Equal(2L * 294912 + 1000, .TotalSamples)
        End With

        ' From 3800 on, extra high compression (4000) takes frames of 73728 blocks.
        t = New TestFiles()
        t.Text("MAC ").LE16(3850).LE16(4000).LE16(8 Or 4 Or 16).LE16(1).LE32(48000).LE32(44).LE32(0).LE32(3).LE32(1000).LE32(32767).LE32(3)
        Riff(t, 12345)
        ' The same layout at version 3850 with compression 4000 gives 2 × 73728 + 1000 = 148456.
        Assert.Equal(2L * 73728 + 1000, New MACStream(t.Save("old extra high.ape"), True).StreamInfoSummary.TotalSamples)
    End Sub

    <Fact>
    Public Sub OptimFrogBitDepthFromTheHeadBlock()
        Dim t As New TestFiles()
        ' The block length 15 covers the 6-byte value 88200, two single bytes, the 4-byte rate,
        ' the 2-byte &H510 and one final byte.
        t.Text("OFR ").LE32(15).Num(88200, 6).Bytes(5, 1).LE32(44100).LE16(&H510).Bytes(0)
        t.Text("HEAD").LE32(44)
        ' HEAD holds the 44-byte WAV header, and its fmt bit depth of 24 is what the summary must
        ' report.
        Riff(t, 176400, bits:=24)
        t.Text("COMP").LE32(GenericStream.MIN_STREAM_LENGTH)
        t.Zeros(GenericStream.MIN_STREAM_LENGTH)
        Dim s As New OFRStream(t.Save("head.ofr", 0), True)
        Assert.True(s.IsValid)
        Assert.Equal({"OFR", "HEAD", "COMP"}, s.Blocks.Select(Function(b) b.BlockID).ToArray())
        With s.StreamInfoSummary
            Assert.Equal(OFR_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal(24, .BitsPerSample)
            Assert.Equal(2, .Channels)
            ' 88200 over 2 channels at 44100 Hz gives the asserted 1000 ms.
            Assert.Equal(1000.0, .PlaytingTime)
        End With
    End Sub

End Class
