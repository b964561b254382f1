''' <summary>
''' Holds the FLAC constants used by the parser: the type description, the four-character stream
''' marker and the metadata block type codes.
''' </summary>
Public Module modFLAC

    Public Const FLAC_FILE_TYPE_DESCRIPTION As String = "Free Lossless Audio Codec (Flac)"
    Public FLAC_PREAMBLE As Char() = {"f"c, "L"c, "a"c, "C"c}

    Public Enum FLAC_METABLOCK_TYPE As Integer
        STREAMINFO = 0
        PADDING = 1
        APPLICATION = 2
        SEEKTABLE = 3
        VORBIS_COMMENT = 4
        CUESHEET = 5
        PICTURE = 6
    End Enum

End Module
