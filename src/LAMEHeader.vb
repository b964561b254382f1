''' <summary>
''' Parses an extension tag whose first four characters match either accepted marker, reading it
''' from a BinaryReaderEx at the offset held by the base header. The raw bit fields go into private
''' members, and read-only properties turn them into display text. The second constructor stores the
''' offset and then calls ReadHeader, which seeks there itself, so the reader's earlier position
''' does not matter. The parameterless constructor leaves every field at its default, so the
''' properties mean nothing until ReadHeader has run. Lookup arrays translate the VBR method, stereo
''' mode, source rate and surround codes, and the private enum names the preset values.
''' </summary>
Public Class LAMEHeader
    Inherits GenericHeader

    ''' <summary>
    ''' Preset codes decoded from the 11-bit field read into m_present_info. Values 8 through 320
    ''' form a range that hPresentInfo labels by number, so only the two ends of that range are
    ''' named here.
    ''' </summary>
    Private Enum preset_mode_e As UInteger
        ABR_8 = 8
        ABR_320 = 320
        V9 = 410
        V8 = 420
        V7 = 430
        V6 = 440
        V5 = 450
        V4 = 460
        V3 = 470
        V2 = 480
        V1 = 490
        V0 = 500
        R3MIX = 1000
        STANDARD = 1001
        EXTREME = 1002
        INSANE = 1003
        STANDARD_FAST = 1004
        EXTREME_FAST = 1005
        MEDIUM = 1006
        MEDIUM_FAST = 1007
    End Enum

    ''' <summary>
    ''' Either four-character marker is accepted as the tag signature; any other text leaves the
    ''' header unparsed.
    ''' </summary>
    Private m_preamble() As Char = {"L"c, "A"c, "M"c, "E"c}
    Private m_preamble2() As Char = {"G"c, "O"c, "G"c, "O"c}

    Private m_encoder_name As String
    Private m_encoder_version As String
    Private m_tag_revision As UInt32
    Private m_vbr_method As UInt32
    Private m_lowpass As UInt32
    Private m_rp_peak As String
    Private m_rp_radio As String
    Private m_rp_audiophile As String
    Private m_ef_uses_nspsytune As Boolean
    Private m_ef_uses_nssafejoint As Boolean
    Private m_ef_nogap_next_track As Boolean
    Private m_ef_nogap_earlier_track As Boolean
    Private m_ath_type As UInt32
    Private m_abr As UInt32
    Private m_ed_samples_added_begining As UInt32
    Private m_ed_samples_added_end As UInt32
    Private m_misc_noise_shaping As UInt32
    Private m_misc_stereo_mode As UInt32
    Private m_misc_unwise_settings As Boolean
    Private m_misc_source_freq As UInt32
    Private m_mp3_gain As Double
    Private m_surround_info As UInt32
    Private m_present_info As UInt32
    Private m_original_file_length_without_tags As UInt32
    Private m_crc_file As String
    Private m_crc_infotag As String

    ''' <summary>
    ''' Indexed by the low nibble of the revision/method byte, so its 16 entries cover every value
    ''' from 0 to 15.
    ''' </summary>
    Private vbr_methods() As String = _
        { _
            "<not specified>", _
            "CBR", _
            "ABR", _
            "VBR old / VBR rh", _
            "vbr mtrh", _
            "vbr mt", _
            "Full VBR method4", _
            "-", _
            "CBR 2 pass", _
            "ABR 2 pass", _
            "-", _
            "-", _
            "-", _
            "-", _
            "-", _
            "reserved" _
        }

    ''' <summary>
    ''' Indexed by a 3-bit field, so codes 4 to 7 have no entry here and hSurroundInfo reports them
    ''' as an error.
    ''' </summary>
    Private surround_info() As String = _
        { _
            "<not specified>", _
            "DPL encoding", _
            "DPL2 encoding", _
            "Ambisonic encoding" _
        }

    ''' <summary>
    ''' Indexed by the 3-bit stereo field, with one entry for each value from 0 to 7.
    ''' </summary>
    Private stereo_modes() As String = _
        { _
            "Mono", _
            "Stereo", _
            "Dual", _
            "Joint", _
            "Force", _
            "Auto", _
            "Intensity", _
            "Undefiened" _
        }
    ''' <summary>
    ''' Indexed by the top two bits of the misc byte, covering values 0 to 3.
    ''' </summary>
    Private samplerates() As String = _
        { _
            "<=32000", _
            "44100", _
            "48000", _
            ">48000" _
        }

    ''' <summary>
    ''' Rewritten each time hPresentInfo is read, so it holds the most recently decoded preset.
    ''' </summary>
    Private preset_mode As preset_mode_e

    ''' <summary>
    ''' Leaves every field at its default; MPAFrame uses this as a placeholder until a real tag is
    ''' parsed.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The base constructor must store the offset first, because ReadHeader seeks to m_offset.
    ''' </summary>
    Public Sub New(ByVal offset As Long, ByVal r As BinaryReaderEx)
        MyBase.New(offset)
        ReadHeader(r)
    End Sub

    ''' <summary>
    ''' Reads the fields in a fixed order, each starting where the previous one ended, so resizing
    ''' or inserting one read shifts every later field. m_IsValid becomes True only after the last
    ''' field is read. A marker mismatch leaves it unchanged, and any exception, such as running
    ''' past the end of the stream, sets it False.
    ''' </summary>
    Public Sub ReadHeader(ByVal r As BinaryReaderEx)

        'Seek to the start of the header
        r.BaseStream.Seek(m_offset, IO.SeekOrigin.Begin)

        'Remember the start of the header
        Dim h_start As Long = r.BaseStream.Position

        Try
            m_encoder_name = New String(r.ReadChars(4))

            If m_encoder_name = New String(m_preamble) Or m_encoder_name = New String(m_preamble2) Then

                Dim bBuf() As Byte

                m_encoder_version = New String(r.ReadChars(5))

                ' The high nibble is the tag revision and the low nibble the VBR method; byte 0x03
                ' gives revision 0 and method 3, "VBR old / VBR rh".
                bBuf = r.ReadBytes(1)
                ' 0xFF & 0xf0
                m_tag_revision = (bBuf(0) And &HF0S) >> 4
                ' 0xFF & 0x0f
                m_vbr_method = bBuf(0) And &HFS

                ' Stored in units of 100 Hz, so a byte of 195 becomes 19500.
                m_lowpass = (CInt(r.ReadByte() * 100))

                m_rp_peak = r.ReadHexString(4)

                m_rp_radio = r.ReadHexString(2)
                m_rp_audiophile = r.ReadHexString(2)

                bBuf = r.ReadBytes(1)
                ' The flags sit in the high nibble, which is shifted down and tested one bit at a
                ' time, while the low nibble is the ATH type; 0x35 sets nspsytune and nssafejoint,
                ' with ATH type 5.
                m_ef_uses_nspsytune = (((bBuf(0) >> 4) And &H01) = 1)
                m_ef_uses_nssafejoint = (((bBuf(0) >> 4) And &H02) = 2)
                m_ef_nogap_next_track = (((bBuf(0) >> 4) And &H04) = 4)
                m_ef_nogap_earlier_track = (((bBuf(0) >> 4) And &H08) = 8)
                m_ath_type = bBuf(0) And &HFS

                m_abr = r.ReadByte

                ' Three bytes pack two 12-bit counts. The first byte plus the top nibble of the
                ' second give the start, and the low nibble of the second plus the third byte give
                ' the end; bytes 0x24 0x02 0x40 yield 576 and 576.
                bBuf = r.ReadBytes(3)
                m_ed_samples_added_begining = ((bBuf(0) And &HFFS) << 4) + ((bBuf(1) And &HF0S) >> 4)
                m_ed_samples_added_end = ((bBuf(1) And &HFS) << 8) + bBuf(2)
                'encoder_delays & 0xFFF000)>> 12
                'samples.toadd.at.Begining (end & 0xFFF)

                bBuf = r.ReadBytes(1)

                ' Bits 0-1 are noise shaping, bits 2-4 stereo mode, bit 5 the unwise flag and bits
                ' 6-7 the source rate. Byte 0x4D gives shaping 1, mode 3 ("Joint"), unwise False
                ' and rate index 1 ("44100").
                m_misc_noise_shaping = bBuf(0) And &H3S
                m_misc_stereo_mode = (bBuf(0) And &H1CS) >> 2
                m_misc_unwise_settings = (bBuf(0) And &H20S) <> 0
                m_misc_source_freq = (bBuf(0) And &HC0S) >> 6

                ' Each signed step is a quarter power of two, about 1.5 dB: a byte of 4 gives
                ' 20*log10(2), about 6.02, and -4 gives about -6.02.
                m_mp3_gain = 20 * Math.Log10(2 ^ (r.ReadSByte() / 4))

                bBuf = r.ReadBytes(2)
                ' Surround uses bits 3-5 of the first byte. The preset takes 11 bits, from that
                ' byte's low three bits and the whole second byte, so 0x01 0xE0 gives 256 + 224 =
                ' 480, decoded as V2.
                m_surround_info = (bBuf(0) And &H38S) >> 3
                m_present_info = ((bBuf(0) And &H7S) << 8) + bBuf(1)

                m_original_file_length_without_tags = r.ReadUInt32

                m_crc_file = r.ReadHexString(2)

                'uwCRC - CRC-16 of everything else of the LAME tag,
                '– from Info VBR tag revision to preset_mode,
                'with polynom 0x8005 with initial value 0x0000,
                'stored big-endian
                'CRC-stored-value == CRC-calculated-value -> Info-VBR-Tag is most probaly OK.
                m_crc_infotag = r.ReadHexString(2)

                Dim h_end As Long = r.BaseStream.Position

                ' Length is the number of bytes consumed since h_start, which MPAFrame adds to its
                ' tag position.
                m_length = h_end - h_start

                m_IsValid = True
            End If

        Catch e As Exception

            ' Fields read before the failure keep their values, so callers must check IsValid
            ' before trusting any property.
            m_IsValid = False

        End Try
    End Sub

    Public ReadOnly Property hEncoderName() As String
        Get
            Return m_encoder_name
        End Get
    End Property

    Public ReadOnly Property hEncoderVersion() As String
        Get
            Return m_encoder_version
        End Get
    End Property

    Public ReadOnly Property hTagRevision() As String
        Get
            Return m_tag_revision
        End Get
    End Property

    Public ReadOnly Property hVBRMethod() As String
        Get
            ' m_vbr_method comes from a 4-bit mask, so it is at most 15 and always finds an entry
            ' in the 16-entry array.
            If m_vbr_method > vbr_methods.Length Then
                Return ("<Error>")
            End If

            Return vbr_methods(m_vbr_method)
        End Get
    End Property

    Public ReadOnly Property hLowpass() As Integer
        Get
            Return m_lowpass
        End Get
    End Property

    Public ReadOnly Property hReplayGainPeakSignalAmplitude() As String
        Get
            Try
                ' Text that parses as numeric zero is reported as not specified, and non-numeric
                ' text is returned unchanged; the radio and audiophile properties below apply the
                ' same test.
                If IsNumeric(m_rp_peak) = True Then
                    If CDbl(m_rp_peak) = 0 Then
                        Return ("<not specified>")
                    End If
                End If

                Return m_rp_peak

            Catch e As Exception
                Return ("<error>")
            End Try
        End Get
    End Property

    Public ReadOnly Property hRadioReplayGain() As String
        Get
            Try
                If IsNumeric(m_rp_radio) = True Then
                    If CDbl(m_rp_radio) = 0 Then
                        Return ("<not specified>")
                    End If
                End If

                Return m_rp_radio

            Catch e As Exception
                Return ("<error>")
            End Try
        End Get
    End Property

    Public ReadOnly Property hAudiophileReplayGain() As String
        Get
            Try
                If IsNumeric(m_rp_audiophile) = True Then
                    If CDbl(m_rp_audiophile) = 0 Then
                        Return ("<not specified>")
                    End If
                End If

                Return m_rp_audiophile

            Catch e As Exception
                Return ("<error>")
            End Try
        End Get
    End Property

    Public ReadOnly Property hEncoderUses_nspsytune() As Boolean
        Get
            Return m_ef_uses_nspsytune
        End Get
    End Property

    Public ReadOnly Property hEncoderUses_nssafejoint() As Boolean
        Get
            Return m_ef_uses_nssafejoint
        End Get
    End Property

    Public ReadOnly Property hTrackIsNoGapContinuedIntoNextTrack() As Boolean
        Get
            Return m_ef_nogap_next_track
        End Get
    End Property

    Public ReadOnly Property hTrackIsNoGapContinuationOfPreviousTrack() As Boolean
        Get
            Return m_ef_nogap_earlier_track
        End Get
    End Property

    Public ReadOnly Property hATHType() As Integer
        Get
            Return m_ath_type
        End Get
    End Property

    Public ReadOnly Property hABR() As Integer
        Get
            Return m_abr
        End Get
    End Property

    Public ReadOnly Property hEncoderDelayStart() As Integer
        Get
            Return m_ed_samples_added_begining
        End Get
    End Property

    Public ReadOnly Property hEncoderDelayEnd() As Integer
        Get
            Return m_ed_samples_added_end
        End Get
    End Property

    Public ReadOnly Property hNoiseShaping() As String
        Get
            ' Appends the raw 2-bit value, 0 to 3, without translating it.
            Return ("Noise shaping " & m_misc_noise_shaping)
        End Get
    End Property

    Public ReadOnly Property hStereoMode() As String
        Get
            ' The 3-bit field yields 0 to 7, and each of those has an entry in the 8-entry array.
            If m_misc_stereo_mode > stereo_modes.Length Then
                Return ("<Error>")
            End If

            Return stereo_modes(m_misc_stereo_mode)
        End Get
    End Property

    Public ReadOnly Property hUnwiseSettingsUsed() As Boolean
        Get
            Return m_misc_unwise_settings
        End Get
    End Property

    Public ReadOnly Property hSourceSamplerate() As String
        Get
            ' The 2-bit field yields 0 to 3, matching the four entries.
            If m_misc_source_freq > samplerates.Length Then
                Return ("<Error>")
            End If

            Return samplerates(m_misc_source_freq)
        End Get
    End Property

    Public ReadOnly Property hMP3Gain() As Double
        Get
            ' Rounded to one decimal by formatting to text and converting back to Double, so
            ' 6.0206 becomes 6.0.
            Return Format(m_mp3_gain, "0.0")
        End Get
    End Property

    Public ReadOnly Property hSurroundInfo() As String
        Get
            ' Values 4 to 7 from the 3-bit field have no entry and return "<Error>".
            If m_surround_info >= surround_info.Length Then
                Return ("<Error>")
            End If
            Return surround_info(m_surround_info)
        End Get
    End Property

    Public ReadOnly Property hPresentInfo() As String
        Get
            ' The cast does no checking: a code absent from the enum, such as 7, makes ToString
            ' return its digits.
            preset_mode = CType(m_present_info, preset_mode_e)

            If preset_mode = 0 Then
                Return ("<not specified>")
            End If

            ' Codes from 8 to 320 are reported by number, so 128 returns "ABR_128".
            If preset_mode >= preset_mode_e.ABR_8 And preset_mode <= preset_mode_e.ABR_320 Then
                Return ("ABR_" & preset_mode)
            End If

            Return preset_mode.ToString()
        End Get
    End Property

    Public ReadOnly Property hOriginalMP3FileLength() As Long
        Get
            Return m_original_file_length_without_tags
        End Get
    End Property

    Public ReadOnly Property hCRCFile() As String
        Get
            Return m_crc_file
        End Get
    End Property

    Public ReadOnly Property hCRCInfoTag() As String
        Get
            Return m_crc_infotag
        End Get
    End Property

    Public ReadOnly Property IsPadded() As Boolean
        Get
            Return m_crc_infotag = "5555"
        End Get
    End Property
End Class
