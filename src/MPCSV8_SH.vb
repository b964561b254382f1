''' <summary>
''' Reads the stream header body just after the packet header. It reads a 4-byte CRC as hex text, a
''' version byte, and then the sample count and beginning silence, each as a variable-length number
''' decoded by CalculatePacketSize. In that encoding each byte adds 7 bits, the high bit means
''' another byte follows, and earlier bytes are more significant, so bytes 0x81 0x00 give 128. In
''' the two packed bytes that follow, the first holds a 3-bit sample-rate index over 5 bits of bands
''' minus one. The second holds 4 bits of channels minus one, a mid-side bit and a 3-bit exponent;
''' 0x1A gives 2 channels, mid-side on and 4^2 = 16 block frames. Read failures mark the packet
''' invalid.
''' </summary>
Public Class MPCSV8_SH
    Inherits MPCSV8_PacketHeader

    ' Source: http://wiki.hydrogenaudio.org/index.php?title=Musepack_Specifications#Stream_Header

#Region "Variables"

    Private m_CRC As String = "0"
    Private m_StreamVersion As Byte = 0
    Private m_SampleCount As Long = 0
    Private m_BeginningSilence As Long = 0
    Private m_Samplerate As Byte = 0
    Private m_MaxBands As Byte = 0
    Private m_ChannelCount As Byte = 0
    Private m_UsesMS As Boolean = False
    Private m_AudioBlockFrames As Byte = 0

#End Region

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try
            m_CRC = r.ReadHexString(4)
            m_StreamVersion = r.ReadByte()
            m_SampleCount = MPCSV8_PacketHeader.CalculatePacketSize(r)
            m_BeginningSilence = MPCSV8_PacketHeader.CalculatePacketSize(r)
            Dim b As Byte() = r.ReadBytes(2)
            m_Samplerate = (b(0) And 224) >> 5
            m_MaxBands = (b(0) And 31) + 1
            m_ChannelCount = ((b(1) And 240) >> 4) + 1
            m_UsesMS = (b(1) And 8) >> 3
            m_AudioBlockFrames = b(1) And 7

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

#End Region

#Region "Properties"

    ReadOnly Property CRC As String
        Get
            Return m_CRC
        End Get
    End Property

    ReadOnly Property StreamVersion As Byte
        Get
            Return m_StreamVersion
        End Get
    End Property

    ReadOnly Property SampleCount As Long
        Get
            Return m_SampleCount
        End Get
    End Property

    ReadOnly Property BeginningSilence As Long
        Get
            Return m_BeginningSilence
        End Get
    End Property

    ReadOnly Property Samplerate As Integer
        Get
            Return mpc_sample_rates(m_Samplerate)
        End Get
    End Property

    ReadOnly Property MaxBandsUsed As Integer
        Get
            Return m_MaxBands
        End Get
    End Property

    ReadOnly Property ChannelCount As Integer
        Get
            Return m_ChannelCount
        End Get
    End Property

    ReadOnly Property UsesMS As Boolean
        Get
            Return m_UsesMS
        End Get
    End Property

    ReadOnly Property AudioBlockFrames As Integer
        Get
            Return 4 ^ m_AudioBlockFrames
        End Get
    End Property

#End Region

End Class
