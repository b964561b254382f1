' Describes a FLAC padding block from its header alone, without reading the padding bytes.
Option Explicit On

Imports AudioGuru.modFLAC

Public Class BlockPadding
    Inherits FLACBlockHeader

    Private m_BitsPadded As Long

    Sub New(ByVal BlockHeader As FLACBlockHeader)
        MyBase.New(BlockHeader)
        ' Converts the byte length to bits: 1024 bytes gives 8192.
        m_BitsPadded = BlockHeader.BlockLength * 8
    End Sub

    ReadOnly Property bBitsPadded() As Long
        Get
            Return m_BitsPadded
        End Get
    End Property
End Class
