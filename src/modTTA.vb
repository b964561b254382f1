''' <summary>
''' Holds the TTA format description and the three-character preamble TTAHeader checks.
''' </summary>
Module modTTA

    Public Const TTA_FILE_TYPE_DESCRIPTION As String = "The True Audio"
    Public TTA_PREAMBLE As Char() = New Char() {"T"c, "T"c, "A"c}

End Module
