''' <summary>
''' Constants for the MAC format: the four-character preamble that MACStream checks, the type
''' description, and compression level numbers with their matching display names in ascending order.
''' </summary>
Public Module modMAC
    Public Const MAC_FILE_TYPE_DESCRIPTION As String = "Monkey's Audio"
    Public Const MAC_COMPRESSION_LEVEL_FAST As Integer = 1000
    Public Const MAC_COMPRESSION_LEVEL_NORMAL As Integer = 2000
    Public Const MAC_COMPRESSION_LEVEL_HIGH As Integer = 3000
    Public Const MAC_COMPRESSION_LEVEL_VERY_HIGH As Integer = 4000
    Public Const MAC_COMPRESSION_LEVEL_INSANE As Integer = 5000
    Public MAC_PREAMBLE As Char() = New Char() {"M"c, "A"c, "C"c, " "c}
    Public mac_compression_levels As String() = New String() {"Fast", "Normal", "High", "Very High", "Insane"}
End Module
