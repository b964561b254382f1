' Opens a file as an OGG container, checks that the bytes after any leading junk match the page
' preamble, and records the file offset of each page in sequence. That offset list is the shared
' state. GetPage rebuilds a page from a stored offset, and GetHeaderPackets walks those pages to
' split header data into byte arrays with their file offsets. The page scan must run first, and
' the constructor does this through ReadStream.
Imports System.IO
Imports AudioGuru.modLog._log_type
Imports AudioGuru.modOGG._ogg_page_type

''' <summary>
''' Class to access OGG container streams
''' </summary>
''' <remarks></remarks>
Public Class OGGStream : Inherits GenericStream : Implements IGenericStream

    Protected m_page_offsets As New ArrayList
    Protected m_header_packets As New ArrayList
    ''' <summary>
    ''' Start offset of each header packet. For a packet that spans pages, the offset is stored when
    ''' its first segment is read, so entries match m_header_packets index for index once that
    ''' packet completes.
    ''' </summary>
    Protected m_header_packets_offsets As New ArrayList


#Region " Methods (public) "

    ''' <summary>
    ''' It first scans the granule positions of OGG containers
    ''' </summary>
    ''' <param name="file"></param>
    ''' <param name="start_parsing"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False, False)

        ' The type test below is exact, so a subclass instance never ends parsing here.
        ReadStream(file, start_parsing)
        ' Vorbis, FLAC and Speex streams end the parsing time after reading their own headers.
        If Not Me.m_TooSmall AndAlso Me.GetType Is GetType(OGGStream) Then ParsingEnd()

    End Sub

    Public Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream

        ' A file flagged too small gets no preamble check or page scan, which leaves the page list
        ' empty.
        If Not Me.m_TooSmall Then

            ParsingStart()
            m_PreambleOK = Me.HasValidPreamble

            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid OGG container...")
                FindPageOffsets()
            Else
                Log(_log_type.err, "Unable to read file", "File is not a valid OGG container.")
            End If

        End If '_too_small

    End Sub


    ''' <summary>
    ''' All validity checks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble

        'check OGG Preamble
        r.BaseStream.Seek(Me.junk_bytes_top, SeekOrigin.Begin)

        If Me.junk_bytes_top > 0 Then Log(_log_type.warn, "Found unexpected data (ID3 tag?) at BOF", "To avoid compatibility issues, only Vorbis Comment is allowed!")

        ' Any mismatch in the chars that follow the junk bytes marks the file as not OGG.
        Return New String(r.ReadChars(OGG_PAGE_PREAMBLE.Length)) = New String(OGG_PAGE_PREAMBLE)

    End Function


    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

    End Sub

    Protected Sub FindPageOffsets()

        m_page_offsets.Clear()
        r.BaseStream.Seek(Me.junk_bytes_top, SeekOrigin.Begin)

        'Create a page to seek correct values
        Dim page As OGGPage

        Log(_log_type.info, "Searching OGG pages...")

DO_PAGE:    'Create new page from stream
        ' Each page starts where the reader was left, so the loop depends on building a page
        ' leaving the reader at the start of the next one.
        page = New OGGPage(r.BaseStream.Position, r, 0, True)
        If Not page.IsValid Then GoTo PAGES_DONE

        m_page_offsets.Add(page.Offset)

        ' Stops after an EOS page, which is still recorded, or at the end of the stream. An
        ' invalid page stops the scan without being recorded.
        If Not (page.pType = EOS Or r.BaseStream.Position >= r.BaseStream.Length) Then GoTo DO_PAGE

PAGES_DONE:
        Log(_log_type.info, "Found " & m_page_offsets.Count & " OGG pages.")

    End Sub

    ''' <summary>
    ''' Builds a new page from the stored offset on every call and reads through the shared reader.
    ''' </summary>
    Public Function GetPage(ByVal index) As OGGPage

        Return New OGGPage(CLng(m_page_offsets(index)), r, index, False)

    End Function

    ''' <summary>
    ''' Header pages are the leading pages with granule position 0. Each page's segments are handled
    ''' according to its own type and the next page's type. Every segment becomes a whole packet,
    ''' except where a packet crosses into a continuation page.
    ''' </summary>
    Protected Sub GetHeaderPackets()
        Dim tmp_segment_bytes As New ArrayList
        If Not Me.IsValid Then Exit Sub

        Dim p As OGGPage
        For index As Integer = 0 To PageOffsets.Count - 1

            p = GetPage(index)
            If Not (p.IsValid And p.pGranulePosition = 0) Then Exit For
            ' The last page has no next one: its packets end on it, as before a fresh page.
            Dim next_page_type As _ogg_page_type = If(index + 1 < PageOffsets.Count, GetPage(index + 1).pType, Fresh_Packet)

            ' Each page seeks to its own segments, so a type pair that matches no branch below
            ' reads nothing and does not shift later pages.
            r.BaseStream.Seek(p.xFirstSegmentOffset, SeekOrigin.Begin)

            'Headers from p to the next page
            For j As Integer = 0 To p.xSegmentsSizes.Length - 1

                If (p.pType = Fresh_Packet Or p.pType = BOS) And _
                   next_page_type = Fresh_Packet Then
                    Me.m_header_packets_offsets.Add(r.BaseStream.Position)
                    Me.m_header_packets.Add(r.ReadBytes(CInt(p.xSegmentsSizes(j))))
                ElseIf (p.pType = Fresh_Packet Or p.pType = BOS) And _
                   next_page_type = Continued_Packet Then
                    ' Example: a fresh page with segments of 30, 60 and 255 bytes, followed by a
                    ' continuation page, gives packets of 30 and 60 bytes. The 255 bytes start the
                    ' pending buffer, and a 40-byte first segment on the next page completes a
                    ' 295-byte packet below.
                    If j < p.xSegmentsSizes.Length - 1 Then
                        Me.m_header_packets_offsets.Add(r.BaseStream.Position)
                        Me.m_header_packets.Add(r.ReadBytes(CInt(p.xSegmentsSizes(j))))
                    Else 'init tmp_segment_buffer
                        tmp_segment_bytes.Clear()
                        Me.m_header_packets_offsets.Add(r.BaseStream.Position)
                        tmp_segment_bytes.AddRange(r.ReadBytes(CInt(p.xSegmentsSizes(j))))
                    End If
                ElseIf p.pType = Continued_Packet And _
                       next_page_type = Continued_Packet Then

                    tmp_segment_bytes.AddRange(r.ReadBytes(CInt(p.xSegmentsSizes(j))))
                ElseIf p.pType = Continued_Packet And _
                       next_page_type = Fresh_Packet Then
                    ' Only the first segment completes the pending packet. Its offset was already
                    ' stored when the packet began.
                    If j = 0 Then
                        tmp_segment_bytes.AddRange(r.ReadBytes(CInt(p.xSegmentsSizes(j))))
                        Me.m_header_packets.Add(tmp_segment_bytes.ToArray(GetType(System.Byte)))
                        tmp_segment_bytes.Clear()
                    Else
                        Me.m_header_packets_offsets.Add(r.BaseStream.Position)
                        Me.m_header_packets.Add(r.ReadBytes(CInt(p.xSegmentsSizes(j))))
                    End If
                End If
            Next
        Next
    End Sub

#End Region


#Region " Interface implementation "

    Public Overrides Sub Free() Implements IGenericStream.Free

        m_header_packets.Clear()
        m_page_offsets.Clear()

        System.GC.Collect()

        Me.Close()

    End Sub

#End Region


#Region " Properties (public) "

    ''' <summary>
    ''' Returns the live list, not a copy, so changes made by callers affect GetPage and TotalPages.
    ''' </summary>
    Public ReadOnly Property PageOffsets() As ArrayList
        Get
            Return m_page_offsets
        End Get
    End Property

    Public ReadOnly Property TotalPages() As Integer
        Get
            Return m_page_offsets.Count
        End Get
    End Property

#End Region


End Class 'end class OGGStream
