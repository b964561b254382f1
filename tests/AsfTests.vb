Imports System.Text

Public Class AsfTests

    Private Shared Function Obj(guid As String, body As Byte()) As Byte()
        ' An ASF object is its GUID in the byte order Guid.ToByteArray gives, then an 8-byte size,
        ' then the body. The size counts the 24 header bytes plus the body, so a 10-byte body
        ' gives 34.
        Return New TestFiles().Bytes(New System.Guid(guid).ToByteArray()).Num(24 + body.Length, 8).Bytes(body).ToArray()
    End Function

    Private Shared Function W(s As String) As Byte()
        ' ASF strings are UTF-16LE with a two-byte terminator, so "Title" becomes 12 bytes.
        Return Encoding.Unicode.GetBytes(s & ChrW(0))
    End Function

    Private Shared Function StreamProperties(type As String, number As Integer, specific As Byte()) As Byte()
        ' Stream Properties fields, in order: the stream type GUID, a zeroed error-correction
        ' GUID, an 8-byte time offset, the type-specific and error-correction lengths, the stream
        ' number in the flags word, a reserved DWORD, and the type-specific data.
        Return Obj("B7DC0791-A9B7-11CF-8EE6-00C00C205365", New TestFiles().Bytes(New System.Guid(type).ToByteArray()).Zeros(16).Num(0, 8) _
            .LE32(specific.Length).LE32(0).LE16(number).LE32(0).Bytes(specific).ToArray())
    End Function

    Private Shared Function Audio(channels As Integer, rate As Integer, bits As Integer) As Byte()
        ' A WAVEFORMATEX with tag &H163, which GetFormatTag names Windows Media Audio 9 Lossless.
        ' Byte rate rate*4 and block align 4 fit 16-bit stereo.
        Return StreamProperties("F8699E40-5B4D-11CF-A8FD-00805F5C442B", 1, New TestFiles().LE16(&H163).LE16(channels).LE32(rate).LE32(rate * 4).LE16(4).LE16(bits).LE16(0).ToArray())
    End Function

    ''' <summary>A Header Object holding objs, then a Data Object that runs to the minimum size.</summary>
    Private Shared Function Save(name As String, ParamArray objs As Byte()()) As String
        Dim body As New TestFiles()
        ' The Header Object body starts with the count of child objects and two reserved bytes.
        body.LE32(objs.Length).Bytes(1, 2)
        For Each o In objs
            body.Bytes(o)
        Next
        Dim t As New TestFiles()
        t.Bytes(Obj("75B22630-668E-11CF-A6D9-00AA0062CE6C", body.ToArray()))
        ' New Byte(MIN_STREAM_LENGTH) holds MIN_STREAM_LENGTH + 1 bytes, so the Data Object alone
        ' reaches the minimum size.
        t.Bytes(Obj("75B22636-668E-11CF-A6D9-00AA0062CE6C", New Byte(GenericStream.MIN_STREAM_LENGTH) {}))
        Return t.Save(name, 0)
    End Function

    ''' <summary>A WMA file with a content description, two text descriptors and a WM/Picture.</summary>
    Friend Shared Function TaggedWma(name As String) As String
        ' File Properties: 40 bytes of ID, size, date and packet count. Then come the play
        ' duration of 31,000,000 units of 100 ns (3100 ms), a send duration of 0 and a preroll of
        ' 3000 ms. The asserted playing time of 100.0 matches 3100 less 3000.
        Dim fileProps = Obj("8CABDCA1-A947-11CF-8EE4-00C00C205365", New TestFiles().Zeros(40).Num(31000000UL, 8).Num(0, 8).Num(3000, 8).Zeros(16).ToArray())
        ' The codec name length 31 counts characters: 30 letters plus the terminator.
        Dim codecs = Obj("86D15240-311D-11D0-A3A4-00A0C90348F6", New TestFiles().Zeros(16).LE32(1) _
            .LE16(2).LE16(31).Bytes(W("Windows Media Audio 9 Lossless")).LE16(0).LE16(0).ToArray())
        Dim bitrates = Obj("7BF875CE-468D-11D1-8D82-006097C9A2B2", New TestFiles().LE16(1).LE16(1).LE32(470000).ToArray())
        ' Each length is the byte count of its UTF-16 string, terminator included; "Title" takes
        ' 12.
        Dim content = Obj("75B22633-668E-11CF-A6D9-00AA0062CE6C", New TestFiles().LE16(12).LE16(10).LE16(6).LE16(8).LE16(2) _
            .Bytes(W("Title")).Bytes(W("Band")).Bytes(W("(c)")).Bytes(W("Fun")).Bytes(W("")).ToArray())
        ' Picture value: a type byte, a 4-byte data length, the MIME type and description strings,
        ' then the 4 data bytes.
        Dim picture = New TestFiles().Bytes(3).LE32(4).Bytes(W("image/png")).Bytes(W("")).Bytes(1, 2, 3, 4).ToArray()
        Dim ext As New TestFiles()
        ext.LE16(3)
        For Each d In {Tuple.Create("WM/AlbumTitle", 0, W("Album")), Tuple.Create("WM/Genre", 0, W("Rock")), Tuple.Create("WM/Picture", 1, picture)}
            ' Each descriptor is written as name length, name, value type (0 for a string, 1 for
            ' bytes), value length and value.
            ext.LE16(W(d.Item1).Length).Bytes(W(d.Item1)).LE16(d.Item2).LE16(d.Item3.Length).Bytes(d.Item3)
        Next
        Dim extended = Obj("D2D0A440-E307-11D2-97F0-00A0C95EA850", ext.ToArray())
        ' One metadata record: two words, the name length, data type 3 and a 4-byte length, then
        ' the name and the value 1, read back as IsVBR = 1.
        Dim metadata = Obj("C5F8CBEA-5BAF-4877-8467-AA8C44FA4CCA", New TestFiles().LE16(1) _
            .LE16(0).LE16(1).LE16(W("IsVBR").Length).LE16(3).LE32(4).Bytes(W("IsVBR")).LE32(1).ToArray())
        ' The Header Extension holds a zeroed GUID field, a word of 6 and the size of the nested
        ' metadata object, then that object.
        Dim headerExt = Obj("5FBF03B5-A92E-11CF-8EE3-00C00C205365", New TestFiles().Zeros(16).LE16(6).LE32(metadata.Length).Bytes(metadata).ToArray())

        Return Save(name, fileProps, Audio(2, 44100, 16), codecs, bitrates, content, extended, headerExt)
    End Function

    <Fact>
    Public Sub WmaSummaryAndTag()
        Dim s As New ASFStream(TaggedWma("tagged.wma"), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal("Windows Media Audio 9 Lossless", .Type)
            Assert.True(.Lossless)
            Assert.Equal(2, .Channels)
            Assert.Equal(44100UI, .SampleRate)
            Assert.Equal(16, .BitsPerSample)
            Assert.Equal(100.0, .PlaytingTime)
            Assert.Equal(470.0, .AverageBitrate)
            ' 44,100 Hz × 2 channels × 2 bytes is 176,400 bytes per second, and the 0.1 s playing
            ' time takes 17,640 of them.
            Assert.Equal(17640L, .SizeUncompressed)
        End With
        Dim header = CType(s.TopLevelObjects(0), ASFTLHeaderObject)
        ' Index 3 is the fourth object passed to Save, the bitrates, and index 6 is headerExt.
        Assert.Equal("StreamBitrate Properties Object - ASF Header objects", header.HeaderObjects(3).ObjectName)
        Assert.Equal("HeaderExtension Object - ASF Header objects", header.HeaderObjects(6).ObjectName)

        Dim tag = Assert.IsType(Of TagASF)(Assert.Single(s.Tags))
        With tag.GetASFContentDescription
            Assert.Equal({"Title", "Band", "(c)", "Fun", ""}, {.Title, .Author, .Copyright, .Description, .Rating})
        End With
        Dim descriptors = tag.GetASFExtendedContentDescriptionObject.ContentDescriptors
        Assert.Equal({"WM/AlbumTitle=Album", "WM/Genre=Rock"}, descriptors.Take(2).Select(Function(d) d.Name & "=" & CStr(d.Value)).ToArray())
        Assert.Equal("WM/Picture", descriptors(2).Name)
        Assert.Equal(New Byte() {1, 2, 3, 4}, descriptors(2).GetWMPictureRaw)
        Assert.Contains("MIME Type: image/png", descriptors(2).GetPicInfo)
        Dim record = Assert.Single(tag.GetASFMetadataObject.DescriptionRecords)
        Assert.Equal("IsVBR", record.Name)
        Assert.Equal(1UI, CUInt(record.Value))
    End Sub

    <Fact>
    Public Sub AudioStreamWinsOverVideo()
        Dim video = StreamProperties("BC19EFC0-5B4D-11CF-A8FD-00805F5C442B", 2, New TestFiles().LE32(640).LE32(480).Bytes(2).LE16(0).ToArray())
        ' Two bitrate records: stream 1 at 128,000 and stream 2 at 900,000. The asserted 128.0
        ' shows the audio stream's figure is the one summarised.
        Dim bitrates = Obj("7BF875CE-468D-11D1-8D82-006097C9A2B2", New TestFiles().LE16(2).LE16(1).LE32(128000).LE16(2).LE32(900000).ToArray())
        ' Mutual exclusion: a zeroed type GUID, a count of 2, then streams 1 and 2.
        Dim exclusion = Obj("D6E229DC-35DA-11D1-9034-00A0C90349BE", New TestFiles().Zeros(16).LE16(2).LE16(1).LE16(2).ToArray())
        Dim s As New ASFStream(Save("movie.wmv", Audio(1, 22050, 8), video, bitrates, exclusion), True)
        Assert.True(s.IsValid)
        With s.StreamInfoSummary
            Assert.Equal(1, .Channels)
            Assert.Equal(22050UI, .SampleRate)
            Assert.Equal(8, .BitsPerSample)
            Assert.Equal(128.0, .AverageBitrate)
        End With
        Assert.Equal({1, 2}, CType(CType(s.TopLevelObjects(0), ASFTLHeaderObject).HeaderObjects(3), ASFBitrateMutualExclusionObject).StreamNumbers.Select(Function(n) CInt(n)).ToArray())
        Assert.Empty(s.Tags)
    End Sub

    <Fact>
    Public Sub FirstObjectMustBeTheHeader()
        ' The file opens with a Data Object whose body is 100 zero bytes, in place of the Header
        ' Object.
        Dim s As New ASFStream(New TestFiles().Bytes(Obj("75B22636-668E-11CF-A6D9-00AA0062CE6C", New Byte(99) {})).Save("data-first.asf"), True)
        Assert.False(s.IsValid)
        Assert.Contains("err: Unable to read file Stream is not a valid ASF file.", TestFiles.LogText(s.Logger))
    End Sub

End Class
