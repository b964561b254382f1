Imports System.IO

''' <summary>
''' A two-character id followed by a variable-length size. Every SV8 packet type copies these fields
''' from an already-read header.
''' </summary>
Public Class MPCSV8_PacketHeader
    Inherits GenericHeader

    ' Sources:
    ' http://wiki.hydrogenaudio.org/index.php?title=Musepack_Specifications#Packet_Structure
    ' http://mpc.sourceforge.net/SV8%20Specs.html
    ' Note: size field is stored "as is" (the bits must be reversed)
    '       for example , 01111001 has to be read before as 10011110
    '       The size is encoded as a series of little endian 7bit bytes.
    '       Each 7 bit byte is encoded as a 0 followed by 7 bits of data.

#Region "Variables"

    Private m_PacketID As String = "??"
    Private m_PacketID_Hex As String = "0"

    Private r As BinaryReaderEx

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Reads nothing. The reader stays just past the size field, where subclasses start reading
    ''' their payload.
    ''' </summary>
    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader)
        MyBase.New(PacketHeader.Offset, PacketHeader.Length, PacketHeader.Index)

        m_PacketID = PacketHeader.m_PacketID
        m_PacketID_Hex = PacketHeader.m_PacketID_Hex
        Me.m_IsValid = PacketHeader.IsValid
    End Sub

    Public Sub New(ByVal Offset As Long, ByVal br As BinaryReaderEx, ByVal Index As Integer)
        MyBase.New(Offset, Index)

        Try
            r = br

            ' ReadPacket part: block Type (2 char), block size (1-9bytes)
            m_PacketID = New String(r.ReadChars(2))
            ' Rewinds to read the same two bytes again as hex for logging.
            r.BaseStream.Seek(-2, SeekOrigin.Current)
            m_PacketID_Hex = r.ReadHexString(2)
            ' Length counts from Offset. The stream seeks to Offset+Length to find the next
            ' packet.
            m_length = CalculatePacketSize(r)

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Low 7 bits of each byte are data, with the first byte most significant. The top bit means
    ''' another byte follows, e.g. 0x81 0x05 gives (1&lt;&lt;7)+5 = 133. At most 9 bytes are read.
    ''' Also used for other variable-length numbers.
    ''' </summary>
    Public Shared Function CalculatePacketSize(ByVal r As BinaryReaderEx) As Long
        Dim Length As Long
        Dim MoreBytes As Boolean
        Dim ByteCounter As Integer
        Do
            Dim b As Byte = r.ReadByte
            Length += b And 127
            MoreBytes = (b And 128) >> 7
            If Not MoreBytes Then Exit Do
            Length <<= 7 ' Shift because the next 7bits are more significant
            ByteCounter += 1
        Loop While ByteCounter <= 8 ' Prevent endless loop
        Return Length
    End Function

#End Region

#Region "Properties"

    ReadOnly Property PacketID As String
        Get
            Return m_PacketID
        End Get
    End Property

    ReadOnly Property PacketIdToHexString As String
        Get
            Return m_PacketID.Trim & " (0x" & m_PacketID_Hex.ToLower & ")"
        End Get
    End Property

    ReadOnly Property PacketName As String
        Get
            Return modMPC.GetPacketName(m_PacketID)
        End Get
    End Property

#End Region

End Class
