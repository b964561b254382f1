' Reads one 12-byte cue sheet track index from a shared reader: an 8-byte offset, a 1-byte point
' number and 3 skipped reserved bytes, so the next read starts at the following index.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System.IO

Public Class BlockCueSheetTrackIndex

    Private m_Offset As ULong
    Private m_PointNumber As Integer


    Sub New(ByRef r As BinaryReaderEx)
        m_Offset = r.ReadUInt64
        m_PointNumber = r.ReadByte
        r.BaseStream.Seek(3, SeekOrigin.Current) ' 3 reserved empty bytes
    End Sub

    Public ReadOnly Property bOffset() As ULong
        Get
            Return m_Offset
        End Get
    End Property

    Public ReadOnly Property bPointNumber() As Integer
        Get
            Return m_PointNumber
        End Get
    End Property
End Class
