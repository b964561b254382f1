''' <summary>
''' Parses a codec list body: a 16-byte reserved value turned into a string by ReadGUID, then a
''' 32-bit entry count. Entries are then built one at a time by ASFCodecEntry from the same reader.
''' </summary>
Public Class ASFCodecListObject
    Inherits ASFObject

    Private m_ReservedField As String
    Private m_CodecEntriesCount As UInt32
    Private m_CodecEntries As New List(Of ASFCodecEntry)


    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)

        ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            m_ReservedField = ReadGUID(r.ReadBytes(16))
            m_CodecEntriesCount = r.ReadUInt32

            Dim codecEntry As ASFCodecEntry
            ' Subtracting 1 from the UInt32 count yields a Long. A count of 0 runs no iterations,
            ' while a count above 2147483648 makes CInt throw and leaves IsValid False.
            For i As Integer = 0 To CInt(m_CodecEntriesCount - 1)
                codecEntry = New ASFCodecEntry(r)
                If Not codecEntry.IsValid Then
                    'If reading codec entry somehow failed i.e. unreadable data - break and give up
                    Exit For
                End If
                m_CodecEntries.Add(codecEntry)
            Next

            ' This is still set when the loop stopped at an invalid entry. In that case
            ' CodecEntries holds fewer items than CodecEntriesCount.
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub


    Public ReadOnly Property CodecEntriesCount() As UInt32
        Get
            Return m_CodecEntriesCount
        End Get
    End Property

    Public ReadOnly Property CodecEntries() As List(Of ASFCodecEntry)
        Get
            Return m_CodecEntries
        End Get
    End Property

End Class
