' Parses a FLAC CUESHEET metadata block from a byte array: fixed fields, then a count-prefixed
' list of tracks, each of which reads its own indices from the same reader. The reads follow the
' byte layout in order, so each track constructor must consume exactly its own bytes for the next
' track to start in the right place.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text


Public Class BlockCueSheet
    Inherits FLACBlockHeader

    Private m_CatalogNumber() As Char
    Private m_LeadInSamples As ULong
    Private m_IsCD As Boolean
    Private m_TrackCount As Integer
    Private m_Tracks As New List(Of BlockCueSheetTrack)

    Private r As BinaryReaderEx


    Sub New(ByVal BlockHeader As FLACBlockHeader, ByRef bytes() As Byte)
        MyBase.New(BlockHeader)
        ReadBlock(New BinaryReaderEx(New MemoryStream(bytes), System.Text.Encoding.Default, True))
    End Sub


    Private Sub ReadBlock(ByVal r As BinaryReaderEx)
        Try
            m_CatalogNumber = r.ReadChars(128)
            m_LeadInSamples = r.ReadUInt64
            ' Only bit 7 of this flag byte is used; it marks a compact-disc cue sheet.
            m_IsCD = (r.ReadByte() And &H80) <> 0
            r.BaseStream.Seek(258, SeekOrigin.Current) ' 258 reserved empty bytes
            m_TrackCount = r.ReadByte

            ' A failure inside any track or index propagates here and marks the whole block
            ' invalid.
            For i As Integer = 1 To m_TrackCount
                m_Tracks.Add(New BlockCueSheetTrack(r))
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

    Public ReadOnly Property bCatalogNumber() As String
        Get
            Return RemoveNullChars(m_CatalogNumber)
        End Get
    End Property

    Public ReadOnly Property bLeadInSamples() As String
        Get
            ' The ULong is converted implicitly to a String on return.
            Return m_LeadInSamples
        End Get
    End Property

    Public ReadOnly Property bIsCD() As Boolean
        Get
            Return m_IsCD
        End Get
    End Property

    Public ReadOnly Property bTrackCount() As Integer
        Get
            Return m_TrackCount
        End Get
    End Property

    Public ReadOnly Property bTracks() As List(Of BlockCueSheetTrack)
        Get
            Return m_Tracks
        End Get
    End Property
End Class
