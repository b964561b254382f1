Public Class AIFChunk_COMT
    Inherits AIFChunkHeader

    ' Audio Interchange File Format (AIFF)„1.3	as of 28.08.1990

    Private m_CommentsCount As UInt16
    Private m_Comments As New List(Of AIFComment)
    Private r As BinaryReaderEx

    Public Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        Try
            m_CommentsCount = r.ReadUInt16
            For i As Integer = 0 To m_CommentsCount - 1
                m_Comments.Add(New AIFComment(r))
            Next
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property CommentsCount() As UInt16
        Get
            Return m_CommentsCount
        End Get
    End Property

    Public ReadOnly Property Comments() As List(Of AIFComment)
        Get
            Return m_Comments
        End Get
    End Property
End Class

Public Class AIFComment
    Private m_TimeStamp As UInt32 'Comment creation time
    Private m_MarkerID As UInt16 'Marker ID
    Private m_TextLength As UInt16 'Comment lenght in characters
    Private m_Text As String 'Comment itself

    Public Sub New(ByRef r As BinaryReaderEx)
        m_TimeStamp = r.ReadUInt32
        m_MarkerID = r.ReadUInt16
        m_TextLength = r.ReadUInt16
        m_Text = New String(r.ReadChars(m_TextLength))
        ' There is an attempt to make file size and chunk size even by padding one byte at the of the chunk.
        ' This byte is not include in sample size.
        If m_TextLength Mod 2 > 0 Then
            r.BaseStream.Seek(1, IO.SeekOrigin.Current)
        End If
        ' One of my AIF files has length of 5 bytes but only 4 bytes of data. I have never seen anything like this before.
        ' This is supposed to fix this issue.
        If r.ReadAhead(1).GetValue(0) = 0 Then
            r.BaseStream.Seek(1, IO.SeekOrigin.Current)
        End If
    End Sub

    Public ReadOnly Property MarkerID() As UInt16
        Get
            Return m_MarkerID
        End Get
    End Property

    Public ReadOnly Property TimeStamp() As UInt32
        Get
            Return m_TimeStamp
        End Get
    End Property

    Public ReadOnly Property TimeStampToDate() As Date
        Get
            Dim d As New DateTime(1904, 1, 1)
            Return d.AddSeconds(m_TimeStamp)
        End Get
    End Property

    Public ReadOnly Property TextLength() As UInt16
        Get
            Return m_TextLength
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return m_Text
        End Get
    End Property

End Class
