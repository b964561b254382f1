''' <summary>
''' Holds a Windows Media tag assembled from up to four ASF objects that a caller hands in through
''' write-only setters; each is kept as given and returned by its matching getter. The name and type
''' are fixed by the constructor. Validity is derived from the objects rather than from the
''' inherited m_IsValid.
''' </summary>
Public Class TagASF
    Inherits GenericTag

    Sub New()
        m_tag_name = "Windows Media"
        m_tag_type = _tag_type.windows_media
    End Sub

    ''' <summary>
    ''' Each setter casts its Object argument to the concrete type, so any other type throws
    ''' InvalidCastException, while Nothing clears the slot.
    ''' </summary>
    Public WriteOnly Property SetASFContentDescriptionObject() As Object
        Set(ByVal value As Object)
            m_ASFContentDescriptionObject = CType(value, ASFContentDescriptionObject)
        End Set
    End Property

    Public WriteOnly Property SetASFExtendedContentDescriptionObject() As Object
        Set(ByVal value As Object)
            m_ASFExtendedContentDescriptionObject = CType(value, ASFExtendedContentDescriptionObject)
        End Set
    End Property

    Public WriteOnly Property SetASFMetadataObject() As Object
        Set(ByVal value As Object)
            m_ASFMetadataObject = CType(value, ASFMetadataObject)
        End Set
    End Property

    Public WriteOnly Property SetASFMetadataLibraryObject() As Object
        Set(ByVal value As Object)
            m_ASFMetadataLibraryObject = CType(value, ASFMetadataLibraryObject)
        End Set
    End Property

    ''' <summary>
    ''' This property hides GenericTag.IsValid; code holding a GenericTag reference reads the base
    ''' property instead.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            ' True when at least one supplied object reports valid; Or evaluates all four, and
            ' each AndAlso skips a missing object.
            Return (m_ASFContentDescriptionObject IsNot Nothing AndAlso m_ASFContentDescriptionObject.IsValid) Or
                                (m_ASFExtendedContentDescriptionObject IsNot Nothing AndAlso m_ASFExtendedContentDescriptionObject.IsValid) Or
                                (m_ASFMetadataObject IsNot Nothing AndAlso m_ASFMetadataObject.IsValid) Or
                                (m_ASFMetadataLibraryObject IsNot Nothing AndAlso m_ASFMetadataLibraryObject.IsValid)
        End Get
    End Property

    Public ReadOnly Property GetASFContentDescription() As ASFContentDescriptionObject
        Get
            Return m_ASFContentDescriptionObject
        End Get
    End Property

    Public ReadOnly Property GetASFExtendedContentDescriptionObject() As ASFExtendedContentDescriptionObject
        Get
            Return m_ASFExtendedContentDescriptionObject
        End Get
    End Property

    Public ReadOnly Property GetASFMetadataObject() As ASFMetadataObject
        Get
            Return m_ASFMetadataObject
        End Get
    End Property

    Public ReadOnly Property GetASFMetadataLibraryObject() As ASFMetadataLibraryObject
        Get
            Return m_ASFMetadataLibraryObject
        End Get
    End Property

#Region "Variables"

    Private m_ASFContentDescriptionObject As ASFContentDescriptionObject
    Private m_ASFExtendedContentDescriptionObject As ASFExtendedContentDescriptionObject
    Private m_ASFMetadataObject As ASFMetadataObject
    Private m_ASFMetadataLibraryObject As ASFMetadataLibraryObject

#End Region

End Class
