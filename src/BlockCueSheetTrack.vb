' Reads one cue sheet track from a shared reader and leaves the reader at the start of the next
' track. It reads the fixed fields and a flag byte, skips the reserved bytes, then reads a
' count-prefixed list of indices. It has no error handling of its own, so a failed read surfaces
' to the caller.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System
Imports System.Collections.Generic
Imports System.IO

Public Class BlockCueSheetTrack

    Private m_Offset As ULong
    Private m_Number As Integer
    Private m_ISRC() As Char
    Private m_AudioTrack As Boolean
    Private m_PreEmphasis As Boolean
    Private m_IndexPoints As Integer
    Private m_TrackIndices As New List(Of BlockCueSheetTrackIndex)


    Sub New(ByRef r As BinaryReaderEx)
        m_Offset = r.ReadUInt64
        m_Number = r.ReadByte
        m_ISRC = r.ReadChars(12)
        Dim tmpByte() As Byte = r.ReadBytes(1)
        ' Bit 7 set means a non-audio track, so the flag is inverted: &H40 gives an audio track
        ' with pre-emphasis, &H80 a non-audio track without it.
        m_AudioTrack = Not ((tmpByte(0) And &H80) <> 0)
        m_PreEmphasis = (tmpByte(0) And &H40) <> 0
        r.BaseStream.Seek(13, SeekOrigin.Current) ' 13 reserved empty bytes
        m_IndexPoints = r.ReadByte

        ' The index count is a single byte, so a track holds at most 255 indices.
        For i As Integer = 1 To m_IndexPoints
            m_TrackIndices.Add(New BlockCueSheetTrackIndex(r))
        Next
    End Sub

    Public ReadOnly Property bTrackOffset() As ULong
        Get
            Return m_Offset
        End Get
    End Property

    Public ReadOnly Property bTrackNumber() As Integer
        Get
            Return m_Number
        End Get
    End Property

    Public ReadOnly Property bISRC() As String
        Get
            Return RemoveNullChars(m_ISRC)
        End Get
    End Property

    Public ReadOnly Property bIsAudioTrack() As Boolean
        Get
            Return m_AudioTrack
        End Get
    End Property

    Public ReadOnly Property bPreEmphasis() As Boolean
        Get
            Return m_PreEmphasis
        End Get
    End Property

    Public ReadOnly Property bTrackIndicesCount() As Integer
        Get
            Return m_IndexPoints
        End Get
    End Property

    Public ReadOnly Property bTrackIndices() As List(Of BlockCueSheetTrackIndex)
        Get
            Return m_TrackIndices
        End Get
    End Property
End Class
