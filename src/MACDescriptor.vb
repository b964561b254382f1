' Reads a descriptor block at a given offset. It checks a four-character preamble against
' MAC_PREAMBLE, then reads a version, seven 32-bit size fields and a 16-byte MD5. The sizes are
' kept exactly as read, and on success the block length is set to the number of bytes consumed.
Imports System.IO

Public Class MACDescriptor : Inherits GenericHeader

    Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx)
        MyBase.New(offset)
        r = reader
        ReadHeader()
    End Sub


    Private nPreamble As Char()
    Private nVersion As UInt16
    Private nDescriptorBytes As UInt32
    Private nHeaderBytes As UInt32
    Private nSeekTableBytes As UInt32
    Private nHeaderDataBytes As UInt32
    Private nAPEFrameDataBytes As UInt32
    Private nAPEFrameDataBytesHigh As UInt32
    Private nTerminatingDataBytes As UInt32
    Private nMD5 As String

    Private nBlockID As String = "Descriptor"
    Public ReadOnly Property BlockID() As String
        Get
            Return nBlockID
        End Get
    End Property
    Public ReadOnly Property hVersion() As UInt16
        Get
            Return nVersion
        End Get
    End Property
    Public ReadOnly Property hDescriptorBytes() As UInt32
        Get
            Return nDescriptorBytes
        End Get
    End Property
    Public ReadOnly Property hHeaderBytes() As UInt32
        Get
            Return nHeaderBytes
        End Get
    End Property
    Public ReadOnly Property hSeekTableBytes() As UInt32
        Get
            Return nSeekTableBytes
        End Get
    End Property
    Public ReadOnly Property hHeaderDataBytes() As UInt32
        Get
            Return nHeaderDataBytes
        End Get
    End Property
    Public ReadOnly Property hAPEFrameDataBytes() As UInt32
        Get
            Return nAPEFrameDataBytes
        End Get
    End Property
    Public ReadOnly Property hAPEFrameDataBytesHigh() As UInt32
        Get
            Return nAPEFrameDataBytesHigh
        End Get
    End Property
    Public ReadOnly Property hTerminatingDataBytes() As UInt32
        Get
            Return nTerminatingDataBytes
        End Get
    End Property
    Public ReadOnly Property hMD5() As String
        Get
            Return nMD5
        End Get
    End Property


    Private r As BinaryReaderEx
    Private Sub ReadHeader()
        r.BaseStream.Seek(Offset, SeekOrigin.Begin)

        Try

            nPreamble = r.ReadChars(4)
            ' On a mismatch nothing else is read, and m_length keeps the value set by the base
            ' constructor.
            m_IsValid = (New String(nPreamble)) = (New String(MAC_PREAMBLE))

            If m_IsValid Then

                ' The version occupies four bytes in the file but is stored as a 16-bit value.
                nVersion = CType(r.ReadUInt32, UInt16)
                nDescriptorBytes = CType(r.ReadInt32, UInt32)
                nHeaderBytes = r.ReadUInt32
                nSeekTableBytes = r.ReadUInt32
                nHeaderDataBytes = r.ReadUInt32
                nAPEFrameDataBytes = r.ReadUInt32
                nAPEFrameDataBytesHigh = r.ReadUInt32
                nTerminatingDataBytes = r.ReadUInt32
                ' The 16 MD5 bytes are kept as the string produced by ReadHexString.
                nMD5 = r.ReadHexString(16)

                ' On success this is 52 bytes: 4 for the preamble, 4 for the version, 7 × 4 for
                ' the sizes and 16 for the MD5.
                m_length = r.BaseStream.Position - Offset
            End If
        Catch ex As Exception
            ' A stream that ends early lands here and leaves the descriptor invalid.
            m_IsValid = False
        End Try
    End Sub
End Class
