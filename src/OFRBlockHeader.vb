''' <summary>
''' Parses the 8-byte header at the start of each OFR block and records where the block starts and
''' how many bytes it spans. The header holds a four-character ID followed by a little-endian 32-bit
''' payload size. The copy constructor lets subclasses start from an already parsed header and then
''' read their own payload from the shared reader.
''' </summary>
Public Class OFRBlockHeader
    Inherits GenericHeader

    Private m_BlockID As String = "????"
    Private m_BlockID_Hex As String = "0x0"
    Private m_BlockSize As UInt32

    Public Sub New(ByVal BlockHeader As OFRBlockHeader)
        ' Copies every parsed field, including validity, so a typed subclass keeps the same
        ' identity, position and span as the header it was built from.
        MyBase.New(BlockHeader.Offset, BlockHeader.Length, BlockHeader.Index)
        With BlockHeader
            Me.m_BlockID = .m_BlockID
            Me.m_BlockID_Hex = .m_BlockID_Hex
            Me.m_BlockSize = .m_BlockSize
            
            Me.m_IsValid = .m_IsValid
        End With
    End Sub

    Public Sub New(ByVal offset As Long, ByVal raw() As Byte, ByVal index As Integer)
        MyBase.New(offset, index)
        Try
            Me.m_BlockID = Chr(raw(0)) & Chr(raw(1)) & Chr(raw(2)) & Chr(raw(3))
            Me.m_BlockID_Hex = BinaryReaderEx.ReadHex(New Byte() {raw(0), raw(1), raw(2), raw(3)})
            ' Assembles the size low byte first: bytes 10 00 00 00 give 16.
            Me.m_BlockSize = CUInt((raw(4)) + ((raw(5) And 255) << 8) + ((raw(6) And 255) << 16) + ((raw(7) And 255) << 24))
            ' Length counts the header bytes plus the payload, e.g. 8 + 16 = 24, so Offset +
            ' Length is where the next block begins; a short raw array throws above and leaves the
            ' header invalid.
            Me.m_length = Me.m_BlockSize + raw.Length
            Me.m_IsValid = True
        Catch ex As System.Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property BlockID As String
        Get
            Return Me.m_BlockID.Trim
        End Get
    End Property
    Public ReadOnly Property BlockIdToHexString As String
        Get
            Return Me.m_BlockID.Trim + " (0x" + Me.m_BlockID_Hex.ToLower + ")"
        End Get
    End Property
    Public ReadOnly Property BlockSize As UInt32
        Get
            Return Me.m_BlockSize
        End Get
    End Property
End Class
