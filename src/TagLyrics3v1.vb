''' <summary>
''' Finds a Lyrics3 v1.00 tag whose end marker sits offset bytes before the end of the file and
''' stores its lyrics as one field. It checks for the 9-character end marker, then searches the
''' bytes before it for the last begin marker. The inherited offset, length, type and name are set
''' only when both markers are found.
''' </summary>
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
            ' Places the reader on the first byte of the 9-character end marker.
            r.BaseStream.Seek(-(offset + 9), IO.SeekOrigin.End)
            If New String(System.Text.Encoding.Default.GetChars(r.ReadBytes(LYRICS_FOOTER.Length))) = New String(LYRICS_FOOTER) Then
                ' The lyrics run up to 5100 bytes, so the header is the last one in the bytes before
                ' the footer.
                Dim footer_offset As Long = r.BaseStream.Position - LYRICS_FOOTER.Length
                r.BaseStream.Seek(Math.Max(0, footer_offset - 5100 - LYRICS_HEADER.Length), IO.SeekOrigin.Begin)
                ' Example: with the end marker at 9991, reading starts at 9991 - 5100 - 11 = 4880
                ' and takes 5111 bytes; a begin marker at index 4000 puts the tag at 8880,
                ' counting each byte read as one decoded char.
                Dim before As String = System.Text.Encoding.Default.GetString(r.ReadBytes(CInt(footer_offset - r.BaseStream.Position)))
                Dim header_index As Integer = before.LastIndexOf(New String(LYRICS_HEADER), StringComparison.Ordinal)
                If header_index >= 0 Then
                    ' Body starts always with its header (no leading field header at first)
                    ' Body
                    m_tag_offset = footer_offset - before.Length + header_index
                    r.BaseStream.Seek(m_tag_offset + LYRICS_HEADER.Length, IO.SeekOrigin.Begin)
                    ' Everything between the begin and end markers becomes the single LYRICS
                    ' field; in the example that is bytes 8891 to 9991, 1100 bytes.
                    m_Fields.Add(New TagLyrics3Field("LYRICS", r.ReadBytes(CInt(footer_offset - r.BaseStream.Position)), _tag_field_type.UTF8))
                    m_tag_type = _tag_type.lyrics3_v10
                    m_tag_name = TAG_NAME
                    ' In the example, 9991 + 9 - 8880 = 1120 bytes.
                    m_tag_length = footer_offset + LYRICS_FOOTER.Length - m_tag_offset 'header, body and footer
                    m_IsValid = True
                End If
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
