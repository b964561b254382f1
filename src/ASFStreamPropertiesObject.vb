' Reads an ASF Stream Properties object from the caller's reader and exposes the values it reads.
' The constructor copies the base object fields and then calls ReadBlock. ReadBlock consumes the
' fixed fields in file order. For the audio and video stream type GUIDs, it then hands the same
' reader on to the matching media type parser. Any exception during the read sets m_IsValid to
' False, and the fields read before it keep their values.
Option Explicit On

Imports AudioGuru.modASF
Imports System

Public Class ASFStreamPropertiesObject
    Inherits ASFObject


    Private m_StreamType As String
    Private m_ErrorCorrectionType As String
    Private m_TimeOffset As ULong
    Private m_TypeSpecificDataLength As UInteger
    Private m_ErrorCorrectionDataLength As UInteger
    Private m_Flags As UInt16
    Private m_StreamNumber As Integer
    Private m_EncryptedContentFlag As Boolean
    Private m_Reserved As UInteger

    Private m_TypeSpecificData As Object

    Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        ReadBlock(r)
    End Sub


    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            m_StreamType = ReadGUID(r.ReadBytes(16))
            m_ErrorCorrectionType = ReadGUID(r.ReadBytes(16))
            m_TimeOffset = r.ReadUInt64
            m_TypeSpecificDataLength = r.ReadUInt32
            m_ErrorCorrectionDataLength = r.ReadUInt32
            m_Flags = r.ReadUInt16
            ' The flags hold the stream number in the low 7 bits and the encryption flag in bit
            ' 15; flags of &H8002 give stream 2 with encryption True.
            m_StreamNumber = (m_Flags And &H7F)
            m_EncryptedContentFlag = CBool(m_Flags >> 15 And &H1)
            m_Reserved = r.ReadUInt32

            ' Only the audio and video GUIDs get a parser, which continues reading from r right
            ' after the reserved field; any other stream type leaves TypeSpecificData as Nothing.
            Select Case m_StreamType
                Case "F8699E40-5B4D-11CF-A8FD-00805F5C442B"
                    m_TypeSpecificData = New ASFAudioMediaType(r)
                Case "BC19EFC0-5B4D-11CF-A8FD-00805F5C442B"
                    m_TypeSpecificData = New ASFVideoMediaType(r)
                Case Else
                    m_TypeSpecificData = Nothing
            End Select

            m_IsValid = True
        Catch ex As Exception
            m_IsValid = False
        Finally
        End Try
    End Sub

    Public ReadOnly Property StreamType() As String
        Get
            Return m_StreamType
        End Get
    End Property


    Public ReadOnly Property StreamTypeToEnum() As ASF_Media_Type
        Get
            Return ASF_GUIDtoMediaType(m_StreamType)
        End Get
    End Property

    Public ReadOnly Property ErrorCorrectionType() As String
        Get
            Return m_ErrorCorrectionType
        End Get
    End Property

    Public ReadOnly Property TimeOffset() As Double     '64 bit, 100 nanoseconds
        Get
            ' The raw value counts 100-nanosecond units, and 10000 of them make one millisecond,
            ' so a raw 50,000,000 gives 5000.
            Return m_TimeOffset / 10000
        End Get
    End Property

    Public ReadOnly Property TypeSpecificDataLength() As UInteger
        Get
            Return m_TypeSpecificDataLength
        End Get
    End Property

    Public ReadOnly Property ErrorCorrectionDataLength() As UInteger
        Get
            Return m_ErrorCorrectionDataLength
        End Get
    End Property

    Public ReadOnly Property StreamNumber() As UInt16
        Get
            ' The &H7F mask applied when reading keeps the value within 0 to 127, so this
            ' conversion cannot overflow.
            Return CUShort(m_StreamNumber)
        End Get
    End Property

    Public ReadOnly Property EncryptedContentFlag() As Boolean
        Get
            Return m_EncryptedContentFlag
        End Get
    End Property

    Public ReadOnly Property TypeSpecificData() As Object
        Get
            Return m_TypeSpecificData
        End Get
    End Property
End Class
