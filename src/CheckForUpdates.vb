''' <summary>
''' Fetches a plain-text update notice from the configured URL on a worker thread and reports it
''' through events. TaskStarted fires first, then TaskCompleted carries the version, date and notes,
''' or an error message. The silent flag only passes through both events.
''' </summary>
Public Class CheckForUpdates
    Inherits ThreadWrapperBase

    Private w As System.Net.WebClient
    Private m_silent As Boolean

    Event TaskStarted(ByVal sender As Object, ByVal silent As Boolean)
    Event TaskCompleted(ByVal sender As Object, ByVal curr_version As String, ByVal release_date As String, ByVal release_info As String, ByVal err_msg As String, ByVal silent As Boolean)

    Public Sub New(ByVal silent As Boolean)
        m_silent = silent
        AddHandler TaskAborted, AddressOf IsAborted
    End Sub

    Protected Overrides Sub DoTask()
        Dim curr_version, release_date, release_info As String
        Dim err_msg As String
        Dim r As IO.StreamReader

        RaiseEvent TaskStarted(Me, m_silent)
        curr_version = ""
        release_date = ""
        release_info = ""
        err_msg = ""
        Try
            w = New System.Net.WebClient
            Dim fs = w.OpenRead(My.Settings.UpdateURL)
            r = New IO.StreamReader(fs)

            ' The first line is the version, the second the release date, and everything after
            ' them is the trimmed release text.
            curr_version = r.ReadLine
            release_date = r.ReadLine
            release_info = r.ReadToEnd.Trim

            w.Dispose()
            GC.Collect()
        Catch ex As Exception
            ' Values read before the failure keep them, and the rest stay empty.
            err_msg = ex.Message
        Finally
            ' closing the reader closes the response stream and its connection
            If r IsNot Nothing Then r.Close()
        End Try
        If w IsNot Nothing Then
            w.Dispose()
        End If
        RaiseEvent TaskCompleted(Me, curr_version, release_date, release_info, err_msg, m_silent)
    End Sub

    Private Sub IsAborted(ByVal sender As Object, ByVal err_msg As String)
        Try
            If w IsNot Nothing Then
                ' Any error from cancelling or disposing is swallowed, so the abort handler does
                ' not throw.
                w.CancelAsync()
                w.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
