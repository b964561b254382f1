''' <summary>
''' Holds the constant text that names the Speex file type.
''' </summary>
Module modSpeex

    Public Const SPEEX_FILE_TYPE_DESCRIPTION As String = "Speex"


End Module
