Imports System.IO
Imports System.Reflection

''' <summary>
''' Helpers used across the program: time spans, string cleaning, links and embedded images.
''' </summary>
Public Module modMain

    ''' <summary>
    ''' A short readable duration of a tick count (100 ns each): "850 ms", "2.35 s" or "1 min 5 s".
    ''' </summary>
    Public Function CalculateTimeSpan2(ByVal ticks As Long) As String
        Dim ts As TimeSpan = TimeSpan.FromTicks(ticks)
        If ts.TotalSeconds < 1 Then
            Return CStr(CLng(Math.Floor(ts.TotalMilliseconds))) & " ms"
        ElseIf ts.TotalMinutes < 1 Then
            Return ts.TotalSeconds.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " s"
        Else
            Return CStr(CLng(Math.Floor(ts.TotalMinutes))) & " min " & CStr(ts.Seconds) & " s"
        End If
    End Function

    ''' <summary>
    ''' Drops every null character, e.g. from fixed-length fields padded with zeros.
    ''' </summary>
    Public Function RemoveNullChars(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace(Chr(0), "")
    End Function

    ''' <summary>
    ''' Opens the address in the browser. A system that cannot open it reports why instead of
    ''' ending the program.
    ''' </summary>
    Public Sub GotoURL(ByVal url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            MessageBox.Show("Unable to open " & url & ": " & ex.Message, "AudioGuru", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' An image embedded in the assembly under its file name, e.g. "open_file.png".
    ''' </summary>
    Public Function GetResourceImage(ByVal name As String) As Image
        Return Image.FromStream(GetResourceStream(name))
    End Function

    ''' <summary>
    ''' The icon embedded in the assembly under its file name, in the version closest to size.
    ''' </summary>
    Public Function GetResourceIcon(ByVal name As String, ByVal size As Size) As Icon
        Return New Icon(GetResourceStream(name), size)
    End Function

    Private Function GetResourceStream(ByVal name As String) As Stream
        Return Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
    End Function

End Module
