Public Module modTag

    Public Enum _id3_encoding
        not_specified = -1
        ISO_8859_1 = 0
        UTF16_BOM = 1
        UTF16_WITHOUT_BOM = 2
        UTF8 = 3
    End Enum

    Public Enum _bom
        none = -1
        little_endian = 0
        big_endian = 1
    End Enum

    Public Enum _tag_type
        none = 0

        id3_v10 = 10
        id3_v11 = 11

        lyrics3_v10 = 12
        lyrics3_v20 = 13

        id3_v22 = 22
        id3_v23 = 23
        id3_v24 = 24
        id3_unknown = 29

        ape_v10 = 30
        ape_v20 = 31

        vorbis_comment = 40

        windows_media = 50

        mp4_itunes = 60
    End Enum

    Public Enum _tag_field_type
        UTF8
        BINARY
        EXTERNAL
        DIGIT
        NOT_SPECIFIED = 255
    End Enum

    Public Function GetID3PictureType(ByVal type As Byte) As String
        Select Case type

            Case &H0 ': $00     Other
                Return "Other"

            Case &H1 ': $01     32x32 pixels 'file icon' (PNG only)
                Return "32x32 pixels 'file icon'"

            Case &H2 ': $02     Other file icon
                Return "Other file icon"

            Case &H3 ': $03     Cover (front)
                Return "Cover (front)"

            Case &H4 ': $04     Cover (back)
                Return "Cover (back)"

            Case &H5 ': $05     Leaflet page
                Return "Leaflet page"

            Case &H6 ': $06     Media (e.g. lable side of CD)
                Return "Media (e.g. lable side of CD)"

            Case &H7 ': $07     Lead artist/lead performer/soloist
                Return "Lead artist/lead performer/soloist"

            Case &H8 ': $08     Artist/performer
                Return "Artist/Performer"

            Case &H9 ': $09     Conductor
                Return "Conductor"

            Case &HA ': $0A     Band/Orchestra
                Return "Band/Orchestra"

            Case &HB ': $0B     Composer
                Return "Composer"

            Case &HC ': $0C     Lyricist/text writer
                Return "Lyricist/text writer"

            Case &HD ': $0D     Recording Location
                Return "Recording Location"

            Case &HE ': $0E     During recording
                Return "During recording"

            Case &HF ': $0F     During performance
                Return "During performance"

            Case &H10 ': $10     Movie/video screen capture
                Return "Movie/video screen capture"

            Case &H11 ': $11     A bright coloured fish
                Return "A bright coloured fish"

            Case &H12 ': $12     Illustration
                Return "Illustration"

            Case &H13 ': $13     Band/artist logotype
                Return "Band/artist logotype"

            Case &H14 ': $14     Publisher/Studio logotype
                Return "Publisher/Studio logotype"

            Case Else
                Return "<Unknown (" & type & ")>"

        End Select
    End Function

End Module
