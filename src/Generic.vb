''' <summary>
''' Holds what every parsed tag reports: validity, position and length in the file, type, display
''' name and a log. Parsing subclasses fill the protected fields, and the read-only properties only
''' expose them. GenericTagItem plays the same role for single items, carrying the key, field type
''' and lengths that item subclasses set.
''' </summary>
Public Class GenericTag

    Public Sub New()
    End Sub

    Sub New(ByVal offset As Long)
        m_tag_offset = offset
    End Sub

    ''' <summary>
    ''' These constructors only preset fields; validity stays False until a subclass sets m_IsValid.
    ''' </summary>
    Sub New(ByVal offset As Long, ByVal length As Long)
        m_tag_offset = offset
        m_tag_length = length
    End Sub

    Sub New(ByVal offset As Long, ByVal type As _tag_type)
        m_tag_offset = offset
        m_tag_type = type
    End Sub

    Sub New(ByVal offset As Long, ByVal length As Long, ByVal type As _tag_type)
        m_tag_offset = offset
        m_tag_length = length
        m_tag_type = type
    End Sub

    ''' <summary>
    ''' Lets subclasses record messages into the collection the Logger property exposes.
    ''' </summary>
    Protected Sub Log(ByVal type As _log_type, ByVal title As String, ByVal message As String)
        m_logger.Add(type, title, message)
    End Sub

    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_IsValid
        End Get
    End Property

    Public ReadOnly Property TagOffset() As Long
        Get
            Return m_tag_offset
        End Get
    End Property

    Public ReadOnly Property TagLength() As Long
        Get
            Return m_tag_length
        End Get
    End Property

    Public ReadOnly Property TagType() As _tag_type
        Get
            Return m_tag_type
        End Get
    End Property

    Public ReadOnly Property TagName() As String
        Get
            Return m_tag_name
        End Get
    End Property

    ''' <summary>
    ''' Types without a case here, such as none, id3_unknown or the unset default, read as
    ''' "&lt;Unsupported Tag&gt;".
    ''' </summary>
    Public ReadOnly Property TagNameFromTagType() As String
        Get
            Select Case (TagType)
                Case _tag_type.ape_v10
                    Return "APE v1.0"
                Case _tag_type.ape_v20
                    Return "APE v2.0"
                Case _tag_type.id3_v10
                    Return "ID3 v1.0"
                Case _tag_type.id3_v11
                    Return "ID3 v1.1"
                Case _tag_type.id3_v22
                    Return "ID3 v2.2"
                Case _tag_type.id3_v23
                    Return "ID3 v2.3"
                Case _tag_type.id3_v24
                    Return "ID3 v2.4"
                Case _tag_type.lyrics3_v10
                    Return "Lyrics3 v1.00"
                Case _tag_type.lyrics3_v20
                    Return "Lyrics3 v2.00"
                Case _tag_type.vorbis_comment
                    Return "Vorbis Comment"
                Case _tag_type.windows_media
                    Return "Windows Media"
                Case _tag_type.mp4_itunes
                    Return "MP4"
                Case Else
                    Return "<Unsupported Tag>"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection itself, so entries added later show up in it.
    ''' </summary>
    Public ReadOnly Property Logger() As LogItemCollection
        Get
            Return m_logger
        End Get
    End Property

#Region "Variables"

    Protected m_IsValid As Boolean = False
    Protected m_tag_name As String = ""

    Protected m_tag_offset As Long = 0
    Protected m_tag_length As Long = 0
    ''' <summary>
    ''' -1 matches no _tag_type member, so a tag whose type is never set shows as unsupported in
    ''' TagNameFromTagType.
    ''' </summary>
    Protected m_tag_type As _tag_type = CType(-1, _tag_type)
    Protected m_logger As New LogItemCollection

#End Region

End Class

''' <summary>
''' Items start with zero lengths, an empty key and no extended data.
''' </summary>
Public Class GenericTagItem

    Public Sub New()
    End Sub

    Public ReadOnly Property FieldLength() As UInt32
        Get
            Return m_field_length
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return m_key
        End Get
    End Property

    Public ReadOnly Property ValueDataType() As _tag_field_type
        Get
            Return m_value_data_type
        End Get
    End Property

    Public ReadOnly Property ValueLength() As UInt32
        Get
            Return m_value_length
        End Get
    End Property

    ''' <summary>
    ''' TAGApeItem stores a cover's description string here once its Value has been read; otherwise
    ''' this is Nothing.
    ''' </summary>
    Public ReadOnly Property xExtended() As Object
        Get
            Return m_Extended
        End Get
    End Property

#Region "Variables"

    Protected m_field_length As UInt32 = 0
    Protected m_key As String = ""
    Protected m_key_length As UInt32 = 0
    ''' <summary>
    ''' Items whose subclass never sets a type report NOT_SPECIFIED (255).
    ''' </summary>
    Protected m_value_data_type As _tag_field_type = _tag_field_type.NOT_SPECIFIED
    Protected m_value_length As UInt32 = 0
    Protected m_Extended As Object

#End Region

End Class
