' Parses a FLAC PICTURE metadata block from a byte array: a picture type, two length-prefixed
' strings, four image dimension fields, then a length-prefixed image payload. ReadBlock reads
' these in file order and closes its reader whether or not the read succeeds. Any exception,
' including a length too large for CInt, marks the block invalid. The properties return the raw
' values, map the type number to a label, and summarize the payload by its size.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System
Imports System.IO

Public Class BlockPicture
    Inherits FLACBlockHeader

    Private m_PicType As UInteger
    Private m_MimeType As String
    Private m_Description As String
    Private m_Width As UInteger
    Private m_Height As UInteger
    Private m_ColorDepth As UInteger
    Private m_IndexedColors As UInteger
    Private m_Binary() As Byte

    Private r As BinaryReaderEx


    Sub New(ByVal BlockHeader As FLACBlockHeader, ByRef bytes() As Byte)
        MyBase.New(BlockHeader)
        ReadBlock(New BinaryReaderEx(New MemoryStream(bytes), System.Text.Encoding.Default, True))
    End Sub


    Private Sub ReadBlock(ByVal r As BinaryReaderEx)
        Try
            ' The type is the first 4-byte field; it is mapped to a label only when bPictureType
            ' is read.
            m_PicType = r.ReadUInt32
            ' The length prefix is read inside the argument, before the string, so each string
            ' consumes its own 4-byte length first. A length above Int32.MaxValue makes CInt
            ' throw, which marks the block invalid. The description is UTF-8, its length in bytes.
            m_MimeType = New String(r.ReadChars(CInt(r.ReadUInt32)))
            m_Description = System.Text.Encoding.UTF8.GetString(r.ReadBytes(CInt(r.ReadUInt32)))
            ' Width, height, colour depth and indexed colour count are four consecutive 4-byte
            ' values.
            m_Width = r.ReadUInt32
            m_Height = r.ReadUInt32
            m_ColorDepth = r.ReadUInt32
            m_IndexedColors = r.ReadUInt32
            ' The whole payload is held in memory, sized by its own 4-byte length prefix.
            m_Binary = r.ReadBytes(CInt(r.ReadUInt32))
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        Finally
            r.BaseStream.Close()
            r.Close()
            GC.Collect()
        End Try
    End Sub


    ''' <summary>
    ''' Maps type numbers 0 to 20 to labels; 3 gives "Cover(front)" and any number outside that
    ''' range gives "&lt;Unknown&gt;".
    ''' </summary>
    Private Function GetPictureType(ByVal i As Integer) As String
        Select Case i
            Case 0
                Return "Other"
            Case 1
                Return "32x32 pixels 'file icon' (PNG only)"
            Case 2
                Return "Other file icon"
            Case 3
                Return "Cover(front)"
            Case 4
                Return "Cover(back)"
            Case 5
                Return "Leaflet page"
            Case 6
                Return "Media (e.g. label side of CD)"
            Case 7
                Return "Lead artist/lead performer/soloist"
            Case 8
                Return "Artist / performer"
            Case 9
                Return "Conductor"
            Case 10
                Return "Band / Orchestra"
            Case 11
                Return "Composer"
            Case 12
                Return "Lyricist/text writer"
            Case 13
                Return "Recording Location"
            Case 14
                Return "During recording"
            Case 15
                Return "During performance"
            Case 16
                Return "Movie/video screen capture"
            Case 17
                Return "A bright coloured fish"
            Case 18
                Return "Illustration"
            Case 19
                Return "Band/artist logotype"
            Case 20
                Return "Publisher/Studio logotype"
            Case Else
                Return "<Unknown>"
        End Select
    End Function

    Public ReadOnly Property bPictureType() As String
        Get
            ' The stored UInteger is converted to Integer for the lookup.
            Return GetPictureType(CInt(m_PicType))
        End Get
    End Property

    Public ReadOnly Property bMimeType() As String
        Get
            Return m_MimeType
        End Get
    End Property

    Public ReadOnly Property bDescription() As String
        Get
            Return m_Description
        End Get
    End Property

    Public ReadOnly Property bWidth() As UInteger
        Get
            Return m_Width
        End Get
    End Property

    Public ReadOnly Property bHeight() As UInteger
        Get
            Return m_Height
        End Get
    End Property

    Public ReadOnly Property bColorDepth() As UInteger
        Get
            Return m_ColorDepth
        End Get
    End Property

    Public ReadOnly Property bIndexedColors() As UInteger
        Get
            Return m_IndexedColors
        End Get
    End Property

    Public ReadOnly Property bBinary() As Byte()
        Get
            Return m_Binary
        End Get
    End Property

    Public ReadOnly Property bPictureToString() As String
        Get
            ' Shows only the payload size, for example "<BINARY> (2048 bytes)" for a 2048-byte
            ' image.
            Return "<BINARY> (" & m_Binary.Length & " bytes)"
        End Get
    End Property
End Class
