' Wraps a block whose length is given by the caller and whose contents are parsed as WAV chunks
' through WAVStream.ReadChunks, starting at the block's offset.
Imports System.IO

Public Class MACOriginalHeader : Inherits GenericHeader

    Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx, ByVal HeaderSize As Long)
        MyBase.New(offset)
        m_length = HeaderSize
        r = reader
        ReadHeader()
    End Sub

    Private nChunks As List(Of WAVChunkHeader)

    Private nBlockID As String = "Original File Header"
    Public ReadOnly Property BlockID() As String
        Get
            Return nBlockID
        End Get
    End Property


    Public ReadOnly Property hChunks() As List(Of WAVChunkHeader)
        Get
            Return nChunks
        End Get
    End Property


    Private r As BinaryReaderEx
    Private Sub ReadHeader()
        r.BaseStream.Seek(Offset, SeekOrigin.Begin)

        Try

            ' Only the file name of the reader's base stream is passed on, so that stream must be
            ' a FileStream. Any other stream type fails the cast and leaves the block invalid.
            nChunks = WAVStream.ReadChunks(CType(r.BaseStream, System.IO.FileStream).Name, Offset)

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub
End Class
