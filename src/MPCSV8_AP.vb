''' <summary>
''' Audio packet that copies the given header's fields, reads no body bytes and marks itself valid.
''' </summary>
Public Class MPCSV8_AP
    Inherits MPCSV8_PacketHeader

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

#End Region

End Class
