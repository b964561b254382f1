Imports System.IO

#Region " ASF "

''' <summary>
''' Parses the top-level header object: after its 24-byte object header it reads a 4-byte count and
''' two reserved bytes, so the children begin 30 bytes past Offset. It then walks every child object
''' that fits inside its length.
''' </summary>
Public Class ASFTLHeaderObject
    Inherits ASFObject

    '30 bytes

    Private Const TOP_LEVEL_HEADER_OBJECT_SIZE As Integer = 30

    ''' <summary>
    ''' Count as stored in the file. ReadHeaderObjects stops by byte length, not by this count, so
    ''' it can differ from HeaderObjects.Count.
    ''' </summary>
    Private m_NumberOfHeaderObjects As UInt32 '4 bytes
    Private m_Reserved1 As Byte '1 byte (value should be 0x01)
    Private m_Reserved2 As Byte '1 byte (value should be 0x02)
    ''' <summary>
    ''' Children in file order. Known GUIDs become typed subclasses; all others stay plain ASFObject
    ''' entries.
    ''' </summary>
    Private m_HeaderObjects As New List(Of ASFObject)

    ''' <summary>
    ''' Expects r to sit just after this object's 24-byte header, because ReadBlock reads the count
    ''' field from the current position.
    ''' </summary>
    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    ''' <summary>
    ''' Any read failure, such as running past the stream end, lands in the Catch and marks the
    ''' object invalid. Children parsed before the failure stay in the list.
    ''' </summary>
    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_NumberOfHeaderObjects = r.ReadUInt32
            Me.m_Reserved1 = r.ReadByte
            Me.m_Reserved2 = r.ReadByte

            ' Runs after the three fixed reads: 4 + 1 + 1 = 6 bytes, plus the 24-byte header, make
            ' the 30 that ReadHeaderObjects seeks past.
            Me.ReadHeaderObjects(r)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Private Sub ReadHeaderObjects(ByRef r As BinaryReaderEx)
        ' Running child index passed to each ASFObject. Unknown objects are counted too.
        Dim n As Integer = 0
        ' Seeks to Offset + 30 explicitly, so the walk starts at the first child no matter where
        ' ReadBlock left the stream.
        r.BaseStream.Seek(Me.Offset + TOP_LEVEL_HEADER_OBJECT_SIZE, SeekOrigin.Begin)

        ' Do...Loop While runs at least once, so one child header is read even if the length
        ' leaves no room. The walk ends once the position reaches Offset + Length.
        Do
            Dim obj As ASFObject
            ' The position is captured before ReadBytes advances the stream, so obj.Offset is
            ' where this child's 24-byte header starts.
            obj = New ASFObject(r.BaseStream.Position, r.ReadBytes(24), n)

            ' A length under 24 cannot cover even the child's own header. With a length of 0, the
            ' seek at the loop end would return to the same position and the loop would never
            ' advance, so the walk stops here.
            If obj.Length < 24 Then
                Exit Do
            End If

            ' Each typed constructor gets the generic header and reads its own body from the
            ' stream, which sits just after the 24 header bytes.
            Select Case obj.ObjectGUID
                Case "8CABDCA1-A947-11CF-8EE4-00C00C205365"
                    Me.m_HeaderObjects.Add(New ASFFilePropertiesObject(obj, r))
                Case "B7DC0791-A9B7-11CF-8EE6-00C00C205365"
                    Me.m_HeaderObjects.Add(New ASFStreamPropertiesObject(obj, r))
                Case "5FBF03B5-A92E-11CF-8EE3-00C00C205365"
                    Me.m_HeaderObjects.Add(New ASFHeaderExtensionObject(obj, r))
                Case "86D15240-311D-11D0-A3A4-00A0C90348F6"
                    Me.m_HeaderObjects.Add(New ASFCodecListObject(obj, r))
                Case "1EFB1A30-0B62-11D0-A39B-00A0C90348F6"
                    Me.m_HeaderObjects.Add(New ASFScriptCommandObject(obj, r))
                Case "F487CD01-A951-11CF-8EE6-00C00C205365"
                    Me.m_HeaderObjects.Add(New ASFMarkerObject(obj, r))
                Case "D6E229DC-35DA-11D1-9034-00A0C90349BE"
                    Me.m_HeaderObjects.Add(New ASFBitrateMutualExclusionObject(obj, r))
                Case "75B22635-668E-11CF-A6D9-00AA0062CE6C"
                    Me.m_HeaderObjects.Add(New ASFErrorCorrectionObject(obj, r))
                Case "75B22633-668E-11CF-A6D9-00AA0062CE6C"
                    Me.m_HeaderObjects.Add(New ASFContentDescriptionObject(obj, r))
                Case "D2D0A440-E307-11D2-97F0-00A0C95EA850"
                    Me.m_HeaderObjects.Add(New ASFExtendedContentDescriptionObject(obj, r))
                Case "7BF875CE-468D-11D1-8D82-006097C9A2B2"
                    Me.m_HeaderObjects.Add(New ASFStreamBitratePropertiesObject(obj, r))
                Case "2211B3FA-BD23-11D2-B4B7-00A0C955FC6E"
                    Me.m_HeaderObjects.Add(New ASFContentBrandingObject(obj, r))
                Case "2211B3FB-BD23-11D2-B4B7-00A0C955FC6E"
                    Me.m_HeaderObjects.Add(New ASFContentEncryptionObject(obj, r))
                Case "298AE614-2622-4C17-B935-DAE07EE9289C"
                    Me.m_HeaderObjects.Add(New ASFExtendedContentEncryptionObject(obj, r))
                Case "2211B3FC-BD23-11D2-B4B7-00A0C955FC6E"
                    Me.m_HeaderObjects.Add(New ASFDigitalSignatureObject(obj, r))
                Case "1806D474-CADF-4509-A4BA-9AABCB96AAE8"
                    Me.m_HeaderObjects.Add(New ASFPaddingObject(obj, r))
                ' An unrecognised GUID is kept as the bare header, so the list still holds every
                ' child in order.
                Case Else
                    Me.m_HeaderObjects.Add(obj)

            End Select

            n += 1
            ' Repositions by the child's declared length, not by where its parser stopped, so a
            ' body parser that reads too little or too much cannot shift the next child. Example:
            ' a child at 1000 with length 104 puts the next header at 1104.
            r.BaseStream.Seek(obj.Offset + obj.Length, SeekOrigin.Begin)
        Loop While r.BaseStream.Position < (Me.Offset + Me.Length)
    End Sub

    Public ReadOnly Property NumberOfHeaderObjects() As UInt32
        Get
            Return Me.m_NumberOfHeaderObjects
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so changes a caller makes to it change this object's contents.
    ''' </summary>
    Public ReadOnly Property HeaderObjects() As List(Of ASFObject)
        Get
            Return Me.m_HeaderObjects
        End Get
    End Property
End Class

''' <summary>
''' Reads only the fixed leading fields of an index object: a 4-byte interval, a 2-byte specifier
''' count and a 4-byte block count, 10 bytes from the current position.
''' </summary>
Public Class ASFTLIndexObject
    Inherits ASFObject

    'number_of_Blocks * number_of_specifiers bytes

    Private m_IndexEntryTimeInterval As UInt32
    Private m_SpecifiersCount As UInt16
    Private m_BlocksCount As UInt32
    Private m_Specifiers As New List(Of Object)
    Private m_Blocks As New List(Of Object)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    ''' <summary>
    ''' Reads start wherever r stands, so the caller must leave it just past this object's header. A
    ''' short stream sets m_IsValid to False and keeps the fields already read.
    ''' </summary>
    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_IndexEntryTimeInterval = r.ReadUInt32
            Me.m_SpecifiersCount = r.ReadUInt16
            Me.m_BlocksCount = r.ReadUInt32

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property IndexEntryTimeInterval() As UInt32
        Get
            Return Me.m_IndexEntryTimeInterval
        End Get
    End Property

    Public ReadOnly Property SpecifiersCount() As UInt16
        Get
            Return Me.m_SpecifiersCount
        End Get
    End Property

    Public ReadOnly Property BlocksCount() As UInt32
        Get
            Return Me.m_BlocksCount
        End Get
    End Property

    Public ReadOnly Property Specifiers() As List(Of Object)
        Get
            Return Me.m_Specifiers
        End Get
    End Property

    Public ReadOnly Property Blocks() As List(Of Object)
        Get
            Return Me.m_Blocks
        End Get
    End Property
End Class

''' <summary>
''' Uses the same 10-byte layout as ASFTLIndexObject, except that the first field is kept as a count
''' interval.
''' </summary>
Public Class ASFTLMediaObjectIndexObject
    Inherits ASFObject

    'number_of_Blocks * number_of_specifiers bytes

    Private m_IndexEntryCountInterval As UInt32
    Private m_SpecifiersCount As UInt16
    Private m_BlocksCount As UInt32
    Private m_Specifiers As New List(Of Object)
    Private m_Blocks As New List(Of Object)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_IndexEntryCountInterval = r.ReadUInt32
            Me.m_SpecifiersCount = r.ReadUInt16
            Me.m_BlocksCount = r.ReadUInt32

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property IndexEntryCountInterval() As UInt32
        Get
            Return Me.m_IndexEntryCountInterval
        End Get
    End Property

    Public ReadOnly Property SpecifiersCount() As UInt16
        Get
            Return Me.m_SpecifiersCount
        End Get
    End Property

    Public ReadOnly Property BlocksCount() As UInt32
        Get
            Return Me.m_BlocksCount
        End Get
    End Property

    Public ReadOnly Property Specifiers() As List(Of Object)
        Get
            Return Me.m_Specifiers
        End Get
    End Property

    Public ReadOnly Property Blocks() As List(Of Object)
        Get
            Return Me.m_Blocks
        End Get
    End Property
End Class

''' <summary>
''' Reads the fixed 32-byte prefix of a simple index object: a 16-byte file GUID, an 8-byte interval
''' and two 4-byte counts.
''' </summary>
Public Class ASFTLSimpleIndexObject
    Inherits ASFObject

    Private m_FileId As String '16 bytes (GUID)
    Private m_IndexEntryTimeInterval As UInt64 '8 bytes
    Private m_MaximumPacketCount As UInt32 '4 bytes
    Private m_IndexEntriesCount As UInt32 '4 bytes
    Private m_IndexEntries As New List(Of Object)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' ReadGUID turns the 16 raw bytes into the string that FileId returns and that
            ' FormattedFileId wraps in braces.
            Me.m_FileId = ASFObject.ReadGUID(r.ReadBytes(16))
            Me.m_IndexEntryTimeInterval = r.ReadUInt64
            Me.m_MaximumPacketCount = r.ReadUInt32
            Me.m_IndexEntriesCount = r.ReadUInt32

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property FileId() As String
        Get
            Return Me.m_FileId
        End Get
    End Property

    Public ReadOnly Property FormattedFileId() As String
        Get
            Return "{" & Me.m_FileId & "}"
        End Get
    End Property

    ''' <summary>
    ''' Widens the stored 4-byte value to UInt64; the value itself is unchanged.
    ''' </summary>
    Public ReadOnly Property MaximumPacketCount() As UInt64
        Get
            Return Me.m_MaximumPacketCount
        End Get
    End Property

    Public ReadOnly Property IndexEntriesCount() As UInt32
        Get
            Return Me.m_IndexEntriesCount
        End Get
    End Property

    ''' <summary>
    ''' Treats the stored 8-byte value as 100-nanosecond units and returns milliseconds: 10,000,000
    ''' becomes 1 * 1000 = 1000. The division is floating point and CType rounds, so 15,000 gives
    ''' 1.5 and returns 2.
    ''' </summary>
    Public ReadOnly Property IndexEntryTimeInterval() As UInt32
        Get
            Return CType(Me.m_IndexEntryTimeInterval / 10000000 * 1000, UInt32)
        End Get
    End Property

    Public ReadOnly Property IndexEntries() As List(Of Object)
        Get
            Return Me.m_IndexEntries
        End Get
    End Property
End Class

''' <summary>
''' Reads the 10-byte fixed prefix of a timecode index object.
''' </summary>
Public Class ASFTLTimecodeIndexObject
    Inherits ASFObject

    'number_of_Blocks * number_of_specifiers bytes

    Private m_Reserved As UInt32 '4 bytes (always set to 0)
    Private m_SpecifiersCount As UInt16
    Private m_BlocksCount As UInt32
    Private m_Specifiers As New List(Of Object)
    Private m_Blocks As New List(Of Object)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            ' Read only to move past these 4 bytes, so the two counts that follow come from the
            ' right offsets.
            Me.m_Reserved = r.ReadUInt32
            Me.m_SpecifiersCount = r.ReadUInt16
            Me.m_BlocksCount = r.ReadUInt32

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property SpecifiersCount() As UInt16
        Get
            Return Me.m_SpecifiersCount
        End Get
    End Property

    Public ReadOnly Property BlocksCount() As UInt32
        Get
            Return Me.m_BlocksCount
        End Get
    End Property

    Public ReadOnly Property Specifiers() As List(Of Object)
        Get
            Return Me.m_Specifiers
        End Get
    End Property

    Public ReadOnly Property Blocks() As List(Of Object)
        Get
            Return Me.m_Blocks
        End Get
    End Property
End Class

''' <summary>
''' Sub-record with no Try block, so a read failure passes to whichever parser constructs it.
''' </summary>
Public Class ASFStreamName
    '4 + StreamNameLength bytes

    Private m_LanguageIDIndex As UInt16 '2 bytes
    Private m_StreamNameLength As UInt16 '2 bytes
    Private m_StreamName As String 'StreamNameLength bytes

    Public Sub New(ByRef r As BinaryReaderEx)
        Me.m_LanguageIDIndex = r.ReadUInt16
        Me.m_StreamNameLength = r.ReadUInt16
        ' StreamNameLength counts bytes, and halving it gives a character count, so the reader
        ' must decode two bytes per character. The Double from / is rounded when passed to
        ' ReadChars, so an odd length of 5 gives 2.5 and reads 2 characters.
        Me.m_StreamName = New String(r.ReadChars(Me.m_StreamNameLength / 2))
    End Sub

    Public ReadOnly Property LanguageIDIndex() As UInt16
        Get
            Return Me.m_LanguageIDIndex
        End Get
    End Property

    Public ReadOnly Property StreamNameLength() As UInt16
        Get
            Return Me.m_StreamNameLength
        End Get
    End Property

    Public ReadOnly Property StreamName() As String
        Get
            ' The stored text keeps any NUL characters; they are removed on each read of this
            ' property.
            Return Me.m_StreamName.Replace(Chr(0), "")
        End Get
    End Property
End Class

''' <summary>
''' Reads 22 fixed bytes (a 16-byte GUID, a 2-byte data size and a 4-byte info length), then exactly
''' ExtensionSystemInfoLength info bytes. Failures pass to the caller.
''' </summary>
Public Class ASFPayloadExtensionSystem
    '26 + ExtensionDataSize bytes

    Private m_ExtensionSystemID As String '16 bytes (GUID)
    Private m_ExtensionDataSize As UInt16 '2 bytes
    Private m_ExtensionSystemInfoLength As UInt32 '4 bytes
    Private m_ExtensionSystemInfo As Byte() 'ExtensionSystemInfoLength bytes

    Public Sub New(ByRef r As BinaryReaderEx)
        Me.m_ExtensionSystemID = ASFObject.ReadGUID(r.ReadBytes(16))
        Me.m_ExtensionDataSize = r.ReadUInt16
        Me.m_ExtensionSystemInfoLength = r.ReadUInt32
        ' CType to Int32 throws OverflowException for lengths above Int32.MaxValue, and that ends
        ' this constructor.
        Me.m_ExtensionSystemInfo = r.ReadBytes(CType(Me.m_ExtensionSystemInfoLength, Int32))
    End Sub

    Public ReadOnly Property ExtensionSystemID() As String
        Get
            Return Me.m_ExtensionSystemID
        End Get
    End Property

    Public ReadOnly Property ExtensionDataSize() As UInt16
        Get
            Return Me.m_ExtensionDataSize
        End Get
    End Property

    Public ReadOnly Property ExtensionSystemInfoLength() As UInt32
        Get
            Return Me.m_ExtensionSystemInfoLength
        End Get
    End Property

    Public ReadOnly Property ExtensionSystemInfo() As Byte()
        Get
            Return Me.m_ExtensionSystemInfo
        End Get
    End Property
End Class

''' <summary>
''' Reads a 2-byte record count, then that many language records back to back from the current
''' position.
''' </summary>
Public Class ASFLanguageListObject
    Inherits ASFObject

    'variable

    Private m_LanguageIDRecordsCount As UInt16
    Private m_LanguageIDRecords As New List(Of ASFLanguageIDRecord)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_LanguageIDRecordsCount = r.ReadUInt16
            ' The count is widened to Integer before the subtraction, so a count of 0 gives 0 To
            ' -1 and reads no records. If a record read throws, the Catch marks the object invalid
            ' and keeps the records already added.
            For i As Integer = 0 To Me.m_LanguageIDRecordsCount - 1
                Me.m_LanguageIDRecords.Add(New ASFLanguageIDRecord(r))
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property LanguageIDRecordsCount() As UInt16
        Get
            Return Me.m_LanguageIDRecordsCount
        End Get
    End Property

    Public ReadOnly Property LanguageIDRecords() As List(Of ASFLanguageIDRecord)
        Get
            Return Me.m_LanguageIDRecords
        End Get
    End Property
End Class

Public Class ASFLanguageIDRecord
    '1 + LanguageIDLength bytes

    Private m_LanguageIDLength As Byte '1 byte
    Private m_LanguageID As String 'LanguageIDLength bytes

    Public Sub New(ByRef r As BinaryReaderEx)
        Me.m_LanguageIDLength = r.ReadByte
        ' The length byte counts bytes and is halved to characters, as in ASFStreamName, so a
        ' length of 10 reads 5 characters.
        Me.m_LanguageID = New String(r.ReadChars(Me.m_LanguageIDLength / 2))
    End Sub

    Public ReadOnly Property LanguageIDLength() As Byte
        Get
            Return Me.m_LanguageIDLength
        End Get
    End Property

    Public ReadOnly Property LanguageID() As String
        Get
            Return Me.m_LanguageID.Replace(Chr(0), "")
        End Get
    End Property
End Class

''' <summary>
''' A 2-byte count followed by that many description records. Each record leaves the stream at the
''' start of the next one.
''' </summary>
Public Class ASFMetadataLibraryObject
    Inherits ASFObject

    'variable

    Private m_DescriptionRecordsCount As UInt16
    Private m_DescriptionRecords As New List(Of ASFDescriptionRecord)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_DescriptionRecordsCount = r.ReadUInt16
            For i As Integer = 0 To Me.m_DescriptionRecordsCount - 1
                Me.m_DescriptionRecords.Add(New ASFDescriptionRecord(r))
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property DescriptionRecordsCount() As UInt16
        Get
            Return Me.m_DescriptionRecordsCount
        End Get
    End Property

    Public ReadOnly Property DescriptionRecords() As List(Of ASFDescriptionRecord)
        Get
            Return Me.m_DescriptionRecords
        End Get
    End Property
End Class

''' <summary>
''' Parses exactly like ASFMetadataLibraryObject; only the type differs.
''' </summary>
Public Class ASFMetadataObject
    Inherits ASFObject

    'variable

    Private m_DescriptionRecordsCount As UInt16
    Private m_DescriptionRecords As New List(Of ASFDescriptionRecord)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_DescriptionRecordsCount = r.ReadUInt16
            For i As Integer = 0 To Me.m_DescriptionRecordsCount - 1
                Me.m_DescriptionRecords.Add(New ASFDescriptionRecord(r))
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        Finally

        End Try
    End Sub

    Public ReadOnly Property DescriptionRecordsCount() As UInt16
        Get
            Return Me.m_DescriptionRecordsCount
        End Get
    End Property

    Public ReadOnly Property DescriptionRecords() As List(Of ASFDescriptionRecord)
        Get
            Return Me.m_DescriptionRecords
        End Get
    End Property
End Class

''' <summary>
''' Description record whose name and value details fill fields inherited from ASFGenericDescriptor.
''' The value bytes themselves are not loaded here.
''' </summary>
Public Class ASFDescriptionRecord
    Inherits ASFGenericDescriptor

    '18 + NameLength + ValueLength bytes

    Private m_Reserved As UInt16 '2 bytes
    Private m_StreamNumber As UInt16 '2 bytes

    Public Sub New(ByRef r As BinaryReaderEx)
        ' The base constructor runs first with the same reader, so the reads below start wherever
        ' it left the stream.
        MyBase.New(r)
        Try
            Me.m_Reserved = r.ReadUInt16
            Me.m_StreamNumber = r.ReadUInt16
            ' Name length, data type and value length fill fields declared in the base class.
            Me.m_NameLength = r.ReadUInt16
            Me.m_ValueDataType = CType(r.ReadUInt16, modASF.ASF_Data_Type)
            Me.m_ValueLength = r.ReadUInt32

            ' Reads the name as NameLength / 2 characters at two bytes each; any NUL characters
            ' stay in the text.
            Me.m_Name = New String(r.ReadChars(Me.m_NameLength / 2))

            ' Stores where the value begins and then skips past it. The value can be read later
            ' from ValueOffset, and the stream ends at the next record's start: ValueLength 8 at
            ' position 500 leaves the stream at 508.
            Me.m_ValueOffset = r.BaseStream.Position
            r.BaseStream.Seek(Me.m_ValueLength, IO.SeekOrigin.Current)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property Reserved() As UInt16
        Get
            Return Me.m_Reserved
        End Get
    End Property

    Public ReadOnly Property StreamNumber() As UInt16
        Get
            Return Me.m_StreamNumber
        End Get
    End Property
End Class

''' <summary>
''' A 2-byte count followed by that many fixed 4-byte priority records.
''' </summary>
Public Class ASFStreamPrioritizationObject
    Inherits ASFObject

    'variable

    Private m_PriorityRecordsCount As UInt16
    Private m_PriorityRecords As New List(Of ASFPriorityRecord)

    Public Sub New(ByVal asfObject As ASFObject, ByRef r As BinaryReaderEx)
        MyBase.New(asfObject)
        Me.ReadBlock(r)
    End Sub

    Private Sub ReadBlock(ByRef r As BinaryReaderEx)
        Try
            Me.m_PriorityRecordsCount = r.ReadUInt16
            ' Records are read strictly in sequence with no seeking, and each ASFPriorityRecord
            ' takes exactly 4 bytes.
            For i As Integer = 0 To Me.m_PriorityRecordsCount - 1
                Me.m_PriorityRecords.Add(New ASFPriorityRecord(r))
            Next
            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property PriorityRecordsCount() As UInt16
        Get
            Return Me.m_PriorityRecordsCount
        End Get
    End Property

    Public ReadOnly Property PriorityRecords() As List(Of ASFPriorityRecord)
        Get
            Return Me.m_PriorityRecords
        End Get
    End Property
End Class

Public Class ASFPriorityRecord
    '4 bytes

    Private m_StreamNumber As UInt16 '2 bytes
    ''' <summary>
    ''' Only bit 0 is interpreted, through MandatoryFlag; the other bits are stored but not exposed.
    ''' </summary>
    Private m_PriorityFlags As UInt16 '2 bytes

    Public Sub New(ByRef r As BinaryReaderEx)
        Me.m_StreamNumber = r.ReadUInt16
        Me.m_PriorityFlags = r.ReadUInt16
    End Sub

    Public ReadOnly Property StreamNumber() As UInt16
        Get
            Return Me.m_StreamNumber
        End Get
    End Property

    Public ReadOnly Property MandatoryFlag() As Boolean
        Get
            ' Masks bit 0: flags 3 gives 3 And 1 = 1, so True; flags 2 gives 0, so False.
            Return (Me.m_PriorityFlags And &H1) = &H1
        End Get
    End Property
End Class

#End Region
