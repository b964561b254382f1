Imports System.Net
Imports System.Threading

Public Class CheckForUpdatesTests

    ''' <summary>Runs the check against url and returns what the main window reports.</summary>
    Private Shared Function RunCheck(url As String, silent As Boolean) As String
        ' The check reads its address from this setting, so each run points it at the local server
        ' or at a closed port before starting.
        AudioGuru.My.MySettings.Default("UpdateURL") = url
        Dim check As New CheckForUpdates(silent)
        Dim done As New ManualResetEvent(False)
        Dim result() As Object = Nothing
        ' The five event values go to UpdateReport unchanged, so the tests check the text the
        ' window would show.
        AddHandler check.TaskCompleted, Sub(s, v, d, i, e, sil)
                                            result = {v, d, i, e, sil}
                                            done.Set()
                                        End Sub
        check.Start()
        Assert.True(done.WaitOne(20000))
        Using frm As New frmMain
            Return frm.UpdateReport(result(0), result(1), result(2), result(3), result(4))
        End Using
    End Function

    ''' <summary>Serves body once on 127.0.0.1 and returns the address to read.</summary>
    Private Shared Function Serve(body As String) As String
        ' A random port between 18000 and 19999 lessens clashes between runs. The listener answers
        ' a single request and no more.
        Dim port = 18000 + New Random().Next(2000)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Thread(Sub()
                                Dim ctx = listener.GetContext()
                                Dim b = Text.Encoding.ASCII.GetBytes(body)
                                ctx.Response.ContentLength64 = b.Length
                                ctx.Response.OutputStream.Write(b, 0, b.Length)
                                ctx.Response.Close()
                            End Sub)
        ' A background thread cannot keep the test process alive if no request arrives.
        t.IsBackground = True
        t.Start()
        Return "http://127.0.0.1:" & port & "/ag_en.info"
    End Function

    <Fact>
    Public Sub NewerVersionIsReportedWithDateAndInfo()
        ' The served file has three lines: version, release date and notes.
        Dim report = RunCheck(Serve("1.1.0" & vbLf & "2026-12-01" & vbLf & "Faster." & vbLf), True)
        Assert.Contains("1.1.0", report)
        Assert.Contains("2026-12-01", report)
        Assert.Contains("Faster.", report)
    End Sub

    <Fact>
    Public Sub SameVersionIsTheLatest()
        ' A served version of 1.0.2 is expected to read as current.
        Assert.Equal("You are using the latest version of AudioGuru.", RunCheck(Serve("1.0.2" & vbLf & "2007-01-01" & vbLf & "x"), False))
    End Sub

    <Fact>
    Public Sub MissingServerIsReportedOnlyWhenNotSilent()
        ' Port 9 on the loopback address is expected to refuse the connection. The non-silent
        ' check reports the failure, while the silent one gives Nothing.
        Dim url = "http://127.0.0.1:9/ag_en.info"
        Assert.StartsWith("Unable to check for updates: ", RunCheck(url, False))
        Assert.Null(RunCheck(url, True))
    End Sub

End Class
