''' <summary>
''' Reads the 16-byte MD5 value at the start of an "MD5 " payload as a hex string, which OFRStream
''' copies into the stream summary.
''' </summary>
Public Class OFRmd5Block
    Inherits OFRBlockHeader

    Private m_MD5 As String

    Public Sub New(ByVal BlockHeader As OFRBlockHeader, ByRef r As BinaryReaderEx)
        MyBase.New(BlockHeader)
        Try
            Me.m_MD5 = r.ReadHexString(16)
            Me.m_IsValid = True
        Catch ex As System.Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property MD5 As String
        Get
            Return Me.m_MD5
        End Get
    End Property
End Class
