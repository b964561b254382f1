''' <summary>
''' Parses a bitrate mutual exclusion body after the base object is set up from the given ASFObject.
''' The body is a 16-byte type value turned into a string by ReadGUID, then a stream count, then
''' that many two-byte stream numbers from the same reader.
''' </summary>
Public Class ASFBitrateMutualExclusionObject
    Inherits ASFObject

    Private m_ExclusionTypeGUID As String
    Private m_StreamNumbersCount As UInt16
    Private m_StreamNumbers As New List(Of UInt16)


    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)

        ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            m_ExclusionTypeGUID = ReadGUID(r.ReadBytes(16))
            m_StreamNumbersCount = r.ReadUInt16

            ' The count is widened to Integer before 1 is subtracted. A count of 0 gives 0 To -1,
            ' so the loop does not run and the list stays empty.
            For i As Integer = 0 To CInt(m_StreamNumbersCount - 1)
                ' Each stream number is a two-byte word. If a read throws, IsValid is False and the
                ' list keeps the numbers read so far.
                m_StreamNumbers.Add(r.ReadUInt16)
            Next

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub


    Public ReadOnly Property ExclusionTypeGUID() As String
        Get
            Return m_ExclusionTypeGUID
        End Get
    End Property

    Public ReadOnly Property StreamNumbersCount() As UInt16
        Get
            Return m_StreamNumbersCount
        End Get
    End Property

    Public ReadOnly Property StreamNumbers() As List(Of UInt16)
        Get
            Return m_StreamNumbers
        End Get
    End Property

End Class
