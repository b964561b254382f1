Public Module modWAV

    Public Const WAV_FILE_TYPE_DESCRIPTION As String = "Waveform Audio File Format"

    Public WAV_RIFF_ID() As Char = {"R"c, "I"c, "F"c, "F"c}
    Public WAV_WAVE_ID() As Char = {"W"c, "A"c, "V"c, "E"c}

    ''' <summary>
    ''' The PCM sub-format GUID of WAVE_FORMAT_EXTENSIBLE as WAVChunk_fmt.cEx_GUID reads it.
    ''' </summary>
    Public Const WAV_SUBFORMAT_PCM As String = "0100000000001000800000aa00389b71"

    ''' <summary>
    ''' Each value is the chunk ID's four ASCII characters read as a big-endian 32-bit number, so
    ''' WAVChunkHeader can cast the reversed key bytes straight to this enum.
    ''' </summary>
    Public Enum _wav_chunk_ids As UInt32
        fmt = &H666D7420UI ' format of the samples
        LIST = &H4C495354UI ' list of INFO text fields
        smpl = &H736D706CUI ' sampler (MIDI note, loops)
        inst = &H696E7374UI ' instrument (note, gain, key and velocity range)
        sInt = &H73496E74UI ' silent samples
        data = &H64617461UI ' sample data
    End Enum

    ''' <summary>
    ''' Name of a registered WAVE format tag; any other gives "unknown format (0x...)".
    ''' </summary>
    Public Function GetFormatTag(ByVal tag As UInt16) As String
        GetFormatTag = "unknown format (0x" & Hex(tag) & ")"

        Select Case tag
            Case &H1 : Return "PCM"
            Case &H2 : Return "Microsoft ADPCM"
            Case &H3 : Return "IEEE Float"
            Case &H6 : Return "A-Law"
            Case &H7 : Return "µ-Law"
            Case &H11 : Return "IMA ADPCM"
            Case &H22 : Return "DSP Group TrueSpeech"
            Case &H31 : Return "GSM 6.10"
            Case &H40 : Return "G.721 ADPCM"
            Case &H50 : Return "MPEG"
            Case &H55 : Return "MPEG Layer 3"
            Case &H160 : Return "Windows Media Audio V1"
            Case &H161 : Return "Windows Media Audio V2"
            Case &H162 : Return "Windows Media Audio 9 Professional"
            Case &H163 : Return "Windows Media Audio 9 Lossless"
            Case &H2000 : Return "Dolby AC-3"
            Case &HFFFE : Return "WAVE_FORMAT_EXTENSIBLE"
        End Select
    End Function

    ''' <summary>
    ''' Name of a one-byte MIDI manufacturer ID as a smpl chunk stores it; 0 means none.
    ''' </summary>
    Public Function GetMIDIManufacturer(ByVal id As UInt32) As String
        GetMIDIManufacturer = "unknown manufacturer (0x" & Hex(id) & ")"

        Select Case id
            Case &H0 : Return "none"
            Case &H1 : Return "Sequential Circuits"
            Case &H4 : Return "Moog"
            Case &H6 : Return "Lexicon"
            Case &H7 : Return "Kurzweil"
            Case &HF : Return "Ensoniq"
            Case &H10 : Return "Oberheim"
            Case &H11 : Return "Apple Computer"
            Case &H18 : Return "E-mu Systems"
            Case &H1C : Return "Eventide"
            Case &H40 : Return "Kawai"
            Case &H41 : Return "Roland"
            Case &H42 : Return "Korg"
            Case &H43 : Return "Yamaha"
            Case &H44 : Return "Casio"
            Case &H47 : Return "Akai"
        End Select
    End Function

End Module
