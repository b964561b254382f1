' Reads the seven single-byte fields of an instrument chunk body: base note, fine tune, gain, note
' range and velocity range. The constructor copies an already read header, seeks past it and reads
' at once; the properties only return the stored bytes.
Imports System.IO

Public Class WAVChunk_inst
    Inherits WAVChunkHeader

    Private m_UnshiftedNote As Byte
    Private m_FineTune      As SByte
    Private m_Gain          As SByte
    Private m_LowNote       As Byte
    Private m_HighNote      As Byte
    Private m_LowVelocity   As Byte
    Private m_HighVelocity  As Byte

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As WAVChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadChunk()
    End Sub

    Private Sub ReadChunk()
        r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)

        Try
            ' The bytes are read in file order from body offsets 0 through 6.
            m_UnshiftedNote = r.ReadByte
            ' Fine tune and gain are signed, so a stored byte &HFB reads as -5 rather than 251.
            m_FineTune = r.ReadSByte
            m_Gain = r.ReadSByte
            m_LowNote = r.ReadByte
            m_HighNote = r.ReadByte
            m_LowVelocity = r.ReadByte
            m_HighVelocity = r.ReadByte

            m_IsValid = True

        Catch ex As Exception
            ' If the stream ends before the seventh byte, the later fields stay zero and the chunk
            ' is marked invalid.
            m_IsValid = False
        End Try

    End Sub


    Public ReadOnly Property cUnshiftedNote() As Byte
        Get
            Return m_UnshiftedNote
        End Get
    End Property
    Public ReadOnly Property cFineTune() As SByte
        Get
            Return m_FineTune
        End Get
    End Property
    Public ReadOnly Property cGain() As SByte
        Get
            Return m_Gain
        End Get
    End Property
    Public ReadOnly Property cLowNote() As Byte
        Get
            Return m_LowNote
        End Get
    End Property
    Public ReadOnly Property cHighNote() As Byte
        Get
            Return m_HighNote
        End Get
    End Property
    Public ReadOnly Property cLowVelocity() As Byte
        Get
            Return m_LowVelocity
        End Get
    End Property
    Public ReadOnly Property cHighVelocity() As Byte
        Get
            Return m_HighVelocity
        End Get
    End Property

End Class
