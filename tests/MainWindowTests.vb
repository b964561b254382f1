Public Class MainWindowTests

    Friend Shared Function ShowMain() As frmMain
        ' The silent update check at load asks this machine, where nothing answers.
        AudioGuru.My.MySettings.Default("UpdateURL") = "http://127.0.0.1:9/ag_en.info"
        Dim frm As New frmMain
        frm.Show()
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
        For Each name In {"a.mp3", "b.FLAC", "c.txt"}
            File.WriteAllText(Path.Combine(dir, name), "x")
        Next
        Using frm = ShowMain()
            frm.TakeIn({dir})
            Assert.Equal({"a.mp3", "b.FLAC"}, frm.lstFiles.Items.Cast(Of String).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
            Assert.Equal(0, frm.lstFiles.SelectedIndex)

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

End Class
