''' <summary>
''' Reads an application chunk: a 4-character signature, then the rest of the chunk as raw bytes,
''' capped at what is left in the stream; a failed read marks the chunk invalid.
''' </summary>
Public Class AIFChunk_APPL
    Inherits AIFChunkHeader

    ' Audio Interchange File Format (AIFF)„1.3	as of 28.08.1990

    Private Const SIG_LENGTH As Integer = 4

    Private m_applicationSignature As String
    Private m_data() As Byte

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        Try
            m_applicationSignature = New String(r.ReadChars(SIG_LENGTH))
            ' Working in Long keeps ChunkSize minus 4 from overflowing; ChunkSize 100 with 50
            ' bytes left reads 50, not 96, and a ChunkSize below 4 gives a negative count that
            ' throws.
            m_data = r.ReadBytes(CInt(Math.Min(CLng(ChunkSize) - SIG_LENGTH, r.BaseStream.Length - r.BaseStream.Position)))
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property ApplicationSignature() As String
        Get
            Return m_applicationSignature
        End Get
    End Property

    Public ReadOnly Property Data() As Byte()
        Get
            Return m_data
        End Get
    End Property
End Class
