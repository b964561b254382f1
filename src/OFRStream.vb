''' <summary>
''' Reads an OptimFROG file as a chain of blocks. ReadStream first checks that the data after any
''' leading junk starts with the "OFR " ID. It then walks forward reading each 8-byte header, builds
''' a typed block for known IDs, and seeks to Offset + Length for the next one.
''' CalculateStreamSummary then fills the stream summary from the OFR, MD5 and HEAD blocks in list
''' order. The shared reader r carries the position from each header read into its block
''' constructor, so a typed block must be built right after its header is read.
''' </summary>
Public Class OFRStream
    Inherits GenericStream
    Implements IGenericStream

    Public m_Blocks As New List(Of OFRBlockHeader)

    Public Sub New(ByVal [file] As String, ByVal start_parsing As Boolean)
        MyBase.New([file], False, False)
        Me.ReadStream([file], start_parsing)
    End Sub

    Protected Sub ReadStream(ByVal [file] As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        ' A file the base flags as too small is not parsed, logged or summarized at all.
        If Not Me.m_TooSmall Then
            Me.m_PreambleOK = Me.HasValidPreamble

            ' Clearing first makes a repeated call rebuild the list rather than append to it.
            Me.m_Blocks.Clear()

            'start parsing
            Me.ParsingStart()

            If Me.m_PreambleOK Then
                Me.Log(_log_type.info, "File seems to be a valid OFR...")
                Dim ofr_block As OFRBlockHeader
                ' Starts at the same offset the preamble check matched, so the first header read
                ' is the "OFR " block.
                Me.r.BaseStream.Seek(Me.junk_bytes_top, IO.SeekOrigin.Begin)
                Dim c As Integer
                Do
                    ' Reads OFR_BLOCKID_OFR.Length * 2 = 8 bytes, a 4-byte ID plus a 4-byte size;
                    ' Position is taken before the read, and the read leaves the reader at the
                    ' payload start where the typed constructors below begin.
                    ofr_block = New OFRBlockHeader(Me.r.BaseStream.Position, r.ReadBytes(OFR_BLOCKID_OFR.Length * 2), c)
                    If ofr_block.IsValid Then
                        Me.Log(_log_type.info, "Found " + ofr_block.BlockIdToHexString + " at position " + ofr_block.Offset.ToString)

                        ' BlockID is trimmed, so the IDs are trimmed too; "MD5 " and "OFR " match
                        ' as "MD5" and "OFR".
                        Select Case ofr_block.BlockID
                            Case OFR_BLOCKID_OFR.Trim
                                Me.m_Blocks.Add(New OFRofrBlock(ofr_block, Me.r))
                            Case OFR_BLOCKID_HEAD.Trim
                                Me.m_Blocks.Add(New OFRheadBlock(ofr_block, Me.r))
                            Case OFR_BLOCKID_COMP.Trim
                                Me.m_Blocks.Add(New OFRcompBlock(ofr_block, Me.r))
                            Case OFR_BLOCKID_TAIL.Trim
                                Me.m_Blocks.Add(New OFRtailBlock(ofr_block, Me.r))
                            Case OFR_BLOCKID_RECV.Trim
                                Me.m_Blocks.Add(New OFRrecvBlock(ofr_block, Me.r))
                            Case OFR_BLOCKID_MD5.Trim
                                Me.m_Blocks.Add(New OFRmd5Block(ofr_block, Me.r))
                            Case Else
                                'unsupported block
                                Me.Log(_log_type.warn, "", "Found unsupported block " + ofr_block.BlockIdToHexString + " at position " + ofr_block.Offset.ToString)
                                ' An unknown block is kept as a bare header so its position and
                                ' size still appear in Blocks.
                                Me.m_Blocks.Add(ofr_block)
                        End Select

                        ' Seeks by the declared size whatever the typed constructor consumed, so
                        ' the walk stays aligned on block boundaries.
                        r.BaseStream.Seek(ofr_block.Offset + ofr_block.Length, IO.SeekOrigin.Begin)
                    Else
                        ' An invalid header can only come from a short read; the walk stops and
                        ' the blocks already found stay in the list.
                        Me.Log(_log_type.err, "Found Invalid " + ofr_block.BlockIdToHexString + " at position " + ofr_block.Offset.ToString)
                        Exit Do
                    End If
                    ' c is the running block index passed to each header, starting at 0.
                    c += 1
                Loop While (ofr_block.Offset + ofr_block.Length) < (Me.r.BaseStream.Length - junk_bytes_bottom)

                'update stream info
                Me.CalculateStreamSummary()
            Else
                Me.Log(_log_type.err, "Unable to parse file", "Stream is not a valid OFR file.")
            End If

            'stop parsing
            Me.ParsingEnd()
        End If
    End Sub
    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        Me.r.BaseStream.Seek(Me.junk_bytes_top, IO.SeekOrigin.Begin)
        ' The comparison includes the trailing space of "OFR ", so all four characters must match.
        Return New String(Me.r.ReadChars(OFR_BLOCKID_OFR.Length)) = OFR_BLOCKID_OFR
    End Function
    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary
        'update stream info
        If Me.Blocks.Count > 0 Then
            Me.Log(_log_type.info, "Calculating additional info...")
            Dim block As OFRBlockHeader
            For Each block In Me.Blocks
                If block.BlockID = OFR_BLOCKID_OFR.Trim Then
                    ' The cast holds because ReadStream builds an OFRofrBlock for this ID, even
                    ' when that block's own read failed.
                    Dim OFR_header As OFRofrBlock = CType(block, OFRofrBlock)
                    If OFR_header.IsValid Then
                        With Me.StreamInfoSummary
                            .Type = OFR_FILE_TYPE_DESCRIPTION
                            .Version = OFR_header.Version
                            .SizeCompressed = Me.r.BaseStream.Length
                            .TotalSamples = OFR_header.TotalSamples
                            .Channels = OFR_header.ChannelCount
                            .SampleRate = OFR_header.SampleRate
                            .BitsPerSample = 16 'assume 16
                            ' Here TotalSamples counts samples across all channels: 88,200,000 / 2
                            ' / 44,100 = 1,000 s, giving 1,000,000 ms.
                            .PlaytingTime = CDbl(OFR_header.TotalSamples / OFR_header.ChannelCount / OFR_header.SampleRate) * 1000
                            ' Bits of payload without junk, divided by (TotalSamples / SampleRate
                            ' * 1000) and multiplied back by channels, give bits per millisecond,
                            ' i.e. kbit/s: 5,000,000 bytes, 88,200,000 samples, 44,100 Hz and 2
                            ' channels give 40,000,000 / 2,000,000 * 2 = 40.
                            .AverageBitrate = ((.SizeCompressed - (Me.junk_bytes_top + Me.junk_bytes_bottom)) * 8 / (CDbl(.TotalSamples / .SampleRate * 1000))) * OFR_header.ChannelCount
                            ' Uses BitsPerSample as set just above; a HEAD block handled later in
                            ' the loop replaces BitsPerSample but does not recompute this size.
                            .SizeUncompressed = CLng(.SampleRate * .Channels * (.BitsPerSample / 8) * .PlaytingTime / 1000)
                            .CompressionRatio = CDbl(.SizeCompressed / .SizeUncompressed) * 100
                            .Lossless = True
                            ' MD5 starts empty and is filled only if a valid MD5 block follows in
                            ' the list.
                            .MD5 = ""
                        End With
                    End If
                End If
                If block.BlockID = OFR_BLOCKID_MD5.Trim Then
                    Dim md5_block As OFRmd5Block = CType(block, OFRmd5Block)
                    If md5_block.IsValid Then
                        Me.StreamInfoSummary.MD5 = md5_block.MD5
                    End If
                End If
                If block.BlockID = OFR_BLOCKID_HEAD.Trim Then
                    Dim head_block As OFRheadBlock = CType(block, OFRheadBlock)
                    If head_block.IsValid Then
                        'from head chunk, set original file info
                        Dim wc As WAVChunkHeader
                        ' A fmt chunk in the stored WAV header supplies the original bits per
                        ' sample in place of the assumed 16.
                        For Each wc In head_block.cChunks
                            If wc.ChunkID = _wav_chunk_ids.fmt Then
                                Me.StreamInfoSummary.BitsPerSample = CType(wc, WAVChunk_fmt).cBitsPerSample
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    Public Overrides Sub Free() Implements IGenericStream.Free
        'free the unmanaged resources for current instance
        Me.m_Blocks.Clear()
        GC.Collect()
        Me.Close()
    End Sub

    Public ReadOnly Property Blocks() As List(Of OFRBlockHeader)
        Get
            Return Me.m_Blocks
        End Get
    End Property
End Class
