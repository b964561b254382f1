Imports System.IO

''' <summary>
''' Parses a WavPack file (or its .wvc correction file) block by block; the first block's flags
''' and sub-blocks give the summary, and the MD5 comes from whichever block holds it.
''' </summary>
Public Class WVStream : Inherits GenericStream : Implements IGenericStream

#Region " Class variables "
    ''' <summary>
    ''' Filled by ReadStream in file order, and CalculateStreamSummary reads its first entry, so the
    ''' summary expects at least one valid block to have been added.
    ''' </summary>
    Private m_blocks As New List(Of WVBlockHeader)
#End Region

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False, False)
        ReadStream(file, start_parsing)
    End Sub

    Public Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream

        ' Nothing is parsed for files the base class flags as too small.
        If Not m_TooSmall Then
            m_PreambleOK = HasValidPreamble()

            ' Paired with ParsingEnd below; both run even when the preamble check fails.
            ParsingStart()

            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid WavPack file...")

                Dim pos As Long = junk_bytes_top
                Dim block As WVBlockHeader
                ' The loop reads a header only while HEADER_SIZE whole bytes remain before the
                ' trailing junk, so a block starting exactly at Length - junk_bytes_bottom -
                ' HEADER_SIZE is still read.
                Do While pos + WVBlockHeader.HEADER_SIZE <= r.BaseStream.Length - junk_bytes_bottom
                    block = New WVBlockHeader(pos, r, m_blocks.Count)
                    If Not block.IsValid Then
                        Log(_log_type.warn, "", "Found invalid block at position " & pos)
                        ' Parsing stops at the first invalid block; the blocks found before it
                        ' stay in m_blocks and feed the summary.
                        Exit Do
                    End If
                    ' The first block's sub-blocks describe the stream; the MD5 may stand in any block.
                    block.ReadSubBlocks(r)
                    If m_blocks.Count = 0 Then
                        Log(_log_type.info, "", "Found block at position " & pos)
                        For Each sub_block As WVSubBlockHeader In block.SubBlocks
                            Log(_log_type.info, "", "Found sub-block " & sub_block.hID.ToString & " at position " & sub_block.Offset)
                        Next
                    End If
                    m_blocks.Add(block)
                    ' The next block is expected directly after this one, with no gap between
                    ' blocks.
                    pos += block.Length
                Loop
                Log(_log_type.info, "", "Found " & m_blocks.Count & " blocks.")

                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid WavPack file.")
            End If

            ParsingEnd()
        End If
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        ' The preamble is checked at junk_bytes_top, the same position where block parsing starts.
        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)
        ' Near the end of the stream ReadChars returns fewer characters, so a file too short for
        ' the preamble fails the comparison.
        Return New String(r.ReadChars(WV_Preamble.Length)) = New String(WV_Preamble)
    End Function

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

        Log(_log_type.info, "Calculating additional info...")

        Dim first As WVBlockHeader = m_blocks(0)
        StreamInfoSummary.Type = WV_FILE_TYPE_DESCRIPTION
        StreamInfoSummary.Version = first.hVersion
        StreamInfoSummary.BitsPerSample = first.xBitsPerSample
        ' Only the output mode wv_outputs(1) counts as mono; every other value gives two channels.
        StreamInfoSummary.Channels = If(first.xOutput = wv_outputs(1), 1, 2)
        ' When the index is 15, the loop below replaces this table value with the rate from the
        ' first block's sample-rate sub-block.
        StreamInfoSummary.SampleRate = wv_sample_rates(first.xSampleRateIndex)
        For Each sub_block As WVSubBlockHeader In first.SubBlocks
            If first.xSampleRateIndex = 15 AndAlso TypeOf sub_block Is WVSubBlockSamplerate Then StreamInfoSummary.SampleRate = CType(sub_block, WVSubBlockSamplerate).Samplerate
        Next
        ' The first MD5 sub-block in file order is used; when no block has one, MD5 is left
        ' unchanged.
        Dim md5 As WVSubBlockMD5 = m_blocks.SelectMany(Function(b) b.SubBlocks).OfType(Of WVSubBlockMD5)().FirstOrDefault
        If md5 IsNot Nothing Then StreamInfoSummary.MD5 = md5.MD5
        StreamInfoSummary.TotalSamples = first.hTotalSamples
        StreamInfoSummary.TotalFrames = m_blocks.Count
        ' The whole file length, so leading and trailing junk count as compressed data.
        StreamInfoSummary.SizeCompressed = r.BaseStream.Length
        ' Milliseconds, e.g. 441,000 samples at 44100 Hz give 10,000.
        StreamInfoSummary.PlaytingTime = StreamInfoSummary.TotalSamples * 1000 / StreamInfoSummary.SampleRate
        ' E.g. 44100 Hz, 2 channels and 16 bits over 10,000 ms give 44100 * 2 * 2 * 10 = 1,764,000
        ' bytes.
        StreamInfoSummary.SizeUncompressed = Math.Round((StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000), 0)
        ' A percentage: 882,000 compressed bytes against 1,764,000 uncompressed gives 50.
        StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
        ' Bits per millisecond, which equals kbit/s.
        StreamInfoSummary.AverageBitrate = (StreamInfoSummary.SizeCompressed * 8) / (StreamInfoSummary.PlaytingTime)
        StreamInfoSummary.Lossless = Not first.xIsHybrid
    End Sub

    Public Overrides Sub Free() Implements IGenericStream.Free
        Close()
    End Sub

#Region " Class public properties "
    ''' <summary>
    ''' The live list is returned, so changes a caller makes to it change this stream's blocks.
    ''' </summary>
    Public ReadOnly Property Blocks() As List(Of WVBlockHeader)
        Get
            Return m_blocks
        End Get
    End Property
#End Region
End Class
