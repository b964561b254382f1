' Reads the older single-block header, which starts with the MAC_PREAMBLE check and carries
' version, compression level, format flags, channel count, rate and frame counts in 32 bytes.
' Blocks per frame, bits per sample and, in one case, the header byte count are not stored
' directly. They are derived from version, level and flags, and the total block count is then
' computed as for the current header.
Imports System.IO

Public Class MACHeaderOld : Inherits GenericHeader

    Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx)
        MyBase.New(offset)

        r = reader
        ReadHeader()
    End Sub

    Private nPreamble As Char()
    Private nVersion As UInt16
    Private nCompressionLevel As UInt16
    Private nFormatFlags As UInt16
    Private nChannels As UInt16
    Private nSampleRate As UInt32
    Private nHeaderBytes As UInt32
    Private nTerminatingBytes As UInt32
    Private nTotalFrames As UInt32
    Private nFinalFrameBlocks As UInt32
    Private nBlocksPerFrame As UInt32
    Private nTotalBlocks As UInt64
    Private nBitsPerSample As UInt16

    Private nBlockID As String = "Header"
    Public ReadOnly Property BlockID() As String
        Get
            Return nBlockID
        End Get
    End Property
    Public ReadOnly Property hVersion() As UInt16
        Get
            Return nVersion
        End Get
    End Property
    Public ReadOnly Property hCompressionLevel() As String
        Get
            ' Uses the same mapping as the current header: level 1000 maps to index 0, 2000 to
            ' index 1, and so on.
            Return mac_compression_levels(CType(nCompressionLevel / 1000.0 - 1.0, Integer))
        End Get
    End Property
    Public ReadOnly Property hFormatFlags() As UInt16
        Get
            Return nFormatFlags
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
    Public ReadOnly Property hHeaderBytes() As UInt32
        Get
            Return nHeaderBytes
        End Get
    End Property
    Public ReadOnly Property hTerminatingBytes() As UInt32
        Get
            Return nTerminatingBytes
        End Get
    End Property
    Public ReadOnly Property hTotalFrames() As UInt32
        Get
            Return nTotalFrames
        End Get
    End Property
    Public ReadOnly Property hFinalFrameBlocks() As UInt32
        Get
            Return nFinalFrameBlocks
        End Get
    End Property
    Public ReadOnly Property xBlocksPerFrame() As UInt32
        Get
            Return nBlocksPerFrame
        End Get
    End Property
    Public ReadOnly Property xTotalBlocks() As UInt64
        Get
            Return nTotalBlocks
        End Get
    End Property
    Public ReadOnly Property xBitsPerSample() As UInt16
        Get
            Return nBitsPerSample
        End Get
    End Property


    Private r As BinaryReaderEx
    Private Sub ReadHeader()
        r.BaseStream.Seek(Offset, SeekOrigin.Begin)

        Try

            nPreamble = r.ReadChars(4)
            m_IsValid = (New String(nPreamble)) = (New String(MAC_PREAMBLE))

            If m_IsValid Then

                nVersion = r.ReadUInt16
                nCompressionLevel = r.ReadUInt16
                nFormatFlags = r.ReadUInt16
                nChannels = r.ReadUInt16
                nSampleRate = r.ReadUInt32
                nHeaderBytes = r.ReadUInt32
                nTerminatingBytes = r.ReadUInt32
                nTotalFrames = r.ReadUInt32
                nFinalFrameBlocks = r.ReadUInt32

                ' From &HF3C on, or from &HED8 on at the Very High level, frames hold 73728 blocks;
                ' earlier files use 9216.
                If (nVersion >= &HF3C) Or ((nVersion >= &HED8) And (nCompressionLevel = MAC_COMPRESSION_LEVEL_VERY_HIGH)) Then
                    nBlocksPerFrame = 73728
                Else
                    nBlocksPerFrame = 9216
                End If

                ' This is checked after the rule above, so from &HF6E on it replaces the 73728
                ' that such versions would otherwise get.
                If nVersion >= &HF6E Then
                    nBlocksPerFrame = 294912
                End If

                ' For example, version &HF6E with 3 frames and 500 final blocks gives 2 × 294912 +
                ' 500 = 590324.
                nTotalBlocks = CType((nTotalFrames - 1) * nBlocksPerFrame + nFinalFrameBlocks, UInt64)

                ' Flag value 1 is tested before 8, so a header with both set reports 8 bits, and
                ' one with neither reports 16.
                If nFormatFlags And 1 Then
                    nBitsPerSample = 8
                ElseIf nFormatFlags And 8 Then
                    nBitsPerSample = 24
                Else
                    nBitsPerSample = 16
                End If

                ' Flag value 32 replaces the stored header byte count with 44, whatever was read.
                If (nFormatFlags And 32) Then
                    nHeaderBytes = 44
                End If

                ' This is 32 bytes when the preamble matched: 4 for the preamble, four 2-byte
                ' fields and five 4-byte fields.
                m_length = r.BaseStream.Position - Offset
            End If
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub
End Class
