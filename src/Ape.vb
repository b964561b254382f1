''' <summary>
''' Locates and parses an APE tag, either with its header at a given position or with its footer
''' ending a given number of bytes before the end of the file. ReadTag checks the 8-character
''' preamble, ExtractHeaderData reads the rest of that 32-byte block, and ReadItems then builds
''' TAGApeItem entries within the tag's byte range. Together they fill the inherited validity,
''' offset, length and type fields. Each item keeps only the file path and its value's position and
''' size, so Value rereads the file on demand.
''' </summary>
Public Class TagApe
    Inherits GenericTag

    ''' <summary>
    ''' When appended is True, offset is the number of bytes between the tag's end and the file's
    ''' end; otherwise it is the header's absolute position.
    ''' </summary>
    Sub New(ByVal file As String, ByVal offset As Long, ByVal appended As Boolean)
        Call ReadTag(file, offset, appended)
    End Sub

#Region "Private functions"

    Private Sub ReadTag(ByVal file As String, ByVal offset As Long, ByVal appended As Boolean)

        Dim fs As New System.IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim r As New BinaryReaderEx(fs, System.Text.Encoding.Default, False)

        Try
            Dim ascii As New System.Text.ASCIIEncoding

            m_tag_name = TAG_NAME

            Dim i As Integer
            If appended Then
                ' Appended Tag
                ' Location
                r.BaseStream.Seek(((0 - offset) - HEADER_SIZE), IO.SeekOrigin.End)

                ' Look for preamble value
                If (New String(ascii.GetChars(r.ReadBytes(PREAMBLE_MANDATORY.Length))) = New String(PREAMBLE_MANDATORY)) Then
                    ' Header found... proceed
                    Call ExtractHeaderData(r)

                    ' Reading Items
                    ' Location
                    Dim itemsStart As Long = r.BaseStream.Length - offset - m_TagSize
                    ' Worked example: a file of length 10000 with offset 128 and size 500 puts the
                    ' footer at 9840 and the items from 9372 up to 9840, because the size counts
                    ' the items plus the 32-byte footer but not the header.
                    Dim itemsEnd As Long = r.BaseStream.Length - offset - HEADER_SIZE

                    ' A negative start means the size field claims more bytes than precede the
                    ' footer, so the tag is rejected.
                    If itemsStart >= 0 Then
                        r.BaseStream.Seek(itemsStart, IO.SeekOrigin.Begin)

                        ' Reading

                        Call ReadItems(r, itemsEnd)

                        ' There may or may not be a 32 bytes footer
                        ' The tag length is the whole bytes we need to read AKA: 
                        ' size of big footer tag

                        If m_FlagTagContainsHeader Then
                            ' With the header flag set, a 32-byte header precedes the items, so in
                            ' the example above the length is 532 and the offset becomes 9340, the
                            ' header's first byte.
                            m_tag_length = m_TagSize + HEADER_SIZE
                        Else
                            ' Without a header the tag starts at the first item byte, which is
                            ' 9372 in the example.
                            m_tag_length = m_TagSize
                        End If

                        ' find the tag offset (end)

                        m_tag_offset = r.BaseStream.Length - offset - m_tag_length

                        ' Comfirmation
                        m_IsValid = True
                    Else
                        m_IsValid = False
                    End If
                Else
                    m_IsValid = False
                End If

            Else
                ' Not appended 
                ' Location
                r.BaseStream.Seek(offset, IO.SeekOrigin.Begin)

                ' Look for preamble value
                If (New String(ascii.GetChars(r.ReadBytes(PREAMBLE_MANDATORY.Length))) = New String(PREAMBLE_MANDATORY)) Then
                    ' Header found... proceed
                    Call ExtractHeaderData(r)

                    ' Reading

                    Call ReadItems(r, Math.Min(offset + HEADER_SIZE + CLng(m_TagSize), r.BaseStream.Length))

                    ' find the tag offset  (start)

                    m_tag_offset = offset

                    ' don't count the possible footer

                    m_tag_length = HEADER_SIZE + m_TagSize

                    ' Comfirmation
                    m_IsValid = True
                Else
                    ' Reached when the 8 bytes at offset are not the preamble; on a match, item
                    ' reading is capped at offset + 32 + size, clamped to the file length.
                    m_IsValid = False
                End If

            End If
        Finally
            ' A failed seek or read still closes the file.
            r.Close()
            fs.Close()
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Stops at the header's item count, or when an item's two 4-byte leading fields would not fit
    ''' before itemsEnd, or after an item whose value runs past itemsEnd, which is then dropped.
    ''' </summary>
    Private Sub ReadItems(ByVal r As BinaryReaderEx, ByVal itemsEnd As Long)
        Dim i As Integer
        For i = 0 To m_ItemCount - 1
            If r.BaseStream.Position + 8 > itemsEnd Then Exit For
            Dim item As New TAGApeItem(r, m_tag_type)
            If r.BaseStream.Position > itemsEnd Then Exit For
            m_tag_items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Needs the reader just past the preamble: it reads version, size, item count and flags as
    ''' UInt32 values, skips 8 reserved bytes, and ends on the byte after the 32-byte block. Callers
    ''' ignore the returned bit-29 flag.
    ''' </summary>
    Private Function ExtractHeaderData(ByVal r As BinaryReaderEx) As Boolean
        m_VersionNumber = r.ReadUInt32()
        m_TagSize = r.ReadUInt32()
        m_ItemCount = r.ReadUInt32()

        ' flags
        Dim tagFlags As UInt32 = r.ReadUInt32()

        ' 8 bytes (reserved, should be set to 0)
        r.BaseStream.Seek(8, IO.SeekOrigin.Current)

        If m_VersionNumber = APE_v1 Then
            m_tag_type = _tag_type.ape_v10
        End If

        If m_VersionNumber = APE_v2 Then
            m_tag_type = _tag_type.ape_v20
        End If

        ' Bit 31 set means a header is present, while bit 30 has the inverse sense: clear means a
        ' footer is present.
        m_FlagTagContainsHeader = ((tagFlags >> 31) And &H1) = 1
        m_FlagTagContainsFooter = ((tagFlags >> 30) And &H1) = 0

        Dim header As Boolean = ((tagFlags >> 29) And &H1) <> 0

        m_FlagTagIsReadonly = (tagFlags And &H1) <> 0

        Return header

    End Function

#End Region

#Region "Public properties"
    Public ReadOnly Property Version() As String
        Get
            Select Case m_VersionNumber
                Case APE_v1
                    Return "1.0"
                Case APE_v2
                    Return "2.0"
                Case Else
                    Return m_VersionNumber
            End Select
        End Get
    End Property

    Public ReadOnly Property FlagIsReadOnly() As Boolean
        Get
            Return m_FlagTagIsReadonly
        End Get
    End Property

    Public ReadOnly Property FlagTagContainsHeader() As Boolean
        Get
            Return m_FlagTagContainsHeader
        End Get
    End Property

    Public ReadOnly Property FlagTagContainsFooter() As Boolean
        Get
            Return m_FlagTagContainsFooter
        End Get
    End Property

    Public ReadOnly Property TagItems() As List(Of TAGApeItem)
        Get
            Return m_tag_items
        End Get
    End Property

#End Region

#Region "Variables"

    Private Const TAG_NAME As String = "APE Tag"

    Private Const APE_v1 As UShort = 1000
    Private Const APE_v2 As UShort = 2000
    ''' <summary>
    ''' 32 bytes = 8-byte preamble + four 4-byte fields + 8 reserved bytes, the same for header and
    ''' footer.
    ''' </summary>
    Private Const HEADER_SIZE As Integer = 32

    Private PREAMBLE_MANDATORY() As Char = "APETAGEX".ToCharArray

    Private m_VersionNumber As UInt32 = 0
    Private m_TagSize As UInt32 = 0
    Private m_ItemCount As UInt32 = 0

    Private m_FlagTagContainsHeader As Boolean
    Private m_FlagTagContainsFooter As Boolean
    Private m_FlagTagIsReadonly As Boolean

    Private m_tag_items As New List(Of TAGApeItem)

#End Region

End Class

Public Class TAGApeItem
    Inherits GenericTagItem

#Region "Cover Art structure"
    ''' <summary>
    ''' For ape_v10 the stored size is one less than the field's, and the spare byte is skipped
    ''' after the value, so a size of 6 gives 5 value bytes yet still advances the reader 6 bytes to
    ''' the next item.
    ''' </summary>
    Sub New(ByRef r As BinaryReaderEx, ByVal tag_type As _tag_type)

        ' Read the Item Value Size
        m_ItemValueSize = r.ReadUInt32
        m_ItemFlags = r.ReadUInt32

        m_FlagItemIsReadonly = (m_ItemFlags And &H1) <> 0
        ' Bits 1 and 2 give the type as 0 UTF8, 1 BINARY, 2 EXTERNAL or 3 DIGIT in
        ' _tag_field_type.
        m_value_data_type = (m_ItemFlags >> 1) And &H3

        ' Read key name

        m_key = r.ReadCharsUntilSeparator(Chr(0))

        ' Remove Null Separator
        If tag_type = _tag_type.ape_v10 AndAlso m_ItemValueSize > 0 Then
            m_ItemValueSize -= 1
        End If

        ' Extract the data
        ' Retreive its offset
        m_File = CType(r.BaseStream, IO.FileStream).Name

        ' The path and this position are all Value needs later; the cast above fails unless the
        ' reader's stream is a FileStream.
        m_ValueOffset = r.BaseStream.Position

        ' Seek 
        r.BaseStream.Seek(m_ItemValueSize, IO.SeekOrigin.Current)

        ' Remove Null Separator
        If tag_type = _tag_type.ape_v10 Then
            r.BaseStream.Seek(1, IO.SeekOrigin.Current)
        End If
    End Sub

    ''' <summary>
    ''' Splits a cover field into a UTF-8 description ending in a null byte and the picture bytes
    ''' after it. For example, a 1000-byte field named "cover.jpg" (9 bytes) returns 1000 - 9 - 1 =
    ''' 990 bytes, and Math.Max keeps the count from going negative.
    ''' </summary>
    Private Function ExtractCoverArt(ByVal r As BinaryReaderEx, ByVal FieldSize As Long) As Byte()
        ' Reading the preamble
        m_CoverPreamble = New String(System.Text.Encoding.UTF8.GetChars(r.ReadBytesUntilSeparator({0})))

        m_Extended = m_CoverPreamble

        ' Returning Data: the field holds the name (in UTF-8 bytes), its null separator and the picture
        Return r.ReadBytes(Math.Max(0L, FieldSize - System.Text.Encoding.UTF8.GetByteCount(m_CoverPreamble) - 1))

    End Function

#End Region

#Region " Public properties "

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return m_FlagItemIsReadonly
        End Get
    End Property

    Public ReadOnly Property GetCoverPreamble() As String
        Get
            Return m_CoverPreamble.Trim
        End Get
    End Property

    ''' <summary>
    ''' Reopens the file on every call and reads from the recorded position. Keys equal to "Cover
    ''' Art (front)", or containing "cover" in any case such as "COVER ART (BACK)", lose their
    ''' description prefix and set GetCoverPreamble as a side effect.
    ''' </summary>
    Public ReadOnly Property Value() As Byte()
        Get
            Dim r As New BinaryReaderEx(New IO.FileStream(m_File, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), System.Text.Encoding.Unicode, False)
            Dim data() As Byte

            r.BaseStream.Seek(m_ValueOffset, IO.SeekOrigin.Begin)

            If m_key = KEY_COVER_FRONT Or m_key.ToLower Like "*cover*" Then
                data = ExtractCoverArt(r, m_ItemValueSize)
            Else
                data = r.ReadBytes(m_ItemValueSize)
            End If


            r.BaseStream.Close()
            r.Close()
            GC.Collect()

            Return data
        End Get
    End Property

    Public ReadOnly Property ValueToString() As String
        Get
            Select Case m_value_data_type
                Case _tag_field_type.BINARY
                    Return "<BINARY> (%s bytes)".Replace("%s", m_ItemValueSize)
                Case Else
                    Return New System.Text.UTF8Encoding().GetString(Me.Value).Replace(Chr(0), "").Trim()
            End Select
        End Get
    End Property

#End Region

#Region "Variables"

    Private m_CoverPreamble As String = ""

    Private KEY_COVER_FRONT As String = "Cover Art (front)"

    Private m_ItemValueSize As UInt32
    Private m_ItemFlags As UInt32

    Private m_FlagItemIsReadonly As Boolean

    ' Used to store value internally

    Private m_File As String
    Private m_ValueOffset As Long

#End Region


End Class
