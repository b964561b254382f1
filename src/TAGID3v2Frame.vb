Imports AudioGuru.modTag

''' <summary>
''' Parses one ID3v2 frame (version byte 2, 3 or 4) from a shared reader. It keeps the ID, sizes,
''' flags and a text view. Binary bodies are not held in memory; they are located by offset and
''' length for FrameData.
''' </summary>
Public Class TAGID3v2Frame
    Private Const FRAME_HEADER_SIZE_V22 As UInt16 = 6
    Private Const FRAME_HEADER_SIZE_V23 As UInt16 = 10
    Private Const FRAME_HEADER_SIZE_V24 As UInt16 = 10

    Private m_FrameHeaderSize As UInt16 'No need to initialze to 0

    Private m_FrameID As String
    Private m_FrameSize As UInt32 'No need to initialze to 0
    Private m_FrameOriginalSize As UInt32 'No need to initialze to 0
    Private m_FrameFlags() As Byte
    Private m_FrameDataToString As String

    Private m_FrameName As String = ""

    ''' <summary>
    ''' This is set only in v2.4, from the data length indicator, and stays 0 otherwise.
    ''' </summary>
    Private m_FrameSizeAfterUnSync As UInt32 'No need to initialze to 0

    Private m_FlagTagAlterPreservation As Boolean
    Private m_FlagFileAlterPreservation As Boolean
    Private m_FlagReadOnly As Boolean
    Private m_FlagGrouping As Boolean
    Private m_FlagCompression As Boolean
    Private m_FlagEncryption As Boolean
    Private m_FlagUnsynchronisation As Boolean
    Private m_FlagDataLengthIndicator As Boolean

    ''' <summary>
    ''' This stays not_specified for frames without an encoding byte, such as plain links, PRIV and
    ''' UFID.
    ''' </summary>
    Private m_TextEncoding As _id3_encoding = _id3_encoding.not_specified

    ''' <summary>
    ''' m_BodyStart marks the start of the frame body after the header. Each Extract routine sets
    ''' m_ValueStart after the fields it parses, and m_FrameSize - (m_ValueStart - m_BodyStart) is
    ''' what is left. Example: a 20-byte TXXX body with the encoding byte and "ab" plus NUL gives
    ''' m_ValueStart - m_BodyStart = 4, leaving 16 bytes of value.
    ''' </summary>
    Private m_BodyStart As Long
    Private m_ValueStart As Long

    Private m_File As String

    Private m_FrameDataOffset As Long
    Private m_FrameDataLength As Long

    ''' <summary>
    ''' This decides whether FrameData reverses unsynchronisation.
    ''' </summary>
    Private m_UnSyncFrameData As Boolean

    Private m_ApicInfo As String = ""

    Private m_IsValid As Boolean = False

    Private r As BinaryReaderEx

    ''' <summary>
    ''' Expects the reader to be positioned at a frame header. The branches below read or skip the
    ''' body. On a failed check the reader stops wherever that check was reached.
    ''' </summary>
    Public Sub New(ByRef br As BinaryReaderEx, ByVal version_byte As Byte, ByVal ID3_Flag_Unsynchronisation As Boolean)

        r = br

        ' The cast requires the reader to sit on a FileStream, otherwise it throws
        ' InvalidCastException. The file name is kept so FrameData can reopen the file after this
        ' reader has moved on.
        m_File = CType(r.BaseStream, System.IO.FileStream).Name

        If version_byte = 2 Then
            m_FrameHeaderSize = FRAME_HEADER_SIZE_V22

            'Each frame starts with 6 byte header

            'Frame Header Begin
            m_FrameID = CStr(r.ReadChars(3)) '1 Frame ID 3 chars
            ' Tag padding is zero bytes, and NUL fails the A-Z/0-9 test. Padding reaching this
            ' point therefore marks the frame invalid.
            If Not CheckFrameID(m_FrameID) Then
                m_IsValid = False
                Exit Sub
            End If
            m_FrameSize = r.ReadUInt24 '3 Size
            m_FrameOriginalSize = m_FrameSize
            If Not CheckFrameSize() Then
                m_IsValid = False
                Exit Sub
            End If
            'Frame Header End

            m_BodyStart = r.BaseStream.Position
            ' TXX and WXX must be tested before the Like "T*" and Like "W*" branches. Those
            ' patterns also match them, and the description field would then be skipped.
            If m_FrameID = "TXX" Then 'User comment
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractUserCommentData()
            ElseIf m_FrameID = "WXX" Then 'User link
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractUserLinkData()
            ElseIf m_FrameID Like "T*" Then 'Text frame
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractTextData()
            ElseIf m_FrameID = "COM" Then 'Comment
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ' The language code is read only to advance past it; v2.2 does not store it.
                Dim Language As String = CStr(r.ReadChars(3))
                ExtractUserCommentData()
            ElseIf m_FrameID = "ULT" Then 'Unsynchronised lyric
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                Dim Language As String = CStr(r.ReadChars(3))
                ExtractUserCommentData()
            ElseIf m_FrameID Like "W*" Then
                ' Plain link frames have no encoding byte, so m_ValueStart equals m_BodyStart and the
                ' whole body is the link.
                ExtractLinkData()
            ElseIf m_FrameID = "IPL" Then 'Involved peoples list
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractTextData()
            ElseIf m_FrameID = "UFI" Then 'Unique file identifier
                ExtractUFIDData()
            ElseIf m_FrameID = "PIC" Then 'Attached picture
                ExtractAPICv22()
            Else
                ' Unknown frames keep only their offset and length so FrameData can return the raw
                ' bytes later. The body is skipped unread.
                m_FrameDataOffset = r.BaseStream.Position
                m_FrameDataLength = m_FrameSize
                m_FrameDataToString = "<Unsupported Frame> (" & CStr(m_FrameSize) & " bytes)"
                r.BaseStream.Seek(m_FrameSize, IO.SeekOrigin.Current)
            End If

            ' v2.2 and v2.3 have only the tag-wide unsynchronisation flag. v2.4 takes it per frame
            ' from the frame flags.
            m_UnSyncFrameData = ID3_Flag_Unsynchronisation
        End If

        'NOTE: the frame header size and contents of ID3v2 V23 and V24 are different
        If version_byte = 3 Then
            m_FrameHeaderSize = FRAME_HEADER_SIZE_V23

            'Each ID3v2 frame starts with 10 byte header

            'Frame Header Begin
            m_FrameID = CStr(r.ReadChars(4)) '1. Frame ID  4 chars
            If Not CheckFrameID(m_FrameID) Then
                m_IsValid = False
                Exit Sub
            End If
            m_FrameSize = r.ReadUInt32 '2. Size      4 bytes
            ' This keeps the stored size before the grouping byte and data length indicator are
            ' taken off. After that, m_FrameSize covers only the body.
            m_FrameOriginalSize = m_FrameSize
            m_FrameFlags = r.ReadBytes(2) '3. Flags     2 bytes
            ' ReadBytes returns fewer than 2 bytes at end of stream, and indexing the flags would
            ' then throw.
            If m_FrameFlags.Length < 2 OrElse Not CheckFrameSize() Then
                m_IsValid = False
                Exit Sub
            End If

            m_FlagTagAlterPreservation = ((m_FrameFlags(0) And &H80) >> 7) <> 0 '3.5.1    1letter
            m_FlagFileAlterPreservation = ((m_FrameFlags(0) And &H40) >> 6) <> 0 '3.5.2    1letter
            m_FlagReadOnly = ((m_FrameFlags(0) And &H20) >> 5) <> 0 '3.5.3    1letter
            m_FlagCompression = ((m_FrameFlags(1) And &H80) >> 7) <> 0 '3.5.1
            m_FlagEncryption = ((m_FrameFlags(1) And &H40) >> 6) <> 0 '3.5.1
            m_FlagGrouping = ((m_FrameFlags(1) And &H20) >> 5) <> 0 '3.5.1

            If m_FlagGrouping Then 'Skip 1 'Group identifier Is a numeric byte, it identifies which group the frame belongs To. All frames With the same identifier belongs To the same group.
                ' m_FrameSize is unsigned, so subtracting from 0 would overflow. A grouped frame
                ' with no room for the group byte is rejected instead.
                If m_FrameSize < 1 Then
                    m_IsValid = False
                    Exit Sub
                End If
                r.BaseStream.Seek(1, IO.SeekOrigin.Current)
                ' The group byte is counted in the stored size. It is removed here so m_FrameSize
                ' equals the bytes left in the body.
                m_FrameSize -= 1
            End If
            'Frame Header End

            m_BodyStart = r.BaseStream.Position
            ' The same order rule as v2.2 applies: TXXX and WXXX come before the Like "T*" and
            ' Like "W*" tests.
            If m_FrameID = "TXXX" Then 'User comment
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractUserCommentData()
            ElseIf m_FrameID = "WXXX" Then 'User link
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractUserLinkData()
            ElseIf m_FrameID Like "T*" Then 'Text frame
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractTextData()
            ElseIf m_FrameID = "COMM" Then 'Comment
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                Dim Language As String = CStr(r.ReadChars(3))
                ' ExtractUserCommentData overwrites m_FrameName with the description for the
                ' encodings it handles. The language code survives only for other encoding values.
                m_FrameName = Language
                ExtractUserCommentData()
            ElseIf m_FrameID = "USLT" Then 'Unsynchronised lyric
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                Dim Language As String = CStr(r.ReadChars(3))
                m_FrameName = Language
                ExtractUserCommentData()
            ElseIf m_FrameID Like "W*" Then
                ExtractLinkData()
            ElseIf m_FrameID = "IPLS" Then 'Involved peoples list
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractTextData()
            ElseIf m_FrameID = "PRIV" Then 'Private data
                ExtractPrivData()
            ElseIf m_FrameID = "UFID" Then
                ExtractUFIDData()
            ElseIf m_FrameID = "APIC" Then
                ExtractAPIC()
            Else
                m_FrameDataOffset = r.BaseStream.Position
                m_FrameDataLength = m_FrameSize
                m_FrameDataToString = "<Unsupported Frame> (" & CStr(m_FrameSize) & " bytes)"
                r.BaseStream.Seek(m_FrameSize, IO.SeekOrigin.Current)
            End If

            m_UnSyncFrameData = ID3_Flag_Unsynchronisation
        End If

        'NOTE: the frame header size and contents of ID3v2 V23 and V24 are different
        If version_byte = 4 Then
            m_FrameHeaderSize = FRAME_HEADER_SIZE_V24

            'Each ID3v2 frame starts with 10 byte header

            'Frame Header Begin
            m_FrameID = CStr(r.ReadChars(4)) '1. Frame ID  4 chars
            If Not CheckFrameID(m_FrameID) Then
                m_IsValid = False
                Exit Sub
            End If
            ' v2.4 stores frame sizes as synchsafe integers (7 bits per byte), so the size goes
            ' through TagID3v2.CalculateSize instead of ReadUInt32 as in v2.3.
            m_FrameSize = CUInt(TagID3v2.CalculateSize(New Byte() {r.ReadByte(), r.ReadByte(), r.ReadByte(), r.ReadByte()})) '2. Size 4 bytes

            m_FrameOriginalSize = m_FrameSize

            m_FrameFlags = r.ReadBytes(2) '3. Flags     2 bytes
            If m_FrameFlags.Length < 2 OrElse Not CheckFrameSize() Then
                m_IsValid = False
                Exit Sub
            End If

            ' v2.4 moved the flag bits. The status flags sit one bit lower than in v2.3 and the
            ' format byte uses different masks, so the two blocks cannot share masks.
            m_FlagTagAlterPreservation = ((m_FrameFlags(0) And &H40) >> 6) <> 0 '3.5.1    1letter
            m_FlagFileAlterPreservation = ((m_FrameFlags(0) And &H20) >> 5) <> 0 '3.5.2    1letter
            m_FlagReadOnly = ((m_FrameFlags(0) And &H10) >> 4) <> 0 '3.5.3    1letter
            m_FlagGrouping = ((m_FrameFlags(1) And &H40) >> 6) <> 0 '3.5.1
            m_FlagCompression = ((m_FrameFlags(1) And &H8) >> 3) <> 0 '3.5.1
            m_FlagEncryption = ((m_FrameFlags(1) And &H4) >> 2) <> 0 '3.5.1
            m_FlagUnsynchronisation = ((m_FrameFlags(1) And &H2) >> 1) <> 0 '3.5.1
            m_FlagDataLengthIndicator = (m_FrameFlags(1) And &H1) <> 0 '3.5.1

            If m_FlagGrouping Then 'Skip 1 'Group identifier Is a numeric byte, it identifies which group the frame belongs To. All frames With the same identifier belongs To the same group.
                If m_FrameSize < 1 Then
                    m_IsValid = False
                    Exit Sub
                End If
                r.BaseStream.Seek(1, IO.SeekOrigin.Current)
                m_FrameSize -= 1
            End If

            If m_FlagDataLengthIndicator Then
                If m_FrameSize < 4 Then
                    m_IsValid = False
                    Exit Sub
                End If
                ' The 4-byte data length indicator is also inside the stored size. Example: a
                ' stored size of 100 with grouping and an indicator leaves 95 bytes of body.
                m_FrameSize -= 4
                m_FrameSizeAfterUnSync = CUInt(TagID3v2.CalculateSize(New Byte() {r.ReadByte(), r.ReadByte(), r.ReadByte(), r.ReadByte()}))
            End If
            'Frame Header End

            m_BodyStart = r.BaseStream.Position
            If m_FrameID = "TXXX" Then 'User comment
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractUserCommentData()
            ElseIf m_FrameID = "WXXX" Then 'User link
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractUserLinkData()
            ElseIf m_FrameID Like "T*" Then 'Text frame
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractTextData()
            ElseIf m_FrameID = "COMM" Then 'Comment
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                Dim Language As String = r.ReadChars(3)
                ExtractUserCommentData()
            ElseIf m_FrameID = "USLT" Then 'Unsynchronised lyric
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                Dim Language As String = r.ReadChars(3)
                ExtractUserCommentData()
            ElseIf m_FrameID Like "W*" Then
                ExtractLinkData()
            ElseIf m_FrameID = "IPLS" Then 'Involved peoples list
                m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
                ExtractTextData()
            ElseIf m_FrameID = "PRIV" Then 'Private data
                ExtractPrivData()
            ElseIf m_FrameID = "UFID" Then
                ExtractUFIDData()
            ElseIf m_FrameID = "APIC" Then
                ExtractAPIC()
            Else
                m_FrameDataOffset = r.BaseStream.Position
                m_FrameDataLength = m_FrameSize
                m_FrameDataToString = "<Unsupported Frame> (" & CStr(m_FrameSize) & " bytes)"
                r.BaseStream.Seek(m_FrameSize, IO.SeekOrigin.Current)
            End If

            m_UnSyncFrameData = m_FlagUnsynchronisation
        End If

        ' This is reached only when no check failed; every early Exit Sub leaves m_IsValid False.
        m_IsValid = True
    End Sub

    '----------------------------------------------------------------

    Private Sub ExtractPrivData()
        ' The owner identifier is null-terminated. Everything after it, up to the frame end, is
        ' treated as binary.
        m_FrameName = r.ReadCharsUntilSeparator(ControlChars.NullChar)
        m_ValueStart = r.BaseStream.Position

        m_FrameDataOffset = r.BaseStream.Position
        m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

        m_FrameDataToString = "<BINARY> (" & CStr(m_FrameDataLength) & " bytes)"
        r.BaseStream.Seek(m_FrameDataLength, IO.SeekOrigin.Current)
    End Sub

    Private Sub ExtractUFIDData()
        m_FrameName = r.ReadCharsUntilSeparator(ControlChars.NullChar)
        m_ValueStart = r.BaseStream.Position

        m_FrameDataOffset = r.BaseStream.Position
        m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

        m_FrameDataToString = "<BINARY> (" & CStr(m_FrameDataLength) & " bytes)"
        r.BaseStream.Seek(m_FrameDataLength, IO.SeekOrigin.Current)
    End Sub

    Private Sub ExtractTextData()

        ' For encoding values not tested here, the offset, length and text stay unset.
        ' FrameDataToString then shows <NULL> and FrameData returns an empty array.
        If m_TextEncoding = _id3_encoding.ISO_8859_1 Or m_TextEncoding = _id3_encoding.UTF8 Then
            m_ValueStart = r.BaseStream.Position

            m_FrameDataOffset = r.BaseStream.Position
            m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

            m_FrameDataToString = CStr(SingleByteTextEncoding().GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart))))
        End If

        ' Encoding 2 is big-endian UTF-16 with no BOM; UTF-16 that lacks its BOM is read the same way.
        If m_TextEncoding = _id3_encoding.UTF16_BOM Or m_TextEncoding = _id3_encoding.UTF16_WITHOUT_BOM Then
            Dim bom As _bom = r.GetBOM
            ' The BOM is skipped before m_ValueStart is taken, so it is excluded from both the text and
            ' m_FrameDataOffset.
            If bom <> _bom.none Then r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            m_ValueStart = r.BaseStream.Position

            m_FrameDataOffset = r.BaseStream.Position
            m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

            If bom = _bom.little_endian Then m_FrameDataToString = System.Text.Encoding.Unicode.GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart)))
            If bom <> _bom.little_endian Then m_FrameDataToString = System.Text.Encoding.BigEndianUnicode.GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart)))
        End If
    End Sub

    Private Sub ExtractUserCommentData()
        'Note: to find what text data is available DO NOT check for null terminated
        ' strings at the right location. This is not good
        ' the only way to parse the next fields is a sequential read

        If m_TextEncoding = _id3_encoding.ISO_8859_1 Or m_TextEncoding = _id3_encoding.UTF8 Then
            m_FrameName = CStr(SingleByteTextEncoding().GetChars(r.ReadBytesUntilSeparator({0}))) 'Short content
            m_ValueStart = r.BaseStream.Position

            m_FrameDataOffset = r.BaseStream.Position
            m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

            ' An empty value leaves m_FrameDataToString as Nothing, which is shown as <NULL>.
            If m_FrameDataLength > 0 Then
                m_FrameDataToString = CStr(SingleByteTextEncoding().GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart))))
            End If
        End If

        If m_TextEncoding = _id3_encoding.UTF16_BOM Or m_TextEncoding = _id3_encoding.UTF16_WITHOUT_BOM Then
            Dim bom As _bom = r.GetBOM
            If bom <> _bom.none Then r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            ' Two zero bytes right after the BOM mean an empty description, so only the terminator
            ' is skipped.
            If BinaryReaderEx.CompareArrays(r.ReadAhead(2), {0, 0}) Then
                m_FrameName = ""
                r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            Else
                If bom = _bom.little_endian Then m_FrameName = CStr(System.Text.Encoding.Unicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))) 'Short content
                If bom <> _bom.little_endian Then m_FrameName = CStr(System.Text.Encoding.BigEndianUnicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))) 'Short content
            End If

            ' The value carries its own BOM, read separately from the description's.
            bom = r.GetBOM
            If bom <> _bom.none Then r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            m_ValueStart = r.BaseStream.Position

            m_FrameDataOffset = r.BaseStream.Position
            m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

            If bom = _bom.little_endian Then m_FrameDataToString = System.Text.Encoding.Unicode.GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart)))
            If bom <> _bom.little_endian Then m_FrameDataToString = System.Text.Encoding.BigEndianUnicode.GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart)))
        End If
    End Sub

    Private Sub ExtractLinkData()
        m_ValueStart = r.BaseStream.Position

        m_FrameDataOffset = r.BaseStream.Position
        m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

        ' ReadFrameBytes(m_FrameSize) equals the remaining length only because nothing has been
        ' read since m_BodyStart.
        m_FrameDataToString = CStr(New System.Text.UTF8Encoding().GetChars(ReadFrameBytes(m_FrameSize)))
    End Sub

    Private Sub ExtractUserLinkData()

        If m_TextEncoding = _id3_encoding.ISO_8859_1 Or m_TextEncoding = _id3_encoding.UTF8 Then
            m_FrameName = CStr(SingleByteTextEncoding().GetChars(r.ReadBytesUntilSeparator({0})))
            m_ValueStart = r.BaseStream.Position

            m_FrameDataOffset = r.BaseStream.Position
            m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

            m_FrameDataToString = CStr(System.Text.Encoding.UTF8.GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart))))
        End If

        If m_TextEncoding = _id3_encoding.UTF16_BOM Or m_TextEncoding = _id3_encoding.UTF16_WITHOUT_BOM Then
            Dim bom As _bom = r.GetBOM
            If bom <> _bom.none Then r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            If BinaryReaderEx.CompareArrays(r.ReadAhead(2), {0, 0}) Then
                m_FrameName = ""
                r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            Else
                If bom = _bom.little_endian Then m_FrameName = CStr(System.Text.Encoding.Unicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))) 'Short content
                If bom <> _bom.little_endian Then m_FrameName = CStr(System.Text.Encoding.BigEndianUnicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))) 'Short content
            End If

            m_ValueStart = r.BaseStream.Position

            m_FrameDataOffset = r.BaseStream.Position
            m_FrameDataLength = m_FrameSize - (m_ValueStart - m_BodyStart)

            ' The URL itself is always ISO-8859-1, whatever the description's encoding.
            m_FrameDataToString = CStr(System.Text.Encoding.GetEncoding(28591).GetChars(ReadFrameBytes(m_FrameSize - (m_ValueStart - m_BodyStart))))
        End If
    End Sub

    Private Sub ExtractAPICv22()

        Dim Start As Long = r.BaseStream.Position
        m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
        ' v2.2 uses a fixed 3-character image format instead of the null-terminated MIME type used
        ' by later versions.
        Dim PictureFormat As String = CStr(r.ReadChars(3))
        Dim PictureType As String = GetID3PictureType(r.ReadByte())
        Dim Description As String
        ' Under an unknown encoding no description is read and the picture starts here.
        Dim TextEnd As Long = r.BaseStream.Position

        'ISO-8859-1  -  [0x00]     - '\0' (0x00) character is the separator
        'UTF-16      -  [0xFF 0xFE] - UTF-16, little endian. '\0' (0x00 0x00) is the separator
        'UTF-16BE    -  [0xFE 0xFF] - UTF-16, big endian. '\0' (0x00 0x00) is the separator
        'UTF-8       -  [0xEF 0xBB 0xBF] - UTF-8. '\0' (0x00) is the separator
        Description = ""
        If m_TextEncoding = _id3_encoding.ISO_8859_1 Or m_TextEncoding = _id3_encoding.UTF8 Then
            Description = r.ReadCharsUntilSeparator(ControlChars.NullChar)
            TextEnd = r.BaseStream.Position
        End If
        If m_TextEncoding = _id3_encoding.UTF16_BOM Then
            Dim bom As _bom = r.GetBOM
            If bom <> _bom.none Then r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            If BinaryReaderEx.CompareArrays(r.ReadAhead(2), {0, 0}) Then
                Description = ""
                r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            Else
                If bom = _bom.little_endian Then Description = System.Text.Encoding.Unicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))
                If bom = _bom.big_endian Then Description = System.Text.Encoding.BigEndianUnicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))
            End If
            TextEnd = r.BaseStream.Position
        End If
        m_FrameName = Description

        ' Note: to find what text data is available DO NOT check for null terminated
        ' strings at the right location, not a good idea! it changes depending
        ' with the system's localization settings
        'byte reading must be sequential

        m_FrameDataOffset = r.BaseStream.Position
        ' This counts from Start, before the encoding byte, so every field except the picture is
        ' subtracted. Example: size 1000, minus encoding 1 + format 3 + type 1 + "cover" and NUL 6
        ' = 11, leaves 989 picture bytes.
        m_FrameDataLength = m_FrameSize - (TextEnd - Start)
        ' Picture bytes are skipped, not read; FrameData fetches them from the file on demand.
        r.BaseStream.Seek(m_FrameDataLength, IO.SeekOrigin.Current)

        m_FrameDataToString = "<BINARY> (" & CStr(m_FrameDataLength) & " bytes)"
        m_ApicInfo = "Pic Format: " & PictureFormat & ControlChars.CrLf & _
                     "Pic Type: " & PictureType & ControlChars.CrLf & _
                     "Description: " & Description
    End Sub

    Private Sub ExtractAPIC()

        Dim Start As Long = r.BaseStream.Position
        m_TextEncoding = CType(r.ReadByte(), _id3_encoding)
        Dim PictureMimeType As String = r.ReadCharsUntilSeparator(ControlChars.NullChar)
        Dim PictureType As String = GetID3PictureType(r.ReadByte())
        Dim Description As String
        ' Under an unknown encoding no description is read and the picture starts here.
        Dim TextEnd As Long = r.BaseStream.Position

        'ISO-8859-1  -  [0x00]     - '\0' (0x00) character is the separator
        'UTF-16      -  [0xFF 0xFE] - UTF-16, little endian. '\0' (0x00 0x00) is the separator
        'UTF-16BE    -  [0xFE 0xFF] - UTF-16, big endian. '\0' (0x00 0x00) is the separator
        'UTF-8       -  [0xEF 0xBB 0xBF] - UTF-8. '\0' (0x00) is the separator
        Description = ""
        If m_TextEncoding = _id3_encoding.ISO_8859_1 Or m_TextEncoding = _id3_encoding.UTF8 Then
            Description = r.ReadCharsUntilSeparator(ControlChars.NullChar)
            TextEnd = r.BaseStream.Position
        End If
        If m_TextEncoding = _id3_encoding.UTF16_BOM Or m_TextEncoding = _id3_encoding.UTF16_WITHOUT_BOM Then
            Dim bom As _bom = r.GetBOM
            If bom <> _bom.none Then r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            If BinaryReaderEx.CompareArrays(r.ReadAhead(2), {0, 0}) Then
                Description = ""
                r.BaseStream.Seek(2, IO.SeekOrigin.Current)
            Else
                If bom = _bom.little_endian Then Description = System.Text.Encoding.Unicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))
                If bom <> _bom.little_endian Then Description = System.Text.Encoding.BigEndianUnicode.GetChars(r.ReadBytesUntilSeparator({0, 0, 0}))
            End If
            TextEnd = r.BaseStream.Position
        End If
        m_FrameName = Description

        ' Note: to find what text data is available DO NOT check for null terminated
        ' strings at the right location, not a good idea! it changes depending
        ' with the system's localization settings
        'byte reading must be sequential

        m_FrameDataOffset = r.BaseStream.Position
        ' This is the same calculation as v2.2, but here the MIME type field has variable length.
        m_FrameDataLength = m_FrameSize - (TextEnd - Start)
        r.BaseStream.Seek(m_FrameDataLength, IO.SeekOrigin.Current)

        m_FrameDataToString = "<BINARY> (" & CStr(m_FrameDataLength) & " bytes)"
        m_ApicInfo = "MIME Type: " & PictureMimeType & ControlChars.CrLf & _
                     "Pic Type: " & PictureType & ControlChars.CrLf & _
                     "Description: " & Description
    End Sub

    ''' <summary>
    ''' The single-byte text encodings: UTF-8 (3), else ISO-8859-1 (0).
    ''' </summary>
    Private Function SingleByteTextEncoding() As System.Text.Encoding
        If m_TextEncoding = _id3_encoding.UTF8 Then Return System.Text.Encoding.UTF8
        Return System.Text.Encoding.GetEncoding(28591)
    End Function

    ''' <summary>
    ''' Example: with a file length of 1000 and position 990, a size of 10 passes and 11 fails. In
    ''' v2.3 and v2.4 this runs after the flags are read, so the position is at the body start.
    ''' </summary>
    Private Function CheckFrameSize() As Boolean
        'The frame must fit in what is left of the file.
        Return m_FrameSize <= r.BaseStream.Length - r.BaseStream.Position
    End Function

    Private Function ReadFrameBytes(ByVal count As Long) As Byte()
        ' A non-positive count, as when the parsed fields exceed the frame size, yields an empty
        ' array. The cap keeps CInt from overflowing on counts above Integer.MaxValue.
        If count <= 0 Then Return New Byte() {}
        Return r.ReadBytes(CInt(Math.Min(count, CLng(Integer.MaxValue))))
    End Function

    Private Function CheckFrameID(ByVal id As String) As Boolean
        'Only uppercase A-Z and digits 0-9 are allowed.
        For Each c As Char In id
            If ((c < "A"c OrElse c > "Z"c) AndAlso (c < "0"c OrElse c > "9"c)) Then Return False
        Next
        Return True
    End Function

    '----------------------------------------------------------------

    Public ReadOnly Property IsValid() As Boolean
        Get
            IsValid = m_IsValid
        End Get
    End Property

    Public ReadOnly Property FrameID() As String
        Get
            FrameID = m_FrameID
        End Get
    End Property

    Public ReadOnly Property FrameName() As String
        Get
            FrameName = m_FrameName
        End Get
    End Property

    Public ReadOnly Property FrameSize() As UInt32
        Get
            FrameSize = m_FrameSize
        End Get
    End Property

    Public ReadOnly Property FramePlusHeaderSize() As UInt32
        Get
            FramePlusHeaderSize = m_FrameSize + m_FrameHeaderSize
        End Get
    End Property

    Public ReadOnly Property FrameDataToString() As String
        Get
            FrameDataToString = TrimString(m_FrameDataToString)
        End Get
    End Property

    Private Function TrimString(ByVal s As String) As String
        If s Is Nothing Then Return "<NULL>"
        ' NUL and Chr(254)/Chr(255) are removed anywhere in the string, not only at the ends. A
        ' missing value shows as "<NULL>".
        Return s.Replace(Chr(255), "").Replace(Chr(254), "").Replace(ControlChars.NullChar, "")
    End Function

    Public ReadOnly Property GetApicInfo() As String
        Get
            GetApicInfo = TrimString(m_ApicInfo)
        End Get
    End Property

    Public ReadOnly Property FrameData() As Byte()
        Get
            ' A separate read-only stream is opened on each call. Sharing ReadWrite lets it open
            ' while the file is held open elsewhere.
            Using f As New BinaryReaderEx(New System.IO.FileStream(m_File, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite), System.Text.Encoding.Default, False) 'open file

                ' A negative length arises when the parsed fields claimed more than the frame size.
                If m_FrameDataLength >= 0 Then
                    f.BaseStream.Seek(m_FrameDataOffset, IO.SeekOrigin.Begin) 'seek start of frame data

                    ' CInt throws OverflowException for lengths above Integer.MaxValue.
                    Dim b() As Byte = f.ReadBytes(CInt(m_FrameDataLength))
                    ' Stored bytes may be unsynchronised. The reversal is applied to the raw body
                    ' after it has been read.
                    If m_UnSyncFrameData Then b = TagID3v2.RemoveUnSync(b)
                    f.BaseStream.Close()
                    f.Close()
                    GC.Collect()
                    Return b
                Else
                    Return New Byte() {}
                End If
            End Using
        End Get
    End Property

End Class
