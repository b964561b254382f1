' Parses a LIST chunk body whose list type is INFO into key and text pairs. The constructor copies
' an already read header, then walks entries from just past the header to the chunk's end. Each
' entry is a four-character key, a 32-bit size and its text. Any other list type, or a read error,
' marks the chunk invalid.
Imports System.IO

Public Class WAVChunk_LIST_
    Inherits WAVChunkHeader

    Private m_fields As New List(Of GeneralFormatItem)

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As WAVChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadChunk()
    End Sub

    Private Sub ReadChunk()
        r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)

        Try
            ' The first four body bytes are the list type; only an INFO list is walked, so any
            ' other type leaves cFields empty.
            m_IsValid = New String(r.ReadChars(4)) = "INFO"
            If m_IsValid Then
                With m_fields
                    Dim eKey As String
                    Dim eSize As UInt32
                    Dim eString As String

                    ' Runs at least once and stops when the position reaches Offset +
                    ' ChunkTotalSize, e.g. for a chunk at 36 with size 26 it stops at 36 + 8 + 26
                    ' = 70.
                    Do
                        eKey = New String(r.ReadChars(4))
                        eSize = r.ReadUInt32
                        ' Reads eSize - 1 characters and leaves the last byte for the seek below;
                        ' null characters are stripped from the text.
                        eString = New String(r.ReadChars(CInt(eSize - 1))).Replace(vbNullChar, "")
                        .Add(New GeneralFormatItem(eKey, eString, "", ""))
                        ' Consumes the last byte of the entry, so that eSize bytes in all are
                        ' read past the size field, and the pad byte after an odd size.
                        r.BaseStream.Seek(1 + (eSize And 1UI), SeekOrigin.Current)
                    Loop While (r.BaseStream.Position < Me.Offset + Me.ChunkTotalSize)

                End With
            End If

        Catch ex As Exception
            ' Entries added before the failure remain in cFields even though the chunk is marked
            ' invalid.
            m_IsValid = False
        End Try

    End Sub


    Public ReadOnly Property cFields() As List(Of GeneralFormatItem)
        Get
            Return m_fields
        End Get
    End Property


End Class
