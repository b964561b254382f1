' Parses a FLAC STREAMINFO block in three parts: block and frame size limits, an 8-byte packed
' group, and a 16-byte MD5 value kept as hex. The packed group holds the sample rate, channel
' count, bits per sample and total samples. ReadBlock unpacks these with masks and shifts and
' closes its reader whether or not the read succeeds. An exception marks the block invalid.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System
Imports System.IO

Public Class BlockStreamInfo
    Inherits FLACBlockHeader

    Private m_MinBlockSize As UInt16
    Private m_MaxBlockSize As UInt16
    Private m_MinFrameSize As UInt32
    Private m_MaxFrameSize As UInt32
    Private m_SampleRate As UInt32
    Private m_Channels As UInt16
    Private m_BitsPerSample As UInt16
    Private m_TotalSamples As Long
    Private m_MD5 As String
    Private m_FixedBlockSize As Boolean

    Private r As BinaryReaderEx


    Sub New(ByVal BlockHeader As FLACBlockHeader, ByRef bytes() As Byte)
        MyBase.New(BlockHeader)
        ReadBlock(New BinaryReaderEx(New MemoryStream(bytes), System.Text.Encoding.Default, True))
    End Sub


    Private Sub ReadBlock(ByVal r As BinaryReaderEx)
        Try
            m_MinBlockSize = r.ReadUInt16
            m_MaxBlockSize = r.ReadUInt16
            m_MinFrameSize = r.ReadUInt24
            m_MaxFrameSize = r.ReadUInt24

            Dim tmpByte() As Byte = r.ReadBytes(8)
            ' The sample rate is 20 bits: byte 0, byte 1, then the high nibble of byte 2; bytes
            ' &H0A, &HC4, &H42 give 40960 + 3136 + 4 = 44100.
            m_SampleRate = CUInt(((tmpByte(0) And &HFF) << 12) + ((tmpByte(1) And &HFF) << 4) + ((tmpByte(2) And &HF0) >> 4))
            ' Bits 3 to 1 of byte 2 hold the channel count minus one; &H42 gives 1 + 1 = 2
            ' channels.
            m_Channels = CUShort(((tmpByte(2) And &HE) >> 1) + 1)
            ' Bits per sample minus one spans bit 0 of byte 2 and the high nibble of byte 3; with
            ' bit 0 clear and a nibble of &HF this gives 0 + 15 + 1 = 16.
            m_BitsPerSample = CUShort(((tmpByte(2) And &H1) << 4) + ((tmpByte(3) And &HF0) >> 4) + 1)
            ' Total samples is 36 bits: the low nibble of byte 3, then bytes 4 to 7; the top two
            ' parts are widened to Long before shifting so that bits above 31 are kept.
            m_TotalSamples = (CLng(tmpByte(3) And &HF) << 32) + (CLng(tmpByte(4) And &HFF) << 24) + ((tmpByte(5) And &HFF) << 16) + ((tmpByte(6) And &HFF) << 8) + ((tmpByte(7) And &HFF) << 0)

            m_MD5 = r.ReadHexString(16)
            ' The second = is a comparison, so the flag is True only when the minimum and maximum
            ' block sizes match.
            m_FixedBlockSize = m_MinBlockSize = m_MaxBlockSize
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        Finally
            r.BaseStream.Close()
            r.Close()
            GC.Collect()
        End Try
    End Sub


    Public ReadOnly Property bMinBlockSize() As UInt16
        Get
            Return m_MinBlockSize
        End Get
    End Property

    Public ReadOnly Property bMaxBlockSize() As UInt16
        Get
            Return m_MaxBlockSize
        End Get
    End Property

    Public ReadOnly Property bMinFrameSize() As UInt32
        Get
            Return m_MinFrameSize
        End Get
    End Property

    Public ReadOnly Property bMaxFrameSize() As UInt32
        Get
            Return m_MaxFrameSize
        End Get
    End Property

    Public ReadOnly Property bSampleRate() As UInt32
        Get
            Return m_SampleRate
        End Get
    End Property

    Public ReadOnly Property bChannels() As UInt16
        Get
            Return m_Channels
        End Get
    End Property

    Public ReadOnly Property bBitsPerSample() As UInt16
        Get
            Return m_BitsPerSample
        End Get
    End Property

    Public ReadOnly Property bTotalSamples() As Long
        Get
            Return m_TotalSamples
        End Get
    End Property

    Public ReadOnly Property bMD5() As String
        Get
            Return m_MD5
        End Get
    End Property

    Public ReadOnly Property xFixedBlockSize() As Boolean
        Get
            Return m_FixedBlockSize
        End Get
    End Property
End Class
