' Parses one Ogg page header at a given offset and works out how long the page is. It checks the
' "OggS" capture pattern, then reads the version, header-type flags, granule position, serial and
' page numbers, and checksum. It then reads the segment table to find packet piece sizes and the
' page's full length. With SeekToEOP the reader is left at the next page's start, so pages can be
' read one after another. Otherwise the reader stays at the first payload byte.
Imports System.IO
Public Class OGGPage
    Inherits GenericHeader

    Private m_version As String
    Private m_type As _ogg_page_type
    Private m_granule_position As Long
    Private m_serial_number As Integer
    Private m_page_number As Integer
    Private m_checksum As String
    Private m_segment_bytes As Long
    Private m_segments_sizes() As Integer
    Private m_segments_total_size As Long

    ''' <summary>
    ''' Fixed header bytes before the segment table.
    ''' </summary>
    Private Shared HEADER_SIZE As Integer = 27

    Sub New(ByVal offset As Long, ByRef r As BinaryReaderEx, ByVal index As Integer, ByVal SeekToEOP As Boolean)
        MyBase.New(offset, index)
        Me.ReadPage(r, SeekToEOP)
    End Sub
    Public Sub ReadPage(ByRef r As BinaryReaderEx, ByVal SeekToEOP As Boolean)
        Try
            ' Seeks to the page offset first, so ReadPage works whatever the reader's current
            ' position.
            r.BaseStream.Seek(MyBase.m_offset, IO.SeekOrigin.Begin)
            ' On a mismatch nothing else is read and the page stays invalid.
            Me.m_IsValid = New String(r.ReadChars(OGG_PAGE_PREAMBLE.Length)) = New String(OGG_PAGE_PREAMBLE)
            If Me.m_IsValid Then
                ' The version byte is kept as text by implicit conversion, e.g. 0 becomes "0".
                Me.m_version = r.ReadByte
                ' Flags can combine, e.g. BOS with EOS gives 6, which has no named member.
                Me.m_type = CType(r.ReadByte, _ogg_page_type)
                Me.m_granule_position = r.ReadInt64
                Me.m_serial_number = r.ReadInt32
                Me.m_page_number = r.ReadInt32
                Me.m_checksum = r.ReadHexString(4)
                ' The segment table holds 0 to 255 lacing bytes.
                Me.m_segment_bytes = CType(r.ReadByte, Integer)
                Dim temp_segments_lengths() As Byte = r.ReadBytes(CType(Me.m_segment_bytes, Integer))

                Me.m_segments_sizes = Me.GetSizesOfAllSegments(temp_segments_lengths)
                Me.m_segments_total_size = Me.GetLengthOfAllSegments(temp_segments_lengths)
                ' One segment of 30 bytes gives 27 + 1 + 30 = 58 bytes.
                Me.m_length = HEADER_SIZE + Me.m_segment_bytes + Me.m_segments_total_size

                Array.Clear(temp_segments_lengths, 0, temp_segments_lengths.Length)

                If SeekToEOP Then
                    'so I will be ready for the next page
                    r.BaseStream.Seek(Me.m_segments_total_size, SeekOrigin.Current)
                End If
            End If
        Catch ex As Exception
            ' A short read near the end of the stream lands here and marks the page invalid.
            Me.m_IsValid = False
        End Try
    End Sub
   
    ''' <summary>
    ''' Sums the lacing values: 255, 255 and 10 give 520 payload bytes.
    ''' </summary>
    Private Function GetLengthOfAllSegments(ByVal segment_lengths() As Byte) As Long
        Dim size As Long = 0, segment_length As Byte
        For Each segment_length In segment_lengths
            size = size + CType(segment_length, Integer)
        Next
        Return size
    End Function
    ''' <summary>
    ''' Groups lacing values into packet pieces. A 255 continues the current piece, and a value
    ''' below 255 ends it. The last value always closes the piece: 255, 255, 10, 40 give 520 and 40,
    ''' and a page ending 255, 255 gives 510 for a packet continuing on the next page.
    ''' </summary>
    Private Function GetSizesOfAllSegments(ByVal bytes() As Byte) As Integer()
        Dim segments_array As New ArrayList
        Dim current_segment_size As Integer = 0
        For i As Integer = 0 To bytes.Length - 1
            current_segment_size += bytes(i)
            If bytes(i) < &HFF Or i = bytes.Length - 1 Then
                segments_array.Add(current_segment_size)
                current_segment_size = 0
            End If
        Next
        Return CType(segments_array.ToArray(GetType(Integer)), Integer())
    End Function

#Region "properties"
    Public ReadOnly Property pVersion() As String
        Get
            Return Me.m_version
        End Get
    End Property
    Public ReadOnly Property pType() As _ogg_page_type
        Get
            Return Me.m_type
        End Get
    End Property
    Public ReadOnly Property pGranulePosition() As Long
        Get
            Return Me.m_granule_position
        End Get
    End Property
    Public ReadOnly Property pSerialNumber() As Integer
        Get
            Return Me.m_serial_number
        End Get
    End Property
    Public ReadOnly Property pPageNumber() As Integer
        Get
            Return Me.m_page_number
        End Get
    End Property
    Public ReadOnly Property pCheckSum() As String
        Get
            Return Me.m_checksum
        End Get
    End Property
    Public ReadOnly Property pSegmentsBytesCount() As Integer
        Get
            Return CType(Me.m_segment_bytes, Integer)
        End Get
    End Property
    Public ReadOnly Property xFirstSegmentOffset() As Long
        Get
            ' Absolute file offset of the first payload byte, just after the segment table.
            Return Me.m_offset + HEADER_SIZE + Me.m_segment_bytes
        End Get
    End Property
    Public ReadOnly Property xSegmentsSizes() As Integer()
        Get
            Return Me.m_segments_sizes
        End Get
    End Property
    Public ReadOnly Property xSegmentsTotalSize() As Long
        Get
            Return Me.m_segments_total_size
        End Get
    End Property
#End Region
End Class
