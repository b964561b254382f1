' Decodes a header from a byte array. After HEADER_PREAMBLE matches, it reads the version, channel
' count, sample rate, three bitrates scaled to thousands, two block sizes packed into one byte,
' and a framing byte. The values sit in private fields behind read-only properties, and the
' in-memory reader is closed after this single parse.
Imports System.IO

Public Class VorbisHeader : Inherits GenericHeader

#Region " Members (private) "

    Private m_version As UInt32
    Private m_channels As Integer
    Private m_samplerate As UInt32
    Private m_bitrate_max As Integer
    Private m_bitrate_nom As Integer
    Private m_bitrate_min As Integer
    Private m_blocksize_0 As UInt32
    Private m_blocksize_1 As UInt32
    Private m_framing_flag As Integer

    Public Shared HEADER_PREAMBLE As Byte() = New Byte() {&H1, &H76, &H6F, &H72, &H62, &H69, &H73}

    Private r As BinaryReaderEx

#End Region

#Region " Methods (public) "

    ''' <summary>
    ''' default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub New(ByVal offset As Long, ByVal bytes() As Byte)

        MyBase.New(offset, bytes.Length, 0)
        r = New BinaryReaderEx(New IO.MemoryStream(bytes), System.Text.Encoding.Default, False)
        ReadHeader(r)

    End Sub


#End Region


#Region " Methods (private) "


    Private Sub ReadHeader(ByVal r As BinaryReaderEx)
        Try
            r.BaseStream.Seek(0, SeekOrigin.Begin)
            m_IsValid = BinaryReaderEx.CompareArrays(r.ReadBytes(HEADER_PREAMBLE.Length), HEADER_PREAMBLE)
            If m_IsValid Then
                m_version = r.ReadUInt32()
                ' Read from a single byte, so the channel count ranges from 0 to 255.
                m_channels = CInt(r.ReadByte())
                m_samplerate = r.ReadUInt32()
                ' Divided by 1000 in floating point and rounded by CInt, which rounds halves to
                ' even: 128000 gives 128 and 192500 gives 192.
                m_bitrate_max = CInt(r.ReadInt32 / 1000)
                m_bitrate_nom = CInt(r.ReadInt32 / 1000)
                m_bitrate_min = CInt(r.ReadInt32 / 1000)
                Dim tmp_bytes As Byte() = r.ReadBytes(1)
                ' The high nibble is the exponent for the second block size and the low nibble for
                ' the first. A byte of &HB8 gives 2^11 = 2048 and 2^8 = 256.
                m_blocksize_1 = CUInt(2 ^ CInt((tmp_bytes(0) >> 4)))
                m_blocksize_0 = CUInt(2 ^ CInt((tmp_bytes(0) And &HF)))
                m_framing_flag = r.ReadByte
            End If
        Catch ex As Exception
            ' Any exception during the reads marks the header invalid. Fields read before it keep
            ' their values.
            m_IsValid = False
        Finally
            ' The reader is closed even on success, so this object cannot reread the header.
            r.BaseStream.Close()
            r.Close()
            System.GC.Collect()
        End Try
    End Sub

#End Region


#Region " Properties (public) "

    Public ReadOnly Property hVersion() As UInt32
        Get
            Return m_version
        End Get
    End Property

    Public ReadOnly Property hChannels() As Integer
        Get
            Return m_channels
        End Get
    End Property

    Public ReadOnly Property hSampleRate() As UInt32
        Get
            Return m_samplerate
        End Get
    End Property

    Public ReadOnly Property hBirateMaximal() As Integer
        Get
            Return m_bitrate_max
        End Get
    End Property

    Public ReadOnly Property hBitrateNominal() As Integer
        Get
            Return m_bitrate_nom
        End Get
    End Property

    Public ReadOnly Property hBitrateMinimum() As Integer
        Get
            Return m_bitrate_min
        End Get
    End Property

    Public ReadOnly Property hBlockSize0() As UInt32
        Get
            Return m_blocksize_0
        End Get
    End Property

    Public ReadOnly Property hBlockSize1() As UInt32
        Get
            Return m_blocksize_1
        End Get
    End Property

    Public ReadOnly Property hFramingFlag() As Integer
        Get
            Return m_framing_flag
        End Get
    End Property

#End Region


End Class
