' Decodes a FLAC metadata block header and serves as the base of the classes that parse each block
' type. Those classes pass an already decoded header to the copy constructor, so they share its
' offset, index, type, length and validity.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System

Public Class FLACBlockHeader
    Inherits GenericHeader

    Private m_last As Boolean
    Private m_type As FLAC_METABLOCK_TYPE
    Private m_block_length As UInteger

    Sub New(ByVal BlockHeader As FLACBlockHeader)
        MyBase.New(BlockHeader.Offset, BlockHeader.Length, BlockHeader.Index)
        With BlockHeader
            m_last = .BlockIsLast
            m_type = .BlockType
            m_block_length = .BlockLength
            m_IsValid = .IsValid
        End With
    End Sub

    Public Sub New(ByVal Offset As Long, ByVal raw() As Byte, ByVal Index As Integer)
        MyBase.New(Offset, Index)
        Try
            ' Byte 0 holds the last-block flag in bit 7 and the type in bits 6 to 0, and bytes 1
            ' to 3 hold a big-endian 24-bit data length. So &H84 &H00 &H00 &H28 means the last
            ' block, type 4, with 40 bytes of data.
            m_last = CBool((raw(0) And &H80) >> 7)
            m_type = CType(raw(0) And &H7F, FLAC_METABLOCK_TYPE)
            m_block_length = CUInt(((raw(1) And &HFF) << 16) + ((raw(2) And &HFF) << 8) + ((raw(3) And &HFF) << 0))
            ' m_length is the size of the raw header array, while BlockLength is the data size
            ' decoded from it.
            m_length = raw.Length
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub


    Public ReadOnly Property BlockIsLast() As Boolean
        Get
            Return m_last
        End Get
    End Property

    Public ReadOnly Property BlockType() As FLAC_METABLOCK_TYPE
        Get
            Return m_type
        End Get
    End Property

    Public ReadOnly Property BlockLength() As UInteger
        Get
            Return m_block_length
        End Get
    End Property

    Public ReadOnly Property BlockTypeHex() As String
        Get
            Return "METADATA_BLOCK_" & m_type.ToString & " (0x" & Hex(m_type).ToLower & ")"
        End Get
    End Property

End Class
