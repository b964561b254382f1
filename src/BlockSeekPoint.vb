' Holds one seek point as built by BlockSeekTable: its zero-based position in the table, a sample
' number, an offset and a sample count. All four are set once in the constructor and exposed
' read-only.
Option Explicit On

Imports System

Public Class BlockSeekPoint

    Private m_Index As Integer
    Private m_SampleNumber As ULong
    Private m_Offset As ULong
    Private m_Samples As UShort


    ''' <summary>
    ''' Index is assigned by the caller, not read from the data.
    ''' </summary>
    Sub New(ByVal Index As Integer, ByVal SampleNumber As ULong, ByVal Offset As ULong, ByVal Samples As UShort)
        m_Index = Index
        m_SampleNumber = SampleNumber
        m_Offset = Offset
        m_Samples = Samples
    End Sub

    Public ReadOnly Property xIndex() As Integer
        Get
            Return m_Index
        End Get
    End Property

    Public ReadOnly Property bSampleNumber() As ULong
        Get
            Return m_SampleNumber
        End Get
    End Property

    Public ReadOnly Property bOffset() As ULong
        Get
            Return m_Offset
        End Get
    End Property

    Public ReadOnly Property bSamples() As UShort
        Get
            Return m_Samples
        End Get
    End Property
End Class
