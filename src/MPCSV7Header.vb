' Parses a Musepack SV7 stream header of fixed size from a reader shared with the caller. It
' unpacks several bit fields from packed bytes into private fields. The read-only properties
' return those fields raw, format them as text, or look them up in tables. The offset constructor
' seeks to the header and reads it at once, and any exception while reading marks the header
' invalid. The parameterless constructor performs no read and gives a placeholder object.
Imports System.IO

Public Class MPCSV7Header
    Inherits GenericHeader

    ' Source: http://wiki.hydrogenaudio.org/index.php?title=Musepack#MPC_-_File_structure

#Region "Variables"

    Private m_Signature As Char()
    Private m_StreamMajorVersion As Byte
    Private m_StreamMinorVersion As Byte
    Private m_FrameCount As UInt32
    Private m_MaxLevel As UInt16
    Private m_SampleFreq As Byte
    Private m_Link As Byte
    Private m_Profile As Byte
    Private m_MaxBand As Byte
    Private m_MidSideStereo As Boolean
    Private m_IntensityStereo As Boolean
    Private m_TitlePeak As UInt16
    Private m_TitleGain As Short
    Private m_AlbumPeak As UInt16
    Private m_AlbumGain As Short
    Private m_SafeFastSeeking As Boolean
    Private m_LastFrameLength As UInt16
    Private m_TrueGapless As Boolean
    Private m_EncoderVersion As Byte

    ''' <summary>
    ''' Reader supplied by the caller; ReadHeader leaves its position just past the header.
    ''' </summary>
    Private r As BinaryReaderEx

#End Region

#Region "Constructors"

    Public Sub New()
        ' Invalid stream
    End Sub

    Public Sub New(ByVal offset As Long, ByVal reader As BinaryReaderEx)
        ' The 28 passed as the header length equals the bytes ReadHeader consumes: 3 signature, 1
        ' version, 4 frame count, 2 level, 2 flag bytes, four 2-byte gain and peak values and two
        ' 4-byte groups.
        MyBase.New(offset, 28, 0)

        r = reader

        Me.ReadHeader()
    End Sub

#End Region

#Region "Methods"

    ' Header format is documented at
    ' http://wiki.hydrogenaudio.org/index.php?title=Musepack
    Private Sub ReadHeader()
        ' Moves the pointer to the header position
        r.BaseStream.Seek(Me.Offset, SeekOrigin.Begin)

        Try
            ' Sync
            m_Signature = r.ReadChars(3)

            Dim b As Byte()

            b = r.ReadBytes(1)
            ' The low nibble is the major version and the high nibble the minor, so byte 0x17
            ' gives major 7, minor 1 and Version "7.1".
            m_StreamMajorVersion = b(0) And 15
            m_StreamMinorVersion = (b(0) >> 4) And 15
            m_FrameCount = r.ReadUInt32
            m_MaxLevel = r.ReadUInt16
            b = r.ReadBytes(2)
            ' Bits 0-1 index the sample rate, bits 2-3 the link and bits 4-7 the profile, so the
            ' indexes stay within 0-3, 0-3 and 0-15.
            m_SampleFreq = b(0) And 3
            m_Link = (b(0) >> 2) And 3
            m_Profile = (b(0) >> 4) And 15
            m_MaxBand = b(1) And 63
            ' Bits 6 and 7 of the second flag byte become Booleans; any nonzero result converts to
            ' True.
            m_MidSideStereo = ((b(1) >> 6) And 1)
            m_IntensityStereo = ((b(1) >> 7) And 1)
            m_TitlePeak = r.ReadUInt16
            m_TitleGain = r.ReadInt16
            m_AlbumPeak = r.ReadUInt16
            m_AlbumGain = r.ReadInt16
            b = r.ReadBytes(4)
            ' Only the last two bytes of this group carry fields that are kept; bit 3 of the third
            ' byte is the fast-seeking flag.
            m_SafeFastSeeking = ((b(2) And 8) >> 3)
            ' The 11-bit length takes its high 7 bits from the fourth byte and its low 4 bits from
            ' the upper nibble of the third, so bytes 0x30 and 0x05 give (5 << 4) + 3 = 83
            ' samples.
            m_LastFrameLength = ((b(3) And 127) << 4) + ((b(2) And 240) >> 4)
            ' Bit 7 of the fourth byte; the masked value 128 converts to True.
            m_TrueGapless = (b(3) And 128)
            b = r.ReadBytes(4)
            ' Only the last byte of the final four-byte group is kept, as the encoder version
            ' number.
            m_EncoderVersion = b(3)

            m_IsValid = True
        Catch ex As Exception
            ' A short stream makes a read throw; fields read before the failure keep their values,
            ' but IsValid turns false.
            m_IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' The text is the number divided by 100 with two decimals, prefixed by Release when it ends in
    ''' 0, otherwise Beta when even and Alpha when odd: 120 gives "Release 1.20", 116 "Beta 1.16"
    ''' and 115 "Alpha 1.15".
    ''' </summary>
    Private Function GetEncoderVersion(ByVal i As Integer) As String
        Dim s As String = Format(i / 100, "0.00")

        Dim v As String
        Select Case True
            Case i Mod 10 = 0
                v = "Release "
            Case i Mod 2 = 0
                v = "Beta "
            Case i Mod 2 = 1
                v = "Alpha "
            Case Else
                v = ""
        End Select

        Return v & s
    End Function

#End Region

#Region "Properties"

    ReadOnly Property Version As String
        Get
            Return m_StreamMajorVersion & "." & m_StreamMinorVersion
        End Get
    End Property

    ' Number of MPC audio parts (frames) in the file (last one is not fully used)
    ReadOnly Property FrameCount As UInt32
        Get
            Return m_FrameCount
        End Get
    End Property

    ReadOnly Property MaxLevel As UInt16
        Get
            Return m_MaxLevel
        End Get
    End Property

    ReadOnly Property SampleFreq As UInt32
        Get
            ' The two-bit field indexes mpc_sample_rates, so only its first four entries are
            ' reachable.
            Return mpc_sample_rates(m_SampleFreq)
        End Get
    End Property

    ReadOnly Property Link As String
        Get
            Return mpc_links(m_Link)
        End Get
    End Property

    ReadOnly Property Profile As String
        Get
            Return mpc_profiles(m_Profile)
        End Get
    End Property

    ReadOnly Property MaxBand As Byte
        Get
            Return m_MaxBand
        End Get
    End Property

    ReadOnly Property MidSideStereo As Boolean
        Get
            Return m_MidSideStereo
        End Get
    End Property

    ReadOnly Property IntensityStereo As Boolean
        Get
            Return m_IntensityStereo
        End Get
    End Property

    ReadOnly Property TitlePeak As String
        Get
            ' Zero means no value; otherwise the raw number is returned converted to text.
            If m_TitlePeak > 0 Then
                Return m_TitlePeak
            Else
                Return "<not specified>"
            End If
        End Get
    End Property

    ReadOnly Property TitleGain As String
        Get
            ' The stored value is in hundredths of a decibel, so 650 gives "6.5 db"; only positive
            ' values are shown, and zero or negative ones give "<not specified>".
            If m_TitleGain > 0 Then
                Return m_TitleGain / 100 & " db"
            Else
                Return "<not specified>"
            End If
        End Get
    End Property

    ReadOnly Property AlbumPeak As String
        Get
            If m_AlbumPeak > 0 Then
                Return m_AlbumPeak
            Else
                Return "<not specified>"
            End If
        End Get
    End Property

    ReadOnly Property AlbumGain As String
        Get
            If m_AlbumGain > 0 Then
                Return m_AlbumGain / 100 & " db"
            Else
                Return "<not specified>"
            End If
        End Get
    End Property

    ReadOnly Property SafeFastSeeking As Boolean
        Get
            Return m_SafeFastSeeking
        End Get
    End Property

    ' Length (in samples) of last audio part (frame)
    ReadOnly Property LastFrameLength As UInt16
        Get
            Return m_LastFrameLength
        End Get
    End Property

    ReadOnly Property TrueGapless As Boolean
        Get
            Return m_TrueGapless
        End Get
    End Property

    ReadOnly Property EncoderVersion As String
        Get
            Return GetEncoderVersion(m_EncoderVersion)
        End Get
    End Property

#End Region

End Class
