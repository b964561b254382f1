Imports System.IO

''' <summary>
''' A WavPack sub-block header: the id byte, then the data size in 16-bit words, one byte or,
''' with WV_ID_LARGE, three. Length is the header's own size, so the data starts at
''' Offset + Length.
''' </summary>
Public Class WVSubBlockHeader
    Inherits GenericHeader

    Private m_id As Byte
    Private m_word_size As UInt32

    Public Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx, ByVal index As Integer)
        MyBase.New(offset, index)
        reader.BaseStream.Seek(offset, SeekOrigin.Begin)
        Try
            m_id = reader.ReadByte
            If (m_id And WV_ID_LARGE) = WV_ID_LARGE Then
                m_word_size = reader.ReadUInt24
                m_length = 4
            Else
                m_word_size = reader.ReadByte
                m_length = 2
            End If
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies an already-read header without touching the stream.
    ''' </summary>
    Public Sub New(ByVal header As WVSubBlockHeader)
        MyBase.New(header.Offset, header.Length, header.Index)
        m_id = header.m_id
        m_word_size = header.m_word_size
        m_IsValid = header.m_IsValid
    End Sub

    ''' <summary>
    ''' The function of the sub-block: the id without the size flags.
    ''' </summary>
    Public ReadOnly Property hID() As WV_SUB_BLOCK_ID
        Get
            Return CType(m_id And WV_ID_METADATA, WV_SUB_BLOCK_ID)
        End Get
    End Property

    ''' <summary>
    ''' Bytes of data; an odd size was rounded up to whole words when stored.
    ''' </summary>
    Public ReadOnly Property hDataSize() As UInt32
        Get
            Return If((m_id And WV_ID_ODD_SIZE) = WV_ID_ODD_SIZE, m_word_size * 2UI - 1UI, m_word_size * 2UI)
        End Get
    End Property

    ''' <summary>
    ''' Header and data with its pad byte, so the next sub-block starts at Offset + xTotalSize.
    ''' </summary>
    Public ReadOnly Property xTotalSize() As Long
        Get
            Return m_length + m_word_size * 2L
        End Get
    End Property
End Class
