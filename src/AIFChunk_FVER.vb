''' <summary>
''' Reads a format-version chunk holding one 32-bit timestamp and exposes it both raw and as a
''' DateTime.
''' </summary>
Public Class AIFChunk_FVER
    Inherits AIFChunkHeader

    ' Audio Interchange File Format (AIFF)„1.3	as of 28.08.1990

    Private m_TimeStamp As UInt32

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        Try
            m_TimeStamp = r.ReadUInt32
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property TimeStamp() As UInt32
        Get
            Return m_TimeStamp
        End Get
    End Property

    Public ReadOnly Property TimeStampToDate() As Date
        Get
            Dim d As New DateTime(1904, 1, 1)
            ' The timestamp counts seconds from the DateTime built above, so a value of 86400
            ' lands exactly one day later.
            Return d.AddSeconds(m_TimeStamp)
        End Get
    End Property
End Class
