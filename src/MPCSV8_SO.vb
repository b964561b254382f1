''' <summary>
''' Reads the seek-table offset packet, whose body is one variable-length number. SeekTableOffset
''' adds that number to this packet's own start, so a stored 100 with the packet at 4 gives 104.
''' </summary>
Public Class MPCSV8_SO
    Inherits MPCSV8_PacketHeader

#Region "Variables"

    Private m_SeekTableOffset As Long = 0

#End Region

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try
            m_SeekTableOffset = MPCSV8_PacketHeader.CalculatePacketSize(r)


            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

#End Region

#Region "Properties"

    ReadOnly Property SeekTableOffset As Long
        Get
            Return Me.Offset + m_SeekTableOffset
        End Get
    End Property

#End Region

End Class
