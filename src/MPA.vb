''' <summary>
''' Holds shared lookup tables for MPEG audio header fields and a class that parses one frame.
''' MPAFrame seeks to its offset and decodes the 4-byte header through MPAHeader. It can then read a
''' CRC and probe for VBRI, Xing and LAME tags. At the end it leaves the reader at the first byte
''' after the frame, so the caller can build the next MPAFrame from there. AnalyzeFrame indexes
''' mpa_layer_info_sizes by the header's mode and id fields, so that table's row and column order
''' must match those fields.
''' </summary>
Module modMPA
    Public Const MP3_FILE_TYPE_DESCRIPTION As String = "Mpeg Audio"

    ''' <summary>
    ''' Rows of rates in hertz; the entries of 1 fill slots that hold no rate.
    ''' </summary>
    Public mpa_sample_rates(,) As Integer = _
     { _
     {44100, 22050, 1, 11025}, _
     {48000, 24000, 1, 12000}, _
    {32000, 16000, 1, 8000}, _
    {1, 1, 1, 1} _
}

    Public mpa_frame_sizes(,) As Integer = _
    { _
    {384, 384, 1, 384}, _
    {1152, 1152, 1, 1152}, _
    {1152, 576, 1, 576} _
}

    ''' <summary>
    ''' Indexed as 16 by 4 by 3. The first and last outer entries contain only 1s, and the third
    ''' inner row of every other entry is 0.
    ''' </summary>
    Public mpa_bitrates(,,) As Integer = _
    { _
        { _
         {1, 1, 1}, _
         {1, 1, 1}, _
         {1, 1, 1}, _
         {1, 1, 1} _
        }, _
        { _
         {32, 32, 32}, _
         {32, 8, 8}, _
         {0, 0, 0}, _
         {32, 8, 8} _
        }, _
        { _
         {64, 48, 40}, _
         {48, 16, 16}, _
         {0, 0, 0}, _
         {48, 16, 16} _
        }, _
        { _
         {96, 56, 48}, _
         {56, 24, 24}, _
         {0, 0, 0}, _
         {56, 24, 24} _
        }, _
        { _
         {128, 64, 56}, _
         {64, 32, 32}, _
         {0, 0, 0}, _
         {64, 32, 32} _
        }, _
        { _
         {160, 80, 64}, _
         {80, 40, 40}, _
         {0, 0, 0}, _
         {80, 40, 40} _
        }, _
        { _
         {192, 96, 80}, _
         {96, 48, 48}, _
         {0, 0, 0}, _
         {96, 48, 48} _
        }, _
        { _
         {224, 112, 96}, _
         {112, 56, 56}, _
         {0, 0, 0}, _
         {112, 56, 56} _
        }, _
        { _
         {256, 128, 112}, _
         {128, 64, 64}, _
         {0, 0, 0}, _
         {128, 64, 64} _
        }, _
        { _
         {288, 160, 128}, _
         {144, 80, 80}, _
         {0, 0, 0}, _
         {144, 80, 80} _
        }, _
        { _
         {320, 192, 160}, _
         {160, 96, 96}, _
         {0, 0, 0}, _
         {160, 96, 96} _
        }, _
        { _
         {352, 224, 192}, _
         {176, 112, 112}, _
         {0, 0, 0}, _
         {176, 112, 112} _
        }, _
        { _
         {384, 256, 224}, _
         {192, 128, 128}, _
         {0, 0, 0}, _
         {192, 128, 128} _
        }, _
        { _
         {416, 320, 256}, _
         {224, 144, 144}, _
         {0, 0, 0}, _
         {224, 144, 144} _
        }, _
        { _
         {448, 384, 320}, _
         {256, 160, 160}, _
         {0, 0, 0}, _
         {256, 160, 160} _
        }, _
        { _
         {1, 1, 1}, _
         {1, 1, 1}, _
         {1, 1, 1}, _
         {1, 1, 1} _
        } _
    }

    ''' <summary>
    ''' Indexed as (mode, id) in AnalyzeFrame to get the bytes between the header and the first tag;
    ''' mode 0 with id 3 gives 32, and mode 3 with id 3 gives 17.
    ''' </summary>
    Public mpa_layer_info_sizes(,) As Integer = { _
                  {17, 1, 17, 32}, _
                  {17, 1, 17, 32}, _
                  {17, 1, 17, 32}, _
                  {9, 1, 9, 17} _
                  }

    ''' <summary>
    ''' Index 1 maps to an empty string, as index 0 of mpa_layers does.
    ''' </summary>
    Public mpa_ids() As String = _
        { _
            "MPEG Version 2.5", _
            "", _
            "MPEG Version 2", _
            "MPEG Version 1" _
            }
    Public mpa_layers() As String = _
        { _
            "", _
            "Layer III", _
            "Layer II", _
            "Layer I" _
            }

    Public mpa_channel_modes() As String = _
        { _
            "Stereo", _
            "Joint stereo", _
            "Dual channel", _
            "Mono" _
            }

    Public mpa_emphasis() As String = _
        { _
            "None", _
            "50/15ms", _
            "", _
            "CCITT j.17" _
            }

    Public mpa_ext_23() As String = _
        { _
            "bands 4 to 31", _
            "bands 8 to 31", _
            "bands 12 to 31", _
            "bands 16 to 31" _
            }
    ''' <summary>
    ''' Intensity is "on" for odd indexes and mid/side for indexes 2 and 3, so the low bit and the
    ''' high bit of the same 2-bit value select the two settings.
    ''' </summary>
    Public mpa_intensity_stereo() As String = _
        { _
            "off", _
            "on", _
            "off", _
            "on" _
            }

    Public mpa_ms_stereo() As String = _
        { _
            "off", _
            "off", _
            "on", _
            "on" _
        }

    Public MP3_PREAMBLE() As Char = {Chr(&HFFS), Chr(&HE0S)}

End Module

''' <summary>
''' Represents one parsed frame, whose Length is the frame length from its header. The tag headers
''' start as empty placeholders, so their properties return objects even when no tag is found; the
''' VBRI header is the exception and stays Nothing unless a search runs.
''' </summary>
Public Class MPAFrame
    Inherits GenericHeader

    ''' <summary>
    ''' The base constructor stores offset and index before AnalyzeFrame reads Me.Offset.
    ''' </summary>
    Public Sub New(ByRef r As BinaryReaderEx, ByVal offset As Long, ByRef index As Integer, ByVal SearchForHeaders As Boolean)
        MyBase.New(offset, index)
        AnalyzeFrame(r, SearchForHeaders)
    End Sub

    Private m_MPAHeader As New MPAHeader
    Private m_LameHeader As New LAMEHeader
    Private m_XingHeader As New XINGHeader
    Private m_VBRIHeader As VBRIHeader
    Private m_CRC As String

    ''' <summary>
    ''' VBRI is probed at this fixed distance past the header, independent of the CRC and
    ''' side-information sizes.
    ''' </summary>
    Private Const VBRI_OFFSET As Integer = 32

    ''' <summary>
    ''' With a valid header, the reader ends at the byte after the frame; otherwise it stays four
    ''' bytes past Offset and IsValid keeps its default.
    ''' </summary>
    Private Sub AnalyzeFrame(ByVal r As BinaryReaderEx, ByVal SearchForHeaders As Boolean)

        r.BaseStream.Seek(Me.Offset, IO.SeekOrigin.Begin)

        Dim header() As Byte = r.ReadBytes(4)

        Dim mpah As New MPAHeader(Me.Offset, header, Me.Index)

        If mpah.IsValid Then

            m_MPAHeader = mpah
            m_IsValid = True
            m_length = mpah.xFrameLength

            ' Tags begin after the header and the side-information block. A 4-byte stereo MPEG-1
            ' header at 1000 gives 1000 + 4 + 32 = 1036.
            Dim tag_offset As Long = mpah.Offset + mpah.Length + mpa_layer_info_sizes(mpah.m_mode, mpah.m_id)

            'GET CRC
            If mpah.hProtection Then
                ' The CRC directly follows the four header bytes just read, so it must be read
                ' before any other seek, and it pushes the tag position two bytes later.
                m_CRC = r.ReadHexString(2)
                tag_offset += 2
            End If

            If SearchForHeaders Then
                r.BaseStream.Seek(tag_offset, IO.SeekOrigin.Begin)

                ' A valid VBRI header rules out Xing and LAME probing. Otherwise LAME is read
                ' right after the Xing tag if one was found, or at the same position if none was.
                m_VBRIHeader = New VBRIHeader(Me.Offset + Me.m_MPAHeader.Length + VBRI_OFFSET, r)
                If m_VBRIHeader.IsValid Then
                    tag_offset += m_VBRIHeader.Length
                Else
                    m_XingHeader = New XINGHeader(tag_offset, r)
                    If m_XingHeader.IsValid Then
                        tag_offset += m_XingHeader.Length
                    End If

                    m_LameHeader = New LAMEHeader(tag_offset, r)
                    If m_LameHeader.IsValid Then
                        tag_offset += m_LameHeader.Length
                    End If
                End If
            End If

            'Steppng as directly as frame length
            r.BaseStream.Seek(mpah.xFrameLength - mpah.Length, IO.SeekOrigin.Current)

            ' The relative step assumes the reader sits just after the header, but CRC or tag
            ' reads move it. The position is therefore checked and corrected by an absolute seek
            ' to Offset plus frame length, for example 1000 + 417 = 1417.
            If r.BaseStream.Position <> (mpah.Offset + mpah.xFrameLength) Then
                r.BaseStream.Seek(mpah.Offset + mpah.xFrameLength, IO.SeekOrigin.Begin)
            End If

        End If


    End Sub

    Public ReadOnly Property mMPAHeader() As MPAHeader
        Get
            Return m_MPAHeader
        End Get
    End Property

    Public ReadOnly Property mXINGHeader() As XINGHeader
        Get
            Return m_XingHeader
        End Get
    End Property
    Public ReadOnly Property mLAMEHeader() As LAMEHeader
        Get
            Return m_LameHeader
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when SearchForHeaders was False or the frame header was invalid.
    ''' </summary>
    Public ReadOnly Property mVBRIHeader() As VBRIHeader
        Get
            Return m_VBRIHeader
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing unless the header's protection flag was set.
    ''' </summary>
    Public ReadOnly Property CRC() As String
        Get
            Return m_CRC
        End Get
    End Property

End Class
