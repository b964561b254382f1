Imports System.IO

''' <summary>
''' File Properties Object. The file stores the play duration in 100-ns units and the preroll in
''' milliseconds; both are given in milliseconds.
''' </summary>
Public Class ASFFilePropertiesObject
    Inherits ASFObject

    Private m_PlayDuration As UInt64
    Private m_Preroll As UInt64

    ''' <summary>
    ''' Reading starts at the reader's current position, because every seek in ReadBlock is
    ''' relative. The caller must therefore leave the reader at the start of the object's body.
    ''' </summary>
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' File ID (16), file size, creation date and data packets count (8 each) come first.
            r.BaseStream.Seek(16 + 8 + 8 + 8, SeekOrigin.Current)
            ' The raw value stays in 100-ns units until PlayDuration converts it.
            Me.m_PlayDuration = r.ReadUInt64
            ' The send duration lies between play duration and preroll.
            r.BaseStream.Seek(8, SeekOrigin.Current)
            Me.m_Preroll = r.ReadUInt64
            ' Any failed read, such as one past the end of the stream, is caught below. It clears
            ' the flag instead of throwing, so callers must check validity. The play duration may
            ' already be set when the preroll read fails.
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property PlayDuration() As Double
        Get
            ' There are 10000 units of 100 ns per millisecond. Example: a raw value of 2612244898
            ' gives 261224.4898 ms.
            Return Me.m_PlayDuration / 10000
        End Get
    End Property

    Public ReadOnly Property Preroll() As Double
        Get
            ' The stored value is already in milliseconds, so it is only widened to Double.
            Return Me.m_Preroll
        End Get
    End Property
End Class

''' <summary>
''' Stream Bitrate Properties Object: the average bitrate of each stream.
''' </summary>
Public Class ASFStreamBitratePropertiesObject
    Inherits ASFObject

    ''' <summary>
    ''' The list stays empty when the stored count is 0.
    ''' </summary>
    Private m_BitrateRecords As New List(Of ASFBitrateRecord)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' The count - 1 below is computed as Integer. A count of 0 therefore gives -1, and the
            ' loop body does not run.
            Dim count As UInt16 = r.ReadUInt16
            For i As Integer = 0 To count - 1
                ' Each record advances the reader by 6 bytes, so the records are read back to
                ' back. If a truncated record throws, the records added before it stay in the
                ' list, but the object is marked invalid.
                Me.m_BitrateRecords.Add(New ASFBitrateRecord(r))
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' This returns the live list, so changes made by a caller alter this object's records.
    ''' </summary>
    Public ReadOnly Property BitrateRecords() As List(Of ASFBitrateRecord)
        Get
            Return Me.m_BitrateRecords
        End Get
    End Property
End Class

''' <summary>
''' A record reads from the reader's current position and leaves the reader just past itself, which
''' lets its owner read records in sequence.
''' </summary>
Public Class ASFBitrateRecord
    '6 bytes

    Private m_Flags As UInt16 '2 bytes
    Private m_AverageBitrate As UInt32 '4 bytes, bits per second

    Public Sub New(ByRef r As BinaryReaderEx)
        Me.m_Flags = r.ReadUInt16
        Me.m_AverageBitrate = r.ReadUInt32
    End Sub

    ''' <summary>
    ''' Example: flags of &amp;H0083 give stream number 3, because bit 7 and every bit above it are
    ''' masked off.
    ''' </summary>
    Public ReadOnly Property StreamNumber() As UInt16
        Get
            ' The low 7 bits hold the stream number.
            Return CUShort(Me.m_Flags And &H7F)
        End Get
    End Property

    ''' <summary>
    ''' Kilobits per second, as in every other format's summary.
    ''' </summary>
    Public ReadOnly Property AverageBitrate() As Double
        Get
            ' Example: 128000 bits per second gives 128.
            Return Me.m_AverageBitrate / 1000
        End Get
    End Property
End Class

''' <summary>
''' Header Extension Object: a GUID, a word and the size of the objects it holds.
''' </summary>
Public Class ASFHeaderExtensionObject
    Inherits ASFObject

    ''' <summary>
    ''' 24 bytes of object header, plus a 16-byte GUID, a 2-byte word and a 4-byte data size, make
    ''' 46. The data-size field is the last 4 bytes of this fixed part.
    ''' </summary>
    Private Const HEADER_EXTENSION_OBJECT_SIZE As Integer = 46

    Private m_HeaderExtensionObjects As New List(Of ASFObject)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' This is the index given to each nested object, counting them in file order from 0.
            Dim n As Integer = 0
            ' The seek is absolute, so the result does not depend on where the reader was left.
            r.BaseStream.Seek(Me.Offset + HEADER_EXTENSION_OBJECT_SIZE - 4, SeekOrigin.Begin)
            ' Reading the size leaves the reader at Offset + 46, where the first nested object
            ' starts. Example: Offset 30 and a data size of 100 give an end of 176.
            Dim dataEnd As Long = Me.Offset + HEADER_EXTENSION_OBJECT_SIZE + r.ReadUInt32

            Do While r.BaseStream.Position < dataEnd
                ' Each nested object begins with its own 24-byte header, read from the current
                ' position.
                Dim obj As New ASFObject(r.BaseStream.Position, r.ReadBytes(24), n)

                ' With a length of 0, the seek at the bottom of the loop would return to the same
                ' offset and repeat forever.
                If obj.Length < 24 Then
                    Exit Do
                End If

                ' A GUID that matches none of these strings exactly is kept as a plain object.
                Select Case obj.ObjectGUID
                    Case "C5F8CBEA-5BAF-4877-8467-AA8C44FA4CCA"
                        Me.m_HeaderExtensionObjects.Add(New ASFMetadataObject(obj, r))
                    Case "44231C94-9498-49D1-A141-1D134E457054"
                        Me.m_HeaderExtensionObjects.Add(New ASFMetadataLibraryObject(obj, r))
                    Case "7C4346A9-EFE0-4BFC-B229-393EDE415C85"
                        Me.m_HeaderExtensionObjects.Add(New ASFLanguageListObject(obj, r))
                    Case "D4FED15B-88D3-454F-81F0-ED5C45999E24"
                        Me.m_HeaderExtensionObjects.Add(New ASFStreamPrioritizationObject(obj, r))
                    Case Else
                        Me.m_HeaderExtensionObjects.Add(obj)
                End Select

                n += 1
                ' The seek is absolute from each object's own offset and length. A sub-parser that
                ' reads too little or too much therefore does not shift where the next object is
                ' read.
                r.BaseStream.Seek(obj.Offset + obj.Length, SeekOrigin.Begin)
            Loop

            ' The flag is also set when the loop stops early on a short length.
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property HeaderExtensionObjects() As List(Of ASFObject)
        Get
            Return Me.m_HeaderExtensionObjects
        End Get
    End Property
End Class

''' <summary>
''' Content Description Object: five lengths in bytes, then the five UTF-16 strings.
''' </summary>
Public Class ASFContentDescriptionObject
    Inherits ASFObject

    Private m_Values(4) As String

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' All five lengths come before any string, so they must all be read first.
            Dim lengths(4) As UInt16
            For i As Integer = 0 To 4
                lengths(i) = r.ReadUInt16
            Next
            For i As Integer = 0 To 4
                ' The lengths count bytes, and halving them gives characters. Example: a 10-byte
                ' field holding "Song" and a NUL gives 5 characters, then "Song" once the NUL is
                ' removed.
                Me.m_Values(i) = New String(r.ReadChars(lengths(i) / 2)).Replace(Chr(0), "")
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' A slot that ReadBlock did not reach before failing holds Nothing.
    ''' </summary>
    Public ReadOnly Property Title() As String
        Get
            Return Me.m_Values(0)
        End Get
    End Property

    Public ReadOnly Property Author() As String
        Get
            Return Me.m_Values(1)
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            Return Me.m_Values(2)
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me.m_Values(3)
        End Get
    End Property

    Public ReadOnly Property Rating() As String
        Get
            Return Me.m_Values(4)
        End Get
    End Property
End Class

''' <summary>
''' Extended Content Description Object: a count, then the content descriptors.
''' </summary>
Public Class ASFExtendedContentDescriptionObject
    Inherits ASFObject

    ''' <summary>
    ''' The list is typed as the base descriptor but is filled with ASFContentDescriptor instances.
    ''' </summary>
    Private m_ContentDescriptors As New List(Of ASFGenericDescriptor)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Dim count As UInt16 = r.ReadUInt16
            For i As Integer = 0 To count - 1
                ' Each descriptor leaves the reader just past its value, where the next one
                ' begins.
                Me.m_ContentDescriptors.Add(New ASFContentDescriptor(r))
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property ContentDescriptors() As List(Of ASFGenericDescriptor)
        Get
            Return Me.m_ContentDescriptors
        End Get
    End Property
End Class

''' <summary>
''' A descriptor reads its name, type and value length, then records where the value lies instead of
''' reading it.
''' </summary>
Public Class ASFContentDescriptor
    Inherits ASFGenericDescriptor

    '6 + NameLength + ValueLength bytes

    Public Sub New(ByRef r As BinaryReaderEx)
        MyBase.New(r)
        Try
            ' The length counts bytes, and it is halved to a character count on the next line.
            Me.m_NameLength = r.ReadUInt16
            Me.m_Name = New String(r.ReadChars(Me.m_NameLength / 2))
            ' An undefined code is kept as is, because converting to an enum does not check its
            ' range.
            Me.m_ValueDataType = CType(r.ReadUInt16, modASF.ASF_Data_Type)
            Me.m_ValueLength = r.ReadUInt16

            ' Example: with the position at 500 and a value length of 8, the value spans bytes 500
            ' to 507, and the reader ends at 508.
            Me.m_ValueOffset = r.BaseStream.Position
            r.BaseStream.Seek(Me.m_ValueLength, IO.SeekOrigin.Current)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Type-specific data of a video stream: the encoded image size.
''' </summary>
Public Class ASFVideoMediaType
    Private m_EncodedImageWidth As UInt32
    Private m_EncodedImageHeight As UInt32

    ''' <summary>
    ''' There is no Try block here, so a short read throws to the caller rather than setting a flag.
    ''' </summary>
    Public Sub New(ByRef r As BinaryReaderEx)
        m_EncodedImageWidth = r.ReadUInt32
        m_EncodedImageHeight = r.ReadUInt32
    End Sub

    Public ReadOnly Property EncodedImageWidth() As UInt32
        Get
            Return m_EncodedImageWidth
        End Get
    End Property

    Public ReadOnly Property EncodedImageHeight() As UInt32
        Get
            Return m_EncodedImageHeight
        End Get
    End Property
End Class

#Region " Header objects whose data is not read "

''' <summary>
''' The constructors in this region keep only the base object header and never move the reader.
''' Whatever walks the header must seek past each of these objects itself.
''' </summary>
Public Class ASFScriptCommandObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFMarkerObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFErrorCorrectionObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFContentBrandingObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFContentEncryptionObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFExtendedContentEncryptionObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFDigitalSignatureObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

Public Class ASFPaddingObject
    Inherits ASFObject
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
    End Sub
End Class

#End Region
