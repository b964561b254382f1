''' <summary>
''' Drives the main form in-process: each test opens it through ShowMain, acts on it through its
''' Friend members, and checks the file list and the status-bar text. ShowMain changes the update
''' URL setting before the form is constructed, then shows the form and pumps messages once so
''' load-time work is done before any assertion. Every form is disposed by its Using block.
''' </summary>
Public Class MainWindowTests

    Friend Shared Function ShowMain() As frmMain
        ' The silent update check at load asks this machine, where nothing answers.
        AudioGuru.My.MySettings.Default("UpdateURL") = "http://127.0.0.1:9/ag_en.info"
        Dim frm As New frmMain
        frm.Show()
        ' One pass of pending messages lets the Load and Shown handlers finish before the tests
        ' read any controls.
        Application.DoEvents()
        Return frm
    End Function

    <Fact>
    Public Sub MainWindowStartsOnTheStartPage()
        Using frm = ShowMain()
            Assert.Equal("No file loaded.", frm.tsslText1.Text)
            Assert.True(frm.m_StatusPanel.Visible)
            Assert.True(frm.m_StatusPanel.pnlInit.Visible)
            Assert.False(frm.m_StatusPanel.pnlProgress.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub FolderIntakeTakesOnlyAudioFiles()
        Dim dir = Directory.CreateDirectory(Path.Combine(TestFiles.Folder, "intake")).FullName
        ' Upper-case ".FLAC" and a ".txt" file check that the extension match ignores case and
        ' that non-audio files are skipped.
        For Each name In {"a.mp3", "b.FLAC", "c.txt"}
            File.WriteAllText(Path.Combine(dir, name), "x")
        Next
        Using frm = ShowMain()
            frm.TakeIn({dir})
            ' Directory enumeration order is not fixed, so the names are sorted before comparing.
            ' The first item must end up selected.
            Assert.Equal({"a.mp3", "b.FLAC"}, frm.lstFiles.Items.Cast(Of String).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
            Assert.Equal(0, frm.lstFiles.SelectedIndex)

            ' A path that does not exist adds nothing: the two earlier items stay, and the status
            ' text reports that no audio files were found.
            frm.TakeIn({Path.Combine(dir, "missing")})
            Assert.Equal(2, frm.lstFiles.Items.Count)
            Assert.Equal("No audio files found.", frm.tsslText1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyClipboardChangesNothing()
        Using frm = ShowMain()
            Clipboard.Clear()
            frm.tbClipboard()
            Assert.Equal(0, frm.lstFiles.Items.Count)
            Assert.Equal("The clipboard holds no files or folders.", frm.tsslText1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PasteTakesTextCopiedInAnotherProgram()
        Dim a = New TestFiles().Text("x").Save("copied a.mp3", 1), b = New TestFiles().Text("x").Save("copied b.flac", 1)
        Dim text = a & vbLf & New Uri(b).AbsoluteUri & vbLf & Path.Combine(TestFiles.Folder, "missing.mp3") & vbLf
        ' xclip stays in the foreground with -quiet and owns the clipboard until it is stopped.
        Using xclip = Process.Start(New ProcessStartInfo("xclip", "-quiet -selection clipboard") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False})
            xclip.StandardInput.Write(text)
            xclip.StandardInput.Close()
            Try
                Using frm = ShowMain()
                    Dim until = DateTime.Now.AddSeconds(10)
                    ' xclip takes the clipboard asynchronously, so the test waits up to ten
                    ' seconds until the text reads back exactly.
                    Do Until Clipboard.GetText() = text OrElse DateTime.Now > until
                        Threading.Thread.Sleep(50)
                    Loop
                    frm.tbClipboard()
                    Assert.Equal({a, b}, frm.lstFiles.Items.Cast(Of String).ToArray())
                End Using
            Finally
                ' Killing xclip in Finally ends its ownership of the clipboard, even when an
                ' assertion fails.
                xclip.Kill()
            End Try
        End Using
    End Sub

End Class
