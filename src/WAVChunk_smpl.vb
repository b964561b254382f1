' Reads the fixed part of a sampler chunk body as nine 32-bit unsigned values: manufacturer,
' product, sample period, MIDI unity note and pitch fraction, SMPTE format and offset, loop count
' and sampler data size. The constructor copies an already read header and reads the 36 bytes
' right after it. Most properties return raw values; the manufacturer goes through
' GetMIDIManufacturer and the product is returned as a decimal string.
Imports System.IO

Public Class WAVChunk_smpl
    Inherits WAVChunkHeader

    Private m_Manufacturer      As UInt32
    Private m_Product           As UInt32
    Private m_SamplePeriod      As UInt32
    Private m_MIDIUnityNote     As UInt32
    Private m_MIDIPitchFraction As UInt32
    Private m_SMPTEFormat       As UInt32
    Private m_SMPTEOffset       As UInt32
    Private m_NumSampleLoops    As UInt32
    Private m_SamplerData       As UInt32

    Private r As BinaryReaderEx

    Public Sub New(ByVal header As WAVChunkHeader, ByVal reader As BinaryReaderEx)
        MyBase.New(header)
        r = reader
        ReadChunk()
    End Sub

    Private Sub ReadChunk()
        r.BaseStream.Seek(m_offset + m_length, SeekOrigin.Begin)

        Try
            ' The values sit at body offsets 0, 4, 8 and so on up to 32, so reading stops at body
            ' offset 36, before any loop records.
            m_Manufacturer = r.ReadUInt32
            m_Product = r.ReadUInt32
            m_SamplePeriod = r.ReadUInt32
            m_MIDIUnityNote = r.ReadUInt32
            m_MIDIPitchFraction = r.ReadUInt32
            m_SMPTEFormat = r.ReadUInt32
            m_SMPTEOffset = r.ReadUInt32
            m_NumSampleLoops = r.ReadUInt32
            m_SamplerData = r.ReadUInt32

            m_IsValid = True

        Catch ex As Exception
            ' Values read before a failure keep their numbers while the chunk is marked invalid.
            m_IsValid = False
        End Try

    End Sub


    Public ReadOnly Property cManufacturerID() As String
        Get
            ' The manufacturer code is shown through GetMIDIManufacturer, not as its raw number.
            Return GetMIDIManufacturer(m_Manufacturer)
        End Get
    End Property

    Public ReadOnly Property cProductID() As String
        Get
            ' CStr gives the plain decimal form, e.g. 1234 becomes "1234".
            Return CStr(m_Product)
        End Get
    End Property
    Public ReadOnly Property cSamplePeriod() As UInt32
        Get
            Return m_SamplePeriod
        End Get
    End Property
    Public ReadOnly Property cMIDIUnityNote() As UInt32
        Get
            Return m_MIDIUnityNote
        End Get
    End Property
    Public ReadOnly Property cMIDIPitchFraction() As UInt32
        Get
            Return m_MIDIPitchFraction
        End Get
    End Property
    Public ReadOnly Property cSMPTEFormat() As UInt32
        Get
            Return m_SMPTEFormat
        End Get
    End Property
    Public ReadOnly Property cSMPTEOffset() As UInt32
        Get
            Return m_SMPTEOffset
        End Get
    End Property
    Public ReadOnly Property cSampleLoopsCount() As UInt32
        Get
            Return m_NumSampleLoops
        End Get
    End Property
    Public ReadOnly Property cSamplerDataSize() As UInt32
        Get
            Return m_SamplerData
        End Get
    End Property

End Class
