''' <summary>
''' Speex in Ogg: the Speex header packet and the comment packet that follows it.
''' </summary>
Public Class OGGSpeexStream
    Inherits OGGStream

    Private m_header As SpeexHeader
    Private m_comment As SpeexComment

    Public Sub New(ByVal [file] As String, ByVal start_parsing As Boolean)
        MyBase.New([file], start_parsing)
        If Not Me.m_TooSmall Then
            If Me.m_PreambleOK Then
                Me.GetHeaderPackets()
                Me.m_PreambleOK = Me.m_header_packets.Count > 0 AndAlso Me.ReadHeaders()
            End If

            If Me.m_PreambleOK Then
                Me.Log(_log_type.info, "File seems to be a valid OGG-Speex...")
                Me.CalculateStreamSummary()
            Else
                Me.Log(_log_type.err, "Unable to read file", "File is not a valid OGG-Speex.")
            End If

            'stop parsing
            Me.ParsingEnd()
        End If
    End Sub

    ''' <summary>
    ''' Reads the Speex header from the first packet and the comment from the second.
    ''' </summary>
    Private Function ReadHeaders() As Boolean
        Me.m_header = New SpeexHeader(CLng(Me.m_header_packets_offsets(0)), CType(Me.m_header_packets(0), Byte()))
        If Not Me.m_header.IsValid Then Return False
        Me.Log(_log_type.info, "", "Found Speex Header at position " + Me.m_header.Offset.ToString)

        If Me.m_header_packets.Count > 1 Then
            Me.m_comment = New SpeexComment(CLng(Me.m_header_packets_offsets(1)), CType(Me.m_header_packets(1), Byte()))
            If Me.m_comment.IsValid AndAlso Me.m_comment.cTagVorbisComment.IsValid Then
                Me.Log(_log_type.info, "", "Found " + Me.m_comment.cTagVorbisComment.TagNameFromTagType + " at position " + Me.m_comment.Offset.ToString)
                Me.Tags.Add(Me.m_comment.cTagVorbisComment)
            End If
        End If
        Return True
    End Function

    Private Sub CalculateStreamSummary()
        Me.Log(_log_type.info, "Calculating additional info...")
        With Me.StreamInfoSummary
            .Type = SPEEX_FILE_TYPE_DESCRIPTION
            .SizeCompressed = Me.r.BaseStream.Length
            .Channels = Me.m_header.hChannels
            .SampleRate = Me.m_header.hSampleRate
            ' The last page's granule position counts the samples per channel.
            .TotalSamples = Me.GetPage(Me.TotalPages - 1).pGranulePosition
            .PlaytingTime = CDbl(.TotalSamples / .SampleRate) * 1000
            ' A bitrate of -1 is not given; the stream's bits over its playing time are taken then.
            .AverageBitrate = If(Me.m_header.hBitrate > 0, Me.m_header.hBitrate / 1000, .SizeCompressed * 8 / .PlaytingTime)
            ' Speex keeps no bit depth; the decoder gives 16-bit samples.
            .SizeUncompressed = CLng(.SampleRate * .Channels * 2 * .PlaytingTime / 1000)
            .CompressionRatio = CDbl(.SizeCompressed / .SizeUncompressed) * 100
            .Lossless = False
            .Version = If(Me.m_comment IsNot Nothing AndAlso Me.m_comment.cTagVorbisComment.IsValid, Me.m_comment.cTagVorbisComment.Vendor, "")
        End With
    End Sub

#Region "properties"
    Public ReadOnly Property Header() As SpeexHeader
        Get
            Return Me.m_header
        End Get
    End Property

    Public ReadOnly Property Comment() As SpeexComment
        Get
            Return Me.m_comment
        End Get
    End Property
#End Region
End Class
