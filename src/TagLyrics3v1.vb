Public Class TagLyrics3v1
    Inherits GenericTag

    ' Last Change: 18.04.2010

    Private ReadOnly LYRICS_HEADER() As Char = {"L"c, "Y"c, "R"c, "I"c, "C"c, "S"c, "B"c, "E"c, "G"c, "I"c, "N"c}
    Private ReadOnly LYRICS_FOOTER() As Char = {"L"c, "Y"c, "R"c, "I"c, "C"c, "S"c, "E"c, "N"c, "D"c}

    Private Const TAG_NAME As String = "Lyrics3"
    Private Const TAG_VERSION As String = "1.00"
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
                r.BaseStream.Seek(-5100, IO.SeekOrigin.Current)
                ' Body starts always with its header (no leading field header at first)
                ' Body
                m_tag_offset = r.BaseStream.Position
                If New String(System.Text.Encoding.Default.GetChars(r.ReadBytes(LYRICS_HEADER.Length))) = New String(LYRICS_HEADER) Then
                    m_Fields.Add(New TagLyrics3Field("LYRICS", r.ReadBytes(4096), _tag_field_type.UTF8))
                End If
                m_tag_type = _tag_type.lyrics3_v10
                m_tag_name = TAG_NAME
                m_tag_length = 5100 'body length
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
