' Wraps a Vorbis comment read from a FLAC metadata block, taking the block's validity from the
' parsed tag.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System

Public Class BlockVorbisComment
    Inherits FLACBlockHeader

    Private m_VorbisComment As New TagVorbisComment


    Sub New(ByVal BlockHeader As FLACBlockHeader, ByRef bytes() As Byte)
        MyBase.New(BlockHeader)
        ReadBlock(bytes)
    End Sub


    Private Sub ReadBlock(ByVal bytes() As Byte)
        Try
            ' Offset + 4 is passed as the tag's position, just past the 4-byte block header;
            ' parsing of bytes starts at index 0.
            m_VorbisComment = New TagVorbisComment(Offset + 4, bytes, 0)
            m_IsValid = m_VorbisComment.IsValid
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property bVorbisComment() As TagVorbisComment
        Get
            Return m_VorbisComment
        End Get
    End Property

End Class
