Imports System.IO

''' <summary>
''' This class looks for an MPEG audio frame 
''' </summary>
Public Class MPAHeader
    Inherits GenericHeader

    Private protect_bit As Integer
    Private pad_bit As Integer
    Private priv_bit As Integer
    Private copy_bit As Integer
    Private orig_bit As Integer
    Public m_id As Integer
    Public m_layer As Integer
    Public m_bitrate As Integer
    Public m_freq As Integer
    Public m_mode As Integer
    Public m_mode_ext As Integer
    Public m_emph As Integer
    Private frame_length As Integer
    Private frame_size As Integer

    Public Sub New()
        'Nothing
    End Sub

    Public Sub New(ByRef bytes() As Byte)
        Me.ReadHeader(bytes, True)
    End Sub

    Public Sub New(ByVal offset As Long, ByRef bytes() As Byte, ByVal index As Integer)
        MyBase.New(offset, bytes.Length, index)
        Me.ReadHeader(bytes, False)
    End Sub

    ''' <summary>
    ''' Only a buffer of exactly 4 bytes is parsed. Any other length returns without setting a field
    ''' or m_IsValid.
    ''' </summary>
    Private Sub ReadHeader(ByRef b() As Byte, ByVal quick As Boolean)

        Try

            If b.Length = 4 Then

                If MPAStream.IsValidMPAHeader(b) = True Then

                    m_id = (b(1) And 24) >> 3
                    m_layer = (b(1) And 6) >> 1
                    m_bitrate = (b(2) And 240) >> 4
                    pad_bit = (b(2) And 2) >> 1
                    m_freq = (b(2) And 12) >> 2

                    ' A quick read leaves mode, extension, protection and flag fields at 0. The
                    ' frame length still comes out right, but xChannels then reports 2.
                    If quick = False Then
                        protect_bit = (b(1) And 1) >> 0
                        priv_bit = (b(2) And 1) >> 0
                        m_mode = (b(3) And 192) >> 6
                        m_mode_ext = (b(3) And 48) >> 4
                        copy_bit = (b(3) And 8) >> 3
                        orig_bit = (b(3) And 4) >> 2
                        m_emph = (b(3) And 3) >> 0
                    End If

                    ' The tables are indexed by 3 minus the raw code. For the layer, code 3 (Layer
                    ' I) maps to 0 and code 1 (Layer III) to 2. For the version, MPEG-1 (3) maps
                    ' to 0 and MPEG-2 (2) to 1.
                    frame_size = modMPA.mpa_frame_sizes(3 - m_layer, 3 - m_id)
                    ' Length in bytes = samples/8 * kbps * 1000 \ sample rate + padding. Example:
                    ' 1152/8 * 128 * 1000 \ 44100 = 417, plus 0 when unpadded, gives 417.
                    frame_length = (frame_size / 8 * modMPA.mpa_bitrates(m_bitrate, 3 - m_id, 3 - m_layer) * 1000 \ modMPA.mpa_sample_rates(m_freq, 3 - m_id)) + pad_bit
                    ' Layer I counts in 4-byte slots: (12 * kbps * 1000 \ sample rate + padding) * 4.
                    If m_layer = 3 Then frame_length = (12 * modMPA.mpa_bitrates(m_bitrate, 3 - m_id, 0) * 1000 \ modMPA.mpa_sample_rates(m_freq, 3 - m_id) + pad_bit) * 4

                    m_IsValid = True

                    ' The caller's array is zeroed after a valid parse, so its bytes cannot be
                    ' read again afterwards.
                    Array.Clear(b, 0, b.Length)

                End If

            End If

        Catch ex As Exception
            ' A lookup outside a table throws, and ends here as an invalid header instead of
            ' propagating.
            m_IsValid = False
        End Try

    End Sub

    Public ReadOnly Property hMPEGVersion() As String
        Get
            Return modMPA.mpa_ids(m_id)
        End Get
    End Property

    Public ReadOnly Property hLayer() As String
        Get
            Return modMPA.mpa_layers(m_layer)
        End Get
    End Property

    Public ReadOnly Property hProtection() As Boolean
        Get
            ' A protection bit of 0 means the frame carries a CRC, so the test is inverted.
            Return (protect_bit = 0)
        End Get
    End Property

    Public ReadOnly Property hBitrate() As Integer
        Get
            Return modMPA.mpa_bitrates(m_bitrate, 3 - m_id, 3 - m_layer)
        End Get
    End Property

    Public ReadOnly Property hSampleRate() As Integer
        Get
            Return modMPA.mpa_sample_rates(m_freq, 3 - m_id)
        End Get
    End Property

    Public ReadOnly Property hPadding() As Boolean
        Get
            Return (pad_bit <> 0)
        End Get
    End Property

    Public ReadOnly Property hPrivate() As Boolean
        Get
            Return (priv_bit <> 0)
        End Get
    End Property

    Public ReadOnly Property hChannelMode() As String
        Get
            Return modMPA.mpa_channel_modes(m_mode)
        End Get
    End Property

    Public ReadOnly Property hModeExtension() As String
        Get
            ' The mode extension is only read in joint stereo (mode 1). Raw layer code 1 is Layer
            ' III, which carries intensity and MS flags.
            If m_mode = 1 Then
                If m_layer = 2 Or m_layer = 3 Then
                    Return modMPA.mpa_ext_23(m_mode_ext)
                ElseIf m_layer = 1 Then
                    Return "Intensity stereo: " & modMPA.mpa_intensity_stereo(m_mode_ext) & " / MS stereo: " & modMPA.mpa_ms_stereo(m_mode_ext)
                End If
            Else
                Return "None"
            End If
        End Get
    End Property

    Public ReadOnly Property hCopyright() As Boolean
        Get
            Return (copy_bit <> 0)
        End Get
    End Property

    Public ReadOnly Property hOriginal() As Boolean
        Get
            Return (orig_bit <> 0)
        End Get
    End Property

    Public ReadOnly Property hEmphasis() As String
        Get
            Return modMPA.mpa_emphasis(m_emph)
        End Get
    End Property

    Public ReadOnly Property xChannels() As Integer
        Get
            ' Mode 3 is single channel. Every other mode counts as two channels.
            If m_mode = 3 Then
                Return 1
            Else
                Return 2
            End If
        End Get
    End Property

    Public ReadOnly Property xFrameSize() As Integer
        Get
            Return frame_size
        End Get
    End Property

    Public ReadOnly Property xFrameLength() As Integer
        Get
            Return frame_length
        End Get
    End Property

    Public ReadOnly Property xFrameDuration() As Double
        Get
            ' Example: 1152 samples / 44100 Hz * 1000 gives about 26.12 ms.
            Return CDbl(frame_size / modMPA.mpa_sample_rates(m_freq, 3 - m_id)) * 1000
        End Get
    End Property


End Class


''' <remarks>
''' Ok..that was probably the most useless stream class ever written.
''' </remarks>
Public Class MPAStream
    Inherits GenericStream
    Implements IGenericStream

    ''' <summary>
    ''' Byte offsets of every frame header found, in file order. GetFrame indexes into this list.
    ''' </summary>
    Dim m_frame_offsets As New ArrayList

    Dim m_vbr As Boolean    'did we find the frames to be VBR? this gets changed under other circumstances as well.

    Dim m_bitrate As Integer    'tally of bitrate values...can be divided by the number of frames to get arithmetic mean of bit-rate.
    Dim m_duration As Double
    Dim m_first_audio_frame As MPAFrame
    Dim m_total_frames As Integer
    Dim m_xing_header As New XINGHeader
    Dim m_lame_header As New LAMEHeader
    Dim m_vbri_header As New VBRIHeader

    ''' <summary>
    ''' Set when junk had to be skipped between frames. The summary then derives duration from file
    ''' size instead of from frame counts.
    ''' </summary>
    Dim m_InValidFrameCount As Boolean

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, True, False)

        ReadStream(file, start_parsing)

    End Sub

    Protected Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean)

        If m_TooSmall = False Then

            ' This may move junk_bytes_top forward to the first header found. It must run before
            ' FindFrameOffsets, which starts reading from junk_bytes_top.
            m_PreambleOK = HasValidPreamble()
            ParsingStart()

            If m_PreambleOK = True Then
                Log(_log_type.info, "File seems to be a valid Mpeg Audio file...")
                FindFrameOffsets()
                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid Mpeg Audio file.")
            End If

            ParsingEnd()

            GC.Collect()

        End If

    End Sub

    Private Sub IGenericStream_ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        Me.ReadStream(file, start_parsing)
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble

        ' Only the two bytes at junk_bytes_top are checked here.
        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)

        Dim raw() As Byte = r.ReadBytes(2)
        Dim valid As Boolean = IsValidMPAHeader(raw)

        If Not valid Then

            Log(_log_type.warn, "First Frame expected at position " & CStr(junk_bytes_top))

            ' The search seeks back one byte from the current position, so it starts at
            ' junk_bytes_top + 1. A match can therefore never be at 0, which leaves 0 free to mean
            ' "not found".
            Dim c As Long = MoveToNextValidHeader(r.BaseStream.Position)

            valid = c > 0

            If valid Then
                Log(_log_type.warn, "OK...First Frame found at position " & CStr(c))
                ' After a match the position sits just past the two header bytes, so this equals
                ' c.
                junk_bytes_top = r.BaseStream.Position - 2
                Return True
            End If

            Return False

        End If

        Return True

    End Function

    Public Shared Function IsValidMPAHeader(ByVal raw() As Byte) As Boolean

        'Validity test is: value at offset 0 = Hex FF, top 3 bits of offset 1 set, layer and version not reserved

        If raw.Length < 2 Then Return False

        ' Bitrate and sample-rate indexes are not checked here. Those values are only looked up
        ' later, in MPAHeader.ReadHeader.
        Return ((raw(0) = &HFF) And ((raw(1) And &HE0) >> 5 = &H7) And ((raw(1) And &H6) >> 1 <> 0) And ((raw(1) And &H18) >> 3 <> 1))

    End Function

    ''' <summary>
    ''' Look for the next FF Fx <seq of bytes>, return offset at start of header
    ''' An MPG type stream has no "guaranteed" header sequence, and in many cases
    ''' Whatever reads/writes the files cannot be counted upon not to damage the files
    ''' during i/o...due to buffer overflow errors, It Is fairly common to find parts
    ''' Of an mp3 file in With some other garbage, remnants from some other file that
    ''' was largeer that the current file, et cetera.  some programs also feel the need
    ''' to "tag" files with so much @P$ that the entire structure Is thrown into junk.
    ''' </summary>
    ''' <param name="offset"></param>
    ''' <returns></returns>
    Private Function MoveToNextValidHeader(ByVal offset As Long) As Long

        Dim c As Integer
        Dim s() As Byte       '2 byte read

        r.BaseStream.Seek(offset, SeekOrigin.Begin)

        ' Each pass seeks back one byte and reads two, a net step of one byte, for at most 204800
        ' positions. Near end of file the reads come back short and fail the length check, so the
        ' loop runs out its count and returns 0.
        For c = 1 To 204800

            'Go back one byte
            r.BaseStream.Seek(-1, SeekOrigin.Current)

            s = r.ReadBytes(2)

            'Is this the start of a new, good header?   
            If MPAStream.IsValidMPAHeader(s) Then
                'Provides an offset of first byte of 2 byte header
                Return r.BaseStream.Position - 2
            End If

        Next

        Return 0

    End Function

    Private Sub FindFrameOffsets()

        Dim raw_header() As Byte
        Dim header As MPAHeader
        ' -1 means no frame has been read yet, so the first frame cannot flag VBR.
        Dim last_bitrate As Integer = -1			 'Will hold the last frame's bit-rate
        Dim c As Int64

        r.BaseStream.Seek(Me.junk_bytes_top, SeekOrigin.Begin)

        m_bitrate = 0

        ' The loop stops once fewer than 4 bytes remain before junk_bytes_bottom. A short read at
        ' the end fails the 4-byte length check and goes to the search path.
        Do
            raw_header = r.ReadBytes(4)

            ' The quick constructor parses only what is needed for the frame length and bitrate.
            header = New MPAHeader(raw_header)

            'did we find a good member?
            If header.IsValid = True Then

                'Add this Frames header offset to the list
                m_frame_offsets.Add(r.BaseStream.Position - 4)

                ' This is a running sum of kbps values, divided by the frame count later for a
                ' mean.
                m_bitrate += header.hBitrate

                'move to the start of the next header
                r.BaseStream.Seek(header.xFrameLength - 4, SeekOrigin.Current)

                'The last frame we got was a different bitrate...flag as vbr
                If (Not m_vbr) AndAlso (last_bitrate >= 0) AndAlso (last_bitrate <> header.hBitrate) Then
                    ' Once set, the VBR flag is never cleared.
                    m_vbr = True
                End If

                last_bitrate = header.hBitrate

            Else

                Log(_log_type.warn, "Frame expected at position " & CStr(r.BaseStream.Position - 4))

                'Back up and look for the next valid header
                c = MoveToNextValidHeader(r.BaseStream.Position - 2)

                m_InValidFrameCount = True

                'Now, c will either be a spot to jump ahead to, or 0
                If c > 0 Then
                    Log(_log_type.warn, "OK...Frame found at position " & CStr(c))

                    'Seek to C and loop again
                    r.BaseStream.Seek(c, SeekOrigin.Begin)
                Else
                    Log(_log_type.warn, "Could not find missing Frame!")
                    Exit Do
                End If

            End If

        Loop Until r.BaseStream.Position >= (r.BaseStream.Length - Me.junk_bytes_bottom - 4)

        Log(_log_type.info, "Found " & CStr(m_frame_offsets.Count) & " audio frames.")

    End Sub

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

        ' At least two frames are required, because the Xing and VBRI paths read frame 1. With
        ' fewer frames the summary is left unset.
        If m_frame_offsets.Count > 1 Then

            Log(_log_type.info, "Calculating additional info...")

            'Read the first Frame for information
            m_first_audio_frame = Me.GetFrame(0)

            If m_first_audio_frame.mMPAHeader.IsValid = True Then

                'might as well copy this right here...just an Assignment
                If m_first_audio_frame.mLAMEHeader.IsValid = True Then
                    m_lame_header = m_first_audio_frame.mLAMEHeader
                End If

                If m_first_audio_frame.mXINGHeader.IsValid = True Then
                    m_xing_header = m_first_audio_frame.mXINGHeader

                    'Avg bitrate
                    m_bitrate \= m_frame_offsets.Count
                    ' This is 0 when the Xing frame-count flag is clear, and the duration then
                    ' comes out as 0.
                    m_total_frames = m_first_audio_frame.mXINGHeader.hTotalFrames
                    ' Milliseconds = frames * samples per frame / rate * 1000. Example: 10000 *
                    ' 1152 / 44100 * 1000 is about 261224.5 ms.
                    m_duration = CDbl((m_total_frames * m_first_audio_frame.mMPAHeader.xFrameSize) / m_first_audio_frame.mMPAHeader.hSampleRate * 1000)

                    'Read the next Frame - Skip the Xing Header
                    m_first_audio_frame = Me.GetFrame(1)

                ElseIf m_first_audio_frame.mVBRIHeader.IsValid = True Then
                    m_vbri_header = m_first_audio_frame.mVBRIHeader

                    'Avg bitrate
                    m_bitrate \= m_frame_offsets.Count
                    m_total_frames = CInt(m_first_audio_frame.mVBRIHeader.hTotalFrames)
                    m_duration = CDbl((m_total_frames * m_first_audio_frame.mMPAHeader.xFrameSize) / m_first_audio_frame.mMPAHeader.hSampleRate * 1000)

                    'Read the next Frame - Skip the VBRI Header
                    m_first_audio_frame = Me.GetFrame(1)
                Else

                    'Avg the bitrate, or are we generally vbr anyhow?
                    If m_vbr = True Then		'Hey...no Xing no vbri heading available..but we know there's vbr
                        m_bitrate \= m_frame_offsets.Count
                    Else
                        m_bitrate = m_first_audio_frame.mMPAHeader.hBitrate
                    End If

                    ' Bytes * 8 / kbps gives milliseconds. Example: 4000000 / 128 * 8 = 250000 ms.
                    m_duration = CDbl((r.BaseStream.Length - junk_bytes_top - junk_bytes_bottom) / m_bitrate * 8)
                    m_total_frames = m_frame_offsets.Count

                End If

                ' After any skipped junk, this size-based estimate overrides a duration taken from
                ' a Xing or VBRI header.
                If m_InValidFrameCount = True Then
                    m_duration = CDbl((r.BaseStream.Length - junk_bytes_top - junk_bytes_bottom) / m_bitrate * 8)
                End If

                StreamInfoSummary.Type = MP3_FILE_TYPE_DESCRIPTION
                StreamInfoSummary.Version = m_first_audio_frame.mMPAHeader.hMPEGVersion & ", " & m_first_audio_frame.mMPAHeader.hLayer
                StreamInfoSummary.SizeCompressed = r.BaseStream.Length
                StreamInfoSummary.AverageBitrate = m_bitrate
                StreamInfoSummary.SampleRate = CUInt(m_first_audio_frame.mMPAHeader.hSampleRate)
                StreamInfoSummary.Channels = m_first_audio_frame.mMPAHeader.xChannels
                StreamInfoSummary.PlaytingTime = m_duration
                StreamInfoSummary.TotalFrames = m_total_frames
                ' The total sample count is frames times samples per frame.
                StreamInfoSummary.TotalSamples = m_total_frames * m_first_audio_frame.mMPAHeader.xFrameSize

                StreamInfoSummary.BitsPerSample = Nothing

                ' This assumes 2 bytes per sample per channel. Example: 44100 * 2 * 2 * 250 s =
                ' 44100000 bytes.
                StreamInfoSummary.SizeUncompressed = StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * 2 * StreamInfoSummary.PlaytingTime / 1000
                ' The result is a percentage of compressed over uncompressed size. Example:
                ' 4000000 / 44100000 * 100 is about 9.07.
                StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / (StreamInfoSummary.SizeUncompressed)) * 100
                StreamInfoSummary.Lossless = False

                StreamInfoSummary.MD5 = ""

            End If

        End If

    End Sub

    Public Overrides Sub Free() Implements IGenericStream.Free
        Close()
    End Sub

    Public Function GetFrame(ByVal index As Integer) As MPAFrame
        ' An index past the located frames throws ArgumentOutOfRangeException.
        Return New MPAFrame(r, m_frame_offsets.Item(index), index, True)
    End Function

    Public ReadOnly Property IsVBR() As Boolean
        Get
            Return Me.m_vbr
        End Get
    End Property

    Public ReadOnly Property mXINGHeader() As XINGHeader
        Get
            Return Me.m_xing_header
        End Get
    End Property

    Public ReadOnly Property mLAMEHeader() As LAMEHeader
        Get
            Return Me.m_lame_header
        End Get
    End Property

    Public ReadOnly Property mVBRIHeader() As VBRIHeader
        Get
            Return Me.m_vbri_header
        End Get
    End Property

    ''' <summary>
    ''' This returns the live list, not a copy, so changes made by a caller alter this stream's
    ''' frames.
    ''' </summary>
    Public ReadOnly Property FrameOffsets() As ArrayList
        Get
            Return Me.m_frame_offsets
        End Get
    End Property

    ''' <summary>
    ''' This counts only the frames located in the file, which can differ from the summary
    ''' TotalFrames taken from a Xing or VBRI header.
    ''' </summary>
    Public ReadOnly Property TotalFrames() As Integer
        Get
            Return m_frame_offsets.Count
        End Get
    End Property

End Class

''' <summary>
''' Intermediate class to hold the Xing Header
''' </summary>
''' <remarks>
'''<code>
'''VBR files have tags at specific locations.  2 Tags come from the Xing mp3 encoding tool.
'''the Xing tags are named either 'Xing' or 'Info', and are similar with some minor differences.
'''the bottom line with these tags is that they are not actually mentioned ANYWHERE by the team.
'''they do operate differently than the documented headers, and it makes creating VBR files VERY difficult.
'''</code>
''' </remarks>
Public Class XINGHeader
    Inherits GenericHeader

    Public Shared MaxHeaderSize As Integer = 120	'Lame/Xing header not greater than this
    Public Shared TocSize As Integer = 100        'TOC always this size in LAMEs and others

    ''' <summary>
    ''' The "Xing" tag marks VBR and the "Info" tag marks CBR.
    ''' </summary>
    Private m_preamble_vbr() As Char = {"X"c, "i"c, "n"c, "g"c}
    Private m_preamble_cbr() As Char = {"I"c, "n"c, "f"c, "o"c}
    Private m_preamble() As Char
    Private m_cbr As Boolean
    Private m_total_frames As Integer
    Private m_stream_size As Long
    Private m_toc() As Byte = {}
    Private m_quality As Integer
    Private m_flags_hex As String 'the 4 flag bytes as hex text

    Private m_flag_frame_count As Boolean
    Private m_flag_stream_size As Boolean
    Private m_flag_toc As Boolean
    Private m_flag_quality As Boolean

    Public Sub New()
        'Nothing
    End Sub

    Public Sub New(ByVal offset As Long, ByVal r As BinaryReaderEx)
        MyBase.New(offset)

        Me.ReadHeader(r)

    End Sub

    ''' <summary>
    ''' Layout: a 4-char tag and 4 flag bytes, then frames, stream bytes, TOC and quality, in that
    ''' fixed order. Each of the four is present only when its flag bit is set, so a cleared flag
    ''' shifts every later field.
    ''' </summary>
    Private Sub ReadHeader(ByVal r As BinaryReaderEx)

        Dim o_vbr_flags As Integer 'the 4 flag bytes as Integer

        Try

            'Read the XING header 
            r.BaseStream.Seek(m_offset, SeekOrigin.Begin)

            Dim offset_start As Long = r.BaseStream.Position

            m_preamble = r.ReadChars(4)

            o_vbr_flags = r.ReadInt32()

            'Get flags as text/hex
            r.BaseStream.Seek(-4, SeekOrigin.Current)
            m_flags_hex = r.ReadHexString(4)

            ' The header is valid only when the tag is exactly one of the two preambles.
            m_IsValid = (New String(m_preamble) = New String(m_preamble_vbr)) Or (New String(m_preamble) = New String(m_preamble_cbr))
            m_cbr = New String(m_preamble) = New String(m_preamble_cbr)

            If m_IsValid = True Then

                m_flag_frame_count = (o_vbr_flags And 1) = 1
                m_flag_stream_size = (o_vbr_flags And 2) = 2
                m_flag_toc = (o_vbr_flags And 4) = 4
                m_flag_quality = (o_vbr_flags And 8) = 8

                'These are the orders for subfields

                If m_flag_frame_count = True Then
                    ' A count above Int32.MaxValue makes CInt throw, which marks the header
                    ' invalid.
                    m_total_frames = CInt(r.ReadUInt32())
                End If

                If m_flag_stream_size = True Then
                    m_stream_size = r.ReadUInt32()
                End If

                If m_flag_toc = True Then
                    m_toc = r.ReadBytes(TocSize)
                End If

                If m_flag_quality = True Then
                    m_quality = CInt(r.ReadUInt32())
                End If

                Dim offset_end As Long = r.BaseStream.Position

                ' The length spans from the tag through the last field present.
                Me.m_length = offset_end - offset_start

            End If

        Catch ex As Exception
            m_IsValid = False
        End Try

    End Sub

    Public ReadOnly Property IsCBR() As Boolean
        Get
            Return m_cbr
        End Get
    End Property

    Public ReadOnly Property Preamble() As String
        Get
            Return New String(Me.m_preamble)
        End Get
    End Property

    Public ReadOnly Property Flags_Hex() As String
        Get
            Return Me.m_flags_hex
        End Get
    End Property

    Public ReadOnly Property hFlagFrameCount() As Boolean
        Get
            Return m_flag_frame_count
        End Get
    End Property

    Public ReadOnly Property hFlagStreamSize() As Boolean
        Get
            Return m_flag_stream_size
        End Get
    End Property

    Public ReadOnly Property hFlagTOC() As Boolean
        Get
            Return m_flag_toc
        End Get
    End Property

    Public ReadOnly Property hFlagQuality() As Boolean
        Get
            Return m_flag_quality
        End Get
    End Property

    Public ReadOnly Property hTotalFrames() As Integer
        Get
            Return m_total_frames
        End Get
    End Property

    Public ReadOnly Property hStreamSize() As Long
        Get
            Return m_stream_size
        End Get
    End Property

    Public ReadOnly Property hToc() As Byte()
        Get
            Return m_toc
        End Get
    End Property

    Public ReadOnly Property hQuality() As Integer
        Get
            Return m_quality
        End Get
    End Property

End Class

''' <summary>
''' Reads a header tagged "VBRI", which holds stream totals and a table of contents.
''' </summary>
Public Class VBRIHeader
    Inherits GenericHeader

    Private m_preamble() As Char = {"V"c, "B"c, "R"c, "I"c}
    Private m_version As UShort
    Private m_delay As UShort
    Private m_quality As UShort
    Private m_bytes As UInteger
    Private m_frames As UInteger
    Private m_toc_number_of_entries As UShort
    Private m_toc_factor As UShort
    Private m_toc_entry_size As UShort
    Private m_toc_frames_per_entry As UShort
    Private m_toc_entries() As Long
    Private m_toc_size As Integer

    Public Sub New()
        'Nothing
    End Sub

    Public Sub New(ByVal offset As Long, ByVal r As BinaryReaderEx)
        MyBase.New(offset)

        Me.ReadHeader(r)

    End Sub

    ''' <summary>
    ''' Layout: tag, then version, delay and quality (2 bytes each), then stream bytes and frames (4
    ''' bytes each), then TOC count, scale, entry size and frames per entry (2 bytes each), then the
    ''' entries.
    ''' </summary>
    Public Sub ReadHeader(ByVal r As BinaryReaderEx)

        Try

            'Read the VBRI header 
            r.BaseStream.Seek(m_offset, SeekOrigin.Begin)

            m_IsValid = (New String(r.ReadChars(4)) = New String(m_preamble))

            If m_IsValid = True Then

                m_version = r.ReadUInt16()
                m_delay = r.ReadUInt16()
                m_quality = r.ReadUInt16()

                m_bytes = r.ReadUInt32()

                m_frames = r.ReadUInt32()

                m_toc_number_of_entries = r.ReadUInt16()
                m_toc_factor = r.ReadUInt16()
                m_toc_entry_size = r.ReadUInt16()
                m_toc_frames_per_entry = r.ReadUInt16()

                ' A product above 65535 makes CUShort throw, which marks the header invalid.
                ' hTOCSize returns the entry count, not this byte size.
                m_toc_size = CUShort(m_toc_entry_size * m_toc_number_of_entries)

                'Redim TOC Array
                ReDim m_toc_entries(m_toc_number_of_entries - 1)

                Dim c As Integer

                For c = 0 To m_toc_number_of_entries - 1

                    ' Each entry spans entry-size bytes and is multiplied by the scale factor.
                    ' Example: a raw value of 500 with factor 2 gives 1000.
                    m_toc_entries(c) = r.GetValueFromBytes(r.ReadBytes(CInt(m_toc_entry_size))) * m_toc_factor

                Next

                ' The length spans from the tag through the last TOC entry.
                m_length = r.BaseStream.Position - m_offset

            End If

        Catch ex As Exception
            m_IsValid = False
        End Try

    End Sub

    Public ReadOnly Property hVersion() As UShort
        Get
            Return m_version
        End Get
    End Property

    Public ReadOnly Property hDelay() As UShort
        Get
            Return m_delay
        End Get
    End Property

    Public ReadOnly Property hQuality() As UShort
        Get
            Return m_quality
        End Get
    End Property

    Public ReadOnly Property hStreamBytes() As UInteger
        Get
            Return m_bytes
        End Get
    End Property

    Public ReadOnly Property hTotalFrames() As UInteger
        Get
            Return m_frames
        End Get
    End Property

    Public ReadOnly Property hTOCSize() As UShort
        Get
            Return m_toc_number_of_entries
        End Get
    End Property

    Public ReadOnly Property hTOCScaleFactor() As UShort
        Get
            Return m_toc_factor
        End Get
    End Property

    Public ReadOnly Property hTOCEntryBytes() As UShort
        Get
            Return m_toc_entry_size
        End Get
    End Property

    Public ReadOnly Property hTOCEntryFrames() As UShort
        Get
            Return m_toc_frames_per_entry
        End Get
    End Property

    Public ReadOnly Property hTOCEntries() As Long()
        Get
            Return Me.m_toc_entries
        End Get
    End Property

End Class
