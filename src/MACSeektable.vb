' Reads a seek table of 32-bit entries from a region whose length is given by the caller, and
' keeps the nonzero entries in order.
Imports System.IO

Public Class MACSeektable : Inherits GenericHeader


    Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx, ByVal LengthInBytes As UInt32)
        MyBase.New(offset, LengthInBytes, 0)
        r = reader
        ReadHeader()
    End Sub


    Private nSeekPoints As UInt32()

    Private nBlockID As String = "Seek table"
    Public ReadOnly Property BlockID() As String
        Get
            Return nBlockID
        End Get
    End Property
    Public ReadOnly Property hSeekPoints() As UInt32()
        Get
            Return nSeekPoints
        End Get
    End Property


    Private r As BinaryReaderEx
    Private Sub ReadHeader()

        Dim fSeektable As New ArrayList

        r.BaseStream.Seek(Offset, SeekOrigin.Begin)
        Try
            Dim seek_point As UInt32

            ' Reading stops at the first zero or at the end of the region, and a zero entry is
            ' never stored. The test comes after the read, so one value is read even for a zero
            ' length.
            Do
                seek_point = r.ReadUInt32()
                If seek_point > 0 Then fSeektable.Add(seek_point)
            Loop Until seek_point = 0 Or r.BaseStream.Position >= Me.m_offset + m_length ' Last item should be 0

            ' Leaves the reader at the region end even when a zero stopped the loop early. For
            ' example, entries 100, 200, 0 in a 16-byte table give {100, 200} and a position of
            ' offset + 16.
            r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)

            nSeekPoints = CType(fSeektable.ToArray(GetType(UInt32)), UInt32())


            fSeektable.Clear()
            GC.Collect()

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub
End Class
