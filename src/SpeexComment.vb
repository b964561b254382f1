' Parses a comment header held in a byte array by handing an in-memory reader over those bytes to
' TagVorbisComment, and records whether that parse succeeded. The reader is closed once parsing
' ends, so the object keeps only the parsed comment.
Imports System.IO

''' <summary>
''' Represents an OGG comment header
''' </summary>
''' <remarks></remarks>
Public Class SpeexComment : Inherits GenericHeader

#Region " Members (private) "

    Private m_VorbisComment As New TagVorbisComment
    Private r As BinaryReaderEx

#End Region


#Region " Methods (public) "

    ''' <summary>
    ''' default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        MyBase.New()

    End Sub

    Public Sub New(ByVal offset As Long, ByVal bytes() As Byte)

        MyBase.New(offset, bytes.Length, 0)

        r = New BinaryReaderEx(New IO.MemoryStream(bytes), System.Text.Encoding.Default, False)

        ReadHeader(r)

    End Sub


#End Region


#Region " Methods (private) "

    Private Sub ReadHeader(ByVal r As BinaryReaderEx)

        Try

            r.BaseStream.Seek(0, SeekOrigin.Begin)

            ' Passes the header's file offset while reading from position 0 of the in-memory
            ' bytes.
            m_VorbisComment = New TagVorbisComment(Me.m_offset, r, 0)

            m_IsValid = True

        Catch ex As Exception

            ' Any exception marks the header invalid and leaves in place the empty comment from
            ' the field initializer.
            m_IsValid = False

        Finally

            r.BaseStream.Close()
            r.Close()
            System.GC.Collect()

        End Try

    End Sub


#End Region

#Region " Properties (public) "


    Public ReadOnly Property cTagVorbisComment() As TagVorbisComment
        Get
            Return m_VorbisComment
        End Get
    End Property

#End Region

End Class 'end class SpeexComment
