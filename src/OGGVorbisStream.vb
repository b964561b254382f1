''' <summary>
''' Ogg Vorbis: the identification and comment header packets of a Vorbis stream.
''' </summary>
Public Class OGGVorbisStream
    Inherits OGGStream

    Public Const OGG_VORBIS_FILE_TYPE_DESCRIPTION As String = "Ogg Vorbis"
    ''' <summary>
    ''' The comment packet starts with its type byte (3) and "vorbis" before the comment itself.
    ''' </summary>
    Private Const Comment_Preamble_Length As Long = 7
    Private m_header As VorbisHeader
    Private m_comment As TagVorbisComment

    Public Sub New(ByVal [file] As String, ByVal start_parsing As Boolean)
        MyBase.New([file], start_parsing)
        If Not Me.m_TooSmall Then
            If Me.m_PreambleOK Then
                Me.GetHeaderPackets()
                ' Other Ogg streams fail here, so the caller can try the next codec.
                Me.m_PreambleOK = Me.m_header_packets.Count > 0 AndAlso Me.ReadHeaders()
            End If

            If Me.m_PreambleOK Then
                Me.Log(_log_type.info, "File seems to be a valid OGG-Vorbis...")
                Me.CalculateStreamSummary()
            Else
                Me.Log(_log_type.err, "Unable to read file", "File is not a valid OGG-Vorbis.")
            End If

            'stop parsing
            Me.ParsingEnd()
        End If
    End Sub

    ''' <summary>
    ''' Reads the identification header from the first packet and the comment from the second.
    ''' </summary>
    Private Function ReadHeaders() As Boolean
        Me.m_header = New VorbisHeader(CLng(Me.m_header_packets_offsets(0)), CType(Me.m_header_packets(0), Byte()))
        If Not Me.m_header.IsValid Then Return False
        Me.Log(_log_type.info, "", "Found Vorbis Header at position " + Me.m_header.Offset.ToString)

        If Me.m_header_packets.Count > 1 Then
            Me.m_comment = New TagVorbisComment(CLng(Me.m_header_packets_offsets(1)), CType(Me.m_header_packets(1), Byte()), Comment_Preamble_Length)
            If Me.m_comment.IsValid Then
                Me.Log(_log_type.info, "", "Found " + Me.m_comment.TagNameFromTagType + " at position " + Me.m_comment.TagOffset.ToString)
                Me.Tags.Add(Me.m_comment)
            End If
        End If
        Return True
    End Function

    Private Sub CalculateStreamSummary()
        Me.Log(_log_type.info, "Calculating additional info...")
        With Me.StreamInfoSummary
            .Type = OGG_VORBIS_FILE_TYPE_DESCRIPTION
            .SizeCompressed = Me.r.BaseStream.Length
            .Channels = Me.m_header.hChannels
            .SampleRate = Me.m_header.hSampleRate
            .AverageBitrate = Me.m_header.hBitrateNominal
            ' The last page's granule position counts the samples per channel.
            .TotalSamples = Me.GetPage(Me.TotalPages - 1).pGranulePosition
            .PlaytingTime = CDbl(.TotalSamples / .SampleRate) * 1000
            ' Vorbis keeps no bit depth; the decoder gives 16-bit samples.
            .SizeUncompressed = CLng(.SampleRate * .Channels * 2 * .PlaytingTime / 1000)
            .CompressionRatio = CDbl(.SizeCompressed / .SizeUncompressed) * 100
            .Lossless = False
            .Version = If(Me.m_comment IsNot Nothing AndAlso Me.m_comment.IsValid, Me.m_comment.Vendor, "")
        End With
    End Sub

#Region "properties"
    Public ReadOnly Property Header() As VorbisHeader
        Get
            Return Me.m_header
        End Get
    End Property
#End Region
End Class
