Option Explicit On

Imports System.IO

Public Class MP4_ftyp
    Inherits MP4AtomHeader

    Private m_MajorBrand As String
    Private m_MinorVersion As UInt32
    Private m_CompatibleBrands As New List(Of String)

    ''' <summary>
    ''' Expects the reader at the atom's start, because MyBase.New reads the header before the brand
    ''' fields that follow it.
    ''' </summary>
    Sub New(ByVal r As BinaryReaderEx)

        MyBase.New(r, 0)

        Try
            Me.m_AtomName = "File Type Box"

            Me.m_MajorBrand = New String(r.ReadChars(4))
            Me.m_MinorVersion = r.ReadUInt32()
            ' Every 4 bytes up to the atom's end become one trimmed brand: 12 bytes left after the
            ' minor version give three brands.
            While r.BaseStream.Position < Me.Offset + Me.Length
                Me.m_CompatibleBrands.Add(New String(r.ReadChars(4)).Trim())
            End While

            ' make sure we jump to the end of this Atom, in case we're not positioned at the end
            r.BaseStream.Seek(Me.Offset + Me.Length, SeekOrigin.Begin)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property MajorBrand() As String
        Get
            ' The major brand is trimmed each time it is read, whereas compatible brands are
            ' trimmed once, when they are stored.
            Return Me.m_MajorBrand.Trim()
        End Get
    End Property

    Public ReadOnly Property MinorVersion() As UInt32
        Get
            Return Me.m_MinorVersion
        End Get
    End Property

    Public ReadOnly Property CompatibleBrands() As List(Of String)
        Get
            Return Me.m_CompatibleBrands
        End Get
    End Property
End Class
