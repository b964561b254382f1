''' <summary>
''' Represents the 24-byte header shared by every ASF object: a 16-byte GUID followed by a 64-bit
''' little-endian size, which also becomes the Length inherited from GenericHeader. The raw-bytes
''' constructor does the parsing. The copy constructor lets subclasses start from a header that is
''' already parsed before they read their own fields.
''' </summary>
Public Class ASFObject : Inherits GenericHeader

#Region " Class variables "
    Private m_object_guid As String
    Private m_object_size As UInt64
#End Region

#Region " Class public properties "
    Public ReadOnly Property ObjectGUID() As String
        Get
            Return m_object_guid
        End Get
    End Property

    Public ReadOnly Property ObjectFormattedGUID() As String
        Get
            Return String.Concat("{", m_object_guid, "}")
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String
        Get
            Return GetASFObjectName(Me)
        End Get
    End Property

    Public ReadOnly Property ObjectSize() As UInt64
        Get
            Return m_object_size
        End Get
    End Property
#End Region

    Public Sub New(ByVal asfObject As ASFObject)
        MyBase.New(asfObject.Offset, asfObject.Length, asfObject.Index)
        With asfObject
            m_object_guid = .ObjectGUID
            m_object_size = .ObjectSize
            m_IsValid = .IsValid
        End With
    End Sub

    Public Sub New(ByVal Offset As Int64, ByVal raw As Byte(), ByVal Index As Integer)
        MyBase.New(Offset, Index)
        Try
            m_object_guid = ReadGUID(raw)
            ' Bytes 16 to 23 hold the size. An array shorter than 24 bytes throws here or in
            ' ReadGUID, which leaves m_IsValid False.
            m_object_size = BinaryReaderEx.GetUInt64FromRawLE(New Byte() {raw(16), raw(17), raw(18), raw(19), raw(20), raw(21), raw(22), raw(23)})
            ' A size above Int64.MaxValue overflows this conversion and also ends in the Catch.
            m_Length = CType(m_object_size, Int64)
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        Finally
            ' The caller's buffer is cleared even when parsing fails.
            Array.Clear(raw, 0, raw.Length)
        End Try
    End Sub

    Public Shared Function ReadGUID(ByVal raw As Byte()) As String
        ' The first three groups are stored little-endian, so their bytes are reversed; the last
        ' two groups keep file order. For example, bytes 30 26 B2 75 give "75B22630".
        Return Hex2(raw(3)) & Hex2(raw(2)) & Hex2(raw(1)) & Hex2(raw(0)) & "-" & _
               Hex2(raw(5)) & Hex2(raw(4)) & "-" & _
               Hex2(raw(7)) & Hex2(raw(6)) & "-" & _
               Hex2(raw(8)) & Hex2(raw(9)) & "-" & _
               Hex2(raw(10)) & Hex2(raw(11)) & Hex2(raw(12)) & Hex2(raw(13)) & Hex2(raw(14)) & Hex2(raw(15))
    End Function

    Public Shared Function Hex2(ByVal b As Byte)
        ' Hex drops leading zeros, so 0x0A becomes "A" and is padded to "0A".
        Return Hex(b).PadLeft(2, "0")
    End Function
End Class
