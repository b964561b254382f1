''' <summary>
''' Reads a Lyrics3 v2.00 tag whose end marker sits offset bytes before the end of the file. Six
''' size digits just before the end marker give the body length, which leads back to the begin
''' marker. The body is parsed as fields, each a 3-character key, a 5-digit length and that many
''' bytes, stored in TagLyrics3Field objects that keep the raw bytes.
''' </summary>
Public Class TagLyrics3v2
    Inherits GenericTag

    ' Last Change: 18.04.2010

    Private ReadOnly LYRICS_HEADER() As Char = {"L"c, "Y"c, "R"c, "I"c, "C"c, "S"c, "B"c, "E"c, "G"c, "I"c, "N"c}
    Private ReadOnly LYRICS_FOOTER() As Char = {"L"c, "Y"c, "R"c, "I"c, "C"c, "S"c, "2"c, "0"c, "0"c}

    Private Const TAG_NAME As String = "Lyrics3"
    Private Const TAG_VERSION As String = "2.00"
    Private m_TagSize As Integer
    Private m_Fields As New List(Of TagLyrics3Field)

    Public Sub New(ByVal file As String, ByVal offset As Long)
        ' Header is preceded by APE2 tag footer
        ReadTag(file, offset)
    End Sub

    Private Sub ReadTag(ByVal file As String, ByVal offset As Long)
        Dim fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim r As New BinaryReaderEx(fs, System.Text.Encoding.Default, False)

        Try
            r.BaseStream.Seek(-(offset + 9), IO.SeekOrigin.End)
            If New String(System.Text.Encoding.Default.GetChars(r.ReadBytes(LYRICS_FOOTER.Length))) = New String(LYRICS_FOOTER) Then
                r.BaseStream.Seek(-(offset + 9 + 6), IO.SeekOrigin.End)
                ' Size
                m_TagSize = CType(New String(r.ReadChars(6)), Integer)
                ' Example: file length 1000 and offset 128 put the end marker at 863 and the size
                ' at 857 to 862; a size of 100 moves back 106 to 757, the tag offset.
                r.BaseStream.Seek(-(m_TagSize + 6), IO.SeekOrigin.Current)
                ' Body starts always with its header (no leading field header at first)
                ' Body
                m_tag_offset = r.BaseStream.Position
                If New String(System.Text.Encoding.Default.GetChars(r.ReadBytes(LYRICS_HEADER.Length))) = New String(LYRICS_HEADER) Then
                    ' Fields
                    Do
                        Dim key As String = New String(r.ReadChars(3))
                        m_Fields.Add(New TagLyrics3Field(key, r.ReadBytes(CType(New String(r.ReadChars(5)), Integer)), _tag_field_type.UTF8))
                    Loop While r.BaseStream.Position < m_tag_offset + m_TagSize
                End If
                ' These are set even when the begin marker does not match, which leaves the field
                ' list empty.
                m_tag_type = _tag_type.lyrics3_v20
                m_tag_name = TAG_NAME
                m_tag_length = m_TagSize + 6 + 9 'size, preamble + body + footer
                m_IsValid = True
            End If
        Catch ex As Exception
            m_IsValid = False
        Finally
            fs.Close()
        End Try
    End Sub

    Public ReadOnly Property Version() As String
        Get
            Return TAG_VERSION
        End Get
    End Property

    Public ReadOnly Property Fields() As List(Of TagLyrics3Field)
        Get
            Return m_Fields
        End Get
    End Property
End Class

''' <summary>
''' Class for single Lyrics3v2.00 fields 
''' </summary>
''' <remarks></remarks>
Public Class TagLyrics3Field
    Inherits GenericTagItem

    Private m_value() As Byte

    ''' <summary>
    ''' The field length counts only the value bytes, not the key.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal raw As Byte(), ByVal type As _tag_field_type)
        m_key = key
        m_value = raw
        m_key_length = key.Length
        m_value_length = raw.Length
        m_field_length = m_value_length
        m_value_data_type = type
    End Sub

    Public ReadOnly Property Value() As Byte()
        Get
            Return m_value
        End Get
    End Property

    Public ReadOnly Property ValueToString() As String
        Get
            Select Case m_value_data_type
                Case _tag_field_type.DIGIT
                    ' A DIGIT field gives only the numeric value of its first byte; an empty value
                    ' array throws here.
                    Return m_value(0).ToString
                Case _tag_field_type.UTF8
                    ' Text is decoded with the system default encoding, then null characters are
                    ' removed and surrounding white space is trimmed.
                    Return System.Text.Encoding.Default.GetString(m_value).Replace(vbNullChar, "").Trim
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
End Class
