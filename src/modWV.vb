Option Strict On
Option Explicit On


''' <summary>
''' Constants and lookup tables for WavPack files; nothing here reads a stream.
''' </summary>
Public Module modWV
    Public Const WV_FILE_TYPE_DESCRIPTION As String = "WavPack"
    ''' <summary>
    ''' Keeps the low six bits of a sub-block id, the function with its WV_ID_OPTIONAL bit: the
    ''' ids from &amp;H21 upward include that bit, so &amp;H27 And &amp;H3F stays &amp;H27.
    ''' </summary>
    Public Const WV_ID_METADATA As UInt32 = &H3FUI
    Public Const WV_ID_OPTIONAL As UInt32 = &H20UI
    Public Const WV_ID_ODD_SIZE As UInt32 = &H40UI
    Public Const WV_ID_LARGE As UInt32 = &H80UI

    ''' <summary>
    ''' Ordinal positions of the block header fields, from ckID = 0 to crc = 8. These are not
    ''' byte offsets.
    ''' </summary>
    Public Enum WV_HEADER_KEYS
        ckID = 0
        ckSize
        version
        track_no
        index_no
        total_samples
        block_index
        block_samples
        crc
    End Enum

    ''' <summary>
    ''' Block marker compared as four Chars, in this order.
    ''' </summary>
    Public WV_Preamble() As Char = {"w"c, "v"c, "p"c, "k"c}

    ''' <summary>
    ''' Sixteen entries, so any index from 0 to 15 is in range. A value is found by its
    ''' position, so reordering changes every lookup.
    ''' </summary>
    Public wv_sample_rates() As UInt32 = {6000UI, 8000UI, 9600UI, 11025UI, 12000UI, 16000UI, 22050UI, 24000UI, 32000UI, 44100UI, 48000UI, 64000UI, 88200UI, 96000UI, 192000UI, 1UI}
    ''' <summary>
    ''' Index 0 to 3. For example, index 1 gives 16 bits.
    ''' </summary>
    Public wv_bits_per_sample() As UInt32 = {8UI, 16UI, 24UI, 32UI}
    ''' <summary>
    ''' This and the following two-entry tables are indexed by one bit: 0 selects the first text
    ''' and 1 the second.
    ''' </summary>
    Public wv_outputs() As String = {"Stereo", "Mono"}
    Public wv_modes() As String = {"Lossless", "Hybrid"}
    Public wv_stereo_types() As String = {"True stereo", "Joint stereo"}
    Public wv_channel_types() As String = {"Independent channels", "Cross-channel decorrelation"}
    Public wv_noises() As String = {"Flat noise spectrum in hybrid", "Hybrid noise shaping"}
    Public wv_data_types() As String = {"Integer data", "Floating point data"}
    Public wv_integer_types() As String = {"Extended size integers", "Shifted integers"}
    Public wv_controls() As String = {"Noise level", "Bitrate"}

    ''' <summary>
    ''' Each member is a single bit, so flags combine with Or and are tested with And. Bits such
    ''' as &amp;H1 and &amp;H4 have no member.
    ''' </summary>
    Public Enum WV_CONFIG_FLAG As UInt32
        FAST = &H2UI
        HIGH = &H8UI
        VERYHIGH = &H10UI
        '
        BITRATE_KBPS = &H20UI   ' bitrate is kbps, not bits / sample
        AUTO_SHAPING = &H40UI   ' automatic noise shaping
        SHAPE_OVERRIDE = &H80UI ' shaping mode specified
        JOINT_OVERRIDE = &H100UI    ' joint-stereo mode specified
        '
        CREATE_EXE = &H400UI   ' create executable
        CREATE_WVC = &H800UI   ' create correction file
        OPTIMIZE_WVC = &H1000UI    ' maximize hybrid compression
        '
        CALC_NOISE = &H8000UI  ' calc noise in hybrid mode
        LOSSY_MODE = &H10000UI ' obsolete (for information)
        EXTRA_MODE = &H20000UI ' extra processing mode
        '
        SKIP_WVX = &H40000UI   ' no wvx stream w/ floats & big ints
        MD5_CHECKSUM = &H80000UI   ' compute & store MD5 signature
        OPTIMIZE_MONO = &H800000UI ' optimize for mono streams posing as stereo
    End Enum

    ''' <summary>
    ''' Sub-block function ids, compared against the masked id byte.
    ''' </summary>
    Public Enum WV_SUB_BLOCK_ID
        ''specific ID Codes ========================
        DUMMY = &H0
        '// block definition *********************************************
        DECORR_TERMS = &H2
        DECORR_WEIGHTS = &H3
        DECORR_SAMPLES = &H4
        ENTROPY_VARS = &H5
        HYBRID_PROFILE = &H6
        SHAPING_WEIGHTS = &H7
        '// data specific blocks ***************************************
        FLOAT_INFO = &H8
        INT32_INFO = &H9
        '// audio data *************************************************
        WV_BITSTREAM = &HA
        WVC_BITSTREAM = &HB
        WVX_BITSTREAM = &HC
        CHANNEL_INFO = &HD
        '// header and trailer pseudo-metadata **************************
        RIFF_HEADER = &H21
        RIFF_TRAILER = &H22
        '// unique information
        REPLAY_GAIN = &H23
        CUESHEET = &H24
        CONFIG_BLOCK = &H25
        MD5_CHECKSUM = &H26
        SAMPLE_RATE = &H27
    End Enum

End Module
