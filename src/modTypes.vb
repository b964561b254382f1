' Defines log entries and a collection that counts them by severity, a BinaryReader subclass that
' reads numbers in either byte order and scans for byte separators, simple key/value and header
' holders, and a base class for audio stream analysis. GenericStream's constructor calls newFile,
' which resets the summary, clears the log, opens the file and, unless the file is too short, runs
' ReadTags. ReadTags finds tags at both ends of the file and adds up their lengths in
' junk_bytes_top and junk_bytes_bottom. Subclasses share the Tags list, the Logger and the reader
' r. They bracket their work with ParsingStart and ParsingEnd, and Free releases the file.
Imports System.ComponentModel
Imports System.IO

Public Class LogItem
    Inherits Object

    Private m_type As String
    Private m_id As Integer
    Private m_title As String
    Private m_message As String

    ''' <summary>
    ''' Builds an entry that carries only an id; its title and message are empty strings.
    ''' </summary>
    Public Sub New(ByVal type As modLog._log_type, ByVal id As Integer)
        m_type = type
        m_id = id
        m_title = ""
        m_message = ""
    End Sub

    ''' <summary>
    ''' Builds a text entry; its id is fixed at 0.
    ''' </summary>
    Public Sub New(ByVal type As modLog._log_type, ByVal title As String, ByVal message As String)
        m_type = type
        m_id = 0
        m_title = title
        m_message = message
    End Sub

    Public ReadOnly Property Type() As modLog._log_type
        Get
            Return m_type
        End Get
    End Property

    Public ReadOnly Property Id() As Integer
        Get
            Return m_id
        End Get
    End Property

    Public ReadOnly Property Title
        Get
            Return m_title
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return m_message
        End Get
    End Property
End Class

''' <summary>
''' Wraps a List(Of LogItem) and keeps one counter per severity. The counters only grow. Both Add
''' overloads raise them, but AddRange does not, and Remove, RemoveAt and Clear leave them as they
''' are. So GetErrors, GetWarnings and GetInformation can differ from the entries that are actually
''' present.
''' </summary>
Public Class LogItemCollection
    Implements IEnumerable

    Private list As List(Of LogItem)

    Private errCount As Integer
    Private warnCount As Integer
    Private infoCount As Integer

    Public Sub New()
        list = New List(Of LogItem)()
    End Sub

    Public Sub Add(ByVal Item As LogItem)
        ' The entry is counted before it is stored, so a failing list add would still leave the
        ' counter raised.
        CheckLogType(Item.Type)
        list.Add(Item)
    End Sub

    Public Sub Add(ByVal type As modLog._log_type, ByVal title As String, ByVal message As String)
        CheckLogType(type)
        list.Add(New LogItem(type, title, message))
    End Sub

    ''' <summary>
    ''' Goes straight to the list without CheckLogType, so these items are not counted.
    ''' </summary>
    Public Sub AddRange(ByVal Items() As LogItem)
        list.AddRange(Items)
    End Sub

    ''' <summary>
    ''' Enumerates the live list; changing the collection during a For Each makes the list
    ''' enumerator throw.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator
    End Function

    Public Function Contains(ByVal Item As LogItem) As Boolean
        Return list.Contains(Item)
    End Function

    Public Function IndexOf(ByVal Item As LogItem) As Integer
        Return list.IndexOf(Item)
    End Function

    Public Sub RemoveAt(ByVal Index As Integer)
        list.RemoveAt(Index)
    End Sub

    Public Sub Remove(ByVal Item As LogItem)
        list.Remove(Item)
    End Sub

    Public Sub Clear()
        list.Clear()
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As LogItem
        Get
            Return list.Item(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public ReadOnly Property GetErrors() As Integer
        Get
            Return errCount
        End Get
    End Property

    Public ReadOnly Property GetWarnings() As Integer
        Get
            Return warnCount
        End Get
    End Property

    Public ReadOnly Property GetInformation() As Integer
        Get
            Return infoCount
        End Get
    End Property

    ''' <summary>
    ''' Raises the counter for err, warn or info and ignores any other value. Calling it directly
    ''' raises a count without adding an entry.
    ''' </summary>
    Public Sub CheckLogType(ByVal type As modLog._log_type)
        Select Case type
            Case modLog._log_type.err
                errCount += 1
            Case modLog._log_type.warn
                warnCount += 1
            Case modLog._log_type.info
                infoCount += 1
        End Select
    End Sub
End Class

''' <summary>
''' The BigEndian flag set at construction decides how ReadInt16, ReadInt32, ReadUInt16, ReadUInt32,
''' ReadUInt64, ReadUInt24, GetValueFromBytes and GetLongFromBits read their bytes. Char reads
''' follow the encoding passed in.
''' </summary>
Public Class BinaryReaderEx
    Inherits System.IO.BinaryReader

    ''' <summary>
    ''' These are the UTF-16 byte order marks, FE FF for big-endian and FF FE for little-endian.
    ''' </summary>
    Private m_BOM_BE() As Byte = New Byte() {254, 255}
    Private m_BOM_LE() As Byte = New Byte() {255, 254}

    Private m_BigEndian As Boolean

    Public Sub New(ByVal input As Stream, ByVal encoding As System.Text.Encoding, ByVal BigEndian As Boolean)
        MyBase.New(input, encoding)
        m_BigEndian = BigEndian
    End Sub

    ''' <summary>
    ''' Peeks twice with ReadAhead, so the stream position is unchanged and the stream must be
    ''' seekable.
    ''' </summary>
    Public Function GetBOM() As modTag._bom
        If CompareArrays(ReadAhead(2), m_BOM_LE) Then Return modTag._bom.little_endian
        If CompareArrays(ReadAhead(2), m_BOM_BE) Then Return modTag._bom.big_endian
        Return modTag._bom.none
    End Function

    ''' <summary>
    ''' Reads count bytes and then seeks back by count, so the next read starts at the same place.
    ''' </summary>
    Public Function ReadAhead(ByVal count As Integer) As Byte()
        ReadAhead = MyBase.ReadBytes(count)
        BaseStream.Seek(-count, SeekOrigin.Current)
    End Function

    ''' <summary>
    ''' Decodes chars with the reader's encoding until the separator appears. The separator is
    ''' consumed but not returned. If it never appears, ReadChar throws at the end of the stream.
    ''' </summary>
    Public Function ReadCharsUntilSeparator(ByVal separator As Char) As String
        Dim c As Char
        ReadCharsUntilSeparator = ""
        c = MyBase.ReadChar()
        Do Until c = separator
            ReadCharsUntilSeparator = ReadCharsUntilSeparator + c
            c = MyBase.ReadChar()
        Loop
    End Function

    ''' <summary>
    ''' Slides a window of separator.Length bytes forward one byte at a time. The stream ends just
    ''' past the separator. The result holds the bytes before the separator plus every separator
    ''' byte except the first: reading 41 42 00 00 with separator {0,0} returns 41 42 00. With a
    ''' one-byte separator, the separator is left out entirely. EndOfStreamException is thrown if
    ''' the separator never appears.
    ''' </summary>
    Public Function ReadBytesUntilSeparator(ByVal separator As Byte()) As Byte()
        Dim a As New ArrayList
        Dim b() As Byte = MyBase.ReadBytes(separator.Length)
        Do Until CompareArrays(b, separator)
            ' A window shorter than the separator means the stream ran out, and CompareArrays has
            ' already failed on the length mismatch.
            If b.Length < separator.Length Then Throw New EndOfStreamException()
            a.Add(b(0))
            ' Steps back all but one byte so that the next window starts one byte further on.
            BaseStream.Seek(-separator.Length + 1, SeekOrigin.Current)
            b = MyBase.ReadBytes(separator.Length)
        Loop
        With b
            For i As Integer = 0 To .Length - 1
                If i > 0 Then
                    a.Add(b(i))
                End If
            Next i
        End With
        Return a.ToArray(GetType(Byte))
    End Function

    ''' <summary>
    ''' Arrays of different length are unequal, and two empty arrays are equal. A Nothing argument
    ''' throws on .Length.
    ''' </summary>
    Public Shared Function CompareArrays(ByVal a1 As Byte(), ByVal a2 As Byte()) As Boolean
        If a1.Length <> a2.Length Then Return False
        With a1
            For i As Integer = 0 To .Length - 1
                If a1(i) <> a2(i) Then Return False
            Next i
        End With
        Return True
    End Function

    ''' <summary>
    ''' Gives two lowercase hex digits per byte, so bytes 0A FF become "0aff". If the stream holds
    ''' fewer than count bytes, the unused slots stay Nothing and String.Join adds nothing for them.
    ''' </summary>
    Public Function ReadHexString(ByVal count As Integer) As String
        Dim bytes() As Byte = MyBase.ReadBytes(count)
        Dim s(count - 1) As String
        With bytes
            For j As Integer = 0 To .Length - 1
                s(j) = Hex(bytes(j)).PadLeft(2, "0"c)
            Next j
        End With
        Return String.Join("", s).ToLower
    End Function

    ''' <summary>
    ''' Big-endian reads reverse the raw bytes before BitConverter reads them. For example, 01 02
    ''' becomes 02 01, which is read as 0x0102 = 258.
    ''' </summary>
    Public Overrides Function ReadInt16() As Short
        Dim i As Short
        If m_BigEndian Then
            Dim b() As Byte = MyBase.ReadBytes(2)
            Array.Reverse(b)
            i = BitConverter.ToInt16(b, 0)
        Else
            i = MyBase.ReadInt16()
        End If
        Return i
    End Function

    Public Overrides Function ReadInt32() As Integer
        Dim i As Integer
        If m_BigEndian Then
            Dim b() As Byte = MyBase.ReadBytes(4)
            Array.Reverse(b)
            i = BitConverter.ToInt32(b, 0)
        Else
            i = MyBase.ReadInt32()
        End If
        Return i
    End Function

    Public Overrides Function ReadUInt16() As UShort
        Dim u As UShort
        If m_BigEndian Then
            Dim b() As Byte = MyBase.ReadBytes(2)
            Array.Reverse(b)
            u = BitConverter.ToUInt16(b, 0)
        Else
            u = MyBase.ReadUInt16()
        End If
        Return u
    End Function

    ''' <summary>
    ''' Reads three bytes through GetValueFromBytes in the reader's byte order. Big-endian 01 02 03
    ''' gives 0x010203 = 66051, and little-endian gives 0x030201.
    ''' </summary>
    Public Function ReadUInt24() As UInteger
        Return GetValueFromBytes(MyBase.ReadBytes(3))
    End Function


    Public Overrides Function ReadUInt32() As UInteger
        Dim u As UInteger
        If m_BigEndian Then
            Dim b() As Byte = MyBase.ReadBytes(4)
            Array.Reverse(b)
            u = BitConverter.ToUInt32(b, 0)
        Else
            u = MyBase.ReadUInt32()
        End If
        Return u
    End Function

    ''' <summary>
    ''' Big-endian uses GetValueFromBytes instead of reversing the bytes, and this gives the same
    ''' value for eight bytes.
    ''' </summary>
    Public Overrides Function ReadUInt64() As ULong
        Dim u As ULong
        If m_BigEndian Then
            u = GetValueFromBytes(MyBase.ReadBytes(8))
        Else
            u = MyBase.ReadUInt64()
        End If
        Return u
    End Function

    ''' <summary>
    ''' Uses the same lowercase two-digit format as ReadHexString, but on an array the caller
    ''' supplies.
    ''' </summary>
    Public Overloads Shared Function ReadHex(ByVal b() As Byte) As String
        Dim s(b.Length - 1) As String
        With b
            For i As Integer = 0 To .Length - 1
                s(i) = Hex(b(i)).PadLeft(2, "0"c)
            Next i
        End With
        Return String.Join("", s).ToLower
    End Function

    ''' <summary>
    ''' Copies up to eight bytes into a zeroed buffer and reads it as little-endian, so the missing
    ''' high bytes are zero: {01, 02} gives 0x0201 = 513. More than eight bytes makes Array.Copy
    ''' throw.
    ''' </summary>
    Public Shared Function GetUInt64FromRawLE(ByVal b() As Byte) As ULong
        Dim b1() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        Array.Copy(b, b1, b.Length)
        Dim ms As New MemoryStream(b1)
        Dim br As New BinaryReader(ms)
        Return br.ReadUInt64
    End Function

    ''' <summary>
    ''' Puts the bytes together with the least significant byte last when big-endian and first
    ''' otherwise. Big-endian {12, 34} gives 0x1234, and little-endian gives 0x3412. An empty array
    ''' gives 0.
    ''' </summary>
    Public Function GetValueFromBytes(ByVal b() As Byte) As ULong
        Dim n1 As Integer
        Dim n2 As ULong
        If m_BigEndian Then
            For i As Integer = b.Length - 1 To 0 Step -1
                n2 += CULng(b(i) And &HFF) << (8 * n1)
                n1 += 1
            Next i
        Else
            With b
                For i As Integer = 0 To .Length - 1
                    n2 += CULng(b(i) And &HFF) << (8 * n1)
                    n1 += 1
                Next i
            End With
        End If
        Return n2
    End Function

    ''' <summary>
    ''' Builds a mask over bits first through last and returns them shifted down to bit 0.
    ''' Little-endian counts from the low bit: 0xD0 with first=4 and last=7 gives mask 0xF0 and
    ''' result 0xD = 13. Big-endian counts from the high bit (n maps to bit 63-n), so first=0 and
    ''' last=3 returns the top nibble.
    ''' </summary>
    Public Function GetLongFromBits(ByVal i As ULong, ByVal first As Integer, ByVal last As Integer) As ULong
        Dim m As ULong
        If m_BigEndian Then
            For n As Integer = first To last
                m += 2 ^ (63 - n)
            Next n
            Return (i And m) >> (63 - last)
        Else
            For n As Integer = first To last
                m += 2 ^ n
            Next n
            Return (i And m) >> first
        End If
    End Function

    ''' <summary>
    ''' Changes the caller's array in place, replacing each byte equal to search_for.
    ''' </summary>
    Public Sub ReplaceBytes(ByRef bytes() As Byte, ByVal search_for As Byte, ByVal replace_by As Byte)
        With bytes
            For i As Integer = 0 To .Length - 1
                If bytes(i) = search_for Then bytes(i) = replace_by
            Next i
        End With
    End Sub

    ''' <summary>
    ''' The ArrayList must hold only Byte values. ToArray throws before the Try of the other
    ''' overload is reached.
    ''' </summary>
    Public Shared Function ExtractImage(ByVal raw As ArrayList, ByVal destination As String) As Boolean
        Return ExtractImage(raw.ToArray(GetType(Byte)), destination)
    End Function

    ''' <summary>
    ''' Returns False on any exception, whether the bytes cannot be decoded or the save fails. Using
    ''' disposes the bitmap and the stream even when Save throws.
    ''' </summary>
    Public Shared Function ExtractImage(ByVal raw() As Byte, ByVal destination As String) As Boolean
        Try
            Using ms As New MemoryStream(raw), bmp As Drawing.Bitmap = New Drawing.Bitmap(ms)
                bmp.Save(destination)
                bmp.Dispose()
                ms.Close()
            End Using
            GC.Collect()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The MemoryStream is left open on purpose, because a GDI+ Bitmap built from a stream needs
    ''' that stream for its whole lifetime. The caller owns the returned bitmap and should dispose
    ''' it. The result is Nothing when decoding fails.
    ''' </summary>
    Public Shared Function ExtractImage(ByVal raw() As Byte) As Drawing.Bitmap
        Try
            Dim ms As New MemoryStream(raw)
            Dim bmp As Drawing.Bitmap = New Drawing.Bitmap(ms)
            ' Mono builds a bitmap from any bytes; reading its size is what fails for no image.
            If bmp.Width = 0 Then Return Nothing
            GC.Collect()
            Return bmp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' The type of the third argument picks the constructor. A String goes to the Description overload
''' and leaves Tag as Nothing; any other object sets Tag and leaves Description as Nothing.
''' </summary>
Public Class GeneralFormatItem
    Inherits Object

    Private m_key As String
    Private m_value As Object
    Private m_tag As Object

    Private m_desc As String
    Private m_unit As String

    Public Sub New(ByVal Key As String, ByVal Value As Object, ByVal Tag As Object, Optional ByVal Unit As String = "")
        m_key = Key
        m_value = Value
        m_tag = Tag
        m_unit = Unit
    End Sub

    Public Sub New(ByVal Key As String, ByVal Value As Object, ByVal Description As String, Optional ByVal Unit As String = "")
        m_key = Key
        m_value = Value
        m_desc = Description
        m_unit = Unit
    End Sub

    Public ReadOnly Property Key() As String
        Get
            Return m_key
        End Get
    End Property

    Public ReadOnly Property Value() As Object
        Get
            Return m_value
        End Get
    End Property

    Public ReadOnly Property Tag() As Object
        Get
            Return m_tag
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return m_desc
        End Get
    End Property

    Public ReadOnly Property Unit() As String
        Get
            Return m_unit
        End Get
    End Property
End Class

''' <summary>
''' Holds an index, offset and length for some item in a file. Constructors that omit a value leave
''' it at 0, and nothing here sets m_IsValid, so IsValid stays False unless a subclass sets it.
''' </summary>
Public Class GenericHeader
    Protected m_index As Integer
    Protected m_offset As Long
    Protected m_length As Long

    Protected m_IsValid As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal Offset As Long)
        m_offset = Offset
    End Sub

    Public Sub New(ByVal Offset As Long, ByVal Index As Integer)
        m_index = Index
        m_offset = Offset
    End Sub

    Public Sub New(ByVal Offset As Long, ByVal Length As Long, ByVal Index As Integer)
        m_index = Index
        m_offset = Offset
        m_length = Length
    End Sub

    Public ReadOnly Property Index() As Integer
        Get
            Return m_index
        End Get
    End Property

    Public ReadOnly Property Offset() As Long
        Get
            Return m_offset
        End Get
    End Property

    Public ReadOnly Property Length() As Long
        Get
            Return m_length
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_IsValid
        End Get
    End Property
End Class

Public Class GenericStream
    ''' <summary>
    ''' 100 * 1024 = 102400 bytes.
    ''' </summary>
    Public Const MIN_STREAM_LENGTH As Integer = 100 * 1024

    Protected m_File As String ' full path to the audio file

    Protected f As FileStream
    Protected r As BinaryReaderEx

    ''' <summary>
    ''' m_PreambleOK backs IsValid and is never set to True in this class. m_TooSmall is set by
    ''' newFile when the file is shorter than modConfig.ConfigMinFileSize.
    ''' </summary>
    Protected m_PreambleOK As Boolean
    Protected m_TooSmall As Boolean

    ''' <summary>
    ''' DateTime tick stamps in 100-nanosecond units. GetParsingTime returns 0 until both
    ''' ParsingStart and ParsingEnd have run.
    ''' </summary>
    Private t1 As Long
    Private t2 As Long

    ''' <summary>
    ''' Running totals of the tag bytes found at the start and at the end of the file, filled in by
    ''' ReadTags.
    ''' </summary>
    Protected junk_bytes_top As Long
    Protected junk_bytes_bottom As Long

    Public Tags As List(Of GenericTag) = New List(Of GenericTag)
    Public Logger As LogItemCollection = New LogItemCollection

    Public StreamInfoSummary As modFormat.FORMAT_GENERIC_INFO

    ''' <summary>
    ''' UTF16 selects Encoding.Unicode, UTF-16 little-endian, for char reads. BigEndian affects only
    ''' numeric reads.
    ''' </summary>
    Public Sub New(ByVal file As String, ByVal BigEndian As Boolean, Optional ByVal UTF16 As Boolean = False)
        If UTF16 Then
            newFile(file, System.Text.Encoding.Unicode, BigEndian)
        Else
            newFile(file, System.Text.Encoding.Default, BigEndian)
        End If
    End Sub

    ''' <summary>
    ''' Opening with FileShare.ReadWrite lets other processes keep the file open for writing. A
    ''' missing file makes the FileStream constructor throw out of New.
    ''' </summary>
    Protected Sub newFile(ByVal file As String, ByVal enc As System.Text.Encoding, ByVal BigEndian As Boolean)
        m_File = file

        StreamInfoSummary.AverageBitrate = 0
        StreamInfoSummary.BitsPerSample = 0
        StreamInfoSummary.Channels = 0
        StreamInfoSummary.CompressionRatio = 0
        StreamInfoSummary.Lossless = False
        StreamInfoSummary.MD5 = ""
        StreamInfoSummary.PlaytingTime = 0
        StreamInfoSummary.SampleRate = 0
        StreamInfoSummary.SizeCompressed = 0
        StreamInfoSummary.SizeUncompressed = 0
        StreamInfoSummary.TotalFrames = 0
        StreamInfoSummary.TotalSamples = 0
        StreamInfoSummary.Type = ""
        StreamInfoSummary.Version = ""

        ' Clears the entries left by an earlier file, but the severity counters keep their totals.
        Logger.Clear()
        Log(modLog._log_type.info, "Starting analysis of '" + System.IO.Path.GetFileName(file) + "'...")

        Log(modLog._log_type.info, "Opening file stream...")
        f = New FileStream(m_File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        r = New BinaryReaderEx(f, enc, BigEndian)

        junk_bytes_top = 0
        junk_bytes_bottom = 0

        Tags.Clear()
        ' A short file is only logged and flagged. The stream stays open and no tag search runs.
        If r.BaseStream.Length < modConfig.ConfigMinFileSize Then
            m_TooSmall = True
            Log(modLog._log_type.err, "Analysis aborted. Stream length is below " & CStr(modConfig.ConfigMinFileSize) & " bytes!")
        Else
            ReadTags()
        End If
    End Sub

    ''' <summary>
    ''' The order matters. ID3v1 is found first, and each later end-of-file search receives
    ''' junk_bytes_bottom after the lengths of the tags already found have been added to it. The top
    ''' APE search receives the ID3v2 length the same way. Tags are added to the list in the order
    ''' they are found. Each tag class opens the file by path on its own instead of using r.
    ''' </summary>
    Private Sub ReadTags()
        Log(modLog._log_type.info, "Searching for prepended/appended tags...")

        Dim tID3v1 As TagID3v1
        Dim tID3v2 As TagID3v2
        Dim tLyrics3 As GenericTag
        Dim tApe As TagApe

        ' get ID3v2
        tID3v2 = New TagID3v2(m_File, 0, False)
        If tID3v2.IsValid Then
            Log(modLog._log_type.info, "Found " & tID3v2.TagNameFromTagType() & " at position " & CStr(tID3v2.TagOffset))
            Tags.Add(tID3v2)
            junk_bytes_top += tID3v2.TagLength
        End If

        ' get ID3v1
        tID3v1 = New TagID3v1(m_File)
        If tID3v1.IsValid Then
            Log(modLog._log_type.info, "Found " & tID3v1.TagNameFromTagType() & " at position " & CStr(tID3v1.TagOffset))
            Tags.Add(tID3v1)
            junk_bytes_bottom += tID3v1.TagLength
        End If

        ' get Lyrics3
        tLyrics3 = New TagLyrics3v2(m_File, junk_bytes_bottom)
        ' Lyrics3v2 is tried first, and Lyrics3v1 is tried only when that fails. Both receive the
        ' same offset.
        If Not tLyrics3.IsValid Then tLyrics3 = New TagLyrics3v1(m_File, junk_bytes_bottom)
        If tLyrics3.IsValid Then
            Log(modLog._log_type.info, "Found " & tLyrics3.TagNameFromTagType() & " at position " & CStr(tLyrics3.TagOffset))
            Tags.Add(tLyrics3)
            junk_bytes_bottom += tLyrics3.TagLength
        End If

        ' get bottom ID3v2
        tID3v2 = New TagID3v2(m_File, junk_bytes_bottom, True)
        If tID3v2.IsValid Then
            Log(modLog._log_type.info, "Found " & tID3v2.TagNameFromTagType() & " at position " & CStr(tID3v2.TagOffset))
            Tags.Add(tID3v2)
            junk_bytes_bottom += tID3v2.TagLength
        End If

        ' get APE
        tApe = New TagApe(m_File, junk_bytes_top, False)
        If tApe.IsValid Then
            Log(modLog._log_type.info, "Found " & tApe.TagNameFromTagType() & " at position " & CStr(tApe.TagOffset))
            Tags.Add(tApe)
            junk_bytes_top += tApe.TagLength
        End If

        ' get bottom APE
        tApe = New TagApe(m_File, junk_bytes_bottom, True)
        If tApe.IsValid Then
            Log(modLog._log_type.info, "Found " & tApe.TagNameFromTagType() & " at position " & CStr(tApe.TagOffset))
            Tags.Add(tApe)
            junk_bytes_bottom += tApe.TagLength
        End If

        If Tags.Count = 0 Then
            Log(modLog._log_type.info, "No Tags found.")
        End If
    End Sub

    ''' <summary>
    ''' Overridable, so subclasses can release more before or after Close. After this call r and f
    ''' can no longer be used.
    ''' </summary>
    Public Overridable Sub Free()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Disposes the underlying stream before closing the reader, then empties Tags and Logger. The
    ''' Logger counters are left as they are.
    ''' </summary>
    Protected Sub Close()
        r.BaseStream.Dispose()
        GC.Collect()
        r.BaseStream.Close()
        r.Close()
        Tags.Clear()
        Logger.Clear()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Pair this with ParsingEnd. The logged duration and GetParsingTime are both t2 - t1.
    ''' </summary>
    Protected Sub ParsingStart()
        t1 = Now.Ticks
    End Sub

    Protected Sub ParsingEnd()
        t2 = Now.Ticks
        ' The tick difference is formatted by modMain.CalculateTimeSpan2 and logged with an empty
        ' title.
        Log(modLog._log_type.info, "", "Analysis complete (" & AudioGuru.modMain.CalculateTimeSpan2(t2 - t1) & ")")
    End Sub

    ''' <summary>
    ''' Public logging always uses an empty title, and the protected overload below lets subclasses
    ''' set one.
    ''' </summary>
    Public Sub Log(ByVal type As AudioGuru.modLog._log_type, ByVal message As String)
        Logger.Add(type, "", message)
    End Sub

    Protected Sub Log(ByVal type As AudioGuru.modLog._log_type, ByVal title As String, ByVal message As String)
        Logger.Add(type, title, message)
    End Sub

    Public ReadOnly Property GetFile() As String
        Get
            Return m_File
        End Get
    End Property

    Public ReadOnly Property GetParsingTime() As Long
        Get
            Return t2 - t1
        End Get
    End Property

    ''' <summary>Returns the Preamble validity.</summary>
    ''' <returns>Preamble validity</returns>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_PreambleOK
        End Get
    End Property

End Class
