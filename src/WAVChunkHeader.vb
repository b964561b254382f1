' Reads the eight-byte header of a chunk in a WAV-style file: a four-character id and a 32-bit
' size, taken at a given offset from a shared reader. The first constructor seeks and reads at
' once. The second copies a header that has already been read, so subclasses can parse the chunk
' body that follows it.
Imports System.IO

Public Class WAVChunkHeader
    Inherits GenericHeader

    Private m_id As _wav_chunk_ids
    Private m_key As String
    Private m_chunk_size As UInt32
    Private r As BinaryReaderEx

    ''' <summary>
    ''' Passes 8 as the header length and reads immediately, so the reader's stream must already be
    ''' open; it may be at any position, because ReadChunk seeks first.
    ''' </summary>
    Public Sub New(ByVal Offset As Long, ByVal reader As BinaryReaderEx, ByVal index As Integer)
        MyBase.New(Offset, 8, index)
        r = reader
        ReadChunk()
    End Sub
    ''' <summary>
    ''' Copies offset, length, index, id, key and size but not the reader, so each subclass stores
    ''' its own reader before reading the body.
    ''' </summary>
    Public Sub New(ByVal header As WAVChunkHeader)
        MyBase.New(header.Offset, header.Length, header.Index)
        With header
            m_id = .m_id
            m_key = .m_key
            m_chunk_size = .m_chunk_size

        End With
    End Sub
    Private Sub ReadChunk()
        r.BaseStream.Seek(m_offset, SeekOrigin.Begin)

        Try
            Dim tBytes As Byte() = r.ReadBytes(4)
            ' Trim drops padding spaces, so an id of "fmt " is kept as the key "fmt".
            m_key = System.Text.Encoding.ASCII.GetString(tBytes).Trim
            ' After the reversal, the first id character becomes the high byte of the number on a
            ' little-endian machine, so the bytes 'f', 'm', 't', ' ' give &H666D7420.
            Array.Reverse(tBytes)
            m_id = CType(BitConverter.ToUInt32(tBytes, 0), _wav_chunk_ids)
            m_chunk_size = r.ReadUInt32
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try

    End Sub


    Public ReadOnly Property ChunkID() As _wav_chunk_ids
        Get
            Return m_id
        End Get
    End Property
    Public ReadOnly Property ChunkSize() As UInt32
        Get
            Return m_chunk_size
        End Get
    End Property
    ''' <summary>
    ''' Adds the header length to the body size, e.g. 8 + 16 = 24 for a 16-byte body; a pad byte
    ''' after an odd size is not counted.
    ''' </summary>
    Public ReadOnly Property ChunkTotalSize() As UInt32
        Get
            Return CUInt(Me.m_Length + CLng(Me.m_chunk_size))
        End Get
    End Property
    Public ReadOnly Property ChunkIDToString() As String
        Get
            Return m_key
        End Get
    End Property
    Public ReadOnly Property ChunkIDToHex() As String
        Get
            Return Hex(CUInt(Me.m_id))
        End Get
    End Property

End Class
