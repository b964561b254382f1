Imports System.IO

''' <summary>
''' Parses a True Audio file: the header, the seek table right after it and one entry per frame.
''' </summary>
Public Class TTAStream : Inherits GenericStream : Implements IGenericStream

#Region " Class variables "
    Private m_header As TTAHeader
    Private m_seektable As TTASeektable
    ''' <summary>
    ''' Filled by ReadStream only when the seek table is valid, with one entry per frame; otherwise
    ''' it stays empty. Because it is created here, Frames never returns Nothing.
    ''' </summary>
    Private m_frames As New List(Of TTAFrame)
#End Region

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False, False)
        ReadStream(file, start_parsing)
    End Sub

    Public Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream

        ' Nothing is parsed for files the base class flags as too small.
        If Not m_TooSmall Then
            ' HasValidPreamble also sets m_header, so it must run before the header's Offset and
            ' Length are used below.
            m_PreambleOK = HasValidPreamble()

            ParsingStart()

            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid TTA file...")
                Log(_log_type.info, "", "Found TTA Header at position " & m_header.Offset)

                ' The seek table starts right after the header, at the header's offset plus its
                ' length. It is read with one entry per frame from the header's xTotalFrames.
                m_seektable = New TTASeektable(m_header.Offset + m_header.Length, r, m_header.xTotalFrames)
                If m_seektable.IsValid Then
                    Log(_log_type.info, "", "Found TTA Seektable at position " & m_seektable.Offset)
                    ' Each TTAFrame is built from entry i of the seek table. A header with zero
                    ' frames leaves the list empty.
                    For i As Integer = 0 To CInt(m_header.xTotalFrames) - 1
                        m_frames.Add(New TTAFrame(m_seektable, i, r))
                    Next
                    Log(_log_type.info, "", "Found " & m_frames.Count & " TTA frames.")
                Else
                    Log(_log_type.err, "", "Found invalid TTA Seektable at position " & m_seektable.Offset)
                End If

                ' The summary uses only header fields and the stream length, so it is computed
                ' even when the seek table is invalid.
                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid TTA file.")
            End If

            ParsingEnd()
        End If
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        ' The header is read after the leading junk bytes that the base class counts, not at file
        ' offset 0.
        m_header = New TTAHeader(junk_bytes_top, r)
        Return m_header.IsValid
    End Function

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

        Log(_log_type.info, "Calculating additional info...")

        StreamInfoSummary.Type = TTA_FILE_TYPE_DESCRIPTION
        StreamInfoSummary.Version = m_header.hMajorVersion
        StreamInfoSummary.Channels = m_header.hChannels
        StreamInfoSummary.BitsPerSample = m_header.hBitsPerSample
        StreamInfoSummary.SampleRate = m_header.hSampleRate
        StreamInfoSummary.TotalSamples = m_header.hTotalSamples
        StreamInfoSummary.TotalFrames = m_header.xTotalFrames
        StreamInfoSummary.SizeCompressed = r.BaseStream.Length
        ' Milliseconds, e.g. 441,000 samples at 44100 Hz give 10,000.
        StreamInfoSummary.PlaytingTime = StreamInfoSummary.TotalSamples * 1000 / StreamInfoSummary.SampleRate
        ' Bytes of the decoded audio, e.g. 44100 Hz, 2 channels and 16 bits over 10,000 ms give
        ' 44100 × 2 × 2 × 10 = 1,764,000.
        StreamInfoSummary.SizeUncompressed = Math.Round((StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000), 0)
        ' Percent of the decoded size, e.g. a 1,000,000-byte file against 1,764,000 bytes gives
        ' about 56.7.
        StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
        ' Bits per millisecond, which equals kbit/s.
        StreamInfoSummary.AverageBitrate = (StreamInfoSummary.SizeCompressed * 8) / (StreamInfoSummary.PlaytingTime)
        StreamInfoSummary.Lossless = True
        StreamInfoSummary.MD5 = ""
    End Sub

    ''' <summary>
    ''' Releasing the stream closes the reader that r wraps.
    ''' </summary>
    Public Overrides Sub Free() Implements IGenericStream.Free
        Close()
    End Sub

#Region " Class public properties "
    Public ReadOnly Property Header() As TTAHeader
        Get
            Return m_header
        End Get
    End Property

    Public ReadOnly Property Seektable() As TTASeektable
        Get
            Return m_seektable
        End Get
    End Property

    Public ReadOnly Property Frames() As List(Of TTAFrame)
        Get
            Return m_frames
        End Get
    End Property
#End Region
End Class
