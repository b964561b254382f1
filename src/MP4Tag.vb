Imports System.IO

Public Class MP4Tag
    Inherits GenericTag

    Private m_Atoms As New List(Of MP4TagGenericAtom)

    ''' <summary>
    ''' Reads the size, padding and length fields of a box, skips tagLength - 4 bytes to reach the
    ''' next box, and collects the atoms of an ilst box that starts there.
    ''' </summary>
    Public Sub New(ByRef r As BinaryReaderEx)
        Try
            Dim Size As UInt32
            Dim PaddingSize As UInt32
            Dim tagLength As UInt32
            Size = r.ReadUInt32()
            r.BaseStream.Seek(4, SeekOrigin.Current)
            PaddingSize = r.ReadUInt32()
            r.BaseStream.Seek(8, SeekOrigin.Current)
            tagLength = r.ReadUInt32()

            ' the remaining size - 4 down to the end of tag is where the tag values are
            r.BaseStream.Seek(tagLength - 4, SeekOrigin.Current)

            ' m_tag_offset marks the start of the box whose size is read next; the atom loop ends
            ' at this offset plus that size.
            Me.m_tag_offset = r.BaseStream.Position
            tagLength = r.ReadUInt32()

            ' If the four bytes are not ilst, no atoms are read, but the tag is still marked valid
            ' below.
            If New String(System.Text.Encoding.Default.GetChars(r.ReadBytes("ilst".Length))) = "ilst" Then
                Do
                    Dim genericAtom As New MP4TagGenericAtom(r)
                    m_Atoms.Add(genericAtom)
                    ' An invalid atom is added to the list before the loop stops, so Atoms can end
                    ' with one invalid entry.
                    If Not genericAtom.IsValid Then Exit Do
                Loop While r.BaseStream.Position < Me.m_tag_offset + tagLength
            End If
            Me.m_tag_length = tagLength

            Me.m_tag_type = _tag_type.mp4_itunes
            Me.m_tag_name = "MP4"
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property Atoms() As List(Of MP4TagGenericAtom)
        Get
            Return Me.m_Atoms
        End Get
    End Property
End Class
