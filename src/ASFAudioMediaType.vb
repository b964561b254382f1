''' <summary>
''' Reads an audio format description from the reader as seven fields in a fixed order (2, 2, 4, 4,
''' 2, 2 and 2 bytes, 18 in all) and exposes each one as a read-only property. The constructor has
''' no error handling, so a failed read reaches the caller.
''' </summary>
Public Class ASFAudioMediaType

    Private m_FormatTag As UInt16
    Private m_NumberOfChannels As UInt16
    Private m_SamplesPerSecond As UInt32
    Private m_AverageNumberOfBytesPerSecond As UInt32
    Private m_BlockAlignment As UInt16
    Private m_BitsPerSample As UInt16
    Private m_CodecSpecificDataSize As UInt16


    Public Sub New(ByRef r As BinaryReaderEx)
        m_FormatTag = r.ReadUInt16
        m_NumberOfChannels = r.ReadUInt16
        m_SamplesPerSecond = r.ReadUInt32
        m_AverageNumberOfBytesPerSecond = r.ReadUInt32
        m_BlockAlignment = r.ReadUInt16
        m_BitsPerSample = r.ReadUInt16
        ' Only the size is read here. The reader is left just after this word, so any
        ' codec-specific bytes that follow are for the caller to consume or skip.
        m_CodecSpecificDataSize = r.ReadUInt16
    End Sub


    Public ReadOnly Property FormatTag() As UInt16
        Get
            Return m_FormatTag
        End Get
    End Property

    Public ReadOnly Property FormatTagFormatted() As String
        Get
            ' The text comes from modWAV.GetFormatTag, applied to the raw tag each time the
            ' property is read. Nothing is cached.
            Return modWAV.GetFormatTag(m_FormatTag)
        End Get
    End Property

    Public ReadOnly Property NumberOfChannels() As UInt16
        Get
            Return m_NumberOfChannels
        End Get
    End Property

    Public ReadOnly Property SamplesPerSecond() As UInt32
        Get
            Return m_SamplesPerSecond
        End Get
    End Property

    Public ReadOnly Property AverageNumberOfBytesPerSecond() As UInt32
        Get
            Return m_AverageNumberOfBytesPerSecond
        End Get
    End Property

    Public ReadOnly Property BlockAlignment() As UInt16
        Get
            Return m_BlockAlignment
        End Get
    End Property

    Public ReadOnly Property BitsPerSample() As UInt16
        Get
            Return m_BitsPerSample
        End Get
    End Property

    Public ReadOnly Property CodecSpecificDataSize() As UInt16
        Get
            Return m_CodecSpecificDataSize
        End Get
    End Property

End Class
