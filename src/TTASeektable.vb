' Reads the TTA seek table, one unsigned 32-bit frame size per frame followed by a four-byte
' checksum, starting at a given offset. The number of entries comes from the caller. The length is
' measured from the stream position after reading, and TTAFrame adds it to the offset to find
' where the first frame begins.
Imports System.IO

Public Class TTASeektable
    Inherits GenericHeader

#Region " Declarations "

    Private m_CRC As String
    Private m_Points() As UInt32

    Private m_TotalFrames As UInt32

    Private r As BinaryReaderEx

#End Region

#Region " Constructor/Destructor "

    Public Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx, ByVal TotalFrames As UInt32)

        MyBase.New(offset, Nothing)

        m_TotalFrames = TotalFrames
        Me.r = reader

        ReadHeader()

    End Sub

#End Region

#Region " Private Methods "

    Private Sub ReadHeader()

        ' Seek to header start.
        r.BaseStream.Seek(Me.Offset, SeekOrigin.Begin)

        Try

            ' Entries are read in frame order, so index i holds the size of frame i.
            ReDim m_Points(m_TotalFrames - 1)

            For i As Integer = 0 To m_TotalFrames - 1

                m_Points(i) = r.ReadUInt32

            Next

            m_CRC = r.ReadHexString(4)

            m_length = (r.BaseStream.Position - m_offset)

            m_IsValid = True

        Catch ex As Exception

            m_IsValid = False

        End Try

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property hSeekPoints() As UInt32()
        Get
            Return m_Points
        End Get
    End Property

    Public ReadOnly Property hCRC() As String
        Get
            Return m_CRC
        End Get
    End Property

#End Region

End Class
