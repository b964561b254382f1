''' <summary>
''' Reads an AES chunk's fixed 24-character payload from the shared reader into one string; a failed
''' read marks the chunk invalid instead of throwing.
''' </summary>
Public Class AIFChunk_AESD
    Inherits AIFChunkHeader

    ' Audio Interchange File Format (AIFF)„1.3	as of 28.08.1990

    Private Const DATA_LENGTH As Integer = 24

    ''' <summary>
    ''' Stays Nothing when the read fails.
    ''' </summary>
    Private m_AESChannelStatusData As String

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        Try
            m_AESChannelStatusData = New String(r.ReadChars(DATA_LENGTH))
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property AESChannelStatusData() As String
        Get
            Return m_AESChannelStatusData
        End Get
    End Property

End Class
