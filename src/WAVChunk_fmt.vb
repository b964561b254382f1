' Parses the body of a WAV format chunk. It reads the fixed 16 bytes: format tag, channel count,
' sample rate, byte rate, block alignment and bits per sample. For the extensible tag &HFFFE it
' also reads the extension size, valid bits, channel mask and a 16-byte subformat GUID. The
' constructor copies an already read header and reads at once. The properties only return stored
' values; the tag is passed through GetFormatTag.
Imports System.IO

Public Class WAVChunk_fmt
    Inherits WAVChunkHeader

    Private m_format_tag                 As UInt16
    Private m_channels                   As UInt16
    Private m_sample_rate                As UInt32
    Private m_bytes_per_second           As UInt32
    Private m_block_align                As UInt16
    Private m_bits_per_sample            As UInt16
    Private m_extensible                 As Boolean
    Private m_ex_extension_length        As UInt16
    Private m_ex_bits_per_sample         As UInt16
    Private m_ex_channel_mask            As UInt32
    Private m_ex_guid                    As String

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As WAVChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadChunk()
    End Sub

    Private Sub ReadChunk()
        ' The body starts right after the header, so the fixed fields sit at body offsets 0, 2, 4,
        ' 8, 12 and 14.
        r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)

        Try
            m_format_tag = r.ReadUInt16
            m_channels = r.ReadUInt16
            m_sample_rate = r.ReadUInt32
            m_bytes_per_second = r.ReadUInt32
            m_block_align = r.ReadUInt16
            m_bits_per_sample = r.ReadUInt16

            ' Only this tag reads further, from body offset 16 through 39. For other tags the
            ' extension fields keep their defaults (zero, and Nothing for the GUID), and any
            ' further bytes of the chunk are not read.
            If (m_format_tag = &HFFFE) Then
                m_extensible = True
                m_ex_extension_length = r.ReadUInt16
                m_ex_bits_per_sample = r.ReadUInt16
                m_ex_channel_mask = r.ReadUInt32
                m_ex_guid = r.ReadHexString(16)
            End If

            m_IsValid = True


        Catch ex As Exception
            ' Fields read before the failure keep their values, so validity has to be checked
            ' before any of them is used.
            m_IsValid = False
        End Try

    End Sub


    Public ReadOnly Property cFormatTag() As String
        Get
            Return GetFormatTag(m_format_tag)
        End Get
    End Property
    Public ReadOnly Property cChannels() As UInt16
        Get
            Return m_channels
        End Get
    End Property
    Public ReadOnly Property cSampleRate() As UInt32
        Get
            Return m_sample_rate
        End Get
    End Property
    Public ReadOnly Property cBytesPerSecond() As UInt32
        Get
            Return m_bytes_per_second
        End Get
    End Property
    Public ReadOnly Property cBlockAlign() As UInt16
        Get
            Return m_block_align
        End Get
    End Property
    Public ReadOnly Property cBitsPerSample() As UInt16
        Get
            Return m_bits_per_sample
        End Get
    End Property
    Public ReadOnly Property cEx_IsExtensible() As Boolean
        Get
            Return m_extensible
        End Get
    End Property
    Public ReadOnly Property cEx_ExtensionLength() As UInt16
        Get
            Return m_ex_extension_length
        End Get
    End Property
    Public ReadOnly Property cEx_ValidBitsPerSample() As UInt16
        Get
            Return m_ex_bits_per_sample
        End Get
    End Property
    Public ReadOnly Property cEx_ChannelMask() As UInt32
        Get
            Return m_ex_channel_mask
        End Get
    End Property
    Public ReadOnly Property cEx_GUID() As String
        Get
            Return m_ex_guid
        End Get
    End Property

End Class
