''' <summary>
''' Parses the headers of an audio file that starts with the "MAC " preamble, filling Blocks and
''' StreamInfoSummary. ReadStream checks the preamble and reads the 16-bit version that follows it,
''' and then ReadBlocks picks one of two layouts. From MAC_DESCRIPTOR_VERSION up to
''' MAC_CURRENT_VERSION, a descriptor, a header, an optional seek table and an optional wave header
''' follow one another. Older versions start with one header whose flags decide what comes before
''' the wave header. Each block constructor reads from the shared reader r, so the Add calls follow
''' byte order in the file, and CalculateStreamSummary finds the header by its index in Blocks.
''' </summary>
Public Class MACStream : Inherits GenericStream : Implements IGenericStream

#Region " Class variables "
    Private Const MAC_CURRENT_VERSION As UInt16 = &HF96S
    ''' <summary>
    ''' From this version (3980) up to MAC_CURRENT_VERSION, files start with a descriptor.
    ''' </summary>
    Private Const MAC_DESCRIPTOR_VERSION As UInt16 = &HF8CS
    ''' <summary>
    ''' Filled from a 16-bit read.
    ''' </summary>
    Private m_version As UInt32
    Private m_blocks As New List(Of GenericHeader)
#End Region

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False, False)
        ReadStream(file, start_parsing)
    End Sub

    Public Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        If Not m_TooSmall Then
            m_PreambleOK = HasValidPreamble()
            ParsingStart()
            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid MAC file...")
                GetMACVersion()
                ReadBlocks()
                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to parse file", "Stream is not a valid MAC file.")
            End If
            ParsingEnd()
        End If
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        r.BaseStream.Seek(junk_bytes_top, IO.SeekOrigin.Begin)
        ' The preamble characters read at junk_bytes_top must equal MAC_PREAMBLE exactly.
        Return New String(r.ReadChars(MAC_PREAMBLE.Length)) = New String(MAC_PREAMBLE)
    End Function

    Private Sub GetMACVersion()
        ' The version comes right after the four preamble characters.
        r.BaseStream.Seek(junk_bytes_top + 4, IO.SeekOrigin.Begin)
        m_version = r.ReadUInt16
    End Sub

    Private Sub ReadBlocks()
        ' Both layouts build their first block from the preamble position, so the reader rewinds
        ' there.
        r.BaseStream.Seek(junk_bytes_top, IO.SeekOrigin.Begin)

        ' A version above MAC_CURRENT_VERSION matches neither branch, so Blocks stays empty and
        ' the summary is left unset.
        If m_version >= MAC_DESCRIPTOR_VERSION AndAlso m_version <= MAC_CURRENT_VERSION Then
            Dim descriptor As New MACDescriptor(r.BaseStream.Position, r)
            Log(_log_type.info, "", "Found MAC Descriptor at position " & descriptor.Offset)
            Blocks.Add(descriptor)

            Log(_log_type.info, "", "Found MAC Header at position " & r.BaseStream.Position)
            ' The header starts wherever the descriptor constructor left the reader.
            Blocks.Add(New MACHeaderCur(r.BaseStream.Position, r))

            ' A byte count of zero in the descriptor means that the block is absent. A non-zero
            ' count is passed on as the block size.
            If descriptor.hSeekTableBytes > 0 Then
                Log(_log_type.info, "", "Found MAC Seektable at position " & r.BaseStream.Position)
                Blocks.Add(New MACSeektable(r.BaseStream.Position, r, descriptor.hSeekTableBytes))
            End If

            If descriptor.hHeaderDataBytes > 0 Then
                Log(_log_type.info, "", "Found Wave Header at position " & r.BaseStream.Position)
                Blocks.Add(New MACOriginalHeader(r.BaseStream.Position, r, descriptor.hHeaderDataBytes))
            End If

            ' Only this layout supplies an MD5; the old layout clears it in the summary.
            StreamInfoSummary.MD5 = descriptor.hMD5
        End If

        If m_version < MAC_DESCRIPTOR_VERSION Then
            Log(_log_type.info, "", "Found Header at position " & r.BaseStream.Position)
            Dim oldHeader As New MACHeaderOld(r.BaseStream.Position, r)
            Blocks.Add(oldHeader)
            ' The WAV header follows unless flag 32 says that the decoder creates it.
            If (oldHeader.hFormatFlags And 32) = 0 AndAlso oldHeader.hHeaderBytes > 0 Then
                ' A 32-bit peak level (flag 4) and a 32-bit seek element count (flag 16) come first.
                If (oldHeader.hFormatFlags And 4) <> 0 Then r.BaseStream.Seek(4, IO.SeekOrigin.Current)
                ' Seeks are relative, so the two skips add up: with both flags set, the wave
                ' header starts 8 bytes after the old header.
                If (oldHeader.hFormatFlags And 16) <> 0 Then r.BaseStream.Seek(4, IO.SeekOrigin.Current)
                Log(_log_type.info, "", "Found Wave Header at position " & r.BaseStream.Position)
                Blocks.Add(New MACOriginalHeader(r.BaseStream.Position, r, oldHeader.hHeaderBytes))
            End If
        End If
    End Sub

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary
        Log(_log_type.info, "Calculating additional info...")

        ' Guards the indexed access below when no blocks were parsed.
        If m_blocks.Count > 0 Then
            ' Index 1 is the header because ReadBlocks always adds the descriptor first for these
            ' versions.
            If m_version >= MAC_DESCRIPTOR_VERSION AndAlso m_version <= MAC_CURRENT_VERSION AndAlso TypeOf m_blocks(1) Is MACHeaderCur Then
                Dim header As MACHeaderCur = CType(m_blocks(1), MACHeaderCur)
                StreamInfoSummary.Type = MAC_FILE_TYPE_DESCRIPTION
                StreamInfoSummary.Version = Format(m_version, "#,##")
                StreamInfoSummary.SizeCompressed = r.BaseStream.Length
                StreamInfoSummary.BitsPerSample = header.hBitsPerSample
                StreamInfoSummary.Channels = header.hChannels
                StreamInfoSummary.SampleRate = header.hSampleRate
                ' Playing time in milliseconds: 2,646,000 blocks at 44100 Hz give 60,000.
                StreamInfoSummary.PlaytingTime = header.xTotalBlocks * 1000 / StreamInfoSummary.SampleRate
                StreamInfoSummary.SizeUncompressed = Math.Round((StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000), 0)
                StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
                ' Turns the time back into a rounded sample count: 44100 × 60000 / 1000 =
                ' 2,646,000.
                StreamInfoSummary.TotalSamples = Math.Round(StreamInfoSummary.SampleRate * StreamInfoSummary.PlaytingTime / 1000, 0)
                ' Bits divided by milliseconds gives kilobits per second: 15,000,000 bytes × 8 /
                ' 60,000 = 2000.
                StreamInfoSummary.AverageBitrate = (StreamInfoSummary.SizeCompressed * 8) / (StreamInfoSummary.PlaytingTime)
                StreamInfoSummary.Lossless = True
            End If
            ' In the old layout the header is the first block.
            If m_version < MAC_DESCRIPTOR_VERSION AndAlso TypeOf m_blocks(0) Is MACHeaderOld Then
                Dim header As MACHeaderOld = CType(m_blocks(0), MACHeaderOld)
                StreamInfoSummary.Type = MAC_FILE_TYPE_DESCRIPTION
                StreamInfoSummary.Version = Format(m_version, "#,##")
                StreamInfoSummary.SizeCompressed = r.BaseStream.Length
                StreamInfoSummary.BitsPerSample = header.xBitsPerSample
                StreamInfoSummary.Channels = header.hChannels
                StreamInfoSummary.SampleRate = header.hSampleRate
                StreamInfoSummary.PlaytingTime = header.xTotalBlocks * 1000 / StreamInfoSummary.SampleRate
                StreamInfoSummary.SizeUncompressed = Math.Round((StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000), 0)
                StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
                StreamInfoSummary.TotalSamples = Math.Round(StreamInfoSummary.SampleRate * StreamInfoSummary.PlaytingTime / 1000, 0)
                StreamInfoSummary.AverageBitrate = (StreamInfoSummary.SizeCompressed * 8) / (StreamInfoSummary.PlaytingTime)
                StreamInfoSummary.MD5 = ""
                StreamInfoSummary.Lossless = True
            End If
        End If
    End Sub

    Public Overrides Sub Free() Implements IGenericStream.Free
        Close()
    End Sub

#Region " Class public variables "
    Public ReadOnly Property Blocks() As List(Of GenericHeader)
        Get
            Return m_blocks
        End Get
    End Property
#End Region
End Class
