' Parses a FLAC APPLICATION metadata block from a byte array of its data and keeps its 4-byte
' application ID in two forms, hex and characters. The constructor copies the shared header, then
' ReadBlock reads the ID and closes its reader whether or not the read succeeds. The properties
' format the ID, look up a known application name, and report only the block length for the data.
Option Explicit On

Imports AudioGuru.modFLAC
Imports System
Imports System.IO

Public Class BlockApplication
    Inherits FLACBlockHeader

    Dim m_AppIdStr As String
    Dim m_AppIdHex As String

    Private r As BinaryReaderEx


    Sub New(ByVal BlockHeader As FLACBlockHeader, ByRef bytes() As Byte)
        MyBase.New(BlockHeader)
        ReadBlock(New BinaryReaderEx(New MemoryStream(bytes), System.Text.Encoding.Default, True))
    End Sub


    Private Sub ReadBlock(ByVal r As BinaryReaderEx)
        ' Application IDs are registered with Xiph.Org

        Try
            m_AppIdHex = r.ReadHexString(4)
            ' Seeking back four bytes lets the same ID bytes be read a second time as characters.
            r.BaseStream.Seek(-4, SeekOrigin.Current)
            m_AppIdStr = New String(r.ReadChars(4))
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
    ''' Maps a four-character ID to a display name by exact string match; any ID not listed gives
    ''' "&lt;Unknown&gt;".
    ''' </summary>
    Private Function GetApplicationName(ByVal s As String) As String
        Select Case s
            Case "ATCH"
                Return "FlacFile (http://firestuff.org/flacfile/)"
            Case "Cues"
                Return "GoldWave cue points (http://www.goldwave.com/)"
            Case "MuML"
                Return "MusicML: Music Metadata Language"
            Case "Fica"
                Return "CUE Splitter (http://www.enfis.it/)"
            Case "Ftol"
                Return "flac-tools (http://flac-tools.sourceforge.net/)"
            Case "MPSE"
                Return "MP3 Stream Editor (http://www.3delite.hu/MP3SE/index.html)"
            Case "SFFL"
                Return "Sound Font FLAC "
            Case "SQEZ"
                Return "flacsqueeze "
            Case "peem"
                Return "Parseable Embedded Extensible Metadata (http://peem.iconoclast.net/)"
            Case "tune"
                Return "TagTuner (http://www.tagtuner.com/)"
            Case "xbat"
                Return "XBAT (http://xbat.org/)"
            Case "xmcd"
                Return "xmcd (http://www.amb.org/xmcd)"
            Case Else
                Return "<Unknown>"
        End Select
    End Function

    Public ReadOnly Property bApplicationID() As String
        Get
            ' Gives the hex form followed by the same ID as characters in double quotes.
            Return m_AppIdHex & " - """ & m_AppIdStr & """"
        End Get
    End Property

    ReadOnly Property bApplicationName() As String
        Get
            Return GetApplicationName(m_AppIdStr)
        End Get
    End Property

    ReadOnly Property bApplicationData() As String
        Get
            ' The application data itself is not kept; only the header's BlockLength in bytes is
            ' shown.
            Return "<BINARY> (" & BlockLength & ")"
        End Get
    End Property

End Class
