''' <summary>
''' Opens one audio file on a worker thread with a stream class chosen by its extension and hands
''' the result to listeners. TaskStarted fires first with the path. TaskCompleted follows with the
''' path and the stream, or with Nothing for an unrecognised extension. Only Ogg files have their
''' result checked for validity here.
''' </summary>
Public Class FileAnalyzer
    Inherits ThreadWrapperBase

    Private m_InputFile As String
    Private m_url As String
    Private m_file As String
    Private w As System.Net.WebClient

    Event TaskStarted(ByVal sender As Object, ByVal e As String)
    Event TaskCompleted(ByVal sender As Object, ByVal e As String, ByRef e2 As GenericStream)

    Public Sub New(ByVal file As String)
        m_InputFile = file
        AddHandler TaskAborted, AddressOf IsAborted
    End Sub

    Protected Overrides Sub DoTask()
        Dim objStream As GenericStream

        RaiseEvent TaskStarted(Me, m_InputFile)
        ' The extension is lower-cased and its dot removed, so "Song.FLAC" matches "flac"; a file
        ' with no extension gives an empty string and falls to Case Else.
        Select Case IO.Path.GetExtension(m_InputFile).Replace(".", "").ToLower
            Case "aac"
                objStream = New GenericStream(m_InputFile, True, False)
            Case "mp4", "m4a"
                objStream = New MP4Stream(m_InputFile, True)
            Case "aif", "aiff"
                objStream = New AIFStream(m_InputFile, True)
            Case "ofr"
                objStream = New OFRStream(m_InputFile, True)
            Case "asf", "wma", "wmv"
                objStream = New ASFStream(m_InputFile, True)
            Case "mp3", "mp2", "mp1"
                objStream = New MPAStream(m_InputFile, True)
            Case "ape"
                objStream = New MACStream(m_InputFile, True)
            Case "flac", "fla"
                objStream = New FLACStream(m_InputFile, True)
            Case "mpc"
                objStream = New MPCStream(m_InputFile, True)
            Case "ogg"
                ' Ogg files are tried as Vorbis, then FLAC in Ogg, then a plain Ogg stream, each
                ' only when the previous one reports itself invalid; the last attempt is returned
                ' whether or not it is valid.
                objStream = New OGGVorbisStream(m_InputFile, True)
                If Not objStream.IsValid Then
                    objStream = New OGGFLACStream(m_InputFile, True)
                    If Not objStream.IsValid Then
                        objStream = New OGGStream(m_InputFile, True)
                    End If
                End If
            Case "spx"
                objStream = New OGGSpeexStream(m_InputFile, True)
            Case "tta"
                objStream = New TTAStream(m_InputFile, True)
            Case "wv", "wvc"
                objStream = New WVStream(m_InputFile, True)
            Case "wav", "wave"
                objStream = New WAVStream(m_InputFile, True)
            Case Else
                objStream = Nothing
        End Select
        RaiseEvent TaskCompleted(Me, m_InputFile, objStream)
    End Sub

    Private Sub IsAborted(ByVal sender As Object, ByVal e As String)
    End Sub
End Class
