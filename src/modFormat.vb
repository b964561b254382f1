''' <summary>
''' Defines the contract a format parser follows: read a file, optionally parsing it, check its
''' preamble, compute a summary, and release resources. FORMAT_GENERIC_INFO carries the resulting
''' format-independent figures such as sizes, ratio, bitrate, sample layout and checksum.
''' </summary>
Public Interface IGenericStream
    Sub ReadStream(ByVal file As String, ByVal start_parsing As Boolean)
    Function HasValidPreamble() As Boolean
    Sub CalculateStreamSummary()
    Sub Free()
End Interface

Public Module modFormat
    Public Structure FORMAT_GENERIC_INFO
        Dim Type As String
        Dim Version As String
        Dim SizeCompressed As Long
        Dim SizeUncompressed As Long
        Dim CompressionRatio As Double
        Dim PlaytingTime As Double
        Dim AverageBitrate As Double
        Dim Channels As Integer
        Dim SampleRate As UInt32
        Dim BitsPerSample As Integer
        Dim TotalSamples As Long
        Dim TotalFrames As Long
        Dim MD5 As String
        Dim Lossless As Boolean
    End Structure
End Module
