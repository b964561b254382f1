' Parses an AIFF or AIFF-C file into a list of chunk objects and a stream summary. ReadStream
' first checks the FORM preamble, which also records whether the form type is AIFF-C. It then
' walks chunk headers from just past the preamble, building a typed chunk for each known id and
' seeking past each chunk using its header sizes. The walk stops at an invalid header, at the id
' &H64617461, or at the end of the stream. CalculateStreamSummary then derives rate, length and
' bitrate from the first COMM chunk found.
Imports System.IO

Public Class AIFStream : Inherits GenericStream : Implements IGenericStream

    'Preamble length: 12
    Const m_FirstChunkOffset As Int32 = 12

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, True, False)

        ReadStream(file, start_parsing)
    End Sub
    Public Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream

        ' Nothing is parsed, logged or summarized when the base class has marked the file too
        ' small.
        If Not m_TooSmall Then
            ' This must run before the chunk walk, because it sets m_IsAIFFC, which the COMM
            ' reader receives.
            m_PreambleOK = HasValidPreamble()

            ParsingStart()

            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid AIFF file...")

                'Set the position to first chunck
                r.BaseStream.Seek(junk_bytes_top + m_FirstChunkOffset, SeekOrigin.Begin)

                Dim aifChunk As AIFChunkHeader
                Dim idx As Integer
                ' idx is never assigned before the loop, so the first chunk gets index 0, and only
                ' valid chunks advance it. Each pass reads a header at the current position, so
                ' the seek at the end of a pass decides where the next header is read.
                Do

                    aifChunk = New AIFChunkHeader(r.BaseStream.Position, r, idx)

                    If aifChunk.IsValid Then

                        Log(_log_type.info, "", "Found valid Chunk " & aifChunk.ChunkIDToString & " (" & aifChunk.ChunkIDToHex & ") at position " & aifChunk.Offset)

                        Select Case aifChunk.ChunkID
                            Case _aif_chunk_ids.FVER
                                Chunks.Add(New AIFChunk_FVER(aifChunk, r))
                            Case _aif_chunk_ids.COMM
                                ' Of all the chunk readers, only COMM is given the AIFF-C flag
                                ' from HasValidPreamble.
                                Chunks.Add(New AIFChunk_COMM(aifChunk, r, m_IsAIFFC))
                            Case _aif_chunk_ids.SSND
                                Chunks.Add(New AIFChunk_SSND(aifChunk, r))
                            Case _aif_chunk_ids.APPL
                                Chunks.Add(New AIFChunk_APPL(aifChunk, r))
                            Case _aif_chunk_ids.MIDI
                                Chunks.Add(New AIFChunk_MIDI(aifChunk, r))
                            Case _aif_chunk_ids.MARK
                                Chunks.Add(New AIFChunk_MARK(aifChunk, r))
                            Case _aif_chunk_ids.COMT
                                Chunks.Add(New AIFChunk_COMT(aifChunk, r))
                            Case _aif_chunk_ids.INST
                                Chunks.Add(New AIFChunk_INST(aifChunk, r))
                            Case _aif_chunk_ids.AESD
                                Chunks.Add(New AIFChunk_AESD(aifChunk, r))
                            Case _aif_chunk_ids.COPY, _aif_chunk_ids.ANNO, _aif_chunk_ids.NAME, _aif_chunk_ids.AUTH
                                Chunks.Add(New AIFChunk_TEXT(aifChunk, r))
                            Case Else
                                ' Unknown ids are kept as bare headers, so the chunk list still
                                ' follows the file.
                                Chunks.Add(aifChunk)
                        End Select

                        ' The next chunk starts after the 8-byte header, the body and the pad byte
                        ' for an odd size. For example, a chunk at 12 with size 17 puts the next
                        ' one at 12 + 25 + 1 = 38.
                        r.BaseStream.Seek(aifChunk.Offset + aifChunk.ChunkTotalSize + aifChunk.PaddingByte, SeekOrigin.Begin)

                        idx += 1
                    Else
                        Log(_log_type.warn, "", "Found invalid Chunk " & aifChunk.ChunkIDToString & " (" & aifChunk.ChunkIDToHex & ") at position " & aifChunk.Offset)
                        ' Chunks read before the bad header stay in the list, and the summary is
                        ' still calculated.
                        Exit Do
                    End If
                Loop Until aifChunk.ChunkID = &H64617461UI Or r.BaseStream.Position >= r.BaseStream.Length


                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid AIFF file.")
            End If

            ParsingEnd()
        End If
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble

        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)

        Dim HasValidFormID As Boolean
        HasValidFormID = New String(r.ReadChars(AIF_FORM_ID.Length)) = New String(AIF_FORM_ID)

        'Skips the chunk size
        r.BaseStream.Seek(4, SeekOrigin.Current)
        Dim HasValidAiffID As Boolean
        Dim ChunkID() As Char = r.ReadChars(AIFF_ID.Length)

        ' As a side effect, this records the form type for the COMM reader and for the summary.
        m_IsAIFFC = (New String(ChunkID)) = (New String(AIFC_ID))

        HasValidAiffID = (New String(ChunkID)) = (New String(AIFF_ID)) Or (New String(ChunkID)) = (New String(AIFC_ID))

        Return HasValidFormID And HasValidAiffID
    End Function
    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

        Log(_log_type.info, "Calculating additional info...")

        Dim COMM As AIFChunk_COMM = Nothing

        ' Only the first COMM chunk counts; without one, the summary is left untouched.
        For Each chunk As AIFChunkHeader In m_chunks
            If chunk.ChunkID = _aif_chunk_ids.COMM Then
                COMM = CType(chunk, AIFChunk_COMM)
                Exit For
            End If
        Next

        If COMM IsNot Nothing Then
            If m_IsAIFFC Then
                StreamInfoSummary.Type = AIFC_FILE_TYPE_DESCRIPTION
            Else
                StreamInfoSummary.Type = AIFF_FILE_TYPE_DESCRIPTION
            End If

            StreamInfoSummary.Version = ""
            ' Gives kilobits per second: for example, 44100 Hz, 16-bit and 2 channels give 44.1 ×
            ' 16 × 2 = 1411.2.
            StreamInfoSummary.AverageBitrate = CType(COMM.sampleRate / 1000.0, Double) * COMM.sampleSize * COMM.numChannels
            StreamInfoSummary.CompressionRatio = 0.0
            StreamInfoSummary.SampleRate = COMM.sampleRate
            StreamInfoSummary.Channels = COMM.numChannels
            StreamInfoSummary.BitsPerSample = COMM.sampleSize
            StreamInfoSummary.SizeCompressed = r.BaseStream.Length
            StreamInfoSummary.SizeUncompressed = r.BaseStream.Length
            ' Gives milliseconds: for example, 441000 frames at 44100 Hz give 10000.
            StreamInfoSummary.PlaytingTime = COMM.numSampleFrames / COMM.sampleRate * 1000.0#
            ' Converts the play time back to samples per channel, so the numbers above yield
            ' 441000 again.
            StreamInfoSummary.TotalSamples = StreamInfoSummary.SampleRate * StreamInfoSummary.PlaytingTime / 1000.0
            StreamInfoSummary.Lossless = True
            StreamInfoSummary.MD5 = ""

        End If
    End Sub


    Overrides Sub Free() Implements IGenericStream.Free
        Me.Close()
    End Sub


    Public ReadOnly Property IsAIFFC() As Boolean
        Get
            Return m_IsAIFFC
        End Get
    End Property
    Public m_IsAIFFC As Boolean
    Public ReadOnly Property Chunks() As List(Of AIFChunkHeader)
        Get
            Return m_chunks
        End Get
    End Property
    ''' <summary>
    ''' Also exposed as a public field, so callers reach the same list that the Chunks property
    ''' returns.
    ''' </summary>
    Public m_chunks As New List(Of AIFChunkHeader)
End Class
