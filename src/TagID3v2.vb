''' <summary>
''' Reads an ID3v2 tag from a file and exposes its version, header flags and parsed frames. The tag
''' is found either by a header at a given offset from the start or by a footer a given distance
''' before the end. The constructor checks the three-byte preamble, decodes the version and flags,
''' works out the body size and the first frame position, and skips any extended header. It then
''' hands the shared reader to ReadFrames, which builds TAGID3v2Frame objects until the body ends or
''' a frame fails. The stream and reader are fields so ReadFrames can use them, and the Finally
''' block closes both before the constructor returns.
''' </summary>
Public Class TagID3v2
    Inherits GenericTag

    'V2.2, V2.3, V2.4
    Private ID3_PREAMBLE_PREPENDED() As Char = {"I"c, "D"c, "3"c}
    'V2.4
    Private ID3_PREAMBLE_APPENDED() As Char = {"3"c, "D"c, "I"c}
    ''' <summary>
    ''' A header or footer is ten bytes: three preamble bytes, two version bytes, one flags byte and
    ''' four size bytes.
    ''' </summary>
    Private Const ID3_HEADER_SIZE As Integer = 10

	Private Const TAG_NAME As String = "ID3 Tag"

    Private ID3_Header() As Byte
    ''' <summary>
    ''' Whole tag length, the body plus ten bytes of header and ten more when a footer is flagged.
    ''' </summary>
    Private ID3_TotalTagSize As Long
    ''' <summary>
    ''' Body length taken from the size bytes, excluding the header and the footer.
    ''' </summary>
    Private ID3_Size As Long
    Private ID3_Version As _tag_type
    Private ID3_Version_Major As Byte
    Private ID3_Version_Minor As Byte

    Private ID3_Flag_Unsynchronisation As Boolean
    Private ID3_Flag_Compression As Boolean
    Private ID3_Flag_Extended_Header As Boolean
    Private ID3_Flag_Experimental As Boolean
    Private ID3_Flag_Footer As Boolean

    Private m_Frames As New List(Of TAGID3v2Frame)

    ''' <summary>
    ''' Absolute file position where the body starts, just after the header; ReadFrames also uses it
    ''' to find where the body ends.
    ''' </summary>
    Private first_frame_offset As Long

    Private f As System.IO.FileStream
    Private r As BinaryReaderEx

    Public Sub New(ByVal file As String, ByVal offset As Long, ByVal appended As Boolean)
        f = New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
		r = New BinaryReaderEx(f, System.Text.Encoding.Default, True)


        Try
            If appended = False Then
                r.BaseStream.Seek(offset, IO.SeekOrigin.Begin)
                ID3_Header = r.ReadBytes(ID3_HEADER_SIZE)
            Else
                ' Here offset counts the bytes between the end of the file and the end of the
                ' footer, so an offset of 0 reads the last ten bytes.
                r.BaseStream.Seek(-offset - ID3_HEADER_SIZE, IO.SeekOrigin.End)
                ID3_Header = r.ReadBytes(ID3_HEADER_SIZE)
            End If

            Dim prep() As Char
            prep = System.Text.ASCIIEncoding.ASCII.GetString(ID3_Header, 0, 3)

            ' "ID3" marks a header and "3DI" a footer; any other preamble leaves the tag invalid.
            If (New String(prep) = New String(ID3_PREAMBLE_PREPENDED)) Or _
               (New String(prep) = New String(ID3_PREAMBLE_APPENDED)) Then

                ID3_Version_Major = ID3_Header(3)
                ID3_Version_Minor = ID3_Header(4)
                ' Bit 7 of the flags byte means unsynchronisation in every version, while bits 6
                ' to 4 differ by version below.
                ID3_Flag_Unsynchronisation = (ID3_Header(5) And 128) >> 7

                If (ID3_Version_Major = 2) And (ID3_Version_Minor = 0) Then
                    ID3_Version = _tag_type.id3_v22
                    ' In v2.2 bit 6 means compression, whereas v2.3 and v2.4 use it for the
                    ' extended header; only v2.4 reads the footer bit 4.
                    ID3_Flag_Compression = (ID3_Header(5) And 64) >> 6
                ElseIf (ID3_Version_Major = 3) And (ID3_Version_Minor = 0) Then
                    ID3_Version = _tag_type.id3_v23
                    ID3_Flag_Extended_Header = (ID3_Header(5) And 64) >> 6
                    ID3_Flag_Experimental = (ID3_Header(5) And 32)
                ElseIf (ID3_Version_Major = 4) And (ID3_Version_Minor = 0) Then
                    ID3_Version = _tag_type.id3_v24
                    ID3_Flag_Extended_Header = (ID3_Header(5) And 64) >> 6
                    ID3_Flag_Experimental = (ID3_Header(5) And 32) >> 5
                    ID3_Flag_Footer = (ID3_Header(5) And 16) >> 4
                Else
                    ID3_Version = _tag_type.id3_unknown
                End If

                If ID3_Version <> _tag_type.id3_unknown Then
                    ' With size bytes 00 00 02 01 the body is 257 bytes, and with a footer flagged
                    ' the total becomes 277.
                    ID3_Size = CalculateSize(New Byte() {ID3_Header(6), ID3_Header(7), ID3_Header(8), ID3_Header(9)})
                    ID3_TotalTagSize = CalculateTotalTagSize(New Byte() {ID3_Header(6), ID3_Header(7), ID3_Header(8), ID3_Header(9)})

                    If (New String(prep) = New String(ID3_PREAMBLE_PREPENDED)) Then
                        first_frame_offset = offset + ID3_HEADER_SIZE
                    End If
                    If (New String(prep) = New String(ID3_PREAMBLE_APPENDED)) Then
                        ' For a footer the body ends where the footer starts, so a 1000-byte file
                        ' with offset 0 and a 257-byte body starts frames at 733.
                        first_frame_offset = r.BaseStream.Length - offset - ID3_HEADER_SIZE - ID3_Size
                    End If

                    Dim ext_header_size As UInteger
                    If ID3_Flag_Extended_Header = True Then
                        ' The extended header comes first where the frames would start.
                        r.BaseStream.Seek(first_frame_offset, IO.SeekOrigin.Begin)
                        ext_header_size = CalculateSize(New Byte() {r.ReadByte, r.ReadByte, r.ReadByte, r.ReadByte})
                        ' v2.4 counts the four size bytes in that size, v2.3 leaves them out.
                        If ID3_Version_Major = 3 Then ext_header_size += 4UI
                        ' Skips the rest of the extended header.
                        r.BaseStream.Seek(ext_header_size - 4, IO.SeekOrigin.Current)
                    End If

                    ' The frames follow the extended header.
                    If ReadFrames(file, first_frame_offset + ext_header_size, ID3_Version_Major) = False Then
                        Exit Sub
                    End If
                End If

                ' An unknown version reads no frames and gives no tag.
                m_IsValid = (ID3_Version <> _tag_type.id3_unknown)
                m_tag_length = ID3_TotalTagSize
                ' The tag is reported as starting at its header, ten bytes before the first frame
                ' position.
                m_tag_offset = first_frame_offset - ID3_HEADER_SIZE
                m_tag_name = TAG_NAME
                m_tag_type = ID3_Version
                r.Close()
                f.Close()
            Else
                r.Close()
                f.Close()
            End If
        Finally
            ' An exception on the way, as for a short file, still closes the file.
            r.Close()
            f.Close()
        End Try
    End Sub

    Private Function ReadFrames(ByVal file As String, ByVal offset As Long, ByVal version_byte As Byte) As Boolean
        ' The loop ends when the reader reaches first_frame_offset + ID3_Size or when a frame
        ' reports itself invalid, and that frame is not kept; each frame reads from where the
        ' shared reader was left.
        r.BaseStream.Seek(offset, IO.SeekOrigin.Begin)

        Dim frame As TAGID3v2Frame

        Do
            frame = New TAGID3v2Frame(r, version_byte, ID3_Flag_Unsynchronisation)
            If frame.IsValid = True Then
                m_Frames.Add(frame)
            End If
        Loop Until (r.BaseStream.Position >= first_frame_offset + ID3_Size) Or (frame.IsValid = False)

        Return True
    End Function

    ''' <summary>
    ''' Drops each zero byte whose preceding input byte is FF, and always keeps the first and last
    ''' bytes, so FF 00 E0 05 becomes FF E0 05.
    ''' </summary>
    Public Shared Function RemoveUnSync(ByRef raw() As Byte) As Byte()
        Dim arr As New ArrayList

        If raw.Length > 0 Then
            arr.Add(raw(0))
            Dim i As Integer
            For i = 1 To raw.Length - 2
                If raw(i) = 0 Then
                    If raw(i - 1) <> &HFF Then
                        arr.Add(raw(i))
                    End If
                Else
                    arr.Add(raw(i))
                End If
            Next
            arr.Add(raw(raw.Length - 1))

            ' Because raw is ByRef, the caller's array is cleared and set to Nothing once the
            ' result exists; an empty input array is returned as it is.
            Array.Clear(raw, 0, raw.Length)
            raw = Nothing
            GC.Collect()

            Dim non_sync() As Byte
            non_sync = arr.ToArray(GetType(Byte))
            arr.Clear()
            arr = Nothing
            GC.Collect()

            Return non_sync
        End If

        Return raw
    End Function

    ''' <summary>
    ''' Adds the ten-byte header to the body size, plus ten more when the footer flag is set.
    ''' </summary>
    Private Function CalculateTotalTagSize(ByVal size_bytes() As Byte) As Long
        Dim result As Long = CalculateSize(size_bytes)

        'Footer is 10 bytes if its supposed to exist. It is an exact copy of the header (minus its preamble)
        If ID3_Flag_Footer = True Then
            result = result + ID3_HEADER_SIZE
        End If

        Return result + ID3_HEADER_SIZE
    End Function

    ''' <summary>
    ''' Each size byte gives only its low seven bits, highest byte first, so 00 00 02 01 is 2 * 128
    ''' + 1 = 257.
    ''' </summary>
    Public Shared Function CalculateSize(ByVal size_bytes() As Byte) As Long
        Dim result As Long

        result = (size_bytes(0) And 127) << 21
        result = result + ((size_bytes(1) And 127) << 14)
        result = result + ((size_bytes(2) And 127) << 7)
        result = result + (size_bytes(3) And 127)

        Return result
    End Function

	Public ReadOnly Property Version() As String
		Get
            ' A v2.3 tag gives "2.3.0", since the major byte follows the fixed "2.".
            Return "2." + CStr(ID3_Version_Major) + "." + CStr(ID3_Version_Minor)
        End Get
    End Property

	Public ReadOnly Property FlagUnsynchronisation() As Boolean
		Get
            Return ID3_Flag_Unsynchronisation
        End Get
    End Property

	Public ReadOnly Property FlagExtendedHeader() As Boolean
		Get
            Return ID3_Flag_Extended_Header
        End Get
    End Property

	Public ReadOnly Property FlagCompression() As Boolean
		Get
            Return ID3_Flag_Compression
        End Get
    End Property

	Public ReadOnly Property FlagExperimental() As Boolean
		Get
            Return ID3_Flag_Experimental
        End Get
    End Property

	Public ReadOnly Property FlagFooter() As Boolean
		Get
			Return ID3_Flag_Footer
		End Get
    End Property

	''' <summary>
	''' Gives the tag's own list rather than a copy, so a caller's changes appear in this tag.
	''' </summary>
	Public ReadOnly Property Frames() As List(Of TAGID3v2Frame)
		Get
			Return m_Frames
		End Get
    End Property

End Class
