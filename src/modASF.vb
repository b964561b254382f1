''' <summary>
''' Shared ASF definitions: enums for value data types, metadata kinds, codec and media types and
''' header extension kinds; a GUID structure; and lookups that turn GUID strings and codec codes
''' into names or enum values. GetASFObjectName lowers the GUID before comparing, so it accepts the
''' upper-case form that ReadGUID produces. ASF_GUIDtoMediaType matches its upper-case literals
''' directly.
''' </summary>
Public Module modASF
    ''' <summary>
    ''' Members take implicit values 0 through 5 in order, which lines up with the numbers in the
    ''' trailing notes.
    ''' </summary>
    Public Enum ASF_Data_Type As Integer
        UnicodeString                   '= 0x0000,      // Unicode string.  The first 2 bytes in the Value field contain the length of the string. 
        ' The length is variable because the delimiter is two zero bytes.
        ' Unicode strings are Unicode,
        ' nullterminated, and their lengths include the prefixed 2-byte length field.
        BYTEArray                       '= 0x0001,      // Array of unsigned bytes.
        ''' <summary>
        ''' Stored as four bytes; ASFGenericDescriptor.Value treats any non-zero value as True.
        ''' </summary>
        BOOL                            '= 0x0002,      // DWORD: 1 = TRUE, 0 = FALSE.
        DWORD                           '= 0x0003,      // 32-bit unsigned integer.
        QWORD                           '= 0x0004,      // 64-bit unsigned integer.
        WORD                            '= 0x0005       // 16-bit unsigned integer.
    End Enum

    ''' <summary>
    ''' Implicit values 0 through 4 in the order listed.
    ''' </summary>
    Public Enum ASF_Metadata_Type As Integer
        ContentDescription              '= 0,
        ExtendedContentDescription      '= 1,
        ContentBranding                 '= 2,
        AudioHeader                     '= 3,
        FileProperties                  '= 4
    End Enum

    ''' <summary>
    ''' Implicit values 0 through 3 in order, so ASF_Codec_Type_None is 0; the code here compares
    ''' these members by name.
    ''' </summary>
    Public Enum ASF_Codec_Type As Integer
        ASF_Codec_Type_None     '= -1,
        ASF_Codec_Type_Video    '0,
        ASF_Codec_Type_Audio    'ASF_Codec_Type_Video + 1,
        ASF_Codec_Type_Unknown  'ASF_Codec_Type_Audio + 1
    End Enum

    ''' <summary>
    ''' Implicit values 0 through 3 in order. ASF_GUIDtoMediaType returns ASF_Unknown_Media for any
    ''' GUID it does not list.
    ''' </summary>
    Public Enum ASF_Media_Type As Integer
        ASF_Unknown_Media   '= -1,
        ASF_Video_Media     '0,
        ASF_Audio_Media     'ITU_T_H263_Media,
        ASF_Text_Media      'ASF_Audio_Media + 1
    End Enum

    Public Enum ASF_Header_Extension_Types As Integer
        Language            '= 0,
        Bitrate             '= 1
    End Enum

    Public Const ASF_BITMAPINFO_FORMAT_CODEC_CODE_SIZE As Integer = 4

    ''' <summary>
    ''' data4 is an array reference, so copies of this structure share the same bytes.
    ''' </summary>
    Public Structure GUID
        Public data1 As UInteger
        Public data2 As UShort
        Public data3 As UShort
        Public data4 As Byte()
    End Structure

    Public Function GetASFObjectName(ByVal aGUID As ASFObject) As String
        ' Every branch below returns, so this empty default is never what the caller sees.
        GetASFObjectName = ""

        ' ToLower lets upper-case GUIDs match the lower-case literals.
        Select Case aGUID.ObjectGUID.ToLower
            'Top Level Objects:
            Case "75b22630-668e-11cf-a6d9-00aa0062ce6c" : Return "Header Object - ASF Top-Level Identifiers"
            Case "75b22636-668e-11cf-a6d9-00aa0062ce6c" : Return "Data Object - ASF Top-Level Identifiers"
            Case "33000890-e5b1-11cf-89f4-00a0c90349cb" : Return "Simple IndexObject - ASF Top-Level Identifiers"
            Case "d6e229d3-35da-11d1-9034-00a0c90349be" : Return "Index Object - ASF Top-Level Identifiers"
            Case "feb103f8-12ad-4c64-840f-2a1d2f7ad48c" : Return "Media Object Index Object - ASF Top-Level Identifiers"
            Case "3cb73fd0-0c4a-4803-953d-edf7b6228f0c" : Return "Timecode Index Object - ASF Top-Level Identifiers"
            'Header Object:
            Case "8cabdca1-a947-11cf-8ee4-00c00c205365" : Return "File Properties Object - ASF Header objects"
            Case "b7dc0791-a9b7-11cf-8ee6-00c00c205365" : Return "Stream Properties Object - ASF Header objects"
            Case "5fbf03b5-a92e-11cf-8ee3-00c00c205365" : Return "HeaderExtension Object - ASF Header objects"
            Case "86d15240-311d-11d0-a3a4-00a0c90348f6" : Return "CodecList Object - ASF Header objects"
            Case "7bf875ce-468d-11d1-8d82-006097c9a2b2" : Return "StreamBitrate Properties Object - ASF Header objects"
            Case "1efb1a30-0b62-11d0-a39b-00a0c90348f6" : Return "Script Command Object - ASF Header objects"
            Case "f487cd01-a951-11cf-8ee6-00c00c205365" : Return "Marker Object - ASF Header objects"
            'Header extension objects:
            Case "7c4346a9-efe0-4bfc-b229-393ede415c85" : Return "Language List Object - ASF Header Extension Objects"
            Case "d4fed15b-88d3-454f-81f0-ed5c45999e24" : Return "Stream Prioritization Object - ASF Header Extension Objects"
            Case "d6e229dc-35da-11d1-9034-00a0c90349be" : Return "Bitrate Mutual Exclusion Object - ASF Header Extension Objects"
            Case "75b22635-668e-11cf-a6d9-00aa0062ce6c" : Return "Error Correction Object - ASF Header Extension Objects"
            Case "2211b3fa-bd23-11d2-b4b7-00a0c955fc6e" : Return "Content Branding Object - ASF Header Extension Objects"
            Case "1806d474-cadf-4509-a4ba-9aabcb96aae8" : Return "Padding Object - ASF Header Extension Objects"
            Case "2211b3fb-bd23-11d2-b4b7-00a0c955fc6e" : Return "Content Encryption Object - ASF Header Extension Objects"
            Case "298ae614-2622-4c17-b935-dae07ee9289c" : Return "Extended Content Encryption Object - ASF Header Extension Objects"
            Case "2211b3fc-bd23-11d2-b4b7-00a0c955fc6e" : Return "Digital Signature Object - ASF Header Extension Objects"
            'Metadata
            Case "75b22633-668e-11cf-a6d9-00aa0062ce6c" : Return "Content Description Object - Metadata"
            Case "d2d0a440-e307-11d2-97f0-00a0c95ea850" : Return "Extended Content Description Object - Metadata"
            Case "c5f8cbea-5baf-4877-8467-aa8c44fa4cca" : Return "Metadata object - Metadata"
            Case "44231c94-9498-49d1-a141-1d134e457054" : Return "Metadata Library object - Metadata"

            ' Any GUID not listed gets this placeholder, which ASFStream's log messages then show.
            Case Else : Return "(unknown)"

        End Select
    End Function

    ''' <summary>
    ''' The media type of a Stream Properties Object's stream type GUID.
    ''' </summary>
    Public Function ASF_GUIDtoMediaType(ByVal guid As String) As ASF_Media_Type
        ' Only the audio and video stream type GUIDs are mapped, so ASF_Text_Media is never
        ' returned.
        Select Case guid
            Case "F8699E40-5B4D-11CF-A8FD-00805F5C442B" : Return ASF_Media_Type.ASF_Audio_Media
            Case "BC19EFC0-5B4D-11CF-A8FD-00805F5C442B" : Return ASF_Media_Type.ASF_Video_Media
            Case Else : Return ASF_Media_Type.ASF_Unknown_Media
        End Select
    End Function

    Public Function GetCodec(ByVal code As UInt16) As String
        ' The default stays when no case matches. Hex writes the code in upper case without
        ' padding, so 0x55 gives "unknown codec (0x55)".
        GetCodec = "unknown codec (0x" & Hex(code) & ")"

        Select Case code
            Case &H160 : Return "Windows Media Audio"
            Case &H161 : Return "Windows Media Audio 9"
            Case &H162 : Return "Windows Media Audio 9.X Lossless"
            Case &H163 : Return "Windows Media Audio 9.X Professional"
            Case &H164 : Return "Windows Media Audio 9.X Professional Lossless"
        End Select
    End Function
End Module
