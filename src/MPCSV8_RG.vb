''' <summary>
''' Reads the ReplayGain body from the reader position just after the packet header. The body is a
''' version byte followed by four unsigned 16-bit values in the order title gain, title peak, album
''' gain and album peak, so the order of the reads decides which field gets which value. Each value
''' property returns the raw number as text, or "&lt;not specified&gt;" when it is zero. An
''' exception while reading marks the packet invalid; fields already read keep their values and the
''' others stay zero.
''' </summary>
Public Class MPCSV8_RG
    Inherits MPCSV8_PacketHeader

    ' Source: http://wiki.hydrogenaudio.org/index.php?title=ReplayGain#MusePack

#Region "Variables"

    Private m_Version As Byte = 0
    Private m_TitleGain As UInt16 = 0
    Private m_TitlePeak As UInt16 = 0
    Private m_AlbumGain As UInt16 = 0
    Private m_AlbumPeak As UInt16 = 0

#End Region

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try
            m_Version = r.ReadByte()
            m_TitleGain = r.ReadUInt16()
            m_TitlePeak = r.ReadUInt16()
            m_AlbumGain = r.ReadUInt16()
            m_AlbumPeak = r.ReadUInt16()

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        End Try
    End Sub

#End Region

#Region "Properties"

    ReadOnly Property Version As Byte
        Get
            Return m_Version
        End Get
    End Property

    ReadOnly Property TitleGain As String
        Get
            If m_TitleGain > 0 Then
                Return m_TitleGain
            Else
                Return "<not specified>"
            End If
        End Get
    End Property

    ReadOnly Property TitlePeak As String
        Get
            If m_TitlePeak > 0 Then
                Return m_TitlePeak
            Else
                Return "<not specified>"
            End If
        End Get
    End Property

    ReadOnly Property AlbumGain As String
        Get
            If m_AlbumGain > 0 Then
                Return m_AlbumGain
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

#End Region

End Class
