''' <summary>
''' Log levels, with "all" as the first, catch-all member.
''' </summary>
Public Module modLog
    Public Enum _log_type
        all
        info
        warn
        err
    End Enum
End Module
