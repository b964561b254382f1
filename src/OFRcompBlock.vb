' Reads the payload prefix of a COMP block, then skips the rest of the payload so the shared
' reader ends at the block's end. The prefix holds a CRC, a sample count, the sample type, the
' channel layout and the encoder ID. Version and System split the 16-bit encoder ID the same way
' OFRofrBlock does.
Imports System.IO
Public Class OFRcompBlock
    Inherits OFRBlockHeader

    Private m_CRC As String
    Private m_NumberOfSamplesInTheBlock As UInt32
    Private m_SampleType As Byte
    Private m_ChannelConfig As Byte
    Private m_EncoderID As UInt16

    Public Sub New(ByVal BlockHeader As OFRBlockHeader, ByRef r As BinaryReaderEx)
        MyBase.New(BlockHeader)
        Try
            ' The reader sits at the payload start, just after the 8-byte header read by
            ' OFRStream.
            Me.m_CRC = r.ReadHexString(4)
            Me.m_NumberOfSamplesInTheBlock = r.ReadUInt32()
            Me.m_SampleType = r.ReadByte()
            Me.m_ChannelConfig = r.ReadByte()
            r.BaseStream.Seek(2, SeekOrigin.Current) 'unknown bytes
            Me.m_EncoderID = r.ReadUInt16()
            ' The fields above take 4 + 4 + 1 + 1 + 2 + 2 = 14 bytes, so BlockSize - 14 bytes
            ' remain to skip.
            r.BaseStream.Seek(Me.BlockSize - 14, SeekOrigin.Current) 'skip the rest
            Me.m_IsValid = True
        Catch ex As System.Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property CRC() As String
        Get
            Return Me.m_CRC
        End Get
    End Property
    Public ReadOnly Property NumberOfSamplesInTheBlock As UInt32
        Get
            Return Me.m_NumberOfSamplesInTheBlock
        End Get
    End Property
    Public ReadOnly Property SampleType As modOFR.ofr_sample_type
        Get
            Return Me.m_SampleType
        End Get
    End Property
    Public ReadOnly Property ChannelConfig As modOFR.ofr_channel_config
        Get
            Return Me.m_ChannelConfig
        End Get
    End Property
    Public ReadOnly Property Version As String
        Get
            ' Bits 4 to 15 of the encoder ID plus 4500: 0x0051 gives 5 + 4500, returned as "4505".
            Return (((Me.m_EncoderID And &HFFF0) >> 4) + 4500)
        End Get
    End Property

    Public ReadOnly Property System() As modOFR.ofr_system
        Get
            ' The low four bits select the system; 0xF maps to unknown.
            Return CType(Me.m_EncoderID And &HF, modOFR.ofr_system)
        End Get
    End Property
    Public ReadOnly Property DataSize() As UInt32
        Get
            Return Me.BlockSize - 14
        End Get
    End Property
End Class
