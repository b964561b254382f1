''' <summary>
''' Constants and lookups for Musepack streams. Nothing in this module reads a file.
''' </summary>
Public Module modMPC

    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Stream Header</remarks>
    Public Const MPCSV8_PACKET_SH As String = "SH"
    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Replay Gain </remarks>
    Public Const MPCSV8_PACKET_RG As String = "RG"
    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Encoder info</remarks>
    Public Const MPCSV8_PACKET_EI As String = "EI"
    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Seek Table Offset</remarks>
    Public Const MPCSV8_PACKET_SO As String = "SO"
    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Audio Packet </remarks>
    Public Const MPCSV8_PACKET_AP As String = "AP"
    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Seek Table </remarks>
    Public Const MPCSV8_PACKET_ST As String = "ST"
    ''' <summary>
    '''Packet type ID
    ''' </summary>
    ''' <remarks>SV8 packet ID - Stream End </remarks>
    Public Const MPCSV8_PACKET_SE As String = "SE"

    Public Const MPC_FILE_TYPE_DESCRIPTION As String = "Musepack"

    ''' <summary>
    ''' The version of the MPC Stream
    ''' </summary>
    Public Enum mpc_stream_version
        ''' <summary>
        ''' UNKNOWN is 0, so an enum field that was never assigned reads as UNKNOWN.
        ''' </summary>
        UNKNOWN = 0
        SV7 = 1
        SV8 = 2
    End Enum

    ''' <summary>
    '''Preamble for SV7 MPC streams
    ''' </summary>
    Public MPC_SV7_PREAMBLE() As Char = {"M"c, "P"c, "+"c}

    ''' <summary>
    '''Preamble for SV8 MPC streams
    ''' </summary>
    Public MPC_SV8_PREAMBLE() As Char = {"M"c, "P"c, "C"c, "K"c}

    ''' <summary>
    ''' Text descriptions for MPC profiles
    ''' </summary>
    ''' <remarks>SV7 and SV8 both use the same profiles</remarks>
    Public mpc_profiles() As String = {"no profile", "Unstable/Experimental", "", "", "", "below Telephone (q = 0.0)", "below Telephone (q = 1.0)", "Telephone (q = 2.0)", "Thumb (q = 3.0)", "Radio (q = 4.0)", "Standard (q = 5.0)", "Xtreme (q = 6.0)", "Insane (q = 7.0)", "BrainDead (q = 8.0)", "above BrainDead (q = 9.0))", "above BrainDead (q = 10.0))"}

    ''' <summary>
    ''' Text descriptions for ReplayGain title/album links
    ''' </summary>
    Public mpc_links() As String = {"Title starts or ends with a very low level", "Title ends loudly", "Title starts loudly", "Title starts loudly and ends loudly"}

    ''' <summary>
    ''' Array of sample rates for MPC (sv7 only have 3 of them)
    ''' </summary>
    Public mpc_sample_rates() As UInt32 = {44100, 48000, 37800, 32000}

    ''' <summary>
    ''' Maps a two-character SV8 packet ID to a display name. Any ID that matches none of the
    ''' constants, including Nothing or an empty string, gives "&lt;unknown&gt;", so callers never
    ''' get Nothing back.
    ''' </summary>
    Public Function GetPacketName(ByVal id As String) As String

        Select Case id
            Case MPCSV8_PACKET_SH
                Return "Stream Header"
            Case MPCSV8_PACKET_RG
                Return "Replaygain"
            Case MPCSV8_PACKET_EI
                Return "Encoder Info"
            Case MPCSV8_PACKET_SO
                Return "Seek Table Offset"
            Case MPCSV8_PACKET_AP
                Return "Audio Packet"
            Case MPCSV8_PACKET_ST
                Return "Seek Table"
            Case MPCSV8_PACKET_SE
                Return "Stream End"
            Case Else
                Return "<unknown>"
        End Select

    End Function

End Module
