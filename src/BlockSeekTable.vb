' Parses a FLAC SEEKTABLE block into a list of seek points of 18 bytes each: an 8-byte sample
' number, an 8-byte offset and a 2-byte sample count.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System
Imports System.IO

Public Class BlockSeekTable
    Inherits FLACBlockHeader

    Private m_SeekPoints As New List(Of BlockSeekPoint)
    Private r As BinaryReaderEx


    Sub New(ByVal BlockHeader As FLACBlockHeader, ByRef bytes() As Byte)
        MyBase.New(BlockHeader)
        ReadBlock(New BinaryReaderEx(New MemoryStream(bytes), System.Text.Encoding.Default, True))
    End Sub


    Private Sub ReadBlock(ByVal r As BinaryReaderEx)
        Try
            ' The count comes from the header length: 54 bytes gives 3 points.
            Dim SeekPointCount As Integer = CInt(BlockLength / 18)
            For i As Integer = 1 To SeekPointCount
                ' Arguments are evaluated left to right, so the three reads follow the byte order;
                ' i - 1 makes the indexes start at 0.
                m_SeekPoints.Add(New BlockSeekPoint(i - 1, r.ReadUInt64, r.ReadUInt64, r.ReadUInt16))
            Next
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        Finally
            r.BaseStream.Close()
            r.Close()
            GC.Collect()
        End Try
    End Sub

    Public ReadOnly Property bSeekPoints() As List(Of BlockSeekPoint)
        Get
            Return m_SeekPoints
        End Get
    End Property
End Class
