''' <summary>
''' Keeps a RECV block as a typed header without reading its payload; OFRStream moves past it by its
''' declared size.
''' </summary>
Public Class OFRrecvBlock
    Inherits OFRBlockHeader

    Public Sub New(ByVal BlockHeader As OFRBlockHeader, ByRef r As BinaryReaderEx)
        MyBase.New(BlockHeader)
        Try
            Me.m_IsValid = True
        Catch ex As System.Exception
            Me.m_IsValid = False
        End Try
    End Sub
End Class
