Option Explicit On

Imports System
Imports System.Text
Imports System.IO

Public Class MP4TagDataAtom
    Inherits MP4AtomHeader

    Protected m_Version As Byte = 0
    Protected m_Flags As UInt32 = 0
    Protected m_DataType As _tag_field_type = _tag_field_type.NOT_SPECIFIED
    Protected m_DataLength As UInt32 = 0
    Protected m_File As String
    Protected m_ValueOffset As Int64

    ' I need the values from the Parent Atom
    Private m_ParentAtomID As String

    Public Sub New(ByRef r As BinaryReaderEx, ByVal ParentAtomID As String)

        MyBase.New(r, 0)

        Me.m_File = CType(r.BaseStream, FileStream).Name
        Me.m_ParentAtomID = ParentAtomID

        Try
            If Not Me.m_IsValid Then Return
            Me.m_Version = r.ReadByte()
            Me.m_Flags = r.ReadUInt24()
            'Data member is less 8 bytes used by base atom
            r.BaseStream.Seek(4, SeekOrigin.Current)
            Me.m_ValueOffset = r.BaseStream.Position
            Me.m_DataLength = CUInt((Me.m_length - (r.BaseStream.Position - Me.m_offset)))

            If Me.m_ParentAtomID = "covr" Then
                Me.m_DataType = _tag_field_type.BINARY
            Else
                Me.m_DataType = _tag_field_type.UTF8
            End If

            ' jump to the end of this Atom, in case we're not positioned at the end
            r.BaseStream.Seek(Me.m_offset + Me.m_length, SeekOrigin.Begin)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property Version() As Byte
        Get
            Return Me.m_Version
        End Get
    End Property

    Public ReadOnly Property Flags() As UInt32
        Get
            Return Me.m_Flags
        End Get
    End Property

    Public ReadOnly Property DataType() As _tag_field_type
        Get
            Return Me.m_DataType
        End Get
    End Property

    Public ReadOnly Property DataLength() As UInt32
        Get
            Return Me.m_DataLength
        End Get
    End Property

    Public ReadOnly Property Data() As Byte()
        Get
            With New BinaryReaderEx(New FileStream(Me.m_File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), System.Text.Encoding.Default, True)
                ' set reader pointer relative to the beginning of the file
                .BaseStream.Seek(Me.m_ValueOffset, SeekOrigin.Begin)

                Dim buffer() As Byte
                buffer = .ReadBytes(CInt(Me.m_DataLength))
                .BaseStream.Close()
                .Close()
                GC.Collect()
                Return buffer
            End With
        End Get
    End Property

    Public ReadOnly Property DataToString() As String
        Get
            Select Case Me.DataType
                Case _tag_field_type.BINARY
                    Return "<BINARY> (%s bytes)".Replace("%s", CStr(Me.m_DataLength))
                Case Else
                    ' fallback to reading the numeric or textual data and convert it to string

                    ' special case for track/disk number
                    If Me.m_ParentAtomID = "trkn" Then
                        Return Me.Data(3) & " of " & Me.Data(5)
                    ElseIf Me.m_ParentAtomID = "disk" Then
                        Return Me.Data(3) & " of " & Me.Data(5)
                    ElseIf Me.m_ParentAtomID = "cpil" Then
                        Return CStr(Me.Data(0) <> 0)
                    ElseIf Me.m_ParentAtomID = "pgap" Then
                        Return CStr(Me.Data(0) <> 0)
                    ElseIf Me.m_ParentAtomID = "tmpo" Then
                        Return CStr(Me.Data(1) + ((Me.Data(0) And &HFF) << 8)) & " BPM"
                    ElseIf Me.m_ParentAtomID = "rtng" Then
                        ' not implemented because unable to retrieve a reliable sample file to test this on
                    End If

                    ' remove the null chars and convert the iTunes notation for the multi-line sequence \r in \r\n
                    Return New UTF8Encoding().GetString(Me.Data()).Replace(vbNullChar, "").Trim().Replace(vbCr, vbCrLf)
            End Select
        End Get
    End Property
End Class

Public Class MP4TagGenericAtom
    Inherits MP4AtomHeader

    Protected m_DataAtoms As New List(Of MP4TagDataAtom)

    Public Sub New(ByRef r As BinaryReaderEx)

        MyBase.New(r, 0)

        Try
            If Not Me.m_IsValid Then Return
            Do
                Dim dataAtom As New MP4TagDataAtom(r, Me.m_AtomID)
                m_DataAtoms.Add(dataAtom)
                If Not dataAtom.IsValid Then Exit Do
            Loop While r.BaseStream.Position < Me.m_offset + Me.m_length

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property DataAtoms() As List(Of MP4TagDataAtom)
        Get
            Return Me.m_DataAtoms
        End Get
    End Property
End Class
