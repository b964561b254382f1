Imports System.Text

Public Class TAGID3v1Item
    Inherits GenericTagItem

    ''' <summary>
    ''' Stores the bytes as given; value length and field length both equal their count, for example
    ''' 30 for a Title.
    ''' </summary>
    Sub New(ByVal key As String, ByVal raw() As Byte, ByVal type As _tag_field_type)
        m_key = key
        m_value = raw

        m_key_length = key.Length()
        m_value_length = raw.Length()
        m_field_length = m_value_length

        m_value_data_type = type
    End Sub

    Public ReadOnly Property Value() As Byte()
        Get
            Return m_value
        End Get
    End Property

    ''' <summary>
    ''' DIGIT returns the first byte as a number, so track 7 gives "7"; UTF8 decodes the bytes,
    ''' drops null padding and trims.
    ''' </summary>
    Public ReadOnly Property ValueToString() As String
        Get
            Select Case m_value_data_type
                Case _tag_field_type.DIGIT
                    Return m_value(0).ToString
                Case _tag_field_type.UTF8
                    Return New UTF8Encoding().GetString(m_value).Replace(Chr(0), "").Trim
            End Select
        End Get
    End Property

#Region "Variable"

    Private m_value() As Byte

#End Region
    
End Class
