''' <summary>
''' Analysis settings shared by all stream readers.
''' </summary>
Public Module modConfig

    ''' <summary>
    ''' Files shorter than this many bytes are not analysed (GenericStream.newFile).
    ''' </summary>
    Public ConfigMinFileSize As Long = GenericStream.MIN_STREAM_LENGTH

End Module
