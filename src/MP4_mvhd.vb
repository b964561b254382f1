Option Explicit On

Imports System.IO

Public Class MP4_mvhd
    Inherits MP4AtomHeader

    Protected m_AtomVersion As Byte = 0
    Protected m_AtomFlags As UInt32 = 0

    Private m_CreationTime As UInt64
    Private m_ModificationTime As UInt64
    Private m_TimeScale As UInt32
    Private m_Duration As UInt64
    Private m_Rate As Int32
    Private m_Volume As Int32

    ''' <summary>
    ''' Expects the reader at the atom's start; MyBase.New reads the header, and the version byte
    ''' then decides how wide the time fields are.
    ''' </summary>
    Sub New(ByVal r As BinaryReaderEx)

        MyBase.New(r, 0)

        Try
            Me.m_AtomName = "Movie Header Box"

            Me.m_AtomVersion = r.ReadByte()
            Me.m_AtomFlags = r.ReadUInt24()
            ' Version 1 reads 28 bytes of times, scale and duration, while any other version reads
            ' 16, widening the 32-bit values into the UInt64 fields.
            If (Me.m_AtomVersion = 1) Then
                Me.m_CreationTime = r.ReadUInt64()
                Me.m_ModificationTime = r.ReadUInt64()
                Me.m_TimeScale = r.ReadUInt32()
                Me.m_Duration = r.ReadUInt64()
            Else
                Me.m_CreationTime = r.ReadUInt32()
                Me.m_ModificationTime = r.ReadUInt32()
                Me.m_TimeScale = r.ReadUInt32()
                Me.m_Duration = r.ReadUInt32()
            End If
            Me.m_Rate = r.ReadInt32()
            ' Volume is read as 16 bits but held in an Int32 field.
            Me.m_Volume = r.ReadInt16()

            ' make sure we jump to the end of this Atom, in case we're not positioned at the end
            r.BaseStream.Seek(Me.Offset + Me.Length, SeekOrigin.Begin)

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

    Public ReadOnly Property Version() As Byte
        Get
            Return Me.m_AtomVersion
        End Get
    End Property

    Public ReadOnly Property Flags() As UInt32
        Get
            Return Me.m_AtomFlags
        End Get
    End Property

    ''' <summary>
    ''' The stored seconds are added to the fixed base date in nullTime, so a stored 86400 returns
    ''' one day after that base.
    ''' </summary>
    Public ReadOnly Property CreationTime() As Date
        Get
            Dim nullTime As New Date(1904, 1, 1)
            With nullTime
                Return .AddSeconds(Me.m_CreationTime) ' If you try to make this into one line, the compiler will get confused    
            End With
        End Get
    End Property

    Public ReadOnly Property ModificationTime() As Date
        Get
            Dim nullTime As New Date(1904, 1, 1)
            With nullTime
                Return .AddSeconds(Me.m_ModificationTime) ' If you try to make this into one line, the compiler will get confused    
            End With
        End Get
    End Property

    Public ReadOnly Property TimeScale() As UInt32
        Get
            Return Me.m_TimeScale
        End Get
    End Property

    Public ReadOnly Property Duration() As UInt64
        Get
            Return Me.m_Duration
        End Get
    End Property

    Public ReadOnly Property Rate() As Double
        Get
            ' Rate is 16.16 fixed point: a raw value of 65536 gives 1.0.
            Return Me.m_Rate / 65536
        End Get
    End Property

    Public ReadOnly Property Volume() As Double
        Get
            ' Volume is 8.8 fixed point: a raw 256 gives 1.0 and 128 gives 0.5.
            Return Me.m_Volume / 256
        End Get
    End Property
End Class
