''' <summary>
''' Stream-end packet that copies the given header's fields and reads no body bytes, so it is always
''' marked valid.
''' </summary>
Public Class MPCSV8_SE
    Inherits MPCSV8_PacketHeader

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

#End Region

End Class
