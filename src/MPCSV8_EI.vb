''' <summary>
''' Reads the encoder info body from wherever the reader stands, which the caller leaves just after
''' the packet header. The body is one byte holding a 7-bit profile above a PNS flag in bit 0,
''' followed by the major, minor and build bytes. Profile divides the stored value by 8 and rounds
''' it to index mpc_profiles, returning error text past the table's end; for example, a stored 80
''' gives index 10. IsStableBuild is true for even minor numbers.
''' </summary>
Public Class MPCSV8_EI
    Inherits MPCSV8_PacketHeader

    ' Source: http://mpc.sourceforge.net/SV8%20Specs.html

#Region "Variables"

    Private m_Profile As Byte = 0
    Private m_PNSTool As Boolean = False
    Private m_Major As Byte = 0
    Private m_Minor As Byte = 0
    Private m_Build As Byte = 0

#End Region

#Region "Constructors"

    Public Sub New(ByVal PacketHeader As MPCSV8_PacketHeader, ByVal r As BinaryReaderEx)
        MyBase.New(PacketHeader)

        Try
            Dim b As Byte()
            b = r.ReadBytes(1)
            m_Profile = (b(0) And 254) >> 1
            m_PNSTool = b(0) And 1
            m_Major = r.ReadByte
            m_Minor = r.ReadByte
            m_Build = r.ReadByte

            Me.m_IsValid = True
        Catch ex As Exception
            Me.m_IsValid = False
        End Try
    End Sub

#End Region

#Region "Properties"

    ReadOnly Property Profile As String
        Get
            Dim iProfile As Integer = m_Profile / 2 ^ 3
            If iProfile > mpc_profiles.Length - 1 Then
                Return "<Error> (" & iProfile & ")"
            End If

            Return mpc_profiles(iProfile)
        End Get
    End Property

    ReadOnly Property PNSToolUsed As Boolean
        Get
            Return m_PNSTool
        End Get
    End Property

    ReadOnly Property Version As String
        Get
            Return m_Major & "." & m_Minor & "." & m_Build
        End Get
    End Property

    ReadOnly Property IsStableBuild As Boolean
        Get
            Return m_Minor Mod 2 = 0
        End Get
    End Property

#End Region

End Class
