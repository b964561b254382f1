Imports System.IO
Imports System.Text

Public Class TagID3v1
    Inherits GenericTag

    ''' <summary>
    ''' Parses during construction; a file without the tag gives IsValid False and no items.
    ''' </summary>
    Sub New(ByVal file As String)
        Call ReadTag(file)
    End Sub

#Region "Private functions "

    ''' <summary>
    ''' The last 128 bytes are "TAG" (3), title, artist and album (30 each), year (4), comment (30)
    ''' and genre (1), read in that order. The comment is read before the genre but inserted after
    ''' it, giving Title, Artist, Album, Year, Comment, Track (v1.1 only), Genre.
    ''' </summary>
    Private Sub ReadTag(ByVal file As String)

        Dim f As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim r As New BinaryReaderEx(f, System.Text.Encoding.Default, False)

        Try
            m_tag_name = TAG_NAME
            ' Offset and length are set before the preamble check, so they keep these values even
            ' when no tag is found.
            m_tag_offset = r.BaseStream.Length - TAG_LENGTH
            m_tag_length = TAG_LENGTH

            ' a temp byte container

            Dim comment_bytes() As Byte = Array.CreateInstance(GetType(Byte), 0)
            ' Used only to encode the genre name into item bytes.
            Dim utf8Encoding As New UTF8Encoding()

            ' Go at the end of the file
            r.BaseStream.Seek(-TAG_LENGTH, SeekOrigin.End)
            ' After a successful seek this equals Length - 128, as set above.
            m_tag_offset = r.BaseStream.Position

            ' Read the ID3 preamble

            If New String(r.ReadChars(ID3_PREAMBLE.Length)) = New String(ID3_PREAMBLE) Then
                ' The id3v1 is present :-)

                With m_TagItems
                    ' Fixed-width fields keep their null padding; ValueToString strips it.
                    .Add(New TAGID3v1Item("Title", r.ReadBytes(30), _tag_field_type.UTF8))
                    .Add(New TAGID3v1Item("Artist", r.ReadBytes(30), _tag_field_type.UTF8))
                    .Add(New TAGID3v1Item("Album", r.ReadBytes(30), _tag_field_type.UTF8))
                    .Add(New TAGID3v1Item("Year", r.ReadBytes(4), _tag_field_type.UTF8))

                    comment_bytes = r.ReadBytes(30)

                    ' The genre byte becomes a UTF-8 string with its code, so 17 gives "Rock (17)"
                    ' and 200 gives "Unknown (200)".
                    .Add(New TAGID3v1Item("Genre", utf8Encoding.GetBytes(GetID3v1Genre(r.ReadBytes(1).GetValue(0))), _tag_field_type.UTF8))

                    ' ID3v1.1 marker: if comment byte 28 is zero and byte 29 is nonzero, byte 29
                    ' is the track number, so an ending of 00 05 gives track 5. A zero track keeps
                    ' the full 30-byte comment as v1.0.
                    If comment_bytes(comment_bytes.Length - 2) = 0 And comment_bytes(comment_bytes.Length - 1) > 0 Then
                        m_Version = TAG_VERSION_11
                        ' Both branches set the version string and the tag type together, so the
                        ' two always agree.
                        m_tag_type = _tag_type.id3_v11
                        ' Track goes in at index 4 first, so the Comment inserted next at 4 pushes
                        ' it to index 5, ahead of Genre.
                        .Insert(4, New TAGID3v1Item("Track", New Byte(0) {comment_bytes(comment_bytes.Length - 1)}, _tag_field_type.DIGIT))
                        ' Drops the zero byte and the track byte, leaving a 28-byte comment.
                        Array.Resize(comment_bytes, comment_bytes.Length - 2)
                        .Insert(4, New TAGID3v1Item("Comment", comment_bytes, _tag_field_type.UTF8))
                    Else
                        m_Version = TAG_VERSION_10
                        m_tag_type = _tag_type.id3_v10
                        .Insert(4, New TAGID3v1Item("Comment", comment_bytes, _tag_field_type.UTF8))
                    End If
                End With

                ' Set only after the preamble matched and the items were built.
                m_IsValid = True
            Else
                ' The id3v1 is Absent :-(
                m_IsValid = False
            End If
        Finally
            ' A file shorter than the tag still gets closed.
            r.Close()
            f.Close()
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Maps codes 0 to 125 to names and any other code to "Unknown", always appending the code in
    ''' parentheses.
    ''' </summary>
    Private Function GetID3v1Genre(ByVal i As Integer) As String
        Dim g As String

        Select Case (i)
            Case 0
                g = "Blues "
            Case 1
                g = "Classic Rock"
            Case 2
                g = "Country"
            Case 3
                g = "Dance"
            Case 4
                g = "Disco"
            Case 5
                g = "Funk"
            Case 6
                g = "Grunge"
            Case 7
                g = "Hip-Hop"
            Case 8
                g = "Jazz"
            Case 9
                g = "Metal"
            Case 10
                g = "New Age"
            Case 11
                g = "Oldies"
            Case 12
                g = "Other"
            Case 13
                g = "Pop"
            Case 14
                g = "R&B"
            Case 15
                g = "Rap"
            Case 16
                g = "Reggae"
            Case 17
                g = "Rock"
            Case 18
                g = "Techno"
            Case 19
                g = "Industrial"
            Case 20
                g = "Alternative"
            Case 21
                g = "Ska"
            Case 22
                g = "Death Metal"
            Case 23
                g = "Pranks"
            Case 24
                g = "Soundtrack"
            Case 25
                g = "Euro-Techno"
            Case 26
                g = "Ambient"
            Case 27
                g = "Trip-Hop"
            Case 28
                g = "Vocal"
            Case 29
                g = "Jazz+Funk"
            Case 30
                g = "Fusion"
            Case 31
                g = "Trance"
            Case 32
                g = "Classical"
            Case 33
                g = "Instrumental"
            Case 34
                g = "Acid"
            Case 35
                g = "House"
            Case 36
                g = "Game"
            Case 37
                g = "Sound Clip"
            Case 38
                g = "Gospel"
            Case 39
                g = "Noise"
            Case 40
                g = "AlternRock"
            Case 41
                g = "Bass"
            Case 42
                g = "Soul"
            Case 43
                g = "Punk"
            Case 44
                g = "Space"
            Case 45
                g = "Meditative"
            Case 46
                g = "Instrumental Pop"
            Case 47
                g = "Instrumental Rock"
            Case 48
                g = "Ethnic"
            Case 49
                g = "Gothic"
            Case 50
                g = "Darkwave"
            Case 51
                g = "Techno-Industrial"
            Case 52
                g = "Electronic"
            Case 53
                g = "Pop-Folk"
            Case 54
                g = "Eurodance"
            Case 55
                g = "Dream"
            Case 56
                g = "Southern Rock"
            Case 57
                g = "Comedy"
            Case 58
                g = "Cult"
            Case 59
                g = "Gangsta"
            Case 60
                g = "Top 40"
            Case 61
                g = "Christian Rap"
            Case 62
                g = "Pop/Funk"
            Case 63
                g = "Jungle"
            Case 64
                g = "Native American"
            Case 65
                g = "Cabaret"
            Case 66
                g = "New Wave"
            Case 67
                g = "Psychadelic"
            Case 68
                g = "Rave"
            Case 69
                g = "Showtunes"
            Case 70
                g = "Trailer"
            Case 71
                g = "Lo-Fi"
            Case 72
                g = "Tribal"
            Case 73
                g = "Acid Punk"
            Case 74
                g = "Acid Jazz"
            Case 75
                g = "Polka"
            Case 76
                g = "Retro"
            Case 77
                g = "Musical"
            Case 78
                g = "Rock & Roll"
            Case 79
                g = "Hard Rock"
            Case 80
                g = "Folk"
            Case 81
                g = "Folk-Rock"
            Case 82
                g = "National Folk"
            Case 83
                g = "Swing"
            Case 84
                g = "Fast Fusion"
            Case 85
                g = "Bebob"
            Case 86
                g = "Latin"
            Case 87
                g = "Revival"
            Case 88
                g = "Celtic"
            Case 89
                g = "Bluegrass"
            Case 90
                g = "Avantgarde"
            Case 91
                g = "Gothic Rock"
            Case 92
                g = "Progressive Rock"
            Case 93
                g = "Psychedelic Rock"
            Case 94
                g = "Symphonic Rock"
            Case 95
                g = "Slow Rock"
            Case 96
                g = "Big Band"
            Case 97
                g = "Chorus"
            Case 98
                g = "Easy Listening"
            Case 99
                g = "Acoustic"
            Case 100
                g = "Humour"
            Case 101
                g = "Speech"
            Case 102
                g = "Chanson"
            Case 103
                g = "Opera"
            Case 104
                g = "Chamber Music"
            Case 105
                g = "Sonata"
            Case 106
                g = "Symphony"
            Case 107
                g = "Booty Bass"
            Case 108
                g = "Primus"
            Case 109
                g = "Porn Groove"
            Case 110
                g = "Satire"
            Case 111
                g = "Slow Jam"
            Case 112
                g = "Club"
            Case 113
                g = "Tango"
            Case 114
                g = "Samba"
            Case 115
                g = "Folklore"
            Case 116
                g = "Ballad"
            Case 117
                g = "Power Ballad"
            Case 118
                g = "Rhythmic Soul"
            Case 119
                g = "Freestyle"
            Case 120
                g = "Duet"
            Case 121
                g = "Punk Rock"
            Case 122
                g = "Drum Solo"
            Case 123
                g = "A capella"
            Case 124
                g = "Euro-House"
            Case 125
                g = "Dance Hall"
            Case Else
                g = "Unknown"
        End Select

        Return g & " (" & i & ")"
    End Function

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Nothing until a tag has been found, since only a successful parse assigns it.
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return m_Version
        End Get
    End Property

    ''' <summary>
    ''' Returns the list itself, so changes made by callers alter this tag's items.
    ''' </summary>
    Public ReadOnly Property TagItems() As List(Of TAGID3v1Item)
        Get
            Return m_TagItems
        End Get
    End Property
    
#End Region

#Region "Variables"

    Private ID3_PREAMBLE() As Char = "TAG".ToCharArray

    ''' <summary>
    ''' 128 = 3-byte preamble + 30 + 30 + 30 + 4 + 30 + 1.
    ''' </summary>
    Private Const TAG_LENGTH As Integer = 128
    Private Const TAG_NAME As String = "ID3 Tag"
    Private Const TAG_VERSION_10 As String = "1.0"
    Private Const TAG_VERSION_11 As String = "1.1"

    ''' <summary>
    ''' Set only inside the preamble branch, to "1.0" or "1.1".
    ''' </summary>
    Private m_Version As String
    ''' <summary>
    ''' Filled by ReadTag with six items for v1.0 or seven for v1.1.
    ''' </summary>
    Private m_TagItems As New List(Of TAGID3v1Item)

#End Region

End Class
