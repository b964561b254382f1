''' <summary>
''' Holds where one ASF metadata value sits in a file and what type it has, and reads that value
''' back from disk on demand. The constructor keeps only the file name taken from the reader's
''' FileStream. The protected length, name, type and m_ValueOffset fields are filled by other code.
''' Each value property opens its own read-only stream on that file, shared for ReadWrite, then
''' seeks to m_ValueOffset, decodes the bytes and closes the stream, so nothing stays open between
''' calls. BoundedCount caps every read whose length comes from the file at the bytes that remain.
''' GetWMPictureRaw has to run before GetPicInfo, because only GetWMPictureRaw fills m_PicInfo.
''' </summary>
Public Class ASFGenericDescriptor

#Region " Class variables "
    Protected m_IsValid As Boolean

    Protected m_NameLength As UInt32
    Protected m_ValueLength As UInt32
    Protected m_Name As String
    Protected m_ValueDataType As ASF_Data_Type

    ''' <summary>
    ''' Starts empty, so GetPicInfo returns an empty string until GetWMPictureRaw has parsed a
    ''' picture.
    ''' </summary>
    Protected m_PicInfo As String = ""
    Protected m_File As String
    ''' <summary>
    ''' Absolute file position of the first value byte; every reading property seeks here first.
    ''' </summary>
    Protected m_ValueOffset As Int64

    Protected r As BinaryReaderEx
#End Region

#Region " Class public properties "
    Public ReadOnly Property GetWMPictureRaw() As Byte()
        Get
            Dim r As New BinaryReaderEx(New IO.FileStream(m_File, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), System.Text.Encoding.Unicode, False)
            Dim ret As Byte() = New Byte() {}
            Dim two_nulls As Byte() = New Byte() {0, 0}
            Dim three_nulls As Byte() = New Byte() {0, 0, 0}

            Dim mime_type As String = ""
            Dim pic_type As String = modTag.GetID3PictureType(&HFF)
            Dim description As String = ""
            Dim data_length As UInt32 = 0


            Try
                r.BaseStream.Seek(m_ValueOffset, IO.SeekOrigin.Begin)
                ' The picture layout read here is one type byte, a 32-bit data length, a UTF-16
                ' MIME type, a UTF-16 description, and then the picture bytes.
                pic_type = modTag.GetID3PictureType(r.BaseStream.ReadByte)
                data_length = r.ReadUInt32
                ' An empty string is only its two-byte terminator, which is skipped. Otherwise the
                ' text is taken up to a three-zero pattern, because a character with a zero high
                ' byte followed by the terminator gives three zeros in a row ("A" is 41 00, then
                ' 00 00).
                If BinaryReaderEx.CompareArrays(r.ReadAhead(2), two_nulls) Then
                    r.BaseStream.Seek(2L, IO.SeekOrigin.Current)
                Else
                    mime_type = System.Text.UnicodeEncoding.Unicode.GetChars(r.ReadBytesUntilSeparator(three_nulls))
                End If

                If BinaryReaderEx.CompareArrays(r.ReadAhead(2), two_nulls) Then
                    r.BaseStream.Seek(2L, IO.SeekOrigin.Current)
                Else
                    description = System.Text.UnicodeEncoding.Unicode.GetChars(r.ReadBytesUntilSeparator(three_nulls))
                End If

                ' If the stored length runs past the end of the file, only the remaining bytes are
                ' returned and ReadBytes never gets a negative count.
                ret = r.ReadBytes(BoundedCount(data_length, r.BaseStream))
            Finally
                ' A short or malformed picture still closes the file.
                r.BaseStream.Close()
                r.Close()
            End Try
            GC.Collect()

            'Fill in the additional info about the picture
            m_PicInfo = "Pic Type: " & pic_type & vbNewLine & _
                        "MIME Type: " & mime_type & vbNewLine & _
                        "Description: " & description

            Return ret
        End Get
    End Property

    Public ReadOnly Property GetPicInfo() As String
        Get
            ' Leading and trailing blanks and any leftover zero characters from the separator
            ' reads are dropped from the text.
            Return m_PicInfo.Trim.Replace(Chr(0), "")
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_IsValid
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' Zero characters are removed only from the returned copy; m_Name itself is unchanged.
            Return m_Name.Replace(Chr(0), "")
        End Get
    End Property

    Public ReadOnly Property ValueDataType() As ASF_Data_Type
        Get
            Return m_ValueDataType
        End Get
    End Property

    Public ReadOnly Property ValueLength() As UInt32
        Get
            Return m_ValueLength
        End Get
    End Property

    Public ReadOnly Property Value() As Object
        Get
            Dim r As New BinaryReaderEx(New System.IO.FileStream(m_File, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite), System.Text.Encoding.Unicode, False)
            Dim ret As Object

            Try
                r.BaseStream.Seek(m_ValueOffset, IO.SeekOrigin.Begin)

                ' The numeric types read a fixed width (WORD 2 bytes, DWORD and BOOL 4, QWORD 8).
                ' Only BYTEArray and UnicodeString use m_ValueLength, and an unknown type yields
                ' 0.
                Select Case ValueDataType
                    ' BOOL is stored as 32 bits, and any non-zero value counts as True.
                    Case ASF_Data_Type.BOOL : ret = (r.ReadUInt32 <> 0)
                    Case ASF_Data_Type.BYTEArray : ret = r.ReadBytes(BoundedCount(m_ValueLength, r.BaseStream))
                    Case ASF_Data_Type.DWORD : ret = r.ReadUInt32
                    Case ASF_Data_Type.QWORD : ret = r.ReadUInt64
                    Case ASF_Data_Type.UnicodeString
                        ' The length is in bytes but ReadChars counts UTF-16 characters, so it is
                        ' halved: a ValueLength of 10 reads 5 characters.
                        Dim temp_string As String = r.ReadChars(BoundedCount(m_ValueLength, r.BaseStream) / 2)
                        ret = temp_string.Replace(Chr(0), "")

                    Case ASF_Data_Type.WORD : ret = r.ReadUInt16
                    Case Else : ret = 0
                End Select
            Finally
                ' A value cut short by the end of the file still closes it.
                r.BaseStream.Close()
                r.Close()
            End Try
            GC.Collect()

            Return ret
        End Get
    End Property

    Public ReadOnly Property ValueRaw() As Byte()
        Get
            Dim r As New BinaryReaderEx(New System.IO.FileStream(m_File, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite), System.Text.Encoding.Unicode, False)

            r.BaseStream.Seek(m_ValueOffset, IO.SeekOrigin.Begin)
            ' Undecoded bytes, capped by BoundedCount like the typed reads.
            ValueRaw = r.ReadBytes(BoundedCount(m_ValueLength, r.BaseStream))

            r.BaseStream.Close()
            r.Close()
            GC.Collect()
        End Get
    End Property

    Public ReadOnly Property ValueToString() As String
        Get
            ' Byte arrays are summarized by their size instead of their content. Every other type
            ' goes through Value, which reads the file again, and the result is converted to
            ' String.
            Return If(ValueDataType = ASF_Data_Type.BYTEArray, "<BINARY> (" & m_ValueLength & " bytes)", Value)
        End Get
    End Property
#End Region

    Public Sub New(ByVal br As BinaryReaderEx)
        r = br
        ' The base stream must be a FileStream or this cast throws. Only its path is used by the
        ' value properties.
        m_File = CType(r.BaseStream, System.IO.FileStream).Name
    End Sub

    Private Shared Function BoundedCount(ByVal count As Int64, ByVal s As IO.Stream) As Int64
        ' Example: with count 100, length 1000 and position 950, the result is 50. A position
        ' already past the end gives 0.
        Return Math.Max(0L, Math.Min(count, s.Length - s.Position))
    End Function
End Class
