''' <summary>
''' Reads one codec entry: a type word, then three length-prefixed fields holding a name, a
''' description and a raw information block. IsValid records whether every read succeeded. The name
''' and description are kept as read, and NUL characters are stripped only when their properties are
''' read.
''' </summary>
Public Class ASFCodecEntry

    Private m_IsValid As Boolean

    Private m_Type As UInt16
    Private m_CodecNameLength As UInt16
    Private m_CodecName As String
    Private m_CodecDescriptionLength As UInt16
    Private m_CodecDescription As String
    Private m_CodecInformationLength As UInt16
    Private m_CodecInformation As Byte()


    Public Sub New(ByRef r As BinaryReaderEx)
        ReadCodecEntry(r)
    End Sub

    Private Sub ReadCodecEntry(ByRef r As BinaryReaderEx)
        Try
            m_Type = r.ReadUInt16
            m_CodecNameLength = r.ReadUInt16
            ' The length is passed to ReadChars as a count of characters rather than bytes. The
            ' same applies to the description below.
            m_CodecName = New String(r.ReadChars(CInt(m_CodecNameLength)))
            m_CodecDescriptionLength = r.ReadUInt16
            m_CodecDescription = New String(r.ReadChars(CInt(m_CodecDescriptionLength)))
            m_CodecInformationLength = r.ReadUInt16
            m_CodecInformation = r.ReadBytes(CInt(m_CodecInformationLength))

            ' This line is reached only if every read succeeded. If a read throws, fields read
            ' before the failure keep their values and the rest stay at their defaults.
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Private Function TrimString(ByVal s As String) As String
        ' Removes every NUL character, not only trailing ones. For example, "AB\0\0" becomes "AB".
        Return s.Replace(Chr(0), "")
    End Function


    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_IsValid
        End Get
    End Property

    Public ReadOnly Property Type() As ASF_Codec_Type
        Get
            ' The stored word is returned as ASF_Codec_Type on each read.
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property CodecName() As String
        Get
            Return TrimString(m_CodecName)
        End Get
    End Property

    Public ReadOnly Property CodecDescription() As String
        Get
            Return TrimString(m_CodecDescription)
        End Get
    End Property

    Public ReadOnly Property CodecInformation() As Byte()
        Get
            Return m_CodecInformation
        End Get
    End Property

    Public ReadOnly Property CodecNameLength() As UInt16
        Get
            Return m_CodecNameLength
        End Get
    End Property

    Public ReadOnly Property CodecDescriptionLength() As UInt16
        Get
            Return m_CodecDescriptionLength
        End Get
    End Property

    Public ReadOnly Property CodecInformationLength() As UInt16
        Get
            Return m_CodecInformationLength
        End Get
    End Property

End Class
