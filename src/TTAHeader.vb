' Reads the fixed TTA file header at a given offset, checking the three-character preamble before
' taking the format fields and the header checksum. Derived properties turn the sample rate and
' total sample count into a frame length, a frame duration and a frame count.
Imports System.IO

Public Class TTAHeader
    Inherits GenericHeader

#Region " Declarations "

    Private m_MajorVersion As Char
    Private m_AudioFormat As UInt16
    Private m_Channels As UInt16
    Private m_BitsPerSample As UInt16
    Private m_SampleRate As UInt32
    Private m_TotalSamples As UInt32
    Private m_CRC As String

    Private r As BinaryReaderEx

    ''' <summary>
    ''' Passed to the base as this header's length. The preamble, version, three two-byte fields,
    ''' two four-byte fields and the four-byte CRC make up the whole header.
    ''' </summary>
    Private Const header_length As Byte = 22

#End Region

#Region " Constructor/Destructor "

    Public Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx)

        MyBase.New(offset, header_length, Nothing)

        Me.r = reader

        ReadHeader()

    End Sub

#End Region

#Region " Private Methods "

    Private Sub ReadHeader()

        ' Seek to header start.
        r.BaseStream.Seek(Me.Offset, SeekOrigin.Begin)

        Try

            ' A stream that does not start with the preamble leaves every field at its default and
            ' the header invalid.
            m_IsValid = New String(r.ReadChars(3)) = New String(TTA_PREAMBLE)

            If m_IsValid Then

                '//////////////////////////////////////////////////////////////////////////////////////////////
                '// main information (22 bytes) 
                '//////////////////////////////////////////////////////////////////////////////////////////////
                m_MajorVersion = r.ReadChar
                m_AudioFormat = r.ReadUInt16
                m_Channels = r.ReadUInt16
                m_BitsPerSample = r.ReadUInt16
                m_SampleRate = r.ReadUInt32
                m_TotalSamples = r.ReadUInt32
                ' The checksum follows the sample count and is kept as text from ReadHexString.
                m_CRC = r.ReadHexString(4)

            End If

        Catch ex As Exception
            m_IsValid = False

        End Try

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' The version is kept as a Char and widened to a one-character String on return.
    ''' </summary>
    Public ReadOnly Property hMajorVersion() As String
        Get
            Return m_MajorVersion
        End Get
    End Property

    Public ReadOnly Property hAudioFormat() As UInt16
        Get
            Return m_AudioFormat
        End Get
    End Property

    Public ReadOnly Property hChannels() As UInt16
        Get
            Return m_Channels
        End Get
    End Property

    Public ReadOnly Property hBitsPerSample() As UInt16
        Get
            Return m_BitsPerSample
        End Get
    End Property

    Public ReadOnly Property hSampleRate() As UInt32
        Get
            Return m_SampleRate
        End Get
    End Property

    Public ReadOnly Property hTotalSamples() As UInt32
        Get
            Return m_TotalSamples
        End Get
    End Property

    Public ReadOnly Property hCRC() As String
        Get
            Return m_CRC
        End Get
    End Property

    ' the real-time frame play time

    Public ReadOnly Property xFrameTime() As Double
        Get

            ' Each frame covers 256/245 seconds, about 1.045, matching the 256 × rate / 245
            ' samples of xFrameLength.
            Return 256.0 / 245.0

        End Get
    End Property

    ' the length of each frame ( in sample number )
    Public ReadOnly Property xFrameLength() As ULong
        Get

            ' The whole part of 256 × rate / 245: 46080 samples at 44100 Hz, 33436 at 32000 Hz. A
            ' zero sample rate gives 0, and xTotalFrames then divides by zero.
            Return 256UL * Me.hSampleRate \ 245UL

        End Get
    End Property

    Public ReadOnly Property xTotalFrames() As UInt32
        Get

            ' Ceiling division: 100000 samples at 44100 Hz gives 100000 \ 46080 = 2 with 7840 left
            ' over, so 3 frames.
            Dim found = CUInt(hTotalSamples \ xFrameLength)

            Dim remainder = hTotalSamples Mod Me.xFrameLength

            If remainder > 0 Then
                found += 1UI

            End If

            Return found

        End Get

    End Property

#End Region

End Class
