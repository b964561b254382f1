''' <summary>
''' Checks MPAStream against MPEG audio built byte by byte: Frames appends identical frames, and
''' each test saves the bytes with no padding, opens the file and compares frame counts, VBR
''' detection, the Xing, LAME and VBRI headers and StreamInfoSummary against values worked out from
''' what was written. Headers that carry a frame count are placed in the first frame, and the
''' expected totals come from those fields rather than from the frames actually present.
''' </summary>
Public Class MpegAudioTests

    ''' <summary>Appends count frames: the 4 header bytes, then zeros up to length.</summary>
    Friend Shared Sub Frames(t As TestFiles, header As Byte(), length As Integer, count As Integer)
        For i As Integer = 1 To count
            ' Zeros fill the length minus the 4 header bytes, so each frame is exactly length
            ' bytes long.
            t.Bytes(header).Zeros(length - 4)
        Next
    End Sub

    Friend Shared ReadOnly Cbr128() As Byte = {&HFF, &HFB, &H90, &H0}
    Private Shared ReadOnly Vbr160() As Byte = {&HFF, &HFB, &HA0, &H0}

    <Fact>
    Public Sub CbrMp3AfterLeadingJunk()
        Dim t As New TestFiles()
        ' Five bytes precede the first frame, so the log must report the frame expected at 0 and
        ' found at 5.
        t.Text("JUNK!")
        Frames(t, Cbr128, 417, 300)
        Dim s As New MPAStream(t.Save("cbr.mp3", 0), True)
        Assert.True(s.IsValid)
        Assert.Equal(300, s.TotalFrames)
        Assert.False(s.IsVBR)
        With s.StreamInfoSummary
            Assert.Equal("MPEG Version 1, Layer III", .Version)
            Assert.Equal(2, .Channels)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(128.0, .AverageBitrate)
            Assert.Equal(300L, .TotalFrames)
            Assert.Equal(300L * 1152, .TotalSamples)
            ' The playing time is in milliseconds: 300 frames × 417 bytes × 8 bits / 128 kbit/s =
            ' 7818.75.
            Assert.Equal(300 * 417 * 8 / 128.0, .PlaytingTime)
        End With
        Dim log = TestFiles.LogText(s.Logger)
        Assert.Contains("warn:  First Frame expected at position 0", log)
        Assert.Contains("warn:  OK...First Frame found at position 5", log)
    End Sub

    <Fact>
    Public Sub VbrMp3WithXingAndLame()
        Dim t As New TestFiles()
        ' The Xing header starts 32 bytes after the frame header. Flags 15 announce all four
        ' optional fields, so frames (240), bytes (240 × 470), a 100-byte TOC and quality (57)
        ' follow in that order.
        t.Bytes(Cbr128).Zeros(32).Text("Xing").BE32(15).BE32(240).BE32(240 * 470).Zeros(100).BE32(57)
        ' In the LAME extension, the lowpass byte 195 is read as 19500 Hz. The three bytes &H24
        ' &H01 &H23 split into two 12-bit values, &H240 = 576 and &H123 = 291, which are the
        ' asserted start and end delays.
        t.Text("LAME3.100").Bytes(&H24, 195).Zeros(8).Bytes(&H10, 128).Bytes(&H24, &H1, &H23).Bytes(0, 0, 0, 0).BE32(94000).Zeros(4)
        ' Padding brings the first frame to a full 417 bytes, so the audio frames start where the
        ' header says they do.
        t.Zeros(417 - CInt(t.Length))
        For i As Integer = 1 To 120
            Frames(t, Cbr128, 417, 1)
            Frames(t, Vbr160, 522, 1)
        Next
        Dim s As New MPAStream(t.Save("vbr.mp3", 0), True)
        Assert.True(s.IsValid)
        Assert.True(s.IsVBR)
        Assert.True(s.mXINGHeader.IsValid)
        Assert.Equal(240, s.mXINGHeader.hTotalFrames)
        Assert.Equal(57, s.mXINGHeader.hQuality)
        With s.mLAMEHeader
            Assert.True(.IsValid)
            Assert.Equal("3.100", .hEncoderVersion)
            Assert.Equal(19500, .hLowpass)
            Assert.Equal(576, .hEncoderDelayStart)
            Assert.Equal(291, .hEncoderDelayEnd)
        End With
        With s.StreamInfoSummary
            Assert.Equal(240L, .TotalFrames)
            ' The playing time uses the Xing frame count: 240 × 1152 samples / 44100 Hz, in
            ' milliseconds, compared to 6 decimal places.
            Assert.Equal(240 * 1152 / 44100.0 * 1000, .PlaytingTime, 6)
            ' The Xing frame counts as one more 128 kbit/s frame: (128 × 121 + 160 × 120) \ 241 =
            ' 34688 \ 241 = 143.
            Assert.Equal((128 * 121 + 160 * 120) \ 241, CInt(.AverageBitrate))
        End With
    End Sub

    <Fact>
    Public Sub XingAfterMpeg25DualChannelSideInfo()
        ' MPEG 2.5 Layer III, 64 kbit/s, 11025 Hz, dual channel: 17 bytes of side info, frames of 417 bytes.
        Dim dual As Byte() = {&HFF, &HE3, &H80, &H80}
        Dim t As New TestFiles()
        ' The Xing tag follows 17 bytes of side info, which checks that the offset depends on
        ' version and channel mode. Flags 1 announce only the frame count, 400.
        t.Bytes(dual).Zeros(17).Text("Xing").BE32(1).BE32(400)
        t.Zeros(417 - CInt(t.Length))
        Frames(t, dual, 417, 299)
        Dim s As New MPAStream(t.Save("mpeg25dual.mp3", 0), True)
        Assert.True(s.mXINGHeader.IsValid)
        ' The total is the Xing count of 400, not the 300 frames present in the file.
        Assert.Equal(400L, s.StreamInfoSummary.TotalFrames)
        Assert.Equal("MPEG Version 2.5, Layer III", s.StreamInfoSummary.Version)
    End Sub

    <Fact>
    Public Sub VbrMp3WithVbri()
        Dim t As New TestFiles()
        ' After the VBRI tag come version 1, delay 576, quality 75, bytes 150000, frames 350, two
        ' TOC entries, scale 1, two bytes per entry, 175 frames per entry, then the entries 500
        ' and 600.
        t.Bytes(Cbr128).Zeros(32).Text("VBRI").BE16(1).BE16(576).BE16(75).BE32(150000).BE32(350).BE16(2).BE16(1).BE16(2).BE16(175).BE16(500).BE16(600)
        t.Zeros(417 - CInt(t.Length))
        Frames(t, Vbr160, 522, 250)
        Dim s As New MPAStream(t.Save("vbri.mp3", 0), True)
        Assert.True(s.IsValid)
        With s.mVBRIHeader
            Assert.True(.IsValid)
            Assert.Equal(350UI, .hTotalFrames)
            Assert.Equal(2US, .hTOCSize)
        End With
        With s.StreamInfoSummary
            ' The count of 350 comes from VBRI, not from the 251 frames in the file.
            Assert.Equal(350L, .TotalFrames)
            Assert.Equal(350L * 1152, .TotalSamples)
        End With
    End Sub

    <Fact>
    Public Sub Mp2AndMp1Frames()
        Dim mp2 As New TestFiles()
        Frames(mp2, {&HFF, &HFD, &HA4, &HC0}, 576, 200)
        Dim s As New MPAStream(mp2.Save("layer2.mp2", 0), True)
        ' The frame size follows from the asserted values: 144 × 192000 / 48000 = 576 bytes.
        Assert.Equal(200, s.TotalFrames)
        With s.StreamInfoSummary
            Assert.Equal("MPEG Version 1, Layer II", .Version)
            Assert.Equal(1, .Channels)
            Assert.Equal(48000UI, .SampleRate)
            Assert.Equal(192.0, .AverageBitrate)
        End With

        ' Layer I frames are 4-byte slots: (12 * 128000 \ 44100) * 4 = 136 bytes.
        Dim mp1 As New TestFiles()
        Frames(mp1, {&HFF, &HFF, &H40, &H0}, 136, 800)
        s = New MPAStream(mp1.Save("layer1.mp1", 0), True)
        Assert.Equal(800, s.TotalFrames)
        ' No warning means every 136-byte frame was found exactly where the previous one ended.
        Assert.DoesNotContain("warn", TestFiles.LogText(s.Logger))
        Assert.Equal("MPEG Version 1, Layer I", s.StreamInfoSummary.Version)
        Assert.Equal(800L * 384, s.StreamInfoSummary.TotalSamples)
    End Sub

End Class
