''' <summary>
''' Parses an ASF file after the base class has opened it. ReadStream checks that the object at
''' junk_bytes_top is the Header Object, collects the top-level objects into TopLevelObjects, and
''' then builds StreamInfoSummary and an ASF tag from the header's child objects. Top-level objects
''' whose GUID is known are parsed by dedicated classes that keep reading from the shared reader r;
''' all others are kept as bare headers. After each object the reader seeks to that object's offset
''' plus its declared size, so how much a subclass read does not decide where the next object
''' starts.
''' </summary>
Public Class ASFStream : Inherits GenericStream : Implements IGenericStream

#Region " Class variables "
    Private m_TopLevelObjects As New List(Of ASFObject)
#End Region

#Region " Class public properties "
    Public ReadOnly Property TopLevelObjects() As List(Of ASFObject)
        Get
            Return m_TopLevelObjects
        End Get
    End Property
#End Region

    Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, False, True)
        ReadStream(file, start_parsing)
    End Sub

    Protected Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        ' When the base class has flagged the file as too small, nothing is parsed or logged.
        If Not m_TooSmall Then
            m_PreambleOK = HasValidPreamble()
            ParsingStart()
            If m_PreambleOK Then
                Log(_log_type.info, "File seems to be a valid ASF...")
                ' CalculateStreamSummary walks TopLevelObjects, so the objects have to be read
                ' first.
                ReadTopLevelObjects(r)
                CalculateStreamSummary()
            Else
                Log(_log_type.err, "Unable to read file", "Stream is not a valid ASF file.")
            End If
            ParsingEnd()
        End If
    End Sub

    Private Sub ReadTopLevelObjects(ByRef r As BinaryReaderEx)
        Dim index As Integer = 0
        Log(_log_type.info, "Calculating additional info...")

        'Read in all top-level objects
        r.BaseStream.Seek(junk_bytes_top, IO.SeekOrigin.Begin)
        Do
            ' The offset is captured before ReadBytes advances the stream past the 24 header
            ' bytes.
            Dim asf_header As New ASFObject(r.BaseStream.Position, r.ReadBytes(24), index)
            ' A zero length would seek back to the same offset forever, so it ends the walk just
            ' as an invalid or truncated header does.
            If asf_header.IsValid AndAlso asf_header.Length > 0 Then
                Log(_log_type.info, "Found " & asf_header.ObjectName & " at position " & asf_header.Offset)
                Select Case asf_header.ObjectGUID
                    ' Each subclass constructor copies the header and continues reading from r
                    ' right after the 24 header bytes.
                    Case "75B22630-668E-11CF-A6D9-00AA0062CE6C" : m_TopLevelObjects.Add(New ASFTLHeaderObject(asf_header, r))              'Header Object
                    Case "75B22636-668E-11CF-A6D9-00AA0062CE6C" : m_TopLevelObjects.Add(New ASFTLDataObject(asf_header, r))                'Data Object
                    Case "33000890-E5B1-11CF-89F4-00A0C90349CB" : m_TopLevelObjects.Add(New ASFTLSimpleIndexObject(asf_header, r))         'Simple Index Object
                    Case "D6E229D3-35DA-11D1-9034-00A0C90349BE" : m_TopLevelObjects.Add(New ASFTLIndexObject(asf_header, r))               'Index Object
                    Case "FEB103F8-12AD-4C64-840F-2A1D2F7AD48C" : m_TopLevelObjects.Add(New ASFTLMediaObjectIndexObject(asf_header, r))   'Media Object Index Object
                    Case "3CB73FD0-0C4A-4803-953D-EDF7B6228F0C" : m_TopLevelObjects.Add(New ASFTLTimecodeIndexObject(asf_header, r))      'Timecode Index Object
                    ' Objects with an unknown GUID are still listed, with their offset and size.
                    Case Else : m_TopLevelObjects.Add(asf_header)
                End Select
            Else
                Log(_log_type.err, "Found Invalid " & asf_header.ObjectName & " at position " & asf_header.Offset)
                Exit Do
            End If
            index = index + 1
            ' Example: an object at offset 30 with size 5000 makes the next header read start at
            ' 5030.
            r.BaseStream.Seek(asf_header.Offset + asf_header.Length, IO.SeekOrigin.Begin)
        Loop Until r.BaseStream.Position >= r.BaseStream.Length
    End Sub

    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        r.BaseStream.Seek(junk_bytes_top, IO.SeekOrigin.Begin)
        ' AndAlso skips the header read unless the file is longer than 24 bytes. The GUID is then
        ' compared with the upper-case Header Object GUID that ReadGUID produces.
        Return (r.BaseStream.Length > 24 AndAlso _
                (New ASFObject(junk_bytes_top, r.ReadBytes(24), 0).ObjectGUID.Equals("75B22630-668E-11CF-A6D9-00AA0062CE6C")))
    End Function

    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary
        Dim audio_stream_id As Integer
        Dim tl_obj As ASFObject
        Dim hdr_obj As ASFObject
        Dim codec_entry As ASFCodecEntry
        Dim bitrate_record As ASFBitrateRecord
        Dim hdr_ext_obj As ASFObject
        Dim meta_obj As ASFObject
        Dim meta_lib_obj As ASFObject
        Dim asf_tag As New TagASF

        ' Stays 0 until an audio Stream Properties Object is seen. Bitrate records are matched
        ' against this value, so a Stream Bitrate Properties Object placed earlier in the header
        ' finds no audio stream.
        audio_stream_id = 0
        ' Replaced by an audio codec's name when the Codec List Object has one.
        StreamInfoSummary.Type = "Windows Media Audio/Video"
        ' The compressed size is the whole file length, including non-audio objects.
        StreamInfoSummary.SizeCompressed = r.BaseStream.Length
        StreamInfoSummary.MD5 = ""

        For Each tl_obj In m_TopLevelObjects
            'Top Level Header Object
            If TypeOf tl_obj Is ASFTLHeaderObject Then
                For Each hdr_obj In CType(tl_obj, ASFTLHeaderObject).HeaderObjects
                    '---------------------------------------------
                    'Simple Top-Level Objects:
                    'Windows Media Audio keeps:
                    'File Properties Object
                    'Stream Properties Object
                    'Codec List Object
                    'Stream Bitrate Properties Object
                    'Content Description Object
                    'Extended Content Description Object
                    'Header Extension Object:
                    '   Metadata Object
                    '   Metadata Library Object
                    '   Extended Stream Properties Object
                    '   Padding Object
                    'AND ONLY 1 OF IT!!!111
                    'Data Object
                    '---------------------------------------------
                    'File Properties Object
                    If TypeOf hdr_obj Is ASFFilePropertiesObject Then
                        With CType(hdr_obj, ASFFilePropertiesObject)
                            ' If several File Properties Objects are present, the last one sets
                            ' the playing time.
                            StreamInfoSummary.PlaytingTime = .PlayDuration - .Preroll
                        End With
                    End If '<-- File Properties Object

                    'Stream Properties Object
                    If TypeOf hdr_obj Is ASFStreamPropertiesObject Then
                        With CType(hdr_obj, ASFStreamPropertiesObject)
                            If .StreamTypeToEnum = ASF_Media_Type.ASF_Audio_Media Then
                                audio_stream_id = .StreamNumber
                                ' For an audio stream, TypeSpecificData is cast to the audio media
                                ' type; the three fields come from the same object.
                                StreamInfoSummary.Channels = CType(.TypeSpecificData, ASFAudioMediaType).NumberOfChannels
                                StreamInfoSummary.SampleRate = CType(.TypeSpecificData, ASFAudioMediaType).SamplesPerSecond
                                StreamInfoSummary.BitsPerSample = CType(.TypeSpecificData, ASFAudioMediaType).BitsPerSample
                            End If
                        End With
                    End If '<-- Stream Properties Object

                    'Codec List Object
                    If TypeOf hdr_obj Is ASFCodecListObject Then
                        With CType(hdr_obj, ASFCodecListObject)
                            For Each codec_entry In .CodecEntries
                                If codec_entry.Type = ASF_Codec_Type.ASF_Codec_Type_Audio Then
                                    ' The last audio codec entry wins. Lossless is set when its
                                    ' name contains "lossless" in any letter case.
                                    StreamInfoSummary.Type = codec_entry.CodecName
                                    StreamInfoSummary.Lossless = codec_entry.CodecName.ToLower.Contains("lossless")
                                End If
                            Next
                        End With
                    End If '<-- Codec List Object

                    'Stream Bitrate Properties Object
                    If TypeOf hdr_obj Is ASFStreamBitratePropertiesObject Then
                        With CType(hdr_obj, ASFStreamBitratePropertiesObject)
                            For Each bitrate_record In .BitrateRecords
                                ' Only the record for the remembered audio stream number sets the
                                ' average bitrate.
                                If bitrate_record.StreamNumber = audio_stream_id Then
                                    StreamInfoSummary.AverageBitrate = bitrate_record.AverageBitrate
                                End If
                            Next
                        End With
                    End If '<-- Stream Bitrate Properties Object

                    'Content Description Object
                    If TypeOf hdr_obj Is ASFContentDescriptionObject Then asf_tag.SetASFContentDescriptionObject = hdr_obj

                    'Extended Content Description Object
                    If TypeOf hdr_obj Is ASFExtendedContentDescriptionObject Then asf_tag.SetASFExtendedContentDescriptionObject = hdr_obj

                    'Header Extension Object
                    If TypeOf hdr_obj Is ASFHeaderExtensionObject Then
                        With CType(hdr_obj, ASFHeaderExtensionObject)

                            'Metadata Object
                            For Each hdr_ext_obj In .HeaderExtensionObjects
                                ' The extension's child list is scanned twice, once for each
                                ' metadata kind the tag collects.
                                If TypeOf hdr_ext_obj Is ASFMetadataObject Then asf_tag.SetASFMetadataObject = hdr_ext_obj
                            Next

                            'Metadata Library Object
                            For Each meta_obj In .HeaderExtensionObjects
                                If TypeOf meta_obj Is ASFMetadataLibraryObject Then asf_tag.SetASFMetadataLibraryObject = meta_obj
                            Next

                        End With
                    End If '<-- Header Extension Object

                Next '<-- Top-Level Header
            End If
        Next

        ' Rate × channels × bytes per sample × seconds. Example: 44100 × 2 × 2 × 60000 / 1000 =
        ' 10,584,000 bytes.
        StreamInfoSummary.SizeUncompressed = Math.Round((StreamInfoSummary.SampleRate * StreamInfoSummary.Channels * (StreamInfoSummary.BitsPerSample / 8) * StreamInfoSummary.PlaytingTime / 1000), 0)
        ' Given as a percentage: a compressed size of 5,292,000 bytes against 10,584,000 gives 50.
        StreamInfoSummary.CompressionRatio = StreamInfoSummary.SizeCompressed / StreamInfoSummary.SizeUncompressed * 100

        ' The tag is added only when the objects it received make it report itself valid.
        If asf_tag.IsValid Then Tags.Add(asf_tag)
    End Sub

    Public Overrides Sub Free() Implements IGenericStream.Free
        ' Close releases the underlying file.
        Close()
    End Sub
End Class
