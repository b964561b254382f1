''' <summary>
''' Holds shared Ogg constants: the summary type name, the capture pattern OGGPage matches at each
''' page start, and the page header-type flags.
''' </summary>
Public Module modOGG
#Region "fields"
    'file type description
    Public Const OGG_FILE_TYPE_DESCRIPTION As String = "OGG"

    'ogg page preamble
    Public OGG_PAGE_PREAMBLE() As Char = {"O"c, "g"c, "g"c, "S"c}
#End Region

#Region "enums"
    Public Enum _ogg_page_type As Integer
        Fresh_Packet = &H0
        Continued_Packet = &H1
        BOS = &H2
        EOS = &H4
    End Enum
#End Region

End Module
