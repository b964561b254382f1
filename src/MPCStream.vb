' Opens a file through the base stream class and detects Musepack SV7 or SV8 from the bytes at
' junk_bytes_top. For SV7 it reads one fixed header. For SV8 it walks packets in sequence, builds
' typed objects for known IDs, records only the offsets of audio packets and keeps unknown packets
' as plain headers. Both paths then fill StreamInfoSummary. The shared reader r carries position
' between steps, so each typed packet constructor relies on the header constructor leaving r just
' after the size field.
Imports System.IO

Public Class MPCStream
    Inherits GenericStream
    Implements IGenericStream

#Region "Variables"

    ''' <summary>
    ''' Stays UNKNOWN unless HasValidPreamble matches a preamble.
    ''' </summary>
    Private m_StreamVersion As mpc_stream_version = mpc_stream_version.UNKNOWN
    ''' <summary>
    ''' Starts as an unread placeholder, so SV7Header is never Nothing for SV8 or unrecognised
    ''' files.
    ''' </summary>
    Private m_SV7Header As New MPCSV7Header
    Private m_SV8Packets As New List(Of MPCSV8_PacketHeader)

    ''' <summary>
    ''' Audio packets are not kept as objects; GetAudioPacket rebuilds one from the start offset
    ''' stored at its index here.
    ''' </summary>
    Private m_SV8AP_Offsets As New List(Of Long)

#End Region

#Region "Constructors"

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False)

        Me.ReadStream(file, start_parsing)
    End Sub

#End Region

#Region "Generic interface methods"

    Protected Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        ' Files the base class marks as too small are skipped entirely, which leaves the version
        ' UNKNOWN and no summary filled.
        If Not m_TooSmall Then
            m_PreambleOK = Me.HasValidPreamble

            ' Start parsing
            ParsingStart()

            If m_PreambleOK AndAlso m_StreamVersion = mpc_stream_version.SV7 Then
                Log(_log_type.info, "File seems to be a valid Musepack SV7 file...")
                ' Read first stream info header
                m_SV7Header = New MPCSV7Header(junk_bytes_top, r)
                If m_SV7Header.IsValid Then
                    Log(_log_type.info, "Found header at position " & m_SV7Header.Offset)
                Else
                    Log(_log_type.err, "An error occurred while trying to read the header at position " & m_SV7Header.Offset)
                End If

                ' Calculate additional Info
                Me.CalculateStreamSummary()
            ElseIf m_PreambleOK AndAlso m_StreamVersion = mpc_stream_version.SV8 Then
                Log(_log_type.info, "File seems to be a valid Musepack SV8 file...")
                ' Read all packets
                Dim packet_index As Integer
                Dim pHead As MPCSV8_PacketHeader

                Do
                    ' The header constructor reads the ID and size from the current position,
                    ' which first comes from HasValidPreamble stopping right after the SV8
                    ' preamble, and leaves r at the packet body for the typed constructors below.
                    pHead = New MPCSV8_PacketHeader(r.BaseStream.Position, r, packet_index)

                    If pHead.IsValid Then
                        Log(_log_type.info, "Found " & pHead.PacketIdToHexString & " at position " & pHead.Offset)
                        Select Case pHead.PacketID
                            Case MPCSV8_PACKET_SH
                                m_SV8Packets.Add(New MPCSV8_SH(pHead, r))
                            Case MPCSV8_PACKET_RG
                                m_SV8Packets.Add(New MPCSV8_RG(pHead, r))
                            Case MPCSV8_PACKET_EI
                                m_SV8Packets.Add(New MPCSV8_EI(pHead, r))
                            Case MPCSV8_PACKET_SO
                                m_SV8Packets.Add(New MPCSV8_SO(pHead, r))
                            Case MPCSV8_PACKET_AP
                                ' Only the offset is stored here; the body stays unread until
                                ' GetAudioPacket is called.
                                m_SV8AP_Offsets.Add(pHead.Offset)
                            Case MPCSV8_PACKET_ST
                                m_SV8Packets.Add(New MPCSV8_ST(pHead, r))
                            Case MPCSV8_PACKET_SE
                                m_SV8Packets.Add(New MPCSV8_SE(pHead, r))
                            Case Else
                                Log(_log_type.warn, "", "Found unsupported packet " & pHead.PacketIdToHexString & " at position " & pHead.Offset)
                                ' Unrecognised packets are still listed, as plain headers.
                                m_SV8Packets.Add(pHead)
                        End Select

                        ' Seeking to start plus length, rather than trusting how much the body
                        ' reads consumed, places r at the next packet; a packet at 100 with length
                        ' 20 leads to 120.
                        r.BaseStream.Seek(pHead.Offset + pHead.Length, SeekOrigin.Begin)
                    Else
                        Log(_log_type.err, "Found Invalid " & pHead.PacketIdToHexString & " at position " & pHead.Offset)
                        ' A header that fails to read ends the scan, keeping the packets found so
                        ' far.
                        Exit Do
                    End If

                    ' The index counts every packet in the file, and the loop stops once the next
                    ' start reaches the file length minus junk_bytes_bottom.
                    packet_index += 1
                Loop While pHead.Offset + pHead.Length < r.BaseStream.Length - junk_bytes_bottom ' Prevent endless loop

                ' Calculate additional Info
                Me.CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid Musepack file.")
            End If

            ' End parsing
            ParsingEnd()
        End If
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        ' Moves the pointer from anywhere to an offset where the preamble is found
        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)
        ' Both checks read from the same start, and the SV8 check runs last, so it wins if both
        ' preambles match.
        If New String(r.ReadChars(MPC_SV7_PREAMBLE.Length)) = New String(MPC_SV7_PREAMBLE) Then
            m_StreamVersion = mpc_stream_version.SV7
        End If
        ' The first ReadChars moved the position, so it is reset before the second comparison.
        r.BaseStream.Seek(junk_bytes_top, SeekOrigin.Begin)
        If New String(r.ReadChars(MPC_SV8_PREAMBLE.Length)) = New String(MPC_SV8_PREAMBLE) Then
            m_StreamVersion = mpc_stream_version.SV8
        End If

        Return m_StreamVersion <> mpc_stream_version.UNKNOWN
    End Function

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary
        If Me.m_StreamVersion = mpc_stream_version.SV7 AndAlso m_SV7Header.IsValid Then
            Log(_log_type.info, "Calculating additional info...")

            StreamInfoSummary.Type = MPC_FILE_TYPE_DESCRIPTION
            StreamInfoSummary.Version = m_SV7Header.Version
            StreamInfoSummary.SampleRate = m_SV7Header.SampleFreq
            ' Every frame except the last holds 1152 samples, so 100 frames with a last frame of
            ' 500 samples at 44100 Hz give (99 * 1152 + 500) / 44100 * 1000, about 2597 ms.
            StreamInfoSummary.PlaytingTime = ((m_SV7Header.FrameCount - 1) * 1152 + m_SV7Header.LastFrameLength) / StreamInfoSummary.SampleRate * 1000 ' in ms
            ' Converts bytes to kilobits and divides by seconds, so 300000 bytes over 2597 ms give
            ' about 924 kbit/s.
            StreamInfoSummary.AverageBitrate = r.BaseStream.Length * 8 / 1000 / StreamInfoSummary.PlaytingTime * 1000
            StreamInfoSummary.SizeCompressed = r.BaseStream.Length
            StreamInfoSummary.TotalSamples = CLng(StreamInfoSummary.SampleRate * StreamInfoSummary.PlaytingTime / 1000)
            StreamInfoSummary.Channels = 0
            StreamInfoSummary.BitsPerSample = 0
            ' Assumes 2 channels of 2 bytes per sample for the uncompressed size.
            StreamInfoSummary.SizeUncompressed = CLng(StreamInfoSummary.SampleRate * 2 * 2 * StreamInfoSummary.PlaytingTime / 1000)
            StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
            StreamInfoSummary.TotalFrames = m_SV7Header.FrameCount
            StreamInfoSummary.Lossless = False
            StreamInfoSummary.MD5 = ""
        ElseIf Me.m_StreamVersion = mpc_stream_version.SV8 AndAlso m_SV8Packets.Count > 0 Then
            Log(_log_type.info, "Calculating additional info...")

            StreamInfoSummary.Type = MPC_FILE_TYPE_DESCRIPTION
            StreamInfoSummary.SizeCompressed = r.BaseStream.Length
            StreamInfoSummary.Lossless = False
            StreamInfoSummary.MD5 = ""

            For Each oPacket As MPCSV8_PacketHeader In m_SV8Packets
                ' Only stream header packets feed the summary; if several exist, the last one's
                ' values remain, and with none, the fields set above are the only ones filled.
                If TypeOf (oPacket) Is MPCSV8_SH Then
                    Dim SH As MPCSV8_SH = DirectCast(oPacket, MPCSV8_SH)

                    StreamInfoSummary.Version = SH.StreamVersion
                    StreamInfoSummary.SampleRate = SH.Samplerate
                    ' The sample count divided by the rate gives seconds, so 441000 samples at
                    ' 44100 Hz give 10000 ms.
                    StreamInfoSummary.PlaytingTime = (SH.SampleCount / SH.Samplerate) * 1000 ' in ms
                    StreamInfoSummary.AverageBitrate = r.BaseStream.Length * 8 / 1000 / StreamInfoSummary.PlaytingTime * 1000
                    StreamInfoSummary.TotalSamples = SH.SampleCount
                    StreamInfoSummary.Channels = SH.ChannelCount
                    StreamInfoSummary.BitsPerSample = 0
                    StreamInfoSummary.SizeUncompressed = CLng(SH.Samplerate * 2 * 2 * StreamInfoSummary.PlaytingTime / 1000)
                    StreamInfoSummary.CompressionRatio = (StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed) * 100
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The index counts audio packets only, not all packets; an index outside m_SV8AP_Offsets makes
    ''' the list throw ArgumentOutOfRangeException. The seek is needed because the header
    ''' constructor reads from the current position and uses the offset argument only to record it.
    ''' </summary>
    Function GetAudioPacket(ByVal index As Integer) As MPCSV8_AP
        ' Read next audio packet header
        r.BaseStream.Seek(m_SV8AP_Offsets.Item(index), SeekOrigin.Begin)
        Return New MPCSV8_AP(New MPCSV8_PacketHeader(m_SV8AP_Offsets.Item(index), r, index), r)
    End Function

    ''' <summary>
    ''' Closes the stream.
    ''' </summary>
    Overrides Sub Free() Implements IGenericStream.Free
        Me.Close()
    End Sub

#End Region

#Region "Properties"

    ReadOnly Property StreamVersion As mpc_stream_version
        Get
            Return m_StreamVersion
        End Get
    End Property

    ReadOnly Property SV7Header As MPCSV7Header
        Get
            Return m_SV7Header
        End Get
    End Property

    ReadOnly Property SV8Packets As List(Of MPCSV8_PacketHeader)
        Get
            ' Returns the live list, so changes made by callers alter this stream's packets.
            Return m_SV8Packets
        End Get
    End Property

#End Region

End Class
