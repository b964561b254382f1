Public Module modAIF

    Public Const AIFF_FILE_TYPE_DESCRIPTION As String = "Audio Interchange File Format"
    Public Const AIFC_FILE_TYPE_DESCRIPTION As String = "Compressed Audio Interchange File Format (AIFF-C)"

    Public AIF_FORM_ID() As Char = {"F"c, "O"c, "R"c, "M"c}
    Public AIFF_ID() As Char = {"A"c, "I"c, "F"c, "F"c}
    Public AIFC_ID() As Char = {"A"c, "I"c, "F"c, "C"c}

    ''' <summary>
    ''' Each value is the chunk ID's four ASCII characters read as a big-endian 32-bit number, so
    ''' AIFChunkHeader can cast the reversed key bytes straight to this enum.
    ''' </summary>
    Public Enum _aif_chunk_ids As UInt32
        'MM (Motorola Format) Byte order: Big-Endian

        COMM = &H434F4D4DUI ' common chunk
        MARK = &H4D41524BUI ' markers (loop points for sampler)
        INST = &H494E5354UI ' instrument (base note, detuning etc.)
        SSND = &H53534E44UI ' sound data
        FVER = &H46564552UI ' format version
        MIDI = &H4D494449UI ' MIDI data
        AESD = &H41455344UI ' audio recording

        'Apple chunk IDs
        APPL = &H4150504CUI ' Application specific information
        COMT = &H434F4D54UI ' comments

        'Text Chunk IDs
        NAME = &H4E414D45UI ' text chunk containing the name of this waveform
        AUTH = &H41555448UI ' text chunk containing the author
        ''' <summary>
        ''' Unlike the other members, this value is not the ASCII of its own name; the key on disk
        ''' is "(c) " with a trailing space.
        ''' </summary>
        COPY = &H28632920UI ' text chunk containing copyright information
        ANNO = &H414E4E4FUI ' text chunk for simple annotations
    End Enum

End Module
