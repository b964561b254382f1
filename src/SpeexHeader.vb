' Decodes a Speex header from a byte array. Once the bytes open with HEADER_PREAMBLE, a
' 20-character version string and a fixed run of integer fields are read in order into private
' fields. Read-only properties expose these fields, turning the mode into a name and the VBR field
' into a Boolean. The in-memory reader is closed after one parse, and any failure leaves the
' header invalid.
Imports System.IO

''' <summary>
''' Represents a Speex stream header
''' </summary>
''' <remarks></remarks>
Public Class SpeexHeader : Inherits GenericHeader

#Region " Members (private) "

    ''' <summary>
    ''' Indexed by the mode field, so 0, 1 and 2 pick these names in order.
    ''' </summary>
    Private modes() As String = {"Narrow band", "Wide band", "Ultra wide band"}

    Private m_speex_version As Char()
    Private m_speex_version_id As UInt32 'size 4 set to 1
    Private m_header_size As UInt32 'Total size of the structure
    Private m_rate As UInt32
    Private m_mode As UInt32
    Private m_mode_bitstream_version As UInt32
    Private m_nb_channels As UInt32
    Private m_bitrate As Int32
    Private m_frame_size As UInt32
    Private m_vbr As UInt32
    Private m_frames_per_packet As UInt32
    Private m_extra_headers As UInt32
    Private m_reserved1 As UInt32
    Private m_reserved2 As UInt32

    ''' <summary>
    ''' Compared byte for byte against the start of the header before any field is read.
    ''' </summary>
    Public Shared HEADER_PREAMBLE As Byte() = New Byte() {&H53, &H70, &H65, &H65, &H78, &H20, &H20, &H20}

    Private r As BinaryReaderEx

#End Region


#Region " Methods (public) "

    ''' <summary>
    ''' default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        MyBase.New()

    End Sub

    Public Sub New(ByVal offset As Long, ByVal bytes() As Byte)

        MyBase.New(offset, bytes.Length, 0)

        r = New BinaryReaderEx(New IO.MemoryStream(bytes), System.Text.Encoding.Default, False)

        ReadHeader(r)

    End Sub


#End Region


#Region " Methods (private) "

    Private Sub ReadHeader(ByVal r As BinaryReaderEx)

        Try

            r.BaseStream.Seek(0, SeekOrigin.Begin)

            ' A mismatch skips every field read and leaves all fields at their defaults.
            m_IsValid = BinaryReaderEx.CompareArrays(r.ReadBytes(HEADER_PREAMBLE.Length), HEADER_PREAMBLE)

            If m_IsValid Then

                ' Null characters padding the 20-character field are removed, so a shorter version
                ' string comes back without them.
                m_speex_version = New String(r.ReadChars(20)).Replace(vbNullChar, "")
                m_speex_version_id = r.ReadUInt32()
                m_header_size = r.ReadUInt32()
                ' Fields are read strictly in layout order, and reordering these reads would shift
                ' every later value.
                m_rate = r.ReadUInt32()

                m_mode = r.ReadUInt32()
                m_mode_bitstream_version = r.ReadUInt32()
                m_nb_channels = r.ReadUInt32()
                m_bitrate = r.ReadInt32()
                m_frame_size = r.ReadUInt32()
                m_vbr = r.ReadUInt32()
                m_frames_per_packet = r.ReadUInt32()
                m_extra_headers = r.ReadUInt32()
                m_reserved1 = r.ReadUInt32()
                m_reserved2 = r.ReadUInt32()

            End If


        Catch ex As Exception

            ' Any exception during the reads ends up here. Fields read before it keep their values
            ' while the header reports invalid.
            m_IsValid = False

        Finally

            r.BaseStream.Close()
            r.Close()
            System.GC.Collect()

        End Try

    End Sub


#End Region


#Region " Properties (public) "

    Public ReadOnly Property hVersion() As String
        Get
            Return New String(m_speex_version)
        End Get
    End Property

    Public ReadOnly Property hVersionId() As UInt32
        Get
            Return m_speex_version_id
        End Get
    End Property

    Public ReadOnly Property hHeaderSize() As UInt32
        Get
            Return m_header_size
        End Get
    End Property

    Public ReadOnly Property hSampleRate() As UInt32
        Get
            Return m_rate
        End Get
    End Property

    Public ReadOnly Property hMode() As String
        Get
            ' A mode of 1 gives "Wide band". A value above 2 has no entry, so the lookup throws.
            Return modes(m_mode)
        End Get
    End Property

    Public ReadOnly Property hModeBitstreamVersion() As UInt32
        Get
            Return m_mode_bitstream_version
        End Get
    End Property

    Public ReadOnly Property hChannels() As UInt32
        Get
            Return m_nb_channels
        End Get
    End Property

    Public ReadOnly Property hBitrate() As Int32
        Get
            Return m_bitrate
        End Get
    End Property

    Public ReadOnly Property hFrameSize() As UInt32
        Get
            Return m_frame_size
        End Get
    End Property

    Public ReadOnly Property hVBR() As Boolean
        Get
            ' Any nonzero value counts as VBR, so 1 and 2 both give True.
            Return m_vbr <> 0
        End Get
    End Property

    Public ReadOnly Property hFramesPerPacket() As UInt32
        Get
            Return m_frames_per_packet
        End Get
    End Property

    Public ReadOnly Property hExtraHeaders() As UInt32
        Get
            Return m_extra_headers
        End Get
    End Property

#End Region


End Class
