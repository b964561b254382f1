''' <summary>
''' Builds small Ogg files and checks which stream class accepts them and what it reports. Page
''' writes one page: capture pattern, version 0, header type, 64-bit granule, serial, sequence
''' number, a zero CRC, the segment table and the packet bodies. Save always lays out four pages in
''' this order: the first header packet alone on a page of type 2 (begin of stream), the remaining
''' header packets, a page with granule -1, and a last page of type 4 (end of stream) with granule
''' 88200. VorbisOgg, FlacOgg and the Speex header lambda supply the codec-specific packets.
''' </summary>
Public Class OggTests

    ''' <summary>Appends an Ogg page holding whole packets; nothing checks the CRC.</summary>
    Friend Shared Sub Page(t As TestFiles, type As Byte, granule As Long, serial As UInteger, number As Integer, ParamArray packets As Byte()())
        Dim lacing As New List(Of Byte)
        For Each p In packets
            Dim n = p.Length
            ' Each full 255 becomes its own lacing value, and the remainder closes the packet. A
            ' 1000-byte packet gives 255, 255, 255, 235, and a packet whose length is a multiple
            ' of 255 ends with a 0.
            Do While n >= 255
                lacing.Add(255)
                n -= 255
            Loop
            lacing.Add(CByte(n))
        Next
        ' The segment count is a single byte, so CByte throws once a page needs more than 255
        ' lacing values.
        t.Text("OggS").Bytes(0, type).Bytes(BitConverter.GetBytes(granule)).LE32(serial).LE32(number).LE32(0).Bytes(CByte(lacing.Count)).Bytes(lacing.ToArray())
        For Each p In packets
            t.Bytes(p)
        Next
    End Sub

    ''' <summary>Header pages, an audio page on which no packet ends, and the last page.</summary>
    Friend Shared Function Save(name As String, serial As UInteger, first As Byte(), ParamArray more As Byte()()) As String
        Dim t As New TestFiles()
        Page(t, 2, 0, serial, 0, first)
        Page(t, 0, 0, serial, 1, more)
        Page(t, 0, -1, serial, 2, New Byte(999) {})
        ' At 44100 Hz, 88200 samples make the 2000 ms that the summaries assert.
        Page(t, 4, 88200, serial, 3, New Byte(999) {})
        Return t.Save(name)
    End Function

    ''' <summary>Ogg Vorbis: identification, comment and setup headers.</summary>
    Friend Shared Function VorbisOgg(name As String) As String
        ' Fields after the channel count are rate 44100, maximum 0, nominal 128000 and minimum 0.
        ' The nominal value gives the asserted 128 kbit/s.
        Dim id = New TestFiles().Bytes(1).Text("vorbis").LE32(0).Bytes(2).LE32(44100).LE32(0).LE32(128000).LE32(0).Bytes(&HB8, 1).ToArray()
        ' The vendor string becomes the summary's Version, and the trailing 1 is the framing bit.
        Dim comment = New TestFiles().Bytes(3).Text("vorbis").Bytes(TestFiles.VorbisComment("Xiph.Org libVorbis", "ARTIST=Someone", "TITLE=Song")).Bytes(1).ToArray()
        Dim setup = New TestFiles().Bytes(5).Text("vorbis").Zeros(40).ToArray()
        Return Save(name, &HDEADBEEFUI, id, comment, setup)
    End Function

    ''' <summary>
    ''' The MD5 bytes are i × 17, so the sequence runs 00, 11, 22 … ff, which is exactly the hex
    ''' string asserted.
    ''' </summary>
    Private Shared ReadOnly OggFlacMD5 As Byte() = Enumerable.Range(0, 16).Select(Function(i) CByte(i * 17)).ToArray()

    ''' <summary>Ogg FLAC: STREAMINFO and a Vorbis comment, serial number 2^31 + 1.</summary>
    Friend Shared Function FlacOgg(name As String) As String
        ' This is the Ogg FLAC first packet: &H7F "FLAC", mapping version 1.0, one more header
        ' packet, "fLaC", then a STREAMINFO block header with length 34.
        Dim first = New TestFiles().Bytes(&H7F).Text("FLAC").Bytes(1, 0).BE16(1).Text("fLaC").Bytes(0, 0, 0, 34) _
            .Bytes(TestFiles.FlacStreamInfo(44100, 2, 16, 88200, OggFlacMD5)).ToArray()
        Dim body = TestFiles.VorbisComment("reference libFLAC", "ALBUM=Record")
        ' &H84 marks the last metadata block and type 4, the Vorbis comment. Its length follows in
        ' 3 big-endian bytes.
        Dim comment = New TestFiles().Bytes(&H84).Num(body.Length, 3, True).Bytes(body).ToArray()
        ' The serial is above 2^31, so the test checks that it survives as an unsigned value; the
        ' assertion masks pSerialNumber to 32 bits.
        Return Save(name, &H80000001UI, first, comment)
    End Function

    Private Shared Function Fields(tag As TagVorbisComment) As String()
        Return tag.TagItems.Select(Function(i) i.Key & "=" & i.ValueToString).ToArray()
    End Function

    <Fact>
    Public Sub VorbisSummaryAndComment()
        Dim s As New OGGVorbisStream(VorbisOgg("vorbis.ogg"), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal("Ogg Vorbis", .Type)
            Assert.Equal("Xiph.Org libVorbis", .Version)
            Assert.Equal(2, .Channels)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(128.0, .AverageBitrate)
            Assert.Equal(88200L, .TotalSamples)
            Assert.Equal(2000.0, .PlaytingTime)
            Assert.False(.Lossless)
        End With
        Assert.Equal(4, s.TotalPages)
        ' Page 2 is the one Save wrote with granule -1, which must be kept as -1.
        Assert.Equal(-1L, s.GetPage(2).pGranulePosition)
        Assert.Equal({"ARTIST=Someone", "TITLE=Song"}, Fields(Assert.IsType(Of TagVorbisComment)(Assert.Single(s.Tags))))
    End Sub

    <Fact>
    Public Sub SpeexSummaryAndComment()
        ' After the 8-byte "Speex   " string and the 20-byte version field come: version id 1,
        ' header size 80, rate 16000, mode 1 (asserted as "Wide band"), bitstream version 4, 1
        ' channel, the bitrate, frame size 320, VBR 0 and 1 frame per packet.
        Dim header = Function(bitrate As UInteger) New TestFiles().Text("Speex   ").Text("speex-1.2").Zeros(11).LE32(1).LE32(80).LE32(16000).LE32(1).LE32(4).LE32(1) _
            .LE32(bitrate).LE32(320).LE32(0).LE32(1).LE32(0).LE32(0).LE32(0).ToArray()
        Dim s As New OGGSpeexStream(Save("voice.spx", 7, header(24000), TestFiles.VorbisComment("Encoded with Speex", "TITLE=Talk")), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal(SPEEX_FILE_TYPE_DESCRIPTION, .Type)
            Assert.Equal(1, .Channels)
            Assert.Equal(16000UI, .SampleRate)
            Assert.Equal(24.0, .AverageBitrate)
            ' The last granule gives 88200 / 16000 Hz = 5.5125 s, or 5512.5 ms.
            Assert.Equal(5512.5, .PlaytingTime)
        End With
        Assert.Equal("Wide band", s.Header.hMode)
        Assert.Equal({"TITLE=Talk"}, Fields(Assert.IsType(Of TagVorbisComment)(Assert.Single(s.Tags))))

        ' A bitrate of -1 is not given: the file's bits over its playing time.
        With New OGGSpeexStream(Save("voice-vbr.spx", 7, header(&HFFFFFFFFUI)), True).StreamInfoSummary
            Assert.Equal(.SizeCompressed * 8 / 5512.5, .AverageBitrate)
        End With
    End Sub

    <Fact>
    Public Sub OggFlacAfterVorbisFails()
        Dim file = FlacOgg("flac.ogg")

        ' The Vorbis reader must reject the FLAC file, so a caller trying readers in turn reaches
        ' OGGFLACStream.
        Assert.False(New OGGVorbisStream(file, True).IsValid)
        Dim s As New OGGFLACStream(file, True)
        Assert.True(s.IsValid)
        Assert.Equal(4, s.TotalPages)
        Assert.Equal(&H80000001UI, CUInt(s.GetPage(0).pSerialNumber And &HFFFFFFFFL))
        Assert.Equal(1, s.HeaderPacketsCount)
        Assert.Equal({FLAC_METABLOCK_TYPE.STREAMINFO, FLAC_METABLOCK_TYPE.VORBIS_COMMENT}, s.Blocks.Select(Function(b) b.BlockType).ToArray())
        With s.StreamInfoSummary
            Assert.Equal("Ogg Flac", .Type)
            Assert.Equal("reference libFLAC", .Version)
            Assert.Equal(16, .BitsPerSample)
            Assert.Equal(88200L, .TotalSamples)
            Assert.Equal("00112233445566778899aabbccddeeff", .MD5)
            Assert.True(.Lossless)
        End With
        Assert.Equal({"ALBUM=Record"}, Fields(Assert.IsType(Of TagVorbisComment)(Assert.Single(s.Tags))))
    End Sub

    <Fact>
    Public Sub OtherCodecFallsThroughToOggStream()
        ' Opus packets match neither codec reader, yet the plain OGGStream still walks all four
        ' pages.
        Dim file = Save("opus.ogg", 1, New TestFiles().Text("OpusHead").Zeros(11).ToArray(), New TestFiles().Text("OpusTags").Zeros(8).ToArray())
        Assert.False(New OGGVorbisStream(file, True).IsValid)
        Assert.False(New OGGFLACStream(file, True).IsValid)
        Dim s As New OGGStream(file, True)
        Assert.True(s.IsValid)
        Assert.Equal(4, s.TotalPages)
        ' Parsing time is measured in ticks and must fall between zero and one minute.
        Assert.InRange(s.GetParsingTime, 0L, TimeSpan.TicksPerMinute)
        Assert.Contains("Analysis complete", TestFiles.LogText(s.Logger))
    End Sub

End Class
