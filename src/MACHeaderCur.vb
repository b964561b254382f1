' Reads a header block at a given offset that has no preamble of its own. It holds compression
' level, format flags, frame layout, sample format and rate, 24 bytes in all. The total block
' count is derived from the frame fields, and the numeric compression level is turned into a name
' through mac_compression_levels.
Imports System.IO

Public Class MACHeaderCur : Inherits GenericHeader

    Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx)
        MyBase.New(offset)

        r = reader
        ReadHeader()
    End Sub


    Private nCompressionLevel As UInt16
    Private nFormatFlags As UInt16
    Private nBlocksPerFrame As UInt32
    Private nFinalFrameBlocks As UInt32
    Private nTotalFrames As UInt32
    Private nBitsPerSample As UInt16
    Private nChannels As UInt16
    Private nSampleRate As UInt32
    Private nTotalBlocks As UInt64

    Private nBlockID As String = "Header"
    Public ReadOnly Property BlockID() As String
        Get
            Return nBlockID
        End Get
    End Property

    Public ReadOnly Property hCompressionLevel() As String
        Get
            ' The level is treated as a multiple of 1000 starting at 1000, so 3000 gives index 2;
            ' a level of 0 would give index -1.
            Return mac_compression_levels(CType(nCompressionLevel / 1000.0 - 1.0, Integer))
        End Get
    End Property
    Public ReadOnly Property hFormatFlags() As UInt16
        Get
            Return nFormatFlags
        End Get
    End Property
    Public ReadOnly Property hBlocksPerFrame() As UInt32
        Get
            Return nBlocksPerFrame
        End Get
    End Property
    Public ReadOnly Property hFinalFrameBlocks() As UInt32
        Get
            Return nFinalFrameBlocks
        End Get
    End Property
    Public ReadOnly Property hTotalFrames() As UInt32
        Get
            Return nTotalFrames
        End Get
    End Property
    Public ReadOnly Property hBitsPerSample() As UInt16
        Get
            Return nBitsPerSample
        End Get
    End Property
    Public ReadOnly Property hChannels() As UInt16
        Get
            Return nChannels
        End Get
    End Property
    Public ReadOnly Property hSampleRate() As UInt32
        Get
            Return nSampleRate
        End Get
    End Property
    Public ReadOnly Property xTotalBlocks() As UInt64
        Get
            Return nTotalBlocks
        End Get
    End Property


    Private r As BinaryReaderEx
    Private Sub ReadHeader()
        r.BaseStream.Seek(Offset, SeekOrigin.Begin)

        Try

            nCompressionLevel = r.ReadUInt16
            nFormatFlags = r.ReadUInt16
            nBlocksPerFrame = r.ReadUInt32
            nFinalFrameBlocks = r.ReadUInt32
            nTotalFrames = r.ReadUInt32
            nBitsPerSample = r.ReadUInt16
            nChannels = r.ReadUInt16
            nSampleRate = r.ReadUInt32

            ' Every frame but the last is full: for example, 10 frames of 73728 blocks with 1000
            ' in the final frame give 9 × 73728 + 1000 = 664552.
            nTotalBlocks = CType((nTotalFrames - 1) * nBlocksPerFrame + nFinalFrameBlocks, UInt64)

            ' This is 24 bytes after a complete read.
            m_length = r.BaseStream.Position - Offset
            m_IsValid = True
        Catch ex As Exception
            ' Any read past the end of the stream lands here.
            m_IsValid = False
        End Try
    End Sub
End Class
