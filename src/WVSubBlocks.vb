' Turns already-parsed sub-block headers into typed sub-blocks by reading each payload at the
' absolute position Offset + Length. Each class copies the header through its base constructor,
' keeps what it needs, and reads straight away in the constructor. Building one therefore moves
' the shared reader's stream position. The config class turns a 32-bit flag word into boolean
' properties, and the MD5 and sample-rate classes read one value each. The RIFF class passes the
' file name and start position to WAVStream.ReadChunks instead of reading through the reader.
Imports System.IO

<Assembly: CLSCompliant(True)> 

Public Class WVSubBlockConfig
    Inherits WVSubBlockHeader
    ''' <summary>
    ''' Raw flag word; every property below tests its bits against one WV_CONFIG_FLAG value.
    ''' </summary>
    Dim m_flags As UInt32
    Dim r As BinaryReaderEx

    Public Sub New(ByVal header As WVSubBlockHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        ' The reader has to be stored before ReadSubBlock runs, because ReadSubBlock uses it
        ' straight away.
        r = reader
        ReadSubBlock()
    End Sub

    Private Sub ReadSubBlock()
        ' Absolute seek from the stream start, using the inherited m_offset and m_length fields
        ' directly, where the other classes use the Offset and Length properties.
        r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)
        Me.m_flags = r.ReadUInt32
    End Sub

#Region "Sub block Properties"
    ''' <summary>
    ''' Each flag property returns True only when every bit of its enum value is set in m_flags. A
    ''' flag whose value has several bits is False if any one of them is clear.
    ''' </summary>
    Public ReadOnly Property FAST() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.FAST) = WV_CONFIG_FLAG.FAST
        End Get
    End Property

    Public ReadOnly Property HIGH() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.HIGH) = WV_CONFIG_FLAG.HIGH
        End Get
    End Property

    Public ReadOnly Property VERYHIGH() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.VERYHIGH) = WV_CONFIG_FLAG.VERYHIGH
        End Get
    End Property

    Public ReadOnly Property BITRATE_KBPS() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.BITRATE_KBPS) = WV_CONFIG_FLAG.BITRATE_KBPS
        End Get
    End Property

    Public ReadOnly Property AUTO_SHAPING() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.AUTO_SHAPING) = WV_CONFIG_FLAG.AUTO_SHAPING
        End Get
    End Property

    Public ReadOnly Property SHAPE_OVERRIDE() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.SHAPE_OVERRIDE) = WV_CONFIG_FLAG.SHAPE_OVERRIDE
        End Get
    End Property

    Public ReadOnly Property JOINT_OVERRIDE() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.JOINT_OVERRIDE) = WV_CONFIG_FLAG.JOINT_OVERRIDE
        End Get
    End Property

    Public ReadOnly Property CREATE_EXE() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.CREATE_EXE) = WV_CONFIG_FLAG.CREATE_EXE
        End Get
    End Property

    Public ReadOnly Property CREATE_WVC() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.CREATE_WVC) = WV_CONFIG_FLAG.CREATE_WVC
        End Get
    End Property

    Public ReadOnly Property OPTIMIZE_WVC() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.OPTIMIZE_WVC) = WV_CONFIG_FLAG.OPTIMIZE_WVC
        End Get
    End Property

    Public ReadOnly Property CALC_NOISE() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.CALC_NOISE) = WV_CONFIG_FLAG.CALC_NOISE
        End Get
    End Property

    Public ReadOnly Property LOSSY_MODE() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.LOSSY_MODE) = WV_CONFIG_FLAG.LOSSY_MODE
        End Get
    End Property

    Public ReadOnly Property EXTRA_MODE() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.EXTRA_MODE) = WV_CONFIG_FLAG.EXTRA_MODE
        End Get
    End Property

    Public ReadOnly Property SKIP_WVX() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.SKIP_WVX) = WV_CONFIG_FLAG.SKIP_WVX
        End Get
    End Property

    Public ReadOnly Property MD5_CHECKSUM() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.MD5_CHECKSUM) = WV_CONFIG_FLAG.MD5_CHECKSUM
        End Get
    End Property

    Public ReadOnly Property OPTIMIZE_MONO() As Boolean
        Get
            Return (m_flags And WV_CONFIG_FLAG.OPTIMIZE_MONO) = WV_CONFIG_FLAG.OPTIMIZE_MONO
        End Get
    End Property
#End Region

End Class

Public Class WVSubBlockMD5
    Inherits WVSubBlockHeader
    Dim m_md5 As String
    Dim r As BinaryReaderEx

    Public Sub New(ByVal header As WVSubBlockHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadSubBlock()
    End Sub

    Private Sub ReadSubBlock()
        r.BaseStream.Seek(Offset + Length, SeekOrigin.Begin)
        ' Stores whatever ReadHexString returns for a count of 16; MD5 exposes that string
        ' unchanged.
        m_md5 = r.ReadHexString(16)
    End Sub

    Public ReadOnly Property MD5() As String
        Get
            Return m_md5
        End Get
    End Property
End Class

Public Class WVSubBlockRIFFHeader
    Inherits WVSubBlockHeader
    ''' <summary>
    ''' Begins as an empty list, so if ReadChunks throws, cChunks returns an empty list rather than
    ''' Nothing.
    ''' </summary>
    Dim m_chunks As New List(Of WAVChunkHeader)
    Dim m_file As String

    Public Sub New(ByVal header As WVSubBlockHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        ' The base stream must be a FileStream, or DirectCast throws here, outside ReadSubBlock's
        ' Try, and construction fails. The reader is not kept after this.
        m_file = DirectCast(reader.BaseStream, FileStream).Name
        ReadSubBlock()
    End Sub

    Private Sub ReadSubBlock()
        Try
            ' ReadChunks gets the file name and start position rather than the reader. Any
            ' exception it raises is caught, and its only effect is to set m_IsValid to False.
            m_chunks = WAVStream.ReadChunks(m_file, Offset + Length)
            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property cChunks() As List(Of WAVChunkHeader)
        Get
            Return m_chunks
        End Get
    End Property

End Class

Public Class WVSubBlockSamplerate
    Inherits WVSubBlockHeader
    Dim m_sample_rate As UInt32
    Dim r As BinaryReaderEx

    Public Sub New(ByVal header As WVSubBlockHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadSubBlock()
    End Sub

    Private Sub ReadSubBlock()
        ' Same seek-then-read pattern as the config block, which leaves the reader just past the
        ' value read.
        r.BaseStream.Seek(Offset + Length, SeekOrigin.Begin)
        m_sample_rate = r.ReadUInt32
    End Sub

    Public ReadOnly Property Samplerate() As UInt32
        Get
            Return m_sample_rate
        End Get
    End Property
End Class
