Option Explicit On

Imports System.IO

Public Module modMP4

    Public Const MP4_FILE_TYPE_DESCRIPTION = "MPEG 4"
    Public MP4_PREAMBLE() As Char = New Char() {"f"c, "t"c, "y"c, "p"c}

    ' Known MP4 Atoms which we are interested in
    Public Const MP4_FTYP_ATOM As String = "ftyp"
    Public Const MP4_MOOV_ATOM As String = "moov"
    Public Const MP4_MVHD_ATOM As String = "mvhd"
    Public Const MP4_TRAK_ATOM As String = "trak"
    Public Const MP4_TKHD_ATOM As String = "tkhd"
    Public Const MP4_STSD_ATOM As String = "stsd"
    Public Const MP4_UDTA_ATOM As String = "udta"
    Public Const MP4_MDIA_ATOM As String = "mdia"
    Public Const MP4_MINF_ATOM As String = "minf"
    Public Const MP4_STBL_ATOM As String = "stbl"
End Module

Public Class MP4AtomHeader
    Inherits GenericHeader

    Protected m_AtomName As String = ""
    Protected m_AtomID As String = "????"
    Protected m_AtomID_Hex As String = "0x0"

    Public Sub New(ByVal AtomHeader As MP4AtomHeader)
        MyBase.New(AtomHeader.Offset, AtomHeader.Length, AtomHeader.Index)
        With AtomHeader
            Me.m_AtomID = .m_AtomID
            Me.m_AtomID_Hex = .m_AtomID_Hex
            Me.m_IsValid = .m_IsValid
        End With
    End Sub

    Public Sub New(ByVal r As BinaryReaderEx, ByVal index As Integer)

        ' Passes the current offset and the index to the base class constructor
        MyBase.New(r.BaseStream.Position, index)

        ' First even before parsing an Atom we have to check if there's a valid space for it
        Try
            Me.m_length = r.ReadUInt32()
            Me.m_AtomID = New String(r.ReadChars(4))
            r.BaseStream.Seek(-4, SeekOrigin.Current)
            Me.m_AtomID_Hex = BinaryReaderEx.ReadHex(r.ReadBytes(4))
            ' size 1: a 64-bit size follows the type; size 0: the atom runs to the end of the file
            If Me.m_length = 1 Then Me.m_length = CLng(r.ReadUInt64())
            If Me.m_length = 0 Then Me.m_length = r.BaseStream.Length - Me.Offset
            ' an atom always spans at least its own size and type fields
            Me.m_IsValid = (Me.m_length >= 8)
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property AtomID() As String
        Get
            Return Me.m_AtomID.Trim()
        End Get
    End Property

    Public ReadOnly Property AtomName() As String
        Get
            If (Me.m_AtomName.Length = 0) Then
                Return Me.m_AtomID.Trim()
            Else
                Return Me.m_AtomName
            End If
        End Get
    End Property

    Public ReadOnly Property AtomIdToHexString() As String
        Get
            Return Me.m_AtomID.Trim() & " (0x" & Me.m_AtomID_Hex.ToLower() & ")"
        End Get
    End Property
End Class
