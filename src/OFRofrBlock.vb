''' <summary>
''' Decodes the main "OFR " block payload from the reader positioned just after the block header. It
''' reads, in order, a 6-byte sample count, the sample type, the channel layout, the sample rate,
''' the encoder ID and a compression byte. The properties unpack the packed encoder ID and
''' compression byte.
''' </summary>
Public Class OFRofrBlock
    Inherits OFRBlockHeader

    Private m_TotalSamples As UInt64
    Private m_SampleType As Byte
    Private m_ChannelConfig As Byte
    Private m_SampleRate As UInt32
    Private m_EncoderID As UInt16
    Private m_Compression As Byte

    Public Sub New(ByVal BlockHeader As OFRBlockHeader, ByRef r As BinaryReaderEx)
        MyBase.New(BlockHeader)
        Try
            ' The sample count takes six bytes in the file and is widened to 64 bits.
            Me.m_TotalSamples = BinaryReaderEx.GetUInt64FromRawLE(r.ReadBytes(6))
            Me.m_SampleType = r.ReadByte()
            Me.m_ChannelConfig = r.ReadByte()
            Me.m_SampleRate = r.ReadUInt32()
            Me.m_EncoderID = r.ReadUInt16()
            Me.m_Compression = r.ReadByte()
            Me.m_IsValid = True
        Catch ex As System.Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property TotalSamples() As UInt64
        Get
            Return Me.m_TotalSamples
        End Get
    End Property
    Public ReadOnly Property SampleType As modOFR.ofr_sample_type
        Get
            Return CType(Me.m_SampleType, modOFR.ofr_sample_type)
        End Get
    End Property
    Public ReadOnly Property ChannelConfig As modOFR.ofr_channel_config
        Get
            Return CType(Me.m_ChannelConfig, modOFR.ofr_channel_config)
        End Get
    End Property
    Public ReadOnly Property SampleRate() As UInt32
        Get
            Return Me.m_SampleRate
        End Get
    End Property
    Public ReadOnly Property Version As String
        Get
            ' Bits 4 to 15 of the encoder ID plus 4500: 0x0051 gives 5 + 4500, returned as "4505".
            Return (((Me.m_EncoderID And &HFFF0) >> 4) + 4500)
        End Get
    End Property

    Public ReadOnly Property System() As modOFR.ofr_system
        Get
            Return CType(Me.m_EncoderID And &HF, modOFR.ofr_system)
        End Get
    End Property
    Public ReadOnly Property CompressionMode As modOFR.ofr_compression_mode
        Get
            ' The upper five bits of the compression byte hold the mode and the low three bits
            ' hold the speed-up: 0x12 gives mode 2 (high) and speed-up 2 (x4).
            Return CType(Me.m_Compression >> 3, modOFR.ofr_compression_mode)
        End Get
    End Property
    Public ReadOnly Property SpeedUp As modOFR.ofr_speedup
        Get
            Return CType(Me.m_Compression And 7, modOFR.ofr_speedup)
        End Get
    End Property
    Public ReadOnly Property ChannelCount() As Integer
        Get
            ' Any layout other than MONO counts as two channels; OFRStream divides play time and
            ' scales bitrate by this value.
            Select Case Me.m_ChannelConfig
                Case modOFR.ofr_channel_config.MONO
                    Return 1
                Case modOFR.ofr_channel_config.STEREO_LR
                    Return 2
                Case Else
                    Return 2
            End Select
        End Get
    End Property
End Class
