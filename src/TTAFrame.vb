' Locates one audio frame inside a TTA stream from the seek table and reads the checksum stored in
' its last four bytes. Position and length come from the table, so the table must be read first. A
' failed seek or read marks the frame invalid instead of throwing.
Imports System.IO

Public Class TTAFrame
    Inherits GenericHeader

#Region " Declarations "

    Private m_CRC As String
    Private m_SeekTable As TTASeektable

    Private r As BinaryReaderEx

#End Region

#Region " Constructor/Destructor "

    Public Sub New(ByVal SeekTable As TTASeektable, ByVal Index As Integer, ByVal reader As BinaryReaderEx)

        m_index = Index
        m_SeekTable = SeekTable
        Me.r = reader
        ReadFrame()

    End Sub

#End Region

#Region " Private Methods "

    Private Sub ReadFrame()

        Try

            ' Initialize frame offset to first frame.
            Dim frameOffset As Long = m_SeekTable.Offset + m_SeekTable.Length

            ' Initialize length to current frame.
            m_length = m_SeekTable.hSeekPoints(m_index)

            ' Add the lengths of all preceding frames.
            m_offset = frameOffset

            ' Example: a table at 100 with length 50 and points 1000, 1200, 900. Frame 2 starts at
            ' 150 + 1000 + 1200 = 2350 and lasts 900, and its CRC is read at 3246.
            For i As Integer = 0 To Index - 1

                m_offset += m_SeekTable.hSeekPoints(i)

            Next

            ' Seek to frame's end.

            r.BaseStream.Seek(m_offset + m_length - 4, SeekOrigin.Begin)

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// CRC32: Checksum of Frame
            '//////////////////////////////////////////////////////////////////////////////////////////////
            m_CRC = r.ReadHexString(4)

            m_IsValid = True

        Catch ex As Exception
            m_IsValid = False

        End Try

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property hCRC() As String
        Get
            Return m_CRC
        End Get
    End Property

#End Region

End Class
