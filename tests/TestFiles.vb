Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds test inputs byte by byte and writes them to a temporary folder.
''' </summary>
Public Class TestFiles
    Private ReadOnly m As New MemoryStream

    Public Shared ReadOnly Folder As String = NewFolder()

    ''' <summary>An empty folder for this run; what an earlier run left there is removed.</summary>
    Private Shared Function NewFolder() As String
        Dim p = Path.Combine(Path.GetTempPath(), "AudioGuru.Tests")
        If Directory.Exists(p) Then Directory.Delete(p, True)
        Return Directory.CreateDirectory(p).FullName
    End Function

    Public Function Bytes(ParamArray b() As Byte) As TestFiles
        m.Write(b, 0, b.Length)
        Return Me
    End Function

    Public Function Text(s As String) As TestFiles
        Return Bytes(Encoding.GetEncoding(1252).GetBytes(s))
    End Function

    Public Function Zeros(count As Integer) As TestFiles
        Return Bytes(New Byte(count - 1) {})
    End Function

    ''' <summary>Writes value in size bytes, most significant first when bigEndian.</summary>
    Public Function Num(value As ULong, size As Integer, Optional bigEndian As Boolean = False) As TestFiles
        Dim b(size - 1) As Byte
        For i As Integer = 0 To size - 1
            b(If(bigEndian, size - 1 - i, i)) = CByte((value >> (8 * i)) And &HFFUL)
        Next
        Return Bytes(b)
    End Function

    Public Function LE16(v As ULong) As TestFiles
        Return Num(v, 2)
    End Function
    Public Function LE32(v As ULong) As TestFiles
        Return Num(v, 4)
    End Function
    Public Function BE16(v As ULong) As TestFiles
        Return Num(v, 2, True)
    End Function
    Public Function BE32(v As ULong) As TestFiles
        Return Num(v, 4, True)
    End Function

    Public ReadOnly Property Length As Long
        Get
            Return m.Length
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return m.ToArray()
    End Function

    ''' <summary>Writes the bytes, padded with zeros to at least minLength, and returns the path.</summary>
    Public Function Save(name As String, Optional minLength As Integer = GenericStream.MIN_STREAM_LENGTH + 1024) As String
        If m.Length < minLength Then Zeros(CInt(minLength - m.Length))
        Dim p As String = Path.Combine(Folder, name)
        File.WriteAllBytes(p, m.ToArray())
        Return p
    End Function

    ''' <summary>A Vorbis comment body: the vendor and KEY=VALUE fields, little-endian lengths.</summary>
    Public Shared Function VorbisComment(vendor As String, ParamArray fields As String()) As Byte()
        Dim t As New TestFiles()
        t.LE32(vendor.Length).Text(vendor).LE32(fields.Length)
        For Each f In fields
            t.LE32(f.Length).Text(f)
        Next
        Return t.ToArray()
    End Function

    ''' <summary>A FLAC STREAMINFO body (34 bytes) with a fixed 4096 block size.</summary>
    Public Shared Function FlacStreamInfo(rate As Integer, channels As Integer, bits As Integer, samples As Long, md5 As Byte()) As Byte()
        Dim packed As ULong = (CULng(rate) << 44) Or (CULng(channels - 1) << 41) Or (CULng(bits - 1) << 36) Or CULng(samples)
        Return New TestFiles().BE16(4096).BE16(4096).Num(0, 3, True).Num(0, 3, True).Num(packed, 8, True).Bytes(md5).ToArray()
    End Function

    ''' <summary>An APE tag with a footer, and a header in version 2000; items are key, value pairs.</summary>
    Public Shared Function ApeTag(version As Integer, ParamArray items As Object()) As Byte()
        Dim body As New TestFiles()
        For i As Integer = 0 To items.Length - 1 Step 2
            Dim value As Byte() = If(TypeOf items(i + 1) Is String, Encoding.UTF8.GetBytes(CStr(items(i + 1))), CType(items(i + 1), Byte()))
            If version = 1000 Then value = value.Concat({CByte(0)}).ToArray()
            body.LE32(value.Length).LE32(0).Text(CStr(items(i))).Bytes(0).Bytes(value)
        Next
        Dim t As New TestFiles()
        If version = 2000 Then t.Text("APETAGEX").LE32(2000).LE32(body.Length + 32).LE32(items.Length \ 2).LE32(&HA0000000UI).Zeros(8)
        Return t.Bytes(body.ToArray()).Text("APETAGEX").LE32(version).LE32(body.Length + 32).LE32(items.Length \ 2) _
            .LE32(If(version = 2000, &H80000000UI, 0UI)).Zeros(8).ToArray()
    End Function

    ''' <summary>The log's messages joined by new lines, for Assert.Contains.</summary>
    Public Shared Function LogText(log As LogItemCollection) As String
        Return String.Join(vbLf, log.Cast(Of LogItem).Select(Function(i) i.Type.ToString & ": " & i.Title & " " & i.Message))
    End Function
End Class
