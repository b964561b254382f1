Option Explicit On

Imports System
Imports System.IO

Public Class MP4_moov
    Inherits MP4AtomHeader

    Private m_Atoms As New List(Of MP4AtomHeader)

    Sub New(ByRef r As BinaryReaderEx, ByVal mp4Stream As MP4Stream)

        MyBase.New(r, 0)

        Try
            Me.m_AtomName = "Movie Box"

            Dim atom_header As MP4AtomHeader

            Do
                atom_header = New MP4AtomHeader(r, 0)
                If atom_header.IsValid Then
                    Select Case atom_header.AtomID
                        Case MP4_MVHD_ATOM
                            ' jump back to this atom's position
                            r.BaseStream.Seek(atom_header.Offset, SeekOrigin.Begin)
                            Me.m_Atoms.Add(New MP4_mvhd(r))

                        Case MP4_TRAK_ATOM
                            ' jump back to this atom's position
                            r.BaseStream.Seek(atom_header.Offset, SeekOrigin.Begin)
                            Me.m_Atoms.Add(New MP4_trak(r))

                        Case MP4_UDTA_ATOM
                            ' there's an iTunes tag after some stuff
                            Me.ParseiTunesTag(r, mp4Stream)
                        Case Else
                            r.BaseStream.Seek(atom_header.Offset + atom_header.Length, SeekOrigin.Begin)
                    End Select
                Else
                    Exit Do
                End If
            Loop Until r.BaseStream.Position >= Me.Offset + Me.Length

            ' make sure we jump to the end of this Atom, in case we're not positioned at the end
            r.BaseStream.Seek(Me.Offset + Me.Length, SeekOrigin.Begin)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Private Sub ParseiTunesTag(ByVal r As BinaryReaderEx, ByVal mp4Stream As MP4Stream)

        ' assume there has not been any other funky atoms inside there besides the 'meta' atom
        r.BaseStream.Seek(-8, SeekOrigin.Current)
        Dim iTunesTag As New MP4Tag(r)
        If iTunesTag.IsValid Then
            mp4Stream.Log(_log_type.info, "iTunes Tag found at position " & iTunesTag.TagOffset)
            mp4Stream.Tags.Add(iTunesTag)
        End If
    End Sub

    Public ReadOnly Property Atoms() As List(Of MP4AtomHeader)
        Get
            Return Me.m_Atoms
        End Get
    End Property
End Class
