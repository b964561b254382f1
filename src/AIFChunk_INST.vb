''' <summary>
''' Reads an instrument chunk in fixed order: six single-byte note and velocity values, a signed
''' gain, and the play modes of the sustain and release loops. A failed read marks the chunk
''' invalid, and fields read before it keep their values.
''' </summary>
Public Class AIFChunk_INST
    Inherits AIFChunkHeader

    ' Audio Interchange File Format (AIFF)„1.3	as of 28.08.1990

    Private m_baseNote As Byte
    Private m_Detune As SByte
    Private m_lowNote As Byte
    Private m_highNote As Byte
    Private m_lowVelocity As Byte
    Private m_highVelocity As Byte
    Private m_gain As Int16
    Private m_sustainLoop As UInt16
    Private m_releaseLoop As UInt16

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        Try
            m_baseNote = r.ReadByte
            ' Read as a signed byte, so stored values above 127 come out negative.
            m_Detune = r.ReadSByte
            m_lowNote = r.ReadByte
            m_highNote = r.ReadByte
            m_lowVelocity = r.ReadByte
            m_highVelocity = r.ReadByte
            ' Gain is signed 16-bit and starts at byte 6 of the chunk data, right after the six
            ' single bytes.
            m_gain = r.ReadInt16
            ' Each loop is its play mode, then its begin and end marker ids; the play mode is kept.
            m_sustainLoop = r.ReadUInt16
            ' Skips the sustain loop's two 2-byte marker ids, so the next read is the release
            ' loop's play mode at data byte 14.
            r.BaseStream.Seek(4, IO.SeekOrigin.Current)
            ' The reader stops after this value, before the release loop's marker ids.
            m_releaseLoop = r.ReadUInt16
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property BaseNote() As Byte
        Get
            Return m_baseNote
        End Get
    End Property

    Public ReadOnly Property Detune() As SByte
        Get
            Return m_Detune
        End Get
    End Property

    Public ReadOnly Property LowNote() As Byte
        Get
            Return m_lowNote
        End Get
    End Property

    Public ReadOnly Property HighNote() As Byte
        Get
            Return m_highNote
        End Get
    End Property

    Public ReadOnly Property LowVelocity() As Byte
        Get
            Return m_lowVelocity
        End Get
    End Property

    Public ReadOnly Property HighVelocity() As Byte
        Get
            Return m_highVelocity
        End Get
    End Property

    Public ReadOnly Property Gain() As Int16
        Get
            Return m_gain
        End Get
    End Property

    Public ReadOnly Property SustainLoop() As UInt16
        Get
            Return m_sustainLoop
        End Get
    End Property

    Public ReadOnly Property ReleaseLoop() As UInt16
        Get
            Return m_releaseLoop
        End Get
    End Property


End Class
