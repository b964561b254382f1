''' <summary>
''' Represents the top-level Data Object. After the 24-byte header copied from the base ASFObject,
''' ReadBlock reads a 16-byte file ID GUID, a 64-bit packet count and a 16-bit reserved field from
''' the shared reader. This class does not add to DataPackets, and a read failure only sets IsValid
''' to False.
''' </summary>
Public Class ASFTLDataObject : Inherits ASFObject

#Region " Class variables "
    Private m_FileId As String
    Private m_TotalDataPackets As UInt64
    Private m_Reserved As UInt16
    Private m_DataPackets As New List(Of Object)
#End Region

#Region " Class public properties "
    Public ReadOnly Property FileId() As String
        Get
            Return m_FileId
        End Get
    End Property

    Public ReadOnly Property FormattedFileId() As String
        Get
            Return String.Concat("{", m_FileId, "}")
        End Get
    End Property

    Public ReadOnly Property TotalDataPackets() As UInt64
        Get
            Return m_TotalDataPackets
        End Get
    End Property

    Public ReadOnly Property DataPackets() As List(Of Object)
        Get
            Return m_DataPackets
        End Get
    End Property
#End Region

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' The reader has to be positioned right after the object header, which is where
            ' ASFStream leaves it.
            m_FileId = ReadGUID(r.ReadBytes(16))
            m_TotalDataPackets = r.ReadUInt64
            m_Reserved = r.ReadUInt16
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        Finally

        End Try
    End Sub
End Class
