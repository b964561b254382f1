' Chunk-specific readers built from an already parsed AIFChunkHeader. Each one copies the header
' and reads its body from the shared reader, which must sit right after the eight header bytes.
' Any exception during the body read is caught and only clears IsValid, so a bad body never aborts
' construction. The stream parser seeks past each chunk itself using the header sizes, so a reader
' need not consume its whole body.
Imports System.IO

Public Class AIFChunk_SSND : Inherits AIFChunkHeader

    Private r As BinaryReaderEx

    Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)

        r = reader

        Try
            ' Only the two 32-bit fields in front of the sound data are read; the samples
            ' themselves stay in the file.
            m_data_offset = r.ReadUInt32
            m_blockSize = r.ReadUInt32

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Private m_data_offset As UInt32
    Private m_blockSize As UInt32
    Public ReadOnly Property SoundDataOffset() As UInt32
        Get
            Return m_data_offset
        End Get
    End Property
    Public ReadOnly Property BlockSize() As UInt32
        Get
            Return m_blockSize
        End Get
    End Property

End Class
Public Class AIFChunk_MIDI : Inherits AIFChunkHeader

    Private r As BinaryReaderEx

    Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)

        r = reader

        Try
            ' The whole body of ChunkSize bytes is copied into memory as is.
            m_MidiData = r.ReadBytes(Me.ChunkSize)

            m_IsValid = True

        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Private m_MidiData As Byte()
    Public ReadOnly Property MidiData() As Byte()
        Get
            Return m_MidiData
        End Get
    End Property

End Class
Public Class AIFChunk_MARK : Inherits AIFChunkHeader


    Private m_MarkersCount As UInt16
    Private m_Markers As List(Of AIFMarker) = New List(Of AIFMarker)

    Private r As BinaryReaderEx


    Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)

        r = reader

        Try
            ' A count of zero makes the loop range 0 To -1, which leaves Markers empty.
            m_MarkersCount = r.ReadUInt16

            For i As Integer = 0 To (m_MarkersCount - 1)
                ' Each AIFMarker reads itself and advances the shared reader, so markers are taken
                ' strictly in file order.
                m_Markers.Add(New AIFMarker(r))
            Next

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property MarkersCount() As UInt16
        Get
            Return m_MarkersCount
        End Get
    End Property
    Public ReadOnly Property Markers() As List(Of AIFMarker)
        Get
            Return m_Markers
        End Get
    End Property

End Class
Public Class AIFMarker

    Sub New(ByRef r As BinaryReaderEx)
        m_ID = r.ReadUInt16
        m_Position = r.ReadUInt32
        ' The name is a Pascal-style string: one length byte, then that many characters. For
        ' example, a four-character name takes 1 + 4 = 5 bytes, so one byte is skipped to reach 6,
        ' while a three-character name already takes 4.
        m_Name = New String(r.ReadChars(CType(r.ReadByte, Integer)))

        ' The count byte and the name are padded to an even length.
        If m_Name.Length Mod 2 = 0 Then r.BaseStream.Seek(1, SeekOrigin.Current)
    End Sub

    Private m_ID As UInt16
    Private m_Position As UInt32
    Private m_Name As String
    Public ReadOnly Property ID() As UInt16
        Get
            Return m_ID
        End Get
    End Property
    Public ReadOnly Property Position() As UInt32
        Get
            Return m_Position
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

End Class
Public Class AIFChunk_TEXT : Inherits AIFChunkHeader

    Private r As BinaryReaderEx

    Sub New(ByVal header As AIFChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)

        r = reader

        Try
            ' Reads ChunkSize characters as the whole text; no terminator is stripped, and the
            ' odd-size pad byte is not part of ChunkSize.
            m_Text = New String(r.ReadChars(Me.ChunkSize))
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Private m_Text As String
    Public ReadOnly Property Text() As String
        Get
            Return m_Text
        End Get
    End Property

End Class
