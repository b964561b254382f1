Public Class TagVorbisComment
    Inherits GenericTag

    ' Last Change: 10.06.2011

    ' M4A
    ' The HandBrake Team
    ' ©too HandBrake 0.9.5 2011050700

    ' OGG vorbis
    ' Xiph.Org libVorbis I 20090709 (Schaufelradgeraeumseltrompete)

    Private Const TAG_NAME As String = "Vorbis Comment"
    Private m_vendor_length As UInt32
    Private m_vendor_name As String
    Private m_user_comment_list_length As UInt32
    Private m_tag_items As New List(Of TAGVorbisItem)
    Private r As BinaryReaderEx

    Public Sub New()
        ' Just here to be visible by the map
    End Sub

    Public Sub New(ByVal offset As Long, ByVal r As BinaryReaderEx, ByVal internal_offset As Long)
        MyBase.New(offset, _tag_type.vorbis_comment)
        ReadTag(offset, r, internal_offset)
    End Sub

    Public Sub New(ByVal offset As Long, ByVal raw() As Byte, ByVal internal_offset As Long)
        MyBase.New(offset, raw.Length, _tag_type.vorbis_comment)
        Me.r = New BinaryReaderEx(New IO.MemoryStream(raw), System.Text.Encoding.Default, False)
        ReadTag(offset, Me.r, internal_offset)
    End Sub

    Private Sub ReadTag(ByVal offset As Long, ByVal r As BinaryReaderEx, ByVal internal_offset As Long)
        Try
            m_tag_name = TAG_NAME
            ' METADATA_BLOCK_HEADER = 4bytes
            'comment<n> fields are usually UTF-8 encoded strings in the form KEY=VALUE… The key is not case sensitive and may consist of characters from [0x20..0x7D] except = (0x3D). The key can be found before the first occurrence of the ‘=’ separator (0x3D). The value is everything after the first ’=’ up to the end of the field.
            r.BaseStream.Seek(internal_offset, IO.SeekOrigin.Begin)
            m_vendor_length = r.ReadInt32
            m_vendor_name = New String(r.ReadChars(CInt(Math.Min(CLng(m_vendor_length), r.BaseStream.Length - r.BaseStream.Position))))
            m_user_comment_list_length = r.ReadInt32
            For i As Integer = 0 To m_user_comment_list_length - 1
                m_tag_items.Add(New TAGVorbisItem(r))
            Next
            ' When editing item sizes: -4 for the internal offset
            m_tag_length = r.BaseStream.Position - internal_offset
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
            Log(modLog._log_type.err, "Failed to read Vorbis Comment", ex.Message)
        End Try
    End Sub

    Public ReadOnly Property Vendor() As String
        Get
            Return m_vendor_name
        End Get
    End Property

    Public ReadOnly Property TagItems() As List(Of TAGVorbisItem)
        Get
            Return m_tag_items
        End Get
    End Property
End Class

''' <summary>
''' Class for single Vorbis Comment fields
''' </summary>
''' <remarks></remarks>
Public Class TAGVorbisItem
    Inherits GenericTagItem

    Private m_value() As Byte

    Public Sub New(ByRef r As BinaryReaderEx)
        m_field_length = r.ReadUInt32
        m_key = r.ReadCharsUntilSeparator("="c)
        m_key_length = m_key.Length
        m_value_length = m_field_length - m_key_length - 1
        m_value = r.ReadBytes(CInt(Math.Min(CLng(m_value_length), r.BaseStream.Length - r.BaseStream.Position)))
        If m_key.ToLower = "coverart" Or m_key.ToLower = "picture" Or m_key.ToLower Like "*cover*" Then
            m_value_data_type = _tag_field_type.BINARY
        Else
            m_value_data_type = _tag_field_type.UTF8
        End If
    End Sub

    Public ReadOnly Property Value() As Byte()
        Get
            Return m_value
        End Get
    End Property

    Public ReadOnly Property ValueToString() As String
        Get
            Select Case m_value_data_type
                Case _tag_field_type.BINARY
                    Return "<BINARY> (%s bytes)".Replace("%s", m_value_length)
                Case Else
                    Return New Text.UTF8Encoding().GetString(m_value).Replace(vbNullChar, "").Trim
            End Select
        End Get
    End Property

End Class
