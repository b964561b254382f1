''' <summary>
''' Reads the seek-table packet: a variable-length seek count, then a byte whose upper four bits are
''' an exponent. SeekDistance returns 2 to that power, so a byte 0x30 gives 8. Read failures mark
''' the packet invalid.
''' </summary>
Public Class MPCSV8_ST
    Inherits MPCSV8_PacketHeader

#Region "Variables"

    Private m_SeekCount As Long = 0
    Private m_SeekDistance As Integer = 0

#End Region

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try
            m_SeekCount = MPCSV8_PacketHeader.CalculatePacketSize(r)
            m_SeekDistance = (r.ReadByte And 240) >> 4

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

#End Region

#Region "Properties"

    ReadOnly Property SeekCount As Long
        Get
            Return m_SeekCount
        End Get
    End Property

    ReadOnly Property SeekDistance As Integer
        Get
            Return 2 ^ m_SeekDistance
        End Get
    End Property

#End Region

End Class
