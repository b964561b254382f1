' Reads one AIFF chunk header, a four-byte key followed by a 32-bit size, at a given offset. It
' exposes the key as text, as a numeric id and as hex, and gives the sizes needed to step to the
' next chunk. The copy constructor lets the chunk-specific subclasses start from a header that has
' already been read, while the shared reader sits just after its eight bytes.
Imports System.IO

Public Class AIFChunkHeader : Inherits GenericHeader

    Private m_id As _aif_chunk_ids = 0UI
    Private m_key As String = ""
    Private m_chunk_size As UInt32 = 0UI
    Private m_Padding As Int32 = 0

    Private r As BinaryReaderEx
    Sub New(ByVal Offset As Long, ByVal reader As BinaryReaderEx, ByVal index As Integer)
        ' The header length is fixed at eight bytes: four for the key and four for the size.
        MyBase.New(Offset, 4 + 4, index)

        r = reader
        ReadChunk()
    End Sub
    Sub New(ByVal header As AIFChunkHeader)
        MyBase.New(header.Offset, header.Length, header.Index)
        With header
            Me.m_id = .m_id
            Me.m_key = .m_key
            Me.m_chunk_size = .m_chunk_size
        End With
    End Sub
    Private Sub ReadChunk()
        r.BaseStream.Seek(m_offset, SeekOrigin.Begin)

        Try
            Dim keyBytes As Byte() = r.ReadBytes(4)
            m_key = System.Text.Encoding.ASCII.GetString(keyBytes).Trim

            ' Reversing makes the first key byte the most significant on a little-endian machine,
            ' so the value lines up with the enum constants.
            Array.Reverse(keyBytes)
            m_id = CType(BitConverter.ToUInt32(keyBytes, 0), _aif_chunk_ids)

            m_chunk_size = r.ReadUInt32

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub


    Public ReadOnly Property ChunkID() As _aif_chunk_ids
        Get
            Return m_id
        End Get
    End Property
    Public ReadOnly Property ChunkSize() As UInt32
        Get
            Return m_chunk_size
        End Get
    End Property

    Public ReadOnly Property PaddingByte() As Int32
        Get
            If m_chunk_size Mod 2 > 0 Then Return 1 Else Return 0
        End Get
    End Property
    ''' <summary>
    ''' This is the header plus the body, without the pad byte; for example, a size of 17 gives 25,
    ''' and with a PaddingByte of 1 the next chunk starts 26 bytes on.
    ''' </summary>
    Public ReadOnly Property ChunkTotalSize() As UInt32
        Get
            Return m_length + m_chunk_size
        End Get
    End Property

    Public ReadOnly Property ChunkIDToString() As String
        Get
            Return m_key
        End Get
    End Property
    Public ReadOnly Property ChunkIDToHex() As String
        Get
            Return Hex(m_id)
        End Get
    End Property
End Class
