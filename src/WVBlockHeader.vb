Imports System.IO

''' <summary>
''' The 32-byte header of a WavPack block, its fields in the order of WV_HEADER_KEYS with the
''' flags before the CRC. Length is the whole block: the header's ckSize counts all bytes after
''' ckID and ckSize.
''' </summary>
Public Class WVBlockHeader
    Inherits GenericHeader

    ''' <summary>
    ''' 4 preamble bytes, 4 for ckSize, 2 for version, 1 each for track and index, then four UInt32s
    ''' for samples, block index, block samples and flags, and one for the CRC: 32 in all.
    ''' Sub-blocks start this many bytes after the block's offset.
    ''' </summary>
    Public Const HEADER_SIZE As Integer = 32

    ''' <summary>
    ''' Indexed by WV_HEADER_KEYS up to crc. The flags are kept apart in m_flags, so their slot in
    ''' this array is never written.
    ''' </summary>
    Private m_values(WV_HEADER_KEYS.crc) As UInt32
    Private m_flags As UInt32
    Private m_sub_blocks As New List(Of WVSubBlockHeader)

    Public Sub New(ByVal offset As Long, ByVal r As BinaryReaderEx, ByVal index As Integer)
        MyBase.New(offset, index)
        ' Seeking first lets the reader be shared, because reading starts at the block regardless
        ' of where an earlier read left it.
        r.BaseStream.Seek(offset, SeekOrigin.Begin)
        Try
            ' Fields are read only after the preamble matches. A mismatch leaves every value at
            ' zero and the length unset.
            m_IsValid = New String(r.ReadChars(WV_Preamble.Length)) = New String(WV_Preamble)
            If m_IsValid Then
                m_values(WV_HEADER_KEYS.ckSize) = r.ReadUInt32
                ' The 16-bit and 8-bit fields are widened so that all the values fit one UInt32
                ' array.
                m_values(WV_HEADER_KEYS.version) = r.ReadUInt16
                m_values(WV_HEADER_KEYS.track_no) = r.ReadByte
                m_values(WV_HEADER_KEYS.index_no) = r.ReadByte
                m_values(WV_HEADER_KEYS.total_samples) = r.ReadUInt32
                m_values(WV_HEADER_KEYS.block_index) = r.ReadUInt32
                m_values(WV_HEADER_KEYS.block_samples) = r.ReadUInt32
                m_flags = r.ReadUInt32
                m_values(WV_HEADER_KEYS.crc) = r.ReadUInt32
                ' Computed as Long so that a ckSize near the UInt32 maximum cannot overflow. For
                ' example, ckSize 1000 gives a block of 1008 bytes.
                m_length = 8L + m_values(WV_HEADER_KEYS.ckSize)
            End If
        Catch ex As Exception
            ' Any failed read, such as a block cut short by the end of the file, marks the header
            ' invalid instead of throwing.
            m_IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Walks the sub-blocks between the header and the end of the block, making the typed ones
    ''' for the ids that have a class.
    ''' </summary>
    Public Sub ReadSubBlocks(ByVal r As BinaryReaderEx)
        ' Requires Length, so it is meaningful only for a valid header. The reader's position is
        ' set by each sub-block header, not here.
        Dim pos As Long = m_offset + HEADER_SIZE
        Dim idx As Integer
        ' Stops when fewer than two bytes of the block remain, or at the first invalid sub-block.
        ' Sub-blocks before that point are kept.
        Do While pos + 2 <= m_offset + m_length
            Dim sub_block As New WVSubBlockHeader(pos, r, idx)
            If Not sub_block.IsValid Then Exit Do
            Select Case sub_block.hID
                Case WV_SUB_BLOCK_ID.CONFIG_BLOCK
                    m_sub_blocks.Add(New WVSubBlockConfig(sub_block, r))
                Case WV_SUB_BLOCK_ID.MD5_CHECKSUM
                    m_sub_blocks.Add(New WVSubBlockMD5(sub_block, r))
                Case WV_SUB_BLOCK_ID.RIFF_HEADER
                    m_sub_blocks.Add(New WVSubBlockRIFFHeader(sub_block, r))
                Case WV_SUB_BLOCK_ID.SAMPLE_RATE
                    m_sub_blocks.Add(New WVSubBlockSamplerate(sub_block, r))
                Case Else
                    m_sub_blocks.Add(sub_block)
            End Select
            ' xTotalSize moves to the next sub-block's start; idx numbers the sub-blocks in order.
            pos += sub_block.xTotalSize
            idx += 1
        Loop
    End Sub

    ''' <summary>
    ''' One bit of the flags, 0 or 1, which indexes modWV's two-entry tables.
    ''' </summary>
    Private Function Bit(ByVal shift As Integer) As Integer
        ' For example, flags &H18 give Bit(3) = 1 and Bit(4) = 1, while Bit(2) = 0.
        Return CInt((m_flags >> shift) And 1UI)
    End Function

#Region " Properties "
    Public ReadOnly Property hVersion() As String
        Get
            ' Shown as hex digits, e.g. a version of &H407 gives "407".
            Return Hex(m_values(WV_HEADER_KEYS.version))
        End Get
    End Property
    Public ReadOnly Property hTrackNo() As UInt32
        Get
            Return m_values(WV_HEADER_KEYS.track_no)
        End Get
    End Property
    Public ReadOnly Property hIndexNo() As UInt32
        Get
            Return m_values(WV_HEADER_KEYS.index_no)
        End Get
    End Property
    Public ReadOnly Property hTotalSamples() As UInt32
        Get
            Return m_values(WV_HEADER_KEYS.total_samples)
        End Get
    End Property
    Public ReadOnly Property hBlockIndex() As UInt32
        Get
            Return m_values(WV_HEADER_KEYS.block_index)
        End Get
    End Property
    Public ReadOnly Property hBlockSamples() As UInt32
        Get
            Return m_values(WV_HEADER_KEYS.block_samples)
        End Get
    End Property
    Public ReadOnly Property hFlags() As UInt32
        Get
            Return m_flags
        End Get
    End Property
    Public ReadOnly Property hCRC() As String
        Get
            Return Hex(m_values(WV_HEADER_KEYS.crc))
        End Get
    End Property
    Public ReadOnly Property xBitsPerSample() As UInt32
        Get
            ' The two lowest flag bits give an index from 0 to 3 into the four-entry table.
            Return wv_bits_per_sample(CInt(m_flags And 3UI))
        End Get
    End Property
    Public ReadOnly Property xOutput() As String
        Get
            Return wv_outputs(Bit(2))
        End Get
    End Property
    Public ReadOnly Property xMode() As String
        Get
            Return wv_modes(Bit(3))
        End Get
    End Property
    Public ReadOnly Property xIsHybrid() As Boolean
        Get
            ' Reads the same bit as xMode, so the two always agree.
            Return Bit(3) = 1
        End Get
    End Property
    Public ReadOnly Property xStereoType() As String
        Get
            Return wv_stereo_types(Bit(4))
        End Get
    End Property
    Public ReadOnly Property xChannelType() As String
        Get
            Return wv_channel_types(Bit(5))
        End Get
    End Property
    Public ReadOnly Property xNoise() As String
        Get
            Return wv_noises(Bit(6))
        End Get
    End Property
    Public ReadOnly Property xDataType() As String
        Get
            Return wv_data_types(Bit(7))
        End Get
    End Property
    Public ReadOnly Property xIntegerType() As String
        Get
            Return wv_integer_types(Bit(8))
        End Get
    End Property
    Public ReadOnly Property xControl() As String
        Get
            Return wv_controls(Bit(9))
        End Get
    End Property
    ''' <summary>
    ''' Index 15 means a rate that the table does not hold; a Samplerate sub-block gives it.
    ''' </summary>
    Public ReadOnly Property xSampleRateIndex() As Integer
        Get
            ' Four bits, 23 through 26. For example, flags &H04800000 shifted right by 23 give 9.
            Return CInt((m_flags >> 23) And &HFUI)
        End Get
    End Property
    Public ReadOnly Property SubBlocks() As List(Of WVSubBlockHeader)
        Get
            Return m_sub_blocks
        End Get
    End Property
#End Region
End Class
