' Parses the metadata of a FLAC file. ReadStream checks the marker at junk_bytes_top, then walks
' the chain of metadata block headers. It builds a typed block object for each known type and adds
' Vorbis comments to Tags, stopping when a header is flagged last or is invalid.
' CalculateStreamSummary then derives timing, size and rate figures from the first block when it
' is a valid STREAMINFO. Every read goes through the shared reader r, so each step seeks to an
' absolute position instead of relying on where the previous read stopped.
Imports System.IO
Imports AudioGuru.modLog._log_type
Imports AudioGuru.modFLAC
Imports AudioGuru.modFLAC.FLAC_METABLOCK_TYPE

Public Class FLACStream
    Inherits GenericStream
    Implements IGenericStream

    ''' <summary>
    ''' Block headers in the order found; known types are stored as their subclass, so callers can
    ''' check BlockType and cast.
    ''' </summary>
    Public m_Blocks As New List(Of FLACBlockHeader)

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, True, False)
        ' Parsing happens inside the constructor, so a new instance is already populated (or
        ' marked invalid) when it returns.
        ReadStream(file, start_parsing)
    End Sub

    Protected Overloads Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean)
        ' When the base class flags the file as too small, nothing is parsed and neither
        ' ParsingStart nor ParsingEnd is called.
        If m_TooSmall Then : Exit Sub : End If

        m_PreambleOK = HasValidPreamble()
        m_Blocks.Clear()

        ParsingStart()

        If m_PreambleOK Then
            Log(info, "File seems to be a valid FLAC...")
            ' Skips the four marker bytes already checked, landing on the first metadata block
            ' header.
            r.BaseStream.Seek(junk_bytes_top + 4, SeekOrigin.Begin)

            Dim block As FLACBlockHeader
            Dim block_index As Integer = 0 'metablock counter
            Do
                ' The position is taken before the four header bytes are read, so block.Offset is
                ' the start of the header, not of its body.
                block = New FLACBlockHeader(r.BaseStream.Position, r.ReadBytes(4), block_index)
                If block.IsValid Then
                    Log(info, "Found " & block.BlockTypeHex & " at position " & block.Offset)

                    Select Case block.BlockType
                        Case FLAC_METABLOCK_TYPE.STREAMINFO : m_Blocks.Add(New BlockStreamInfo(block, r.ReadBytes(block.BlockLength)))
                        ' Padding gets no body bytes; the seek below skips its contents.
                        Case FLAC_METABLOCK_TYPE.PADDING : m_Blocks.Add(New BlockPadding(block))
                        Case FLAC_METABLOCK_TYPE.APPLICATION : m_Blocks.Add(New BlockApplication(block, r.ReadBytes(block.BlockLength)))
                        Case FLAC_METABLOCK_TYPE.SEEKTABLE : m_Blocks.Add(New BlockSeekTable(block, r.ReadBytes(block.BlockLength)))
                        Case FLAC_METABLOCK_TYPE.VORBIS_COMMENT
                            Dim vc As New BlockVorbisComment(block, r.ReadBytes(block.BlockLength))
                            m_Blocks.Add(vc)
                            Tags.Add(vc.bVorbisComment)
                        Case FLAC_METABLOCK_TYPE.CUESHEET : m_Blocks.Add(New BlockCueSheet(block, r.ReadBytes(block.BlockLength)))
                        Case FLAC_METABLOCK_TYPE.PICTURE : m_Blocks.Add(New BlockPicture(block, r.ReadBytes(block.BlockLength)))
                        Case Else
                            ' Unsupported types are kept as plain headers so the list still
                            ' mirrors the file's block order.
                            Log(_log_type.warn, "", "Found unsupported block " & block.BlockTypeHex & " at position " & block.Offset)
                            m_Blocks.Add(block)
                    End Select

                    ' Jumps to the next header from the header start, whatever the block
                    ' constructor consumed; e.g. a header at 42 with length 34 leads to 42 + 4 +
                    ' 34 = 80.
                    r.BaseStream.Seek(4 + block.Offset + block.BlockLength, SeekOrigin.Begin)
                Else
                    ' An invalid header ends the walk, but the summary below is still computed
                    ' from the blocks found so far.
                    Log(err, "Found Invalid " & block.BlockTypeHex & " at position " & block.Offset)
                    Exit Do
                End If
                block_index += 1
            Loop Until block.BlockIsLast

            CalculateStreamSummary()
        Else
            Log(err, "Unable to parse file", "Stream is not a valid FLAC file.")
        End If

        ParsingEnd()
    End Sub

    Private Sub IGenericStream_ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        ReadStream(file, start_parsing)
    End Sub

    ''' <summary>
    ''' Compares the characters at junk_bytes_top with FLAC_PREAMBLE and leaves the reader just past
    ''' them.
    ''' </summary>
    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)
        Return (New String(r.ReadChars(FLAC_PREAMBLE.Length)) = New String(FLAC_PREAMBLE))
    End Function

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary
        If Blocks.Count > 0 Then
            Log(info, "Calculating additional info...")

            ' The summary is filled only when the first block is a valid STREAMINFO; otherwise
            ' StreamInfoSummary is left untouched.
            If Blocks(0).BlockType = FLAC_METABLOCK_TYPE.STREAMINFO Then
                Dim stream_info As BlockStreamInfo = Blocks(0)
                If stream_info.IsValid Then
                    StreamInfoSummary.Type = FLAC_FILE_TYPE_DESCRIPTION
                    StreamInfoSummary.SizeCompressed = r.BaseStream.Length

                    StreamInfoSummary.TotalSamples = stream_info.bTotalSamples
                    StreamInfoSummary.Channels = stream_info.bChannels
                    StreamInfoSummary.SampleRate = stream_info.bSampleRate
                    StreamInfoSummary.BitsPerSample = stream_info.bBitsPerSample

                    ' Milliseconds; e.g. 441000 samples at 44100 Hz give 10 s, so 10000.
                    StreamInfoSummary.PlaytingTime = (StreamInfoSummary.TotalSamples / StreamInfoSummary.SampleRate) * 1000 'Ms
                    ' Bits divided by milliseconds gives kbit/s; e.g. 1000000 bytes with no junk
                    ' over 10000 ms gives 8000000 / 10000 = 800.
                    StreamInfoSummary.AverageBitrate = ((StreamInfoSummary.SizeCompressed - junk_bytes_top - junk_bytes_bottom) * 8) / ((StreamInfoSummary.TotalSamples / StreamInfoSummary.SampleRate) * 1000) 'Kbps
                    ' Bytes of raw PCM; e.g. 44100 Hz, 2 channels, 16 bits, 10000 ms give 44100 *
                    ' 2 * 2 * 10 = 1764000.
                    StreamInfoSummary.SizeUncompressed = CLng(StreamInfoSummary.SampleRate) * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000
                    ' Percentage of compressed to raw size; with the figures above, 1000000 /
                    ' 1764000 * 100 is about 56.7.
                    StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100

                    StreamInfoSummary.MD5 = stream_info.bMD5

                    StreamInfoSummary.Lossless = True 'flac cannot be lossy

                    ' get frames count
                    If stream_info.xFixedBlockSize And stream_info.bMinBlockSize > 0 Then
                        ' Frame count is derived only for fixed-size blocks, as samples divided by
                        ' the block size.
                        StreamInfoSummary.TotalFrames = stream_info.bTotalSamples / stream_info.bMinBlockSize
                    End If

                    ' get version
                    For Each b As FLACBlockHeader In m_Blocks
                        If b.BlockType = FLAC_METABLOCK_TYPE.VORBIS_COMMENT AndAlso b.IsValid Then
                            StreamInfoSummary.Version = DirectCast(b, BlockVorbisComment).bVorbisComment.Vendor
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    Public Overrides Sub Free() Implements IGenericStream.Free
        ' The block list is emptied before the stream is closed.
        m_Blocks.Clear()
        GC.Collect()
        Me.Close()
    End Sub

    Public ReadOnly Property Blocks() As List(Of FLACBlockHeader)
        Get
            Return m_Blocks
        End Get
    End Property

End Class
