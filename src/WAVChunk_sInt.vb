' Reads a chunk whose body holds a single 32-bit unsigned count, taken from just after the
' eight-byte header when the object is built.
Imports System.IO

Public Class WAVChunk_sInt
    Inherits WAVChunkHeader

    Private m_NumberOfSilentSamples As UInt32

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As WAVChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadChunk()
    End Sub

    Private Sub ReadChunk()
        r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)

        Try
            m_NumberOfSilentSamples = r.ReadUInt32
            m_IsValid = True

        Catch ex As Exception
            ' If the stream ends before four bytes are read, the count stays zero and the chunk is
            ' invalid.
            m_IsValid = False
        End Try

    End Sub


    Public ReadOnly Property cNumberOfSilentSamples() As UInt32
        Get
            Return m_NumberOfSilentSamples
        End Get
    End Property


End Class
