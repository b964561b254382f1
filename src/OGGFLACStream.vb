''' <summary>
''' Reads FLAC carried in an Ogg stream, once the base OGGStream constructor has set up the reader.
''' CheckFlacPreamble then matches the mapping header at a fixed offset and reads its version and
''' header packet count. Next, GetHeaderPackets fills m_header_packets and m_header_packets_offsets,
''' and FindHeaders turns each packet into a FLAC metadata block. CalculateStreamSummary then fills
''' the summary from the STREAMINFO block. FindHeaders clears both packet lists when done, so its
''' blocks are built once per load.
''' </summary>
Public Class OGGFLACStream
    Inherits OGGStream

    Public Const OGG_FLAC_FILE_TYPE_DESCRIPTION As String = "Ogg Flac"
    ''' <summary>
    ''' This is the 27-byte Ogg page header plus one segment-table byte, which matches a first page
    ''' holding a single segment.
    ''' </summary>
    Private Const Flac_Header_Offset As Long = 28
    Dim Ogg_Flac_Preamble() As Byte = {&H7F, &H46, &H4C, &H41, &H43}
    Private m_major As Integer
    Private m_minor As Integer
    Private m_header_packets_count As Integer
    Private m_blocks As New List(Of FLACBlockHeader)

    Public Sub New(ByVal [file] As String, ByVal start_parsing As Boolean)
        MyBase.New([file], start_parsing)
        ' Parsing and ParsingEnd happen only when the base did not flag the file as too small.
        If Not Me.m_TooSmall Then
            Me.m_PreambleOK = Me.CheckFlacPreamble

            If Me.m_PreambleOK Then
                Me.Log(_log_type.info, "File seems to be a valid OGG-FLAC...")

                Me.GetHeaderPackets()
                Me.FindHeaders()

                'update stream info
                Me.CalculateStreamSummary()
            Else
                Me.Log(_log_type.err, "Unable to read file", "File is not a valid OGG-FLAC.")
            End If

            'stop parsing
            Me.ParsingEnd()
        End If
    End Sub

    Private Function CheckFlacPreamble() As Boolean
        'move to flac data offset
        Me.r.BaseStream.Seek(Me.junk_bytes_top + Flac_Header_Offset, IO.SeekOrigin.Begin)
        If BinaryReaderEx.CompareArrays(Me.r.ReadBytes(Ogg_Flac_Preamble.Length), Ogg_Flac_Preamble) Then
            'get version code
            Me.m_major = Me.r.ReadByte
            Me.m_minor = Me.r.ReadByte
            ' The count is stored high byte first, and VB evaluates the reads left to right: bytes
            ' 00 02 give 2.
            Me.m_header_packets_count = (CInt(Me.r.ReadByte) << 8) Or Me.r.ReadByte
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub FindHeaders()
        Dim ogg_flac_block As FLACBlockHeader
        Dim temp_block_info() As Byte
        Dim temp_contained_data() As Byte
        Dim temp_packet() As Byte

        For i As Integer = 0 To Me.m_header_packets.Count - 1
            temp_packet = Me.m_header_packets.Item(i)
            ' The first packet starts with the preamble and 8 more mapping bytes (two version
            ' bytes, the two-byte count and four further bytes) before its first metadata block
            ' header, so 5 + 8 = 13 bytes are removed.
            Dim header_skip As Integer = If(i = 0, Ogg_Flac_Preamble.Length + 8, 0)
            ' A packet too short to hold a 4-byte metadata block header is logged and skipped;
            ' Continue For keeps i aligned with the offsets list.
            If temp_packet Is Nothing OrElse temp_packet.Length < header_skip + 4 Then
                Me.Log(_log_type.err, "", "Found truncated header packet at position " + Me.m_header_packets_offsets.Item(i).ToString)
                Continue For
            End If
            'remove the 'Flac Header' text
            If i = 0 Then
                temp_block_info = CType(Array.CreateInstance(GetType(Byte), temp_packet.Length - header_skip), Byte())
                Array.Copy(temp_packet, header_skip, temp_block_info, 0, temp_packet.Length - header_skip)
            Else
                temp_block_info = CType(Array.CreateInstance(GetType(Byte), temp_packet.Length), Byte())
                Array.Copy(temp_packet, 0, temp_block_info, 0, temp_packet.Length)
            End If

            'skip the first 4 bytes
            temp_contained_data = CType(Array.CreateInstance(GetType(Byte), temp_block_info.Length - 4), Byte())
            Array.Copy(temp_block_info, 4, temp_contained_data, 0, temp_block_info.Length - 4)

            ' The offset is that of the packet, so for the first packet it points before the
            ' skipped mapping bytes.
            ogg_flac_block = New FLACBlockHeader(Me.m_header_packets_offsets.Item(i), temp_block_info, i)
            If ogg_flac_block.IsValid Then
                Me.Log(_log_type.info, "", "Found " + ogg_flac_block.BlockTypeHex + " at position " + ogg_flac_block.Offset.ToString)
                Select Case ogg_flac_block.BlockType
                    Case FLAC_METABLOCK_TYPE.STREAMINFO
                        Me.m_blocks.Add(New BlockStreamInfo(ogg_flac_block, temp_contained_data))
                    Case FLAC_METABLOCK_TYPE.PADDING
                        Me.m_blocks.Add(New BlockPadding(ogg_flac_block))
                    Case FLAC_METABLOCK_TYPE.APPLICATION
                        Me.m_blocks.Add(New BlockApplication(ogg_flac_block, temp_contained_data))
                    Case FLAC_METABLOCK_TYPE.SEEKTABLE
                        Me.m_blocks.Add(New BlockSeekTable(ogg_flac_block, temp_contained_data))
                    Case FLAC_METABLOCK_TYPE.VORBIS_COMMENT
                        Dim temp_flac_vorbis As New BlockVorbisComment(ogg_flac_block, temp_contained_data)
                        Me.m_blocks.Add(temp_flac_vorbis)
                        ' The Vorbis comment is also added to the stream's tags.
                        Me.Tags.Add(temp_flac_vorbis.bVorbisComment)
                    Case FLAC_METABLOCK_TYPE.CUESHEET
                        Me.m_blocks.Add(New BlockCueSheet(ogg_flac_block, temp_contained_data))
                    Case FLAC_METABLOCK_TYPE.PICTURE
                        Me.m_blocks.Add(New BlockPicture(ogg_flac_block, temp_contained_data))
                    Case Else
                        'unable to decode, probably a reserved block type
                        'or an unsopported one
                        Me.Log(_log_type.warn, "", "Found unsupported block " + ogg_flac_block.BlockTypeHex + " at position " + ogg_flac_block.Offset.ToString)
                        Me.m_blocks.Add(ogg_flac_block)
                End Select
            Else
                ' An invalid block is logged and dropped, and the loop goes on with the next
                ' packet.
                Me.Log(_log_type.err, "", "Found Invalid " + ogg_flac_block.BlockTypeHex + " at position " + ogg_flac_block.Offset.ToString)
            End If
        Next

        ' Packet buffers are released after use, so a later call finds no packets and adds no
        ' blocks.
        Me.m_header_packets_offsets.Clear()
        Me.m_header_packets.Clear()
        GC.Collect()
        GC.Collect()
    End Sub
    Private Sub CalculateStreamSummary()
        Dim block_info As BlockStreamInfo

        If Me.Blocks.Count > 0 Then
            ' Only the first kept block is checked, so if the first packet was skipped or invalid,
            ' the summary stays unfilled.
            If Me.Blocks(0).BlockType = FLAC_METABLOCK_TYPE.STREAMINFO Then
                Me.Log(_log_type.info, "Calculating additional info...")
                block_info = CType(Me.Blocks(0), BlockStreamInfo)
                If block_info.IsValid Then
                    With Me.StreamInfoSummary
                        .Type = OGG_FLAC_FILE_TYPE_DESCRIPTION
                        .SizeCompressed = Me.r.BaseStream.Length
                        .TotalSamples = block_info.bTotalSamples
                        .Channels = block_info.bChannels
                        .SampleRate = block_info.bSampleRate
                        .BitsPerSample = block_info.bBitsPerSample
                        ' TotalSamples here is per channel: 441,000 / 44,100 = 10 s, giving 10,000
                        ' ms.
                        .PlaytingTime = CDbl(.TotalSamples / .SampleRate) * 1000
                        ' Uses the whole file length, including Ogg framing: 1,000,000 bytes * 8 /
                        ' 10,000 ms = 800 bits per ms, i.e. kbit/s.
                        .AverageBitrate = (.SizeCompressed * 8 / (CDbl(.TotalSamples / .SampleRate * 1000)))
                        ' 44,100 Hz * 2 channels * 2 bytes * 10,000 ms / 1000 = 1,764,000 bytes;
                        ' with the 1,000,000-byte file the ratio below is about 56.7.
                        .SizeUncompressed = CLng(.SampleRate * .Channels * (.BitsPerSample / 8) * .PlaytingTime / 1000)
                        .CompressionRatio = CDbl(.SizeCompressed / .SizeUncompressed) * 100
                        .MD5 = block_info.bMD5
                        .Lossless = True

                        ' Version becomes the vendor string of the first valid Vorbis comment, or
                        ' stays empty if there is none.
                        .Version = ""
                        For Each block As FLACBlockHeader In Me.m_blocks
                            If block.BlockType = FLAC_METABLOCK_TYPE.VORBIS_COMMENT AndAlso block.IsValid Then
                                .Version = CType(block, BlockVorbisComment).bVorbisComment.Vendor
                                Exit For
                            End If
                        Next
                    End With
                End If
            End If
        End If
    End Sub
  
#Region "properties"
    Public ReadOnly Property Blocks() As List(Of FLACBlockHeader)
        Get
            Return Me.m_blocks
        End Get
    End Property
    Public ReadOnly Property VersionMajor() As Integer
        Get
            Return Me.m_major
        End Get
    End Property
    Public ReadOnly Property VersionMinor() As Integer
        Get
            Return Me.m_minor
        End Get
    End Property
    ''' <summary>
    ''' This count is read from the mapping header; FindHeaders walks the packets actually
    ''' collected, not this number.
    ''' </summary>
    Public ReadOnly Property HeaderPacketsCount() As Integer
        Get
            Return Me.m_header_packets_count
        End Get
    End Property
#End Region
End Class
