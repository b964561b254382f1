Public Class MP4_trak
    Inherits MP4AtomHeader

    Private m_Atoms As New List(Of MP4AtomHeader)

    Sub New(ByVal r As BinaryReaderEx)

        MyBase.New(r, 0)

        Try
            Me.m_AtomName = "Track Box"

            Me.ParseTrakAtom(r)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Private Sub ParseTrakAtom(ByVal r As BinaryReaderEx)

        Dim atom_header As MP4AtomHeader

        Do
            atom_header = New MP4AtomHeader(r, 0)
            If atom_header.IsValid Then
                Select Case atom_header.AtomID
                    Case MP4_TKHD_ATOM
                        ' jump back to this atom's position
                        r.BaseStream.Seek(atom_header.Offset, IO.SeekOrigin.Begin)
                        Me.m_Atoms.Add(New MP4_tkhd(r))

                    Case MP4_MDIA_ATOM
                        ' we're inside the mdia (media) atom
                        Dim mdia_header As MP4AtomHeader

                        Do
                            mdia_header = New MP4AtomHeader(r, 0)
                            If Not mdia_header.IsValid Then Exit Do
                            ' and inside it, the minf (media information) atom
                            If mdia_header.AtomID = MP4_MINF_ATOM Then

                                Dim minf_header As MP4AtomHeader

                                Do
                                    minf_header = New MP4AtomHeader(r, 0)
                                    If Not minf_header.IsValid Then Exit Do
                                    ' and inside it, the stbl (sample table) atom
                                    If minf_header.AtomID = MP4_STBL_ATOM Then

                                        Dim stbl_header As MP4AtomHeader

                                        Do
                                            stbl_header = New MP4AtomHeader(r, 0)
                                            If Not stbl_header.IsValid Then Exit Do
                                            ' and inside it, the stsd (sample table sample description) atom
                                            If stbl_header.AtomID = MP4_STSD_ATOM Then

                                                ' again jump back to this atom's position
                                                r.BaseStream.Seek(-8, IO.SeekOrigin.Current)
                                                Me.m_Atoms.Add(New MP4_stsd(r))

                                                ' leave the parsing once the sample description is read, at the end of this Atom
                                                r.BaseStream.Seek(Me.Offset + Me.Length, IO.SeekOrigin.Begin)
                                                Exit Sub
                                            Else
                                                r.BaseStream.Seek(stbl_header.Offset + stbl_header.Length, IO.SeekOrigin.Begin)
                                            End If
                                        Loop While r.BaseStream.Position < Me.Offset + Me.Length
                                    Else
                                        r.BaseStream.Seek(minf_header.Offset + minf_header.Length, IO.SeekOrigin.Begin)
                                    End If
                                Loop While r.BaseStream.Position < Me.Offset + Me.Length
                            Else
                                r.BaseStream.Seek(mdia_header.Offset + mdia_header.Length, IO.SeekOrigin.Begin)
                            End If
                        Loop While r.BaseStream.Position < Me.Offset + Me.Length
                    Case Else
                        r.BaseStream.Seek(atom_header.Offset + atom_header.Length, IO.SeekOrigin.Begin)
                End Select
            Else
                Exit Do
            End If

        Loop While r.BaseStream.Position < Me.Offset + Me.Length

        ' make sure we jump to the end of this Atom, in case we're not positioned at the end
        r.BaseStream.Seek(Me.Offset + Me.Length, IO.SeekOrigin.Begin)
    End Sub

    Public ReadOnly Property Atoms() As List(Of MP4AtomHeader)
        Get
            Return Me.m_Atoms
        End Get
    End Property
End Class
