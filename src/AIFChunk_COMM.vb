''' <summary>
''' Decodes the common chunk in stream order: channel count, frame count, sample size and an 80-bit
''' sample rate cut to a whole number. For AIFF-C files it then reads the compression type and its
''' length-prefixed name. Any failed read leaves the chunk invalid, and fields read before the
''' failure keep their values.
''' </summary>
Public Class AIFChunk_COMM
    Inherits AIFChunkHeader

    ' Audio Interchange File Format (AIFF)„1.3	as of 28.08.1990

    Private m_numChannels As UInt16
    Private m_numSampleFrames As UInt32
    Private m_sampleSize As UInt16
    Private m_sampleRate As UInt32

    Private m_IsAIFFC As Boolean
    Private m_compressionType As String
    Private m_compressionName As String

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx, ByVal IsAIFFC As Boolean)
        MyBase.New(header)
        r = reader
        m_IsAIFFC = IsAIFFC
        Try
            m_numChannels = r.ReadUInt16
            m_numSampleFrames = r.ReadUInt32
            m_sampleSize = r.ReadUInt16
            ' The rate is an 80-bit float: its exponent says how far the mantissa's leading 32
            ' bits are shifted, none for &H401E (2^31).
            Dim exponent As Integer = r.ReadUInt16
            ' Example: 44100 Hz is stored as exponent &H400E with mantissa top bits &HAC440000, so
            ' the shift is 16 and the result is &HAC44 = 44100; any fractional part is dropped.
            m_sampleRate = r.ReadUInt32 >> (&H401E - exponent)
            If IsAIFFC Then
                ' Skips the low 32 mantissa bits of the rate to reach the compression fields.
                r.BaseStream.Seek(4, IO.SeekOrigin.Current)
                m_compressionType = New String(r.ReadChars(4))
                ' The name is a Pascal string: one length byte, then that many characters.
                m_compressionName = New String(r.ReadChars(r.ReadByte))
            End If
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property numChannels() As UInt16
        Get
            Return m_numChannels
        End Get
    End Property

    Public ReadOnly Property numSampleFrames() As UInt32
        Get
            Return m_numSampleFrames
        End Get
    End Property

    Public ReadOnly Property sampleSize() As UInt16
        Get
            Return m_sampleSize
        End Get
    End Property

    Public ReadOnly Property sampleRate() As UInt32
        Get
            Return m_sampleRate
        End Get
    End Property

    Public ReadOnly Property IsAIFFC() As Boolean
        Get
            Return m_IsAIFFC
        End Get
    End Property

    Public ReadOnly Property CompressionType() As String
        Get
            Return m_compressionType
        End Get
    End Property

    Public ReadOnly Property CompressionName() As String
        Get
            Return m_compressionName
        End Get
    End Property

End Class
