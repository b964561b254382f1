' Exposes the WAV chunks stored in a HEAD block, parsed by WAVStream.ReadChunks.
Imports System.IO
Public Class OFRheadBlock
    Inherits OFRBlockHeader

    Private m_chunks As New List(Of WAVChunkHeader)

    Public Sub New(ByVal BlockHeader As OFRBlockHeader, ByRef r As BinaryReaderEx)
        MyBase.New(BlockHeader)
        Try
            ' ReadChunks opens the file by name and starts 8 bytes past the block start, just
            ' after the block header.
            m_chunks = WAVStream.ReadChunks(CType(r.BaseStream, FileStream).Name, Me.Offset + 8)
            Me.m_IsValid = True
        Catch ex As System.Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property cChunks() As List(Of WAVChunkHeader)
        Get
            Return Me.m_chunks
        End Get
    End Property
End Class
