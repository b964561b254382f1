Option Explicit On

Imports System.IO

Public Class MP4_stsd
    Inherits MP4AtomHeader

    Protected m_AtomVersion As Byte = 0
    Protected m_AtomFlags As UInt32 = 0

    Private m_NumberOfDescriptions As UInt32
    Private m_Descriptions As New List(Of Object)

    ''' <summary>
    ''' Expects the reader at the atom's start; after the version, flags and count, each sample
    ''' description is parsed in turn as an MP4_stsd_audio, whatever its name.
    ''' </summary>
    Sub New(ByVal r As BinaryReaderEx)

        MyBase.New(r, 0)

        Try
            Me.m_AtomName = "Sample Description Box"

            Me.m_AtomVersion = r.ReadByte()
            Me.m_AtomFlags = r.ReadUInt24()
            Me.m_NumberOfDescriptions = r.ReadUInt32()
            ' The subtraction is done in Long, so a count of zero gives the empty range 0 To -1
            ' and leaves Descriptions empty; the bounds check inside stops early if the atom or
            ' the stream ends before the count is reached.
            For i As Integer = 0 To CInt(Me.m_NumberOfDescriptions - 1)
                If r.BaseStream.Position >= Me.Offset + Me.Length OrElse r.BaseStream.Position >= r.BaseStream.Length Then Exit For
                ' Seeking from this recorded start by DescriptionLength skips any bytes past the
                ' 36 that MP4_stsd_audio reads: a length of 50 skips 14 more.
                Dim description_offset As Long = r.BaseStream.Position
                ' Index i in the seek below matches this Add, because each pass adds exactly one
                ' entry or throws.
                Me.m_Descriptions.Add(New MP4_stsd_audio(r))
                ' the next description starts after this one's whole length
                r.BaseStream.Seek(description_offset + Me.m_Descriptions(i).DescriptionLength, SeekOrigin.Begin)
            Next

            Me.m_IsValid = True
        Catch ex As Exception
            ' Descriptions parsed before the failure stay in the list even though the box is
            ' marked invalid.
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property Version() As Byte
        Get
            Return Me.m_AtomVersion
        End Get
    End Property

    Public ReadOnly Property Flags() As UInt32
        Get
            Return Me.m_AtomFlags
        End Get
    End Property

    Public ReadOnly Property NumberOfDescriptions() As UInt32
        Get
            Return Me.m_NumberOfDescriptions
        End Get
    End Property

    Public ReadOnly Property Descriptions() As List(Of Object)
        Get
            Return Me.m_Descriptions
        End Get
    End Property
End Class

''' <summary>
''' Holds one sample description, read as 36 bytes from the reader's current position: the length, a
''' 4-character name, 6 skipped bytes, then the audio fields.
''' </summary>
Public Class MP4_stsd_audio
    Private m_IsValid As Boolean
    Private m_DescriptionLength As UInt32
    Private m_DescriptionName As String
    Private m_ReferenceIndex As UInt16
    Private m_QtAudioEncodingVersion As UInt16
    Private m_QtAudioEncodingRevisionLevel As UInt16
    Private m_QtAudioEncodingVendor As String
    Private m_Channels As UInt16
    Private m_BitsPerSample As UInt16
    Private m_QtAudioCompressionId As UInt16
    Private m_QtAudioPacketSize As UInt16
    Private m_SampleRate As UInt32

    Public Sub New(ByVal r As BinaryReaderEx)
        Try
            Me.m_DescriptionLength = r.ReadUInt32()
            Me.m_DescriptionName = New String(r.ReadChars(4))
            r.BaseStream.Seek(6, SeekOrigin.Current)
            Me.m_ReferenceIndex = r.ReadUInt16()
            Me.m_QtAudioEncodingVersion = r.ReadUInt16()
            Me.m_QtAudioEncodingRevisionLevel = r.ReadUInt16()
            Me.m_QtAudioEncodingVendor = New String(r.ReadChars(4))
            Me.m_Channels = r.ReadUInt16()
            Me.m_BitsPerSample = r.ReadUInt16()
            Me.m_QtAudioCompressionId = r.ReadUInt16()
            Me.m_QtAudioPacketSize = r.ReadUInt16()
            ' The rate is stored as 16.16 fixed point and is decoded by SampleRate.
            Me.m_SampleRate = r.ReadUInt32()

            Me.m_IsValid = True
        Catch ex As Exception
            ' a cut description is not kept: the sample description box is then invalid
            Throw
        End Try
    End Sub

    Public ReadOnly Property DescriptionLength() As UInt32
        Get
            Return Me.m_DescriptionLength
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me.m_DescriptionName
        End Get
    End Property

    Public ReadOnly Property ReferenceIndex() As UInt16
        Get
            Return Me.m_ReferenceIndex
        End Get
    End Property

    Public ReadOnly Property BitsPerSample() As UInt16
        Get
            Return Me.m_BitsPerSample
        End Get
    End Property

    Public ReadOnly Property Channels() As UInt16
        Get
            Return Me.m_Channels
        End Get
    End Property

    Public ReadOnly Property SampleRate() As Double
        Get
            ' Divides by 65536: a raw value of 44100 × 65536 gives 44100.0, and the whole-number
            ' part can reach at most 65535.
            Return Me.m_SampleRate / 65536
        End Get
    End Property
End Class
