Imports System.IO

''' <summary>
''' Walks a RIFF/WAVE file chunk by chunk after the 12-byte preamble, builds typed chunk objects
''' and derives the summary from fmt and the data chunk's size.
''' </summary>
Public Class WAVStream : Inherits GenericStream : Implements IGenericStream

    'Preamble length: 12
    Const m_FirstChunkOffset As Int32 = 12

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False, False)

        ReadStream(file, start_parsing)
    End Sub

    Public Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream

        ' Nothing is parsed for files the base class flags as too small.
        If Not m_TooSmall Then
            m_PreambleOK = HasValidPreamble()

            ParsingStart()

            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid WAV file...")

                m_chunks = ReadChunks(m_File, junk_bytes_top)
                For Each wavChunk As WAVChunkHeader In m_chunks
                    If wavChunk.IsValid Then
                        Log(_log_type.info, "", "Found valid Chunk " & wavChunk.ChunkIDToString & " (" & wavChunk.ChunkIDToHex & ") at position " & wavChunk.Offset)
                    Else
                        Log(_log_type.warn, "", "Found invalid Chunk " & wavChunk.ChunkIDToString & " (" & wavChunk.ChunkIDToHex & ") at position " & wavChunk.Offset)
                    End If
                Next

                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid WAV file.")
            End If

            ParsingEnd()
        End If
    End Sub

    ''' <summary>
    ''' Reads the RIFF/WAVE header at offset of file and walks its chunks up to the data chunk's
    ''' header or the end of the file. The file is opened here, so headers embedded in other
    ''' formats can be read by name.
    ''' </summary>
    Public Shared Function ReadChunks(ByVal file As String, ByVal offset As Long) As List(Of WAVChunkHeader)
        Dim chunks As New List(Of WAVChunkHeader)

        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim reader As New BinaryReaderEx(fs, System.Text.Encoding.Default, False)
            Dim wavChunk As WAVChunkHeader
            Dim idx As Integer
            Dim pos As Long = offset + m_FirstChunkOffset

            Do While pos + 8 <= fs.Length
                wavChunk = New WAVChunkHeader(pos, reader, idx)
                If Not wavChunk.IsValid Then Exit Do

                Select Case wavChunk.ChunkID
                    Case _wav_chunk_ids.fmt
                        chunks.Add(New WAVChunk_fmt(wavChunk, reader))
                    Case _wav_chunk_ids.LIST
                        chunks.Add(New WAVChunk_LIST_(wavChunk, reader))
                    Case _wav_chunk_ids.smpl
                        chunks.Add(New WAVChunk_smpl(wavChunk, reader))
                    Case _wav_chunk_ids.inst
                        chunks.Add(New WAVChunk_inst(wavChunk, reader))
                    Case _wav_chunk_ids.sInt
                        chunks.Add(New WAVChunk_sInt(wavChunk, reader))
                    Case Else
                        chunks.Add(wavChunk)
                End Select

                If wavChunk.ChunkID = _wav_chunk_ids.data Then Exit Do

                ' Chunk bodies are padded to an even length.
                pos += 8 + CLng(wavChunk.ChunkSize) + (wavChunk.ChunkSize And 1UI)
                idx += 1
            Loop
        End Using

        Return chunks
    End Function

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble

        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)

        ' The preamble is "RIFF", a 4-byte size and "WAVE".
        Dim HasValidRiffID As Boolean = New String(r.ReadChars(WAV_RIFF_ID.Length)) = New String(WAV_RIFF_ID)
        r.BaseStream.Seek(4, SeekOrigin.Current)
        Dim HasValidWaveID As Boolean = New String(r.ReadChars(WAV_WAVE_ID.Length)) = New String(WAV_WAVE_ID)

        Return HasValidRiffID And HasValidWaveID
    End Function

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

        Log(_log_type.info, "Calculating additional info...")

        Dim fmt As WAVChunk_fmt = Nothing
        Dim data As WAVChunkHeader = Nothing

        For Each chunk As WAVChunkHeader In m_chunks
            If fmt Is Nothing AndAlso TypeOf chunk Is WAVChunk_fmt Then fmt = CType(chunk, WAVChunk_fmt)
            If data Is Nothing AndAlso chunk.ChunkID = _wav_chunk_ids.data Then data = chunk
        Next

        ' Without fmt, or without data, the summary is left unset.
        If fmt IsNot Nothing AndAlso data IsNot Nothing AndAlso fmt.cBytesPerSecond > 0 Then
            StreamInfoSummary.Type = WAV_FILE_TYPE_DESCRIPTION
            StreamInfoSummary.Version = fmt.cFormatTag
            StreamInfoSummary.Channels = fmt.cChannels
            StreamInfoSummary.SampleRate = fmt.cSampleRate
            StreamInfoSummary.BitsPerSample = fmt.cBitsPerSample
            StreamInfoSummary.SizeCompressed = r.BaseStream.Length
            ' Milliseconds, e.g. 176,400 data bytes at 176,400 bytes per second = 1000.0.
            StreamInfoSummary.PlaytingTime = data.ChunkSize / fmt.cBytesPerSecond * 1000.0#
            StreamInfoSummary.SizeUncompressed = Math.Round(StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000, 0)
            StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
            StreamInfoSummary.TotalSamples = Math.Round(StreamInfoSummary.SampleRate * StreamInfoSummary.PlaytingTime / 1000, 0)
            ' Kilobits per second, e.g. 176,400 bytes per second = 1411.2.
            StreamInfoSummary.AverageBitrate = fmt.cBytesPerSecond * 8 / 1000.0
            ' PCM, as the format tag or as the sub-format of WAVE_FORMAT_EXTENSIBLE.
            StreamInfoSummary.Lossless = fmt.cFormatTag = GetFormatTag(1) OrElse fmt.cEx_GUID = WAV_SUBFORMAT_PCM
            StreamInfoSummary.MD5 = ""
        End If
    End Sub

    Overrides Sub Free() Implements IGenericStream.Free
        Me.Close()
    End Sub

    Public ReadOnly Property Chunks() As List(Of WAVChunkHeader)
        Get
            Return m_chunks
        End Get
    End Property
    Private m_chunks As New List(Of WAVChunkHeader)
End Class
