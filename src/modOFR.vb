''' <summary>
''' Holds constants and enums for OptimFROG parsing. The four-character block IDs are the ones
''' OFRStream matches, and the enums are the codes the block classes cast packed fields into. IDs
''' shorter than four letters are padded with a space, which comparisons remove with Trim.
''' </summary>
Public Module modOFR
#Region "fields"
    'file type description
    Public Const OFR_FILE_TYPE_DESCRIPTION As String = "OptimFROG"

    ''' <summary> Max length = 4 </summary>
    Public Const OFR_BLOCKID_OFR As String = "OFR "
    ''' <summary> Max length = 4 </summary>
    Public Const OFR_BLOCKID_HEAD As String = "HEAD"
    ''' <summary> Max length = 4 </summary>
    Public Const OFR_BLOCKID_COMP As String = "COMP"
    ''' <summary> Max length = 4 </summary>
    Public Const OFR_BLOCKID_TAIL As String = "TAIL"
    ''' <summary> Max length = 4 </summary>
    Public Const OFR_BLOCKID_RECV As String = "RECV"
    ''' <summary> Max length = 4 </summary>
    Public Const OFR_BLOCKID_MD5 As String = "MD5 "
#End Region

#Region "enums"
    ''' <summary>
    ''' Only these two codes are named; OFRofrBlock.ChannelCount treats any other value as two
    ''' channels.
    ''' </summary>
    Public Enum ofr_channel_config As Byte
        MONO = &H0
        STEREO_LR = &H1
    End Enum
    ''' <summary>
    ''' Holds the value of the upper five bits of the compression byte.
    ''' </summary>
    Public Enum ofr_compression_mode As Byte
        fast = 0
        normal = 1
        high = 2
        extra = 3
        best = 4
        ultra = 5
        insane = 6
        highnew = 7
        extranew = 8
        bestnew = 9
    End Enum
    Public Enum ofr_sample_type As Byte
        UINT8 = 0
        SINT8 = 1
        UINT16 = 2
        SINT16 = 3
        UINT24 = 4
        SINT24 = 5
        UINT32 = 6
        SINT32 = 7
        FLOAT32_0 = 8
        FLOAT32_16 = 9
        FLOAT32_24 = 10
    End Enum
    ''' <summary>
    ''' Holds the value of the low three bits of the compression byte; values 3 to 7 have no name.
    ''' </summary>
    Public Enum ofr_speedup As Byte
        x1 = 0
        x2 = 1
        x4 = 2
    End Enum
    ''' <summary>
    ''' Holds the value of the low four bits of the encoder ID.
    ''' </summary>
    Public Enum ofr_system As Byte
        Win32console = 0
        Linuxconsole = 1
        unknown = &HF
    End Enum
#End Region

End Module
