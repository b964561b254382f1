''' <summary>
''' Parses an MP4 file into a list of top-level atoms and then works out a playback summary from
''' them. The constructor hands the file to GenericStream and then runs ReadStream; the reader r,
''' junk_bytes_top, junk_bytes_bottom, m_TooSmall and StreamInfoSummary come from that base and are
''' shared by every member here. ReadStream checks the preamble and walks the atoms from
''' junk_bytes_top to the end of the stream. It builds MP4_ftyp and MP4_moov objects for those ids
''' and keeps a bare header for any other atom. It then calls CalculateStreamSummary, which only
''' reads the m_Atoms tree that was collected. Free empties that list before closing the stream.
''' </summary>
Public Class MP4Stream
    Inherits GenericStream
    Implements IGenericStream

    Public m_Atoms As New List(Of MP4AtomHeader)

    Public Sub New(ByVal file As String, ByVal start_parsing As Boolean)
        MyBase.New(file, True)
        Me.ReadStream(file, start_parsing)
    End Sub

    ''' <summary>
    ''' Does nothing when the base has marked the file too small: m_Atoms is left as it is, and
    ''' ParsingStart and ParsingEnd are not called.
    ''' </summary>
    Protected Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean) Implements IGenericStream.ReadStream
        If Not Me.m_TooSmall Then
            Me.m_PreambleOK = Me.HasValidPreamble()

            ' Emptying the list first keeps a second ReadStream call from appending another copy
            ' of every atom.
            Me.m_Atoms.Clear()
            Me.ParsingStart()

            If Me.m_PreambleOK Then
                Me.Log(_log_type.info, "File seems to be a valid MP4...")
                ' HasValidPreamble moved the reader, so it is put back at the first atom, just
                ' past any leading junk bytes.
                Me.r.BaseStream.Seek(Me.junk_bytes_top, IO.SeekOrigin.Begin)

                Dim atom As MP4AtomHeader
                Do
                    ' Each pass reads a header at the current position; the branches below are
                    ' what move the reader on to the next atom.
                    atom = New MP4AtomHeader(Me.r, 0)
                    If atom.IsValid Then
                        Me.Log(_log_type.info, "Found valid Atom {" & atom.AtomIdToHexString() & "} at position " & atom.Offset)
                        Select Case atom.AtomID
                            ' MP4_ftyp and MP4_moov read their own header through MyBase.New, so
                            ' the reader must be rewound to the atom's start before they are
                            ' built.
                            Case MP4_FTYP_ATOM
                                ' jump back to this atom's position
                                Me.r.BaseStream.Seek(atom.Offset, IO.SeekOrigin.Begin)
                                Me.m_Atoms.Add(New MP4_ftyp(Me.r))
                            Case MP4_MOOV_ATOM
                                ' jump back to this atom's position
                                Me.r.BaseStream.Seek(atom.Offset, IO.SeekOrigin.Begin)
                                Me.m_Atoms.Add(New MP4_moov(Me.r, Me))
                            Case Else
                                ' Other atoms are kept as bare headers and their payload is
                                ' skipped: an atom at offset 32 with length 1000 sends the next
                                ' read to 1032.
                                Me.m_Atoms.Add(atom)
                                ' jump over this atom's length
                                Me.r.BaseStream.Seek(atom.Offset + atom.Length, IO.SeekOrigin.Begin)
                        End Select
                    Else
                        Me.Log(_log_type.info, "Found invalid Atom {" & atom.AtomIdToHexString() & "} at position " & atom.Offset)
                    End If
                Loop While Me.r.BaseStream.Position < Me.r.BaseStream.Length

                ' The summary is built only after the whole file has been walked, because it
                ' searches m_Atoms for moov and its children.
                Me.CalculateStreamSummary()
            Else
                Me.Log(_log_type.err, "Unable to parse file", "Stream is not a valid MP4 file.")
            End If

            ' ParsingEnd runs on both the valid and the invalid preamble path, matching the
            ' ParsingStart call above.
            Me.ParsingEnd()
        End If
    End Sub

    ''' <summary>
    ''' Skips the 4-byte size field of the first atom after the junk bytes and compares the next
    ''' MP4_PREAMBLE.Length characters with MP4_PREAMBLE; the reader is left after them, and
    ''' ReadStream undoes that with its own seek.
    ''' </summary>
    Private Function HasValidPreamble() As Boolean Implements IGenericStream.HasValidPreamble
        Me.r.BaseStream.Seek(Me.junk_bytes_top + 4, IO.SeekOrigin.Begin)
        Return New String(Me.r.ReadChars(MP4_PREAMBLE.Length)) = New String(MP4_PREAMBLE)
    End Function


    ''
    '  Calculate additional file properties from what's known to us..
    '
    Private Sub CalculateStreamSummary() Implements IGenericStream.CalculateStreamSummary

        ' unfortunately MP4 AV has no MD5 Checksum

        Call Log(_log_type.info, "Calculating additional info...")

        Me.StreamInfoSummary.Type = MP4_FILE_TYPE_DESCRIPTION
        Me.StreamInfoSummary.MD5 = ""

        'Compute properties for each Atom
        For Each atom As MP4AtomHeader In Me.m_Atoms
            ' Only moov atoms are searched: mvhd and trak are looked for among its direct
            ' children, and stsd among each trak's children.
            If TypeOf (atom) Is AudioGuru.MP4_moov Then
                ' Playing time is kept in milliseconds: a Duration of 441000 with a TimeScale of
                ' 44100 gives 10 s, which is stored as 10000.
                For Each childAtom As MP4AtomHeader In CType(atom, AudioGuru.MP4_moov).Atoms
                    'LOG length property for the file
                    If TypeOf (childAtom) Is AudioGuru.MP4_mvhd Then
                        'PROPERTY length
                        With CType(childAtom, AudioGuru.MP4_mvhd)
                            ' implicit typecast occurs from .Duration to double without casting manually SHOULD be OK
                            ' just keep .Duration on the left of the mathematical operands, so we won't need to cast manually
                            Me.StreamInfoSummary.PlaytingTime = .Duration / .TimeScale * 1000
                        End With
                    End If
                    'LOG Audio properties which can be found also in trak
                    If TypeOf (childAtom) Is AudioGuru.MP4_trak Then
                        With CType(childAtom, AudioGuru.MP4_trak)
                            For Each grandchildAtom As MP4AtomHeader In CType(childAtom, AudioGuru.MP4_trak).Atoms
                                If TypeOf (grandchildAtom) Is AudioGuru.MP4_stsd Then
                                    'LOG Audio properties
                                    For Each description As Object In CType(grandchildAtom, AudioGuru.MP4_stsd).Descriptions()
                                        ' Only the first audio description of an stsd is used, and
                                        ' a later trak with its own stsd overwrites these values.
                                        If TypeOf (description) Is AudioGuru.MP4_stsd_audio Then
                                            With CType(description, AudioGuru.MP4_stsd_audio)
                                                ' Audio fields are set only while PlaytingTime is
                                                ' already positive, so the mvhd must come before the
                                                ' trak in the moov's child list for them to be
                                                ' filled from this file.
                                                If Me.StreamInfoSummary.PlaytingTime > 0 Then
                                                    Me.StreamInfoSummary.Channels = .Channels
                                                    Me.StreamInfoSummary.BitsPerSample = .BitsPerSample
                                                    ' SampleRate is a 16.16 fixed-point value returned
                                                    ' as a Double; CInt rounds it to a whole number
                                                    ' before the UInt32 conversion, so 44100.0 stays
                                                    ' 44100.
                                                    Me.StreamInfoSummary.SampleRate = CUInt(CInt(.SampleRate))
                                                    'PROPERTY file size
                                                    Me.StreamInfoSummary.SizeCompressed = Me.r.BaseStream.Length
                                                    ' The uncompressed size is rate times channels times
                                                    ' bytes per sample times seconds: 44100 × 2 × 2 × 10
                                                    ' s gives 1,764,000 bytes.
                                                    Me.StreamInfoSummary.SizeUncompressed = CLng(.SampleRate * .Channels * (.BitsPerSample / 8) * Me.StreamInfoSummary.PlaytingTime / 1000)
                                                    ' CompressionRatio is a percentage: 441,000
                                                    ' compressed bytes over 1,764,000 uncompressed bytes
                                                    ' gives 25.
                                                    Me.StreamInfoSummary.CompressionRatio = CDbl(Me.StreamInfoSummary.SizeCompressed / Me.StreamInfoSummary.SizeUncompressed) * 100
                                                    ' Dividing bits by milliseconds gives kilobits per
                                                    ' second: 1,250,000 payload bytes left after
                                                    ' removing the junk, over 10000 ms, gives 1000.
                                                    Me.StreamInfoSummary.AverageBitrate = CDbl((Me.StreamInfoSummary.SizeCompressed - Me.junk_bytes_top - Me.junk_bytes_bottom) * 8 / Me.StreamInfoSummary.PlaytingTime)
                                                End If
                                            End With
                                            'LOG once found first Audio fields quit For Each
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End With
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the atom list before forcing a collection and closing the reader, so Atoms is empty
    ''' afterwards.
    ''' </summary>
    Public Overrides Sub Free() Implements IGenericStream.Free
        Me.m_Atoms.Clear()
        GC.Collect()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the live list rather than a copy, so changes made by callers alter this stream's own
    ''' atom list.
    ''' </summary>
    Public ReadOnly Property Atoms() As List(Of MP4AtomHeader)
        Get
            Return Me.m_Atoms
        End Get
    End Property
End Class
